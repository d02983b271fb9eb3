<%@ WebHandler Language="vb" CodeBehind="ContactAjax.ashx.vb" Class="ElriTec.ContactAjax" %>
