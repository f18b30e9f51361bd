<%@ WebService Language="VB" Class="WsAppMobile.Documento" %>
