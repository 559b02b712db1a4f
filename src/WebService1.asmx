<%@ WebService Language="VB" CodeBehind="WebService1.asmx.vb" Class="BTTextMessengerWebService.WebService1" %>
