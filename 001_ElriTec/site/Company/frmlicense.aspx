<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmLicense.aspx.vb" Inherits="ElriTec.frmLicense" %>
<%-- Licence entry, where the login sends a refused subscription (ReturnURL ../Default.aspx). Validate and Save
     offer the key to TimeLockRegLic (the licence library); the toolbar items press the buttons the code handles. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Licence</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <div id="toolbar">
            <asp:ImageButton ID="cmdValidate" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Validate" OnClientClick="document.getElementById('btnValidate').click();return false;" />
            <asp:LinkButton ID="lnkValidate" runat="server" Text="Validate" OnClientClick="document.getElementById('btnValidate').click();return false;" /> |
            <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Save" OnClientClick="document.getElementById('btnSave').click();return false;" />
            <asp:LinkButton ID="lnkSave" runat="server" Text="Save" OnClientClick="document.getElementById('btnSave').click();return false;" /> |
            <asp:ImageButton ID="cmdClose" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" AlternateText="Close" />
            <asp:LinkButton ID="lnkClose" runat="server" Text="Close" /> |
            <asp:ImageButton ID="cmdHelp" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Help" OnClientClick="DisplayHelp('/License_Request.htm',false);return false;" />
            <asp:LinkButton ID="lnkHelp" runat="server" Text="Help" OnClientClick="return false;" />
        </div>
        <asp:Panel ID="Panel1" runat="server">
            <h3><asp:Label ID="Label1" runat="server" Text="License Information" /></h3>
            <table>
                <tr><td><asp:Label ID="lblCompName" runat="server" Text="Company Name:" /></td>
                    <td><asp:TextBox ID="txtCompName" runat="server" Width="300px" /></td></tr>
                <tr><td><asp:Label ID="lblAddress" runat="server" Text="License Key:" /></td>
                    <td><asp:TextBox ID="txtLicKey" runat="server" Width="300px" /></td></tr>
                <tr><td><asp:Label ID="Label19" runat="server" Text="Registration Key:" /></td>
                    <td><asp:TextBox ID="txtRegKey" runat="server" Width="300px" /></td></tr>
                <tr><td></td>
                    <td><asp:ImageButton ID="btnValidate" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Validate" />
                        <asp:ImageButton ID="btnSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Save" /></td></tr>
            </table>
            <asp:Label ID="lblMessage" runat="server" />
        </asp:Panel>
    </form>
</body>
</html>
