<%@ WebHandler Language="vb" CodeBehind="decode.ashx.vb" Class="talbefen.decode" %>
