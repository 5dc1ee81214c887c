<%@ WebHandler Language="vb" CodeBehind="startdown.ashx.vb" Class="talbefen.startdown" %>
