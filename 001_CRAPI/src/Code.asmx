<%@ WebService Language="VB" CodeBehind="Code.asmx.vb" Class="CRAPI.CRCodes" %>
