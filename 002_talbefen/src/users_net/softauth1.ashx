<%@ WebHandler Language="vb" CodeBehind="softauth1.ashx.vb" Class="talbefen.softauth1" %>
