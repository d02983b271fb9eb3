<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="DisplayImage.aspx.vb" Inherits="ElriTec.frmDisplayImage" %>
<%-- Writes the company's picture column ?pField= of ol_client as the response (an <img> source). --%>
<form id="form1" runat="server"><asp:Image ID="Image1" runat="server" Visible="false" /></form>
