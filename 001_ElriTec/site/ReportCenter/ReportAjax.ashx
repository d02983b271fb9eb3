<%@ WebHandler Language="vb" CodeBehind="ReportAjax.vb" Class="ElriTec.ReportAjax" %>
