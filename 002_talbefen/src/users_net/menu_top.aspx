<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="menu_top.aspx.vb" Inherits="talbefen.menu_top" %>
<html>
<body>
<% If m_islogin Then %><b><%= m_userinfo.title_user %></b> <%= Server.HtmlEncode(m_userinfo.reg_name) %> <a href="logout.aspx" target="_top">退出</a>
<% Else %><%= m_errmsg %> <a href="login.aspx" target="_top">登录</a><% End If %>
</body>
</html>
