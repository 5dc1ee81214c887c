<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="manage.aspx.vb" Inherits="talbefen.manage" %>
<html>
<head><title>管理</title></head>
<body>
<a href="inc_manage.aspx">新用户注册</a><br />
<% For i As Integer = 1 To 7 %><a href="v_users.aspx?usertype=<%= i %>">用户<%= i %></a> <% Next %><br />
<a href="v_users_edit.aspx">用户修改</a> <a href="v_orderlist.aspx">订单</a> <a href="v_regmoney.aspx">汇款</a>
<a href="v_logs.aspx">日志</a> <a href="v_fpinfo.aspx">发票</a> <a href="v_download.aspx">下载</a>
<a href="v_dbfile.aspx">数据库</a> <a href="v_component.aspx">组件</a> <a href="v_srv_envs.aspx">服务器</a><br />
<a href="login.aspx?command=logout">退出</a>
</body>
</html>
