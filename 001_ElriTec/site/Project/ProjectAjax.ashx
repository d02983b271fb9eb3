<%@ WebHandler Language="vb" CodeBehind="ProjectAjax.ashx.vb" Class="ElriTec.ProjectAjax" %>
