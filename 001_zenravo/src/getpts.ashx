<%@ WebHandler Language="vb" CodeBehind="getpts.ashx.vb" Class="zenravo.getpts" %>
