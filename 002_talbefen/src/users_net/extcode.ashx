<%@ WebHandler Language="vb" CodeBehind="extcode.ashx.vb" Class="talbefen.extcode" %>
