<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="index.aspx.vb" Inherits="talbefen.index" %>
<html><body><form id="form1" runat="server"></form></body></html>
