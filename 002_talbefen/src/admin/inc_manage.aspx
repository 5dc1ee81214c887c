<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="inc_manage.aspx.vb" Inherits="talbefen.m_order_reg" %>
<html>
<head><title>新用户注册</title></head>
<body>
<form id="form2" runat="server">
<asp:Panel ID="m_ordertable" runat="server">
软件 <asp:DropDownList ID="softid" runat="server">
<asp:ListItem Value="1">邮件速递专家-专业版</asp:ListItem>
<asp:ListItem Value="2">超级信使群发机</asp:ListItem>
<asp:ListItem Value="3">超级邮址搜寻家</asp:ListItem>
<asp:ListItem Value="4">商务信息群发机</asp:ListItem>
<asp:ListItem Value="5">手机短信助手</asp:ListItem>
<asp:ListItem Value="6">邮件速递专家-个人版</asp:ListItem>
<asp:ListItem Value="7">邮件速递专家-月卡</asp:ListItem>
<asp:ListItem Value="8">邮件速递专家-年卡</asp:ListItem>
</asp:DropDownList><br />
机器码数 <asp:DropDownList ID="ver" runat="server">
<asp:ListItem>1</asp:ListItem><asp:ListItem>2</asp:ListItem><asp:ListItem>3</asp:ListItem><asp:ListItem>5</asp:ListItem><asp:ListItem>10</asp:ListItem>
</asp:DropDownList><br />
用户名 <asp:TextBox ID="username" runat="server" /><br />
邮箱 <asp:TextBox ID="email" runat="server" /><br />
手机 <asp:TextBox ID="mobile" runat="server" /><br />
附言 <asp:TextBox ID="othermsg" runat="server" TextMode="MultiLine" /><br />
<asp:Button ID="bt_order" runat="server" Text="注册" />
</asp:Panel>
<asp:Label ID="m_info" runat="server" />
</form>
</body>
</html>
