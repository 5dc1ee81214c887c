<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="v_pcids.aspx.vb" Inherits="talbefen.v_pcids" %>
<html>
<head><title>机器码</title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate>
<asp:DetailsView ID="DetailsView1" runat="server" DataSourceID="pub_dbserver" DataKeyNames="id" AutoGenerateRows="false" DefaultMode="Edit">
<Fields>
<asp:BoundField DataField="id" HeaderText="id" ReadOnly="true" />
<asp:BoundField DataField="reg_name" HeaderText="用户名" ReadOnly="true" />
<asp:BoundField DataField="pcid" HeaderText="机器码" />
<asp:BoundField DataField="begindate" HeaderText="开始" />
<asp:BoundField DataField="enddate" HeaderText="到期" />
<asp:BoundField DataField="invalid" HeaderText="无效" />
<asp:BoundField DataField="remark" HeaderText="备注" />
</Fields>
<FooterTemplate><asp:Button ID="bt_update" runat="server" CommandName="Update" CommandArgument="0" Text="更新" /></FooterTemplate>
</asp:DetailsView>
</ContentTemplate></asp:UpdatePanel>
<asp:SqlDataSource ID="pub_dbserver" runat="server" />
</form>
</body>
</html>
