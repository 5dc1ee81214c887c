<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="menu.aspx.vb" Inherits="talbefen.menu" %>
<html>
<head><title>客户中心</title></head>
<% If m_islogin Then %>
<frameset rows="40,*"><frame src="menu_top.aspx" /><frameset cols="160,*"><frame src="menu_left.aspx" /><frame name="main" src="how_use.aspx" /></frameset></frameset>
<% Else %>
<body><%= m_errmsg %> <a href="login.aspx">登录</a></body>
<% End If %>
</html>
