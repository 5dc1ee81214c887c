<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="v_dbfile.aspx.vb" Inherits="talbefen.v_dbfile" %>
<html>
<head><title>数据库</title></head>
<body>
<form id="form2" runat="server">
<asp:ScriptManager ID="ScriptManager2" runat="server" />
<asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate>
<asp:GridView ID="m_gird" runat="server" />
<asp:Button ID="bt_refresh" runat="server" Text="收缩数据库" />
<asp:Label ID="m_info" runat="server" />
</ContentTemplate></asp:UpdatePanel>
</form>
</body>
</html>
