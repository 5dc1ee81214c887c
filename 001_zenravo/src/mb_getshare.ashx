<%@ WebHandler Language="vb" CodeBehind="mb_getshare.ashx.vb" Class="zenravo.mb_getshare" %>
