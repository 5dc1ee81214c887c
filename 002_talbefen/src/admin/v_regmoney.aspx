<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="v_regmoney.aspx.vb" Inherits="talbefen.v_regmoney" %>
<html>
<head><title>汇款</title></head>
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
<asp:BoundField DataField="money" HeaderText="金额" />
<asp:BoundField DataField="name" HeaderText="汇款人" />
<asp:BoundField DataField="bank" HeaderText="银行" />
<asp:TemplateField HeaderText="软件"><ItemTemplate><%# m_pubfun.ExtractRegmoneySoftname(Eval("soft")) %></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="result" HeaderText="处理结果" />
<asp:ButtonField ButtonType="Button" CommandName="showdetail" Text="详细" />
</Columns>
</asp:GridView>
</ContentTemplate></asp:UpdatePanel>
<asp:SqlDataSource ID="pub_dbserver" runat="server" />
<asp:UpdateProgress ID="UpdateProgress1" runat="server"><ProgressTemplate>...</ProgressTemplate></asp:UpdateProgress>
<asp:UpdatePanel ID="UpdatePanel2" runat="server"><ContentTemplate>
<asp:DetailsView ID="DetailsView1" runat="server" DataSourceID="m_db_detail" DataKeyNames="id" AutoGenerateRows="false" DefaultMode="Edit">
<Fields>
<asp:BoundField DataField="id" HeaderText="id" ReadOnly="true" />
<asp:BoundField DataField="wdate" HeaderText="日期" ReadOnly="true" />
<asp:BoundField DataField="money" HeaderText="金额" ReadOnly="true" />
<asp:BoundField DataField="name" HeaderText="汇款人" ReadOnly="true" />
<asp:BoundField DataField="bank" HeaderText="银行" ReadOnly="true" />
<asp:BoundField DataField="soft" HeaderText="软件" ReadOnly="true" />
<asp:TemplateField HeaderText="处理结果"><EditItemTemplate><asp:TextBox ID="result" runat="server" Text='<%# Eval("result") %>' /></EditItemTemplate></asp:TemplateField>
</Fields>
<FooterTemplate><asp:Button ID="bt_update" runat="server" CommandName="Update" CommandArgument="0" Text="更新" /></FooterTemplate>
</asp:DetailsView>
</ContentTemplate></asp:UpdatePanel>
<asp:SqlDataSource ID="m_db_detail" runat="server" SelectCommand="select 0 where 1=0" />
</form>
</body>
</html>
