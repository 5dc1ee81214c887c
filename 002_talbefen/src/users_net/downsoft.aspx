<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="downsoft.aspx.vb" Inherits="talbefen.downsoft" %>
<html>
<head><title>下载软件</title></head>
<body>
<asp:Label ID="lb_title" runat="server" /> <asp:Label ID="lb_regname" runat="server" /><br />
<%= m_result %>
<% If Not m_conn.m_islogin Then %><%= m_conn.m_errmsg %> <a href="login.aspx" target="_top">登录</a><% End If %>
</body>
</html>
