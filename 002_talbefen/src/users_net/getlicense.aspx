<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="getlicense.aspx.vb" Inherits="talbefen.getlicense" %>
<html>
<head id="Head1" runat="server"><title>授权数据</title></head>
<body>
<script type="text/javascript">function bt_copy_onclick() { document.getElementById('tx_license').select(); document.execCommand('copy'); return false; }</script>
<asp:Label ID="lb_result" runat="server" />
<% If Not m_conn.m_islogin Then %><%= m_conn.m_errmsg %><% End If %>
</body>
</html>
