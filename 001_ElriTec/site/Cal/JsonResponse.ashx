<%@ WebHandler Language="vb" CodeBehind="JsonResponse.ashx.vb" Class="ElriTec.JsonResponse" %>
