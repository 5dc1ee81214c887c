<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="mobile.aspx.vb" Inherits="zenravo.mobile" %>
<html>
<head id="Head1" runat="server"><title>mobile</title></head>
<body><form id="form1" runat="server"><asp:Label ID="lb_info" runat="server" /></form></body>
</html>
