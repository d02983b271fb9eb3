<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmStartupOptions.aspx.vb" Inherits="ElriTecAdmin.frmStartupOptions" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Start-up options</title>
</head>
<body>
    <form id="Form1" runat="server">
        <h1>Start-up options</h1>
        <p>Choose the company data file to work with:</p>
        <ul>
            <li><asp:HyperLink ID="lnkNew" runat="server" Text="Create a new company data file" /></li>
            <li><asp:HyperLink ID="lnkOpen" runat="server" Text="Open an existing company data file" /></li>
            <li><asp:HyperLink ID="lnkOpenSample" runat="server" Text="Open the sample company data file" /></li>
        </ul>
    </form>
</body>
</html>
