<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="index.aspx.vb" Inherits="zenravo.index" %>
<html>
<head id="Head1" runat="server"><title>GPS</title></head>
<body>
<script type="text/javascript">
function ShowGJ(gid) { document.getElementById('mapf').src = 'map.aspx?command=showguiji&gids=' + encodeURIComponent(gid); }
function showlocation(user) { document.getElementById('mapf').src = 'map.aspx?command=showlocation&location=' + encodeURIComponent(user); }
function DelItem() {
  var c = document.getElementsByName('selgid');
  for (var i = 0; i < c.length; i++) if (c[i].checked) { location = 'index.aspx?command=delete&gids=' + encodeURIComponent(c[i].value); return; }
}
function showtabpage(n) {
  for (var i = 0; i < 2; i++) { var d = document.getElementById('c' + i); if (d) d.style.display = (i == n) ? '' : 'none'; }
}
</script>
<asp:Label ID="lb_login" runat="server"><form method="post" action="index.aspx"><input type="hidden" name="command" value="login" />
用户名 <input name="user" /> 密码 <input type="password" name="pass" /> <input type="submit" value="登录" /> <a href="mb_reg.aspx">注册</a></form></asp:Label>
<asp:Label ID="lb_logout" runat="server"><a href="index.aspx?command=logout">退出</a></asp:Label>
<asp:Label ID="lb_info" runat="server" />
<asp:Label ID="lb_gids" runat="server" />
<asp:Label ID="lb_locations" runat="server" />
<iframe id="mapf" width="100%" height="400"></iframe>
</body>
</html>
