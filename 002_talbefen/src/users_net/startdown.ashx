<%@ WebHandler Language="vb" CodeBehind="../downsoft.ashx.vb" Class="talbefen.startdown" %>
