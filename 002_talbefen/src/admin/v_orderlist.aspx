<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="v_orderlist.aspx.vb" Inherits="talbefen.v_orderlist" %>
<html>
<head id="Head1" runat="server"><title>订单</title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate>
<asp:Label ID="m_income" runat="server" Visible="false" />
<asp:Label ID="m_info" runat="server" />
<asp:Button ID="bt_delsel" runat="server" Text="删除所选" />
<asp:GridView ID="GridView1" runat="server" DataSourceID="pub_dbserver" DataKeyNames="id" AutoGenerateColumns="false">
<Columns>
<asp:TemplateField><ItemTemplate><input type="checkbox" name="selid" value="<%# Eval("id") %>" /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="id" HeaderText="id" />
<asp:BoundField DataField="date" HeaderText="日期" />
<asp:BoundField DataField="orderno" HeaderText="订单号" />
<asp:BoundField DataField="soft" HeaderText="软件" />
<asp:BoundField DataField="amount" HeaderText="金额" />
<asp:BoundField DataField="state_code" HeaderText="状态" />
<asp:BoundField DataField="state_msg" HeaderText="状态信息" />
<asp:BoundField DataField="user_num" HeaderText="用户数" />
<asp:BoundField DataField="pdate" HeaderText="付款日期" />
<asp:ButtonField ButtonType="Button" CommandName="showdetail" Text="详细" />
<asp:ButtonField ButtonType="Button" CommandName="showedit" Text="编辑" />
</Columns>
</asp:GridView>
</ContentTemplate></asp:UpdatePanel>
<asp:UpdateProgress ID="UpdateProgress1" runat="server"><ProgressTemplate>...</ProgressTemplate></asp:UpdateProgress>
<asp:SqlDataSource ID="pub_dbserver" runat="server"><SelectParameters /></asp:SqlDataSource>
<asp:UpdatePanel ID="UpdatePanel2" runat="server"><ContentTemplate>
<asp:DataList ID="DataList1" runat="server" DataSourceID="m_db_detail"><ItemTemplate>
<%# Eval("id") %>: <%# Eval("orderno") %>, <%# Eval("date") %>, <%# Eval("soft") %>, <%# Eval("amount") %>, <%# Eval("state_code") %> <%# Eval("state_msg") %>, <%# Eval("pdate") %><br />
<%# m_pubfun.GetBRString(Eval("msg")) %><br /><%# m_pubfun.GetBRString(Eval("result")) %>
</ItemTemplate></asp:DataList>
</ContentTemplate></asp:UpdatePanel>
<asp:SqlDataSource ID="m_db_detail" runat="server" SelectCommand="select 0 where 1=0" />
<asp:UpdatePanel ID="UpdatePanel3" runat="server"><ContentTemplate>
<asp:DetailsView ID="DetailsView_Edit" runat="server" DataSourceID="m_db_edit" DataKeyNames="id" AutoGenerateRows="false" DefaultMode="Edit">
<Fields>
<asp:BoundField DataField="id" HeaderText="id" ReadOnly="true" />
<asp:BoundField DataField="state_code" HeaderText="状态" />
<asp:BoundField DataField="state_msg" HeaderText="状态信息" />
<asp:BoundField DataField="msg" HeaderText="信息" />
<asp:BoundField DataField="result" HeaderText="处理结果" />
</Fields>
<FooterTemplate><asp:Button ID="bt_update" runat="server" CommandName="Update" CommandArgument="0" Text="更新" /></FooterTemplate>
</asp:DetailsView>
</ContentTemplate></asp:UpdatePanel>
<asp:SqlDataSource ID="m_db_edit" runat="server" SelectCommand="select 0 where 1=0" />
</form>
</body>
</html>
