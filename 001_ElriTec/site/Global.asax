<%@ Application Codebehind="Global.asax.vb" Inherits="ElriTec.Global_asax" Language="VB" %>
