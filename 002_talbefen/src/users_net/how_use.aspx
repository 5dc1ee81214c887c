<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="how_use.aspx.vb" Inherits="talbefen.how_use" %>
<html>
<head><title>使用说明</title></head>
<body>
<asp:Label ID="lb_title" runat="server" /> <asp:Label ID="lb_regname" runat="server" /><br />
<% If m_conn.m_islogin Then %>
机器码数量：<asp:Label ID="lb_serial_num" runat="server" />
<table><% writeuserinfo() %></table>
<% Else %><%= m_conn.m_errmsg %> <a href="login.aspx" target="_top">登录</a><% End If %>
</body>
</html>
