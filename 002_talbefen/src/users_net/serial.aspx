<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="serial.aspx.vb" Inherits="talbefen.serial" %>
<html>
<head><title>机器码</title></head>
<body>
<script type="text/javascript">function form1_onsubmit() { return true; }</script>
<asp:Label ID="lb_title" runat="server" /> <asp:Label ID="lb_regname" runat="server" /><br />
<asp:Label ID="lb_result" runat="server" />
<% If Not m_conn.m_islogin Then %><%= m_conn.m_errmsg %> <a href="login.aspx" target="_top">登录</a>
<% ElseIf m_isqiye Then %>企业版用户的机器码由管理员设置。
<% ElseIf m_conn.m_userinfo.haspcid And m_pcidtype <> 0 Then
    fun_write_newtype_pcid()
Else
    fun_write_oldtype_pcid()
End If %>
</body>
</html>
