<%@ WebService Language="VB" Class="WebServiceSelreRio.Documento" %>
