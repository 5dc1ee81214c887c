<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="v_fpinfo.aspx.vb" Inherits="talbefen.v_fpinfo" %>
<html>
<head id="Head1" runat="server"><title>发票</title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate>
<asp:Label ID="m_info" runat="server" />
<asp:Button ID="bt_delsel" runat="server" Text="删除所选" />
<asp:GridView ID="GridView1" runat="server" DataSourceID="pub_dbserver" DataKeyNames="id" AutoGenerateColumns="false">
<Columns>
<asp:TemplateField><ItemTemplate><input type="checkbox" name="selid" value="<%# Eval("id") %>" /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="wdate" HeaderText="日期" />
<asp:BoundField DataField="reg_name" HeaderText="用户名" />
<asp:TemplateField HeaderText="操作"><ItemTemplate><%# GetOperString(Eval("oper")) %></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="fp_state" HeaderText="状态" />
<asp:BoundField DataField="remark" HeaderText="备注" />
<asp:TemplateField><ItemTemplate><asp:Button ID="bt_edit" runat="server" Text="编辑" CommandName="showedit" CommandArgument='<%# Eval("id") %>' /></ItemTemplate></asp:TemplateField>
</Columns>
</asp:GridView>
</ContentTemplate></asp:UpdatePanel>
<asp:SqlDataSource ID="pub_dbserver" runat="server" SelectCommand="select * from [fp_info] order by id desc" />
<asp:UpdateProgress ID="UpdateProgress1" runat="server"><ProgressTemplate>...</ProgressTemplate></asp:UpdateProgress>
<asp:UpdatePanel ID="UpdatePanel3" runat="server"><ContentTemplate>
<asp:DetailsView ID="DetailsView_Edit" runat="server" DataSourceID="m_db_edit" DataKeyNames="id" AutoGenerateRows="false" DefaultMode="Edit">
<Fields>
<asp:BoundField DataField="id" HeaderText="id" ReadOnly="true" />
<asp:BoundField DataField="wdate" HeaderText="日期" ReadOnly="true" />
<asp:BoundField DataField="reg_name" HeaderText="用户名" ReadOnly="true" />
<asp:BoundField DataField="oper" HeaderText="操作" ReadOnly="true" />
<asp:BoundField DataField="fp_state" HeaderText="状态" />
<asp:TemplateField HeaderText="备注"><EditItemTemplate><asp:TextBox ID="remark" runat="server" Text='<%# Eval("remark") %>' /></EditItemTemplate></asp:TemplateField>
</Fields>
<FooterTemplate><asp:Button ID="bt_update" runat="server" CommandName="Update" CommandArgument="0" Text="更新" /></FooterTemplate>
</asp:DetailsView>
</ContentTemplate></asp:UpdatePanel>
<asp:SqlDataSource ID="m_db_edit" runat="server" SelectCommand="select 0 where 1=0" />
</form>
</body>
</html>
