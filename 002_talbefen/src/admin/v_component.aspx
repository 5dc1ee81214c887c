<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="v_component.aspx.vb" Inherits="talbefen.v_component" %>
<html>
<head><title>组件</title></head>
<body>
<form id="form1" runat="server">
<asp:Label ID="lb_jmail" runat="server" />
</form>
</body>
</html>
