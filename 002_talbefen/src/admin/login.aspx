<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="login.aspx.vb" Inherits="talbefen.admin_login" %>
<html>
<head><title>管理登录</title></head>
<body>
<%= pub_msgtext %>
<form id="form1" runat="server">
<asp:Label ID="Label1" runat="server" Text="用户名" /> <asp:TextBox ID="username" runat="server" /><br />
<asp:Label ID="Label2" runat="server" Text="密码" /> <asp:TextBox ID="password" runat="server" TextMode="Password" /><br />
<asp:Button ID="submit" runat="server" Text="登录" />
</form>
</body>
</html>
