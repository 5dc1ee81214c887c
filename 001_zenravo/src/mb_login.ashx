<%@ WebHandler Language="vb" CodeBehind="mb_login.ashx.vb" Class="zenravo.mb_login" %>
