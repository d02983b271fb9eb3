<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="SystemInvoiceLogos.aspx.vb" Inherits="ElriTec.SystemInvoiceLogos" %>
<%-- Preferences: SystemInvoiceLogos --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences: SystemInvoiceLogos</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server" enctype="multipart/form-data">
        <asp:Panel ID="Panel1" runat="server"></asp:Panel>
        <asp:Panel ID="Panel2" runat="server"></asp:Panel>
        <asp:Label ID="Label13" runat="server" />
        <asp:Panel ID="Panel4" runat="server"></asp:Panel>
        <asp:Image ID="imgInvoiceHeader" runat="server" />
        <asp:ImageButton ID="btnAddInvoiceHeader" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Add" ToolTip="Choose a picture below, then Add logo" OnClientClick="fp_SetVal('HiddenHeaderOrFooter', 'invoice_header'); return false;" />
        <asp:ImageButton ID="btnRemoveInvoiceHeader" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnRemoveInvoiceHeader" ToolTip="btnRemoveInvoiceHeader" />
        <asp:Panel ID="Panel3" runat="server"></asp:Panel>
        <asp:Label ID="Label1" runat="server" />
        <asp:Panel ID="Panel5" runat="server"></asp:Panel>
        <asp:Image ID="imgInvoiceFooter" runat="server" />
        <asp:ImageButton ID="btnAddInvoiceFooter" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Add" ToolTip="Choose a picture below, then Add logo" OnClientClick="fp_SetVal('HiddenHeaderOrFooter', 'invoice_footer'); return false;" />
        <asp:ImageButton ID="btnRemoveInvoiceFooter" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnRemoveInvoiceFooter" ToolTip="btnRemoveInvoiceFooter" />
        <asp:Label ID="Label12" runat="server" />
        <asp:Panel ID="pnlAddLogo" runat="server"></asp:Panel>
        <asp:Label ID="Label7" runat="server" />
        <asp:Button ID="cmdCancel" runat="server" Text="cmdCancel" />
        <asp:Button ID="cmdAddLogo" runat="server" Text="Add logo" />
        <input type="file" id="myFile" runat="server" />
        <asp:HiddenField ID="HiddenHeaderOrFooter" runat="server" />
    </form>
</body>
</html>
