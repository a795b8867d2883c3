<%@ WebService Language="VB" Class="PCSWebService.PCSWebServices" %>
