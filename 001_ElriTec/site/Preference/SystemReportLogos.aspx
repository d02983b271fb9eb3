<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="SystemReportLogos.aspx.vb" Inherits="ElriTec.SystemReportLogos" %>
<%-- Preferences: SystemReportLogos --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences: SystemReportLogos</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server" enctype="multipart/form-data">
        <asp:Panel ID="Panel1" runat="server"></asp:Panel>
        <asp:Panel ID="Panel2" runat="server"></asp:Panel>
        <asp:Label ID="Label13" runat="server" />
        <asp:Panel ID="Panel4" runat="server"></asp:Panel>
        <asp:Image ID="imgReportHeader" runat="server" />
        <asp:ImageButton ID="btnAddReportHeader" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Add" ToolTip="Choose a picture below, then Add logo" OnClientClick="fp_SetVal('HiddenHeaderOrFooter', 'report_header'); return false;" />
        <asp:ImageButton ID="btnRemoveReportHeader" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnRemoveReportHeader" ToolTip="btnRemoveReportHeader" />
        <asp:Panel ID="Panel3" runat="server"></asp:Panel>
        <asp:Label ID="Label1" runat="server" />
        <asp:Panel ID="Panel5" runat="server"></asp:Panel>
        <asp:Image ID="imgReportFooter" runat="server" />
        <asp:ImageButton ID="btnAddReportFooter" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Add" ToolTip="Choose a picture below, then Add logo" OnClientClick="fp_SetVal('HiddenHeaderOrFooter', 'report_footer'); return false;" />
        <asp:ImageButton ID="btnRemoveReportFooter" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnRemoveReportFooter" ToolTip="btnRemoveReportFooter" />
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
