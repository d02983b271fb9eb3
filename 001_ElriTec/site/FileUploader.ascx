<%@ Control Language="vb" AutoEventWireup="false" CodeBehind="FileUploader.ascx.vb" Inherits="ElriTec.FileUploader" %>
<asp:FileUpload ID="gcFileUpload" runat="server" />
