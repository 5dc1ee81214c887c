<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="menu_left.aspx.vb" Inherits="talbefen.menu_left" %>
<html>
<body>
<% If m_conn.m_islogin Then %><%= m_conn.m_userinfo.softname %><br />
<a href="how_use.aspx" target="main">使用说明</a><br />
<a href="data.aspx" target="main">客户资料</a><br />
<a href="changepwd.aspx" target="main">修改注册码</a><br />
<a href="serial.aspx" target="main">机器码</a><br />
<a href="dowsoft.aspx" target="main">下载软件</a><br />
<a href="logout.aspx" target="_top">退出</a>
<% Else %><%= m_conn.m_errmsg %> <a href="login.aspx" target="_top">登录</a><% End If %>
</body>
</html>
