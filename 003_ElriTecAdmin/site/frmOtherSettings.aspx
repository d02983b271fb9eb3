<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmOtherSettings.aspx.vb" Inherits="ElriTecAdmin.frmOtherSettings" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Document paths</title>
    <script type="text/javascript" src="Admin.js"></script>
</head>
<body>
    <form id="Form1" runat="server">
        <asp:Panel ID="Panel1" runat="server">
            <asp:HyperLink ID="Hyperlink1" runat="server" NavigateUrl="frmStartupOptions.aspx" Text="Start-up options" />
            <asp:Label ID="lblCompany" runat="server" />
            <h2><asp:Label ID="lblCaption" runat="server" Text="Document paths" /></h2>
            <asp:LinkButton ID="lnkHelp" runat="server" Text="Help" />
            <asp:ImageButton ID="cmdHelp" runat="server" AlternateText="?" />
        </asp:Panel>
        <asp:Panel ID="pnlOtherSettings" runat="server">
            <asp:Panel ID="pnlPrefDocPaths" runat="server">
                <table>
                    <tr>
                        <td><asp:Label ID="lblDocTemplates" runat="server" Text="Document templates folder:" /></td>
                        <td><asp:TextBox ID="txtTemplateLocation" runat="server" Columns="60" />
                            <asp:Image ID="cmdBrowseTemplateLocation" runat="server" AlternateText="Browse" /></td>
                    </tr>
                    <tr>
                        <td><asp:Label ID="lblProjContactDocLoc" runat="server" Text="Project and contact documents folder:" /></td>
                        <td><asp:TextBox ID="txtProjContactLocation" runat="server" Columns="60" />
                            <asp:Image ID="cmdBrowseDocLocationPath" runat="server" AlternateText="Browse" /></td>
                    </tr>
                    <tr>
                        <td><asp:Label ID="lblLegacyInvoicesLoc" runat="server" Text="Legacy invoices folder:" /></td>
                        <td><asp:TextBox ID="txtLegacyInvoicesLoc" runat="server" Columns="60" />
                            <asp:Image ID="cmdBrowseLegacyInvoicesLocPath" runat="server" AlternateText="Browse" /></td>
                    </tr>
                </table>
                <p><asp:CheckBox ID="chkUpdateProjDocPath" runat="server" Text="Update the paths of the existing project and contact documents" /></p>
                <p><asp:Label ID="lblPathTip" runat="server" Text="Enter the folders as the ElriTec server sees them; folders shared on the network are stored by their UNC path (\\server\share\folder)." /></p>
            </asp:Panel>
            <asp:Panel ID="pnlPrefInvPath" runat="server" Visible="false">
                <asp:Label ID="lblInvoicePath" runat="server" Text="Invoices folder:" />
                <asp:TextBox ID="txtPrefInvPath" runat="server" Columns="60" />
                <asp:Image ID="cmdBrowsePrefInvPath" runat="server" AlternateText="Browse" />
            </asp:Panel>
            <p><asp:Label ID="txtMessage" runat="server" /></p>
            <asp:Button ID="cmdSave" runat="server" Text="Save" />
            <asp:Button ID="cmdCancel" runat="server" Text="Cancel" />
        </asp:Panel>
        <p><asp:Label ID="lblVersion" runat="server" /></p>
    </form>
</body>
</html>
