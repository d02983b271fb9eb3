<%@ WebHandler Language="vb" CodeBehind="AOAjax.ashx.vb" Class="ElriTec.AOAjax" %>
