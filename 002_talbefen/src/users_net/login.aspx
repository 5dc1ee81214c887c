<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="login.aspx.vb" Inherits="talbefen.login" %>
<html>
<head><title>客户中心登录</title></head>
<body>
<% If pub_islogin Then %><a href="menu.aspx">登录成功，进入客户中心</a><% End If %>
<% If pub_errtext <> "" Then %><script type="text/javascript">alert("<%= pub_errtext %>");</script><% End If %>
<form id="fm_user" runat="server">
用户名 <asp:TextBox ID="reg_name" runat="server" /><br />
注册码 <asp:TextBox ID="reg_code" runat="server" TextMode="Password" /><br />
软件 <asp:DropDownList ID="softid" runat="server">
<asp:ListItem Value="1">新星邮件速递专家-专业版</asp:ListItem>
<asp:ListItem Value="2">超级信使群发机</asp:ListItem>
<asp:ListItem Value="3">超级邮址搜寻家</asp:ListItem>
<asp:ListItem Value="4">商务信息群发机</asp:ListItem>
<asp:ListItem Value="5">手机短信助手</asp:ListItem>
<asp:ListItem Value="6">新星邮件速递专家-个人版</asp:ListItem>
</asp:DropDownList><br />
附加码 <asp:TextBox ID="ext_code" runat="server" /> <img src="extcode.ashx" alt="附加码" /><br />
<asp:ImageButton ID="submit" runat="server" AlternateText="登录" />
</form>
</body>
</html>
