<%@ WebHandler Language="vb" CodeBehind="test.ashx.vb" Class="talbefen.test" %>
