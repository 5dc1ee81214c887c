<%@ WebHandler Language="vb" CodeBehind="mb_tracks.ashx.vb" Class="zenravo.mb_tracks" %>
