<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="data.aspx.vb" Inherits="talbefen.userdata" %>
<html>
<head><title>客户资料</title></head>
<body>
<asp:Label ID="lb_title" runat="server" /> <asp:Label ID="lb_regname" runat="server" /><br />
<asp:Label ID="lb_saveresult" runat="server" />
<% If m_conn.m_islogin Then %>
<form id="form1" runat="server">
<input type="hidden" name="action" value="save" />
姓名 <asp:TextBox ID="usr_name" runat="server" /> <asp:Label ID="lb_name" runat="server" /><br />
公司 <asp:TextBox ID="usr_inc" runat="server" /> <asp:Label ID="lb_inc" runat="server" /> <asp:CheckBox ID="hideinc" runat="server" Text="不公开" /><br />
网址 <asp:TextBox ID="usr_url" runat="server" /><br />
电话 <asp:TextBox ID="usr_telephone" runat="server" /><br />
地址 <asp:TextBox ID="usr_address" runat="server" /><br />
邮箱 <asp:TextBox ID="usr_email" runat="server" /><br />
<asp:Button ID="submit" runat="server" Text="保存" />
</form>
<% Else %><%= m_conn.m_errmsg %> <a href="login.aspx" target="_top">登录</a><% End If %>
</body>
</html>
