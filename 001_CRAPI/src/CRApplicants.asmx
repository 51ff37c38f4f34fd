<%@ WebService Language="VB" CodeBehind="CRApplicants.asmx.vb" Class="CRAPI.CRApplicants" %>
