<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="serial_save.aspx.vb" Inherits="talbefen.serial_save" %>
<html><body><asp:Label ID="lb_output" runat="server" /></body></html>
