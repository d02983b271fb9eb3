<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmNewdatabase.aspx.vb" Inherits="ElriTecAdmin.frmNewdatabase" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Company data file</title>
    <script type="text/javascript" src="Admin.js"></script>
</head>
<body>
    <form id="Form1" runat="server">
        <asp:Panel ID="Panel1" runat="server">
            <asp:HyperLink ID="Hyperlink1" runat="server" NavigateUrl="frmStartupOptions.aspx" Text="Start-up options" />
            <asp:Label ID="lblCompany" runat="server" />
            <h2><asp:Label ID="lblCaption" runat="server" /></h2>
            <asp:LinkButton ID="lnkHelp" runat="server" Text="Help" />
            <asp:ImageButton ID="cmdHelp" runat="server" AlternateText="?" />
        </asp:Panel>
        <asp:Panel ID="pnlLogin" runat="server">
            <p><asp:Label ID="lblTips" runat="server" /></p>
            <asp:Panel ID="pnlDatabaseName" runat="server">
                <table>
                    <tr>
                        <td><asp:Label ID="lblCompanyName" runat="server" Text="Company name:" /></td>
                        <td><asp:TextBox ID="txtCompanyName" runat="server" Columns="40" /></td>
                    </tr>
                    <tr>
                        <td><asp:Label ID="lblDBName" runat="server" Text="Database name:" /></td>
                        <td><asp:TextBox ID="txtDatabaseName" runat="server" Columns="40" /></td>
                    </tr>
                </table>
            </asp:Panel>
            <asp:Panel ID="pnlSQLServer" runat="server">
                <table>
                    <tr>
                        <td><asp:Label ID="lblChooseAuthMethod" runat="server" Text="Authentication:" /></td>
                        <td>
                            <asp:RadioButtonList ID="chkAuthenticationMode" runat="server" AutoPostBack="true" RepeatDirection="Horizontal">
                                <asp:ListItem Value="SQL" Text="SQL Server authentication" />
                                <asp:ListItem Value="WIN" Text="Windows authentication" />
                            </asp:RadioButtonList>
                        </td>
                    </tr>
                    <tr>
                        <td><asp:Label ID="lblServerName" runat="server" Text="SQL Server name:" /></td>
                        <td><asp:TextBox ID="txtSQLServerName" runat="server" Columns="40" /></td>
                    </tr>
                    <tr>
                        <td><asp:Label ID="lblSQLUserID" runat="server" Text="User ID:" /></td>
                        <td><asp:TextBox ID="txtSQLUserID" runat="server" Columns="40" /></td>
                    </tr>
                    <tr>
                        <td><asp:Label ID="lblSQLPassword" runat="server" Text="Password:" /></td>
                        <td><asp:TextBox ID="txtSQLPassword" runat="server" Columns="40" TextMode="Password" /></td>
                    </tr>
                </table>
            </asp:Panel>
            <asp:Panel ID="pnlReportsLocation" runat="server">
                <table>
                    <tr>
                        <td><asp:Label ID="lblReportsLocation" runat="server" Text="Reports folder:" /></td>
                        <td><asp:TextBox ID="txtReportsLocation" runat="server" Columns="40" />
                            <asp:Image ID="cmdBrowseReports" runat="server" AlternateText="Browse" /></td>
                    </tr>
                    <tr>
                        <td><asp:Label ID="lblInvoicesLocation" runat="server" Text="Invoices folder:" /></td>
                        <td><asp:TextBox ID="txtInvoicesLocation" runat="server" Columns="40" />
                            <asp:Image ID="cmdBrowseInvoices" runat="server" AlternateText="Browse" /></td>
                    </tr>
                </table>
            </asp:Panel>
            <asp:Panel ID="pnlLogFile" runat="server">
                <asp:CheckBox ID="chkLogPath" runat="server" />
                <asp:Label ID="lblLogPath" runat="server" Text="Log folder:" />
                <asp:TextBox ID="txtLogPath" runat="server" Columns="40" />
                <asp:Image ID="cmdBrowseLogPath" runat="server" AlternateText="Browse" />
                <br />
                <asp:CheckBox ID="chkMigratePreviousFilterSettings" runat="server" Text="Migrate the previous filter settings" />
            </asp:Panel>
            <p><asp:Label ID="txtMessage" runat="server" /></p>
            <div id="divLoading" style="display:none">
                <asp:Image ID="ImageProgressBars" runat="server" AlternateText="Please wait" />
                <span id="spnLoading"></span>
            </div>
            <asp:Button ID="cmdOK" runat="server" Text="OK" />
            <asp:Button ID="cmdCancel" runat="server" Text="Cancel" />
        </asp:Panel>
        <p><asp:Label ID="lblVersion" runat="server" /></p>
    </form>
</body>
</html>
