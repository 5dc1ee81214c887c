<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="map.aspx.vb" Inherits="zenravo.map" %>
<html>
<head id="Head1" runat="server"><title>map</title></head>
<body>
<asp:Label ID="lb_info" runat="server" />
<table id="pts" border="1"></table>
<script type="text/javascript">
<%= m_js_pts %>
function initlize() {
  var t = document.getElementById('pts');
  for (var i = 0; i < gps_pts.length; i++) t.insertRow(-1).innerHTML = '<td>' + gps_pts[i].join('</td><td>') + '</td>';
}
<%= m_js_initmap %>
</script>
</body>
</html>
