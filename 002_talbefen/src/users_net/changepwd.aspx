<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="changepwd.aspx.vb" Inherits="talbefen.changepwd" %>
<html>
<head><title>修改注册码</title></head>
<body>
<asp:Label ID="lb_result" runat="server" />
<% If m_conn.m_islogin Then %>
<form id="form_chgpwd" runat="server">
<input type="hidden" name="action" value="save" />
<% If m_isent Then %>企业版用户由系统产生新注册码。<br />
<% Else %>原注册码 <asp:TextBox ID="mimaold" runat="server" TextMode="Password" /><br />
新注册码 <asp:TextBox ID="mimanew" runat="server" TextMode="Password" /><br /><% End If %>
<input type="submit" value="提交" />
</form>
<% Else %><%= m_conn.m_errmsg %> <a href="login.aspx" target="_top">登录</a><% End If %>
</body>
</html>
