<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="dowsoft.aspx.vb" Inherits="talbefen.dowsel" %>
<html>
<head><title>下载软件</title></head>
<body>
<asp:Label ID="lb_title" runat="server" /> <asp:Label ID="lb_regname" runat="server" /><br />
<asp:Label ID="lb_info1" runat="server" />
<% If m_conn.m_islogin Then
    Writesoftlist(m_update)
    If WriteNewest(1) Then %>
服务器 <select name="downserver" id="sel1"><option value="">本站</option></select>
语言 <select name="langcode"><option value="cn">中文</option><option value="en">English</option></select>
<%      WriteNewest(2)
    End If
Else %><%= m_conn.m_errmsg %> <a href="login.aspx" target="_top">登录</a><% End If %>
</body>
</html>
