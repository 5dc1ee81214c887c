<%@ WebHandler Language="vb" CodeBehind="gpsico.ashx.vb" Class="zenravo.gpsico" %>
