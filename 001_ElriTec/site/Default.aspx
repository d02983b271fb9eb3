<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Default.aspx.vb" Inherits="ElriTec._Default" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Login</title>
    <script type="text/javascript" src="Masterpage.js"></script>
</head>
<body>
    <%-- The designer names this form "form"; Mono can't bind that ID (Page.Form differs only in case), so it is form1. --%>
    <form id="form1" runat="server">
        <h1><%= Session("gs_MyProductName") %></h1>
        <div id="info" runat="server">
            <asp:Label ID="lblPatchUpdateMessage" runat="server" />
        </div>
        <div id="divSessionExpired" runat="server" visible="false">
            Your session has expired. Please log in again.
        </div>
        <table>
            <tr><td>Company</td><td><asp:Label ID="lblCompanyName" runat="server" /></td></tr>
            <tr><td>User name</td>
                <td><asp:TextBox ID="txtUserName" runat="server" />
                    <asp:HiddenField ID="HiddenUserName" runat="server" /></td></tr>
            <tr><td>Password</td><td><asp:TextBox ID="txtPassword" runat="server" TextMode="Password" /></td></tr>
            <tr><td></td>
                <td><asp:ImageButton ID="ibOk" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Log in" />
                    <asp:ImageButton ID="ibCancel" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Cancel"
                        OnClientClick="this.form.reset();return false;" /></td></tr>
        </table>
        <asp:Label ID="lblStatus" runat="server" />
        <asp:Panel ID="pnlEvalAlert" runat="server" Visible="false">
            <asp:Label ID="lblEvalMsg" runat="server" /><br />
            <asp:LinkButton ID="lnkLicense" runat="server" Text="Enter licence" />
            <asp:LinkButton ID="lnkReadyToBuy" runat="server" Text="Ready to buy?" />
        </asp:Panel>
        <p>
            <asp:LinkButton ID="lnkStartUpOptions" runat="server" Text="Start-up options (new / open company file)" />
            <asp:Label ID="lblCurrentVersion" runat="server" />
        </p>
    </form>
</body>
</html>
