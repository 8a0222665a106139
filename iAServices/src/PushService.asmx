<%@ WebService Language="VB" CodeBehind="PushService.asmx.vb" Class="iAServices.PushService" %>
