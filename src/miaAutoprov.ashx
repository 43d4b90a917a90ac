<%@ WebHandler Language="VB" CodeBehind="miaAutoprov.ashx.vb" Class="miaAutoprov" %>
