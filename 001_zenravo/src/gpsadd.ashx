<%@ WebHandler Language="vb" CodeBehind="gpsadd.ashx.vb" Class="zenravo.gpsadd" %>
