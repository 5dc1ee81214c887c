<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="v_srv_envs.aspx.vb" Inherits="talbefen.v_srv_envs" %>
<html>
<head><title>服务器</title></head>
<body>
<form id="form1" runat="server">
服务器：<%= Environment.MachineName %><br />
系统：<%= Environment.OSVersion %><br />
运行库：<%= Environment.Version %><br />
CPU：<%= Environment.ProcessorCount %><br />
Web 服务：<%= Request.ServerVariables("SERVER_SOFTWARE") %><br />
时间：<%= DateTime.Now %>
</form>
</body>
</html>
