<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="v_users.aspx.vb" Inherits="talbefen.v_users" %>
<html>
<head><title>用户</title>
<script type="text/javascript">
function showedit(s, id, w, h) { window.open('v_users_edit.aspx?usertype=' + s + '&id=' + id, '', 'width=' + w + ',height=' + h); }
function showpcids(s, id) { window.open('v_pcids.aspx?usertype=' + s + '&id=' + id); }
</script></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:Label ID="m_softname" runat="server" />
<asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate>
<asp:Label ID="m_info" runat="server" />
<asp:Button ID="bt_delsel" runat="server" Text="删除所选" />
<asp:GridView ID="GridView1" runat="server" DataSourceID="pub_dbserver" DataKeyNames="id" AutoGenerateColumns="false">
<Columns>
<asp:TemplateField><ItemTemplate><input type="checkbox" name="selid" value="<%# Eval("id") %>" /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="reg_date" HeaderText="注册日期" />
<asp:TemplateField HeaderText="用户名"><ItemTemplate><%# GetRegName(Eval("reg_name"), Eval("state")) %></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="reg_serial_num" HeaderText="电脑数" />
<asp:BoundField DataField="lastuse" HeaderText="最后使用" />
<asp:BoundField DataField="reg_times" HeaderText="次数" />
<asp:BoundField DataField="lastver" HeaderText="版本" />
<asp:TemplateField><ItemTemplate><asp:Button ID="bt_detail" runat="server" Text="详细" CommandName="showdetail" CommandArgument='<%# Eval("id") %>' />
<a href="<%# GetShowEditLink(Eval("id")) %>">编辑</a></ItemTemplate></asp:TemplateField>
</Columns>
</asp:GridView>
<asp:UpdateProgress ID="UpdateProgress2" runat="server"><ProgressTemplate>...</ProgressTemplate></asp:UpdateProgress>
</ContentTemplate></asp:UpdatePanel>
<asp:SqlDataSource ID="pub_dbserver" runat="server" />
<asp:UpdatePanel ID="UpdatePanel2" runat="server"><ContentTemplate>
<asp:UpdateProgress ID="UpdateProgress1" runat="server"><ProgressTemplate>...</ProgressTemplate></asp:UpdateProgress>
<asp:DataList ID="DataList1" runat="server" DataSourceID="m_db_detail"><ItemTemplate>
<%# Eval("id") %>: <%# Eval("reg_name") %>, <%# Eval("us_name") %>, <%# Eval("us_email") %>, <%# Eval("us_inc") %>, <%# Eval("reg_date") %> - <%# Eval("up_date") %>, <%# Eval("reg_serial") %>
<table><%# m_pubfun.GetPcids_table(m_conn, m_sinfo, Eval("reg_name")) %></table>
</ItemTemplate></asp:DataList>
</ContentTemplate></asp:UpdatePanel>
<asp:SqlDataSource ID="m_db_detail" runat="server" SelectCommand="select 0 where 1=0" />
</form>
</body>
</html>
