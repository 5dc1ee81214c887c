<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="mb_reg.aspx.vb" Inherits="zenravo.mb_reg" %>
<html>
<head><title>注册</title></head>
<body>
<form id="form1" runat="server">
<asp:Label ID="m_info" runat="server" />
<asp:Label ID="lb_regtab" runat="server">
用户名 <asp:TextBox ID="username" runat="server" /><br />
密码 <asp:TextBox ID="password" runat="server" TextMode="Password" /><br />
确认密码 <asp:TextBox ID="repassword" runat="server" TextMode="Password" /><br />
姓名 <asp:TextBox ID="name" runat="server" /><br />
<asp:Button ID="submit" runat="server" Text="注册" />
</asp:Label>
</form>
</body>
</html>
