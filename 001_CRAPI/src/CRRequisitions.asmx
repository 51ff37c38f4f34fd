<%@ WebService Language="VB" CodeBehind="CRRequisitions.asmx.vb" Class="CRAPI.CRRequisitions" %>
