<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Finddocuments.aspx.vb" Inherits="ElriTec.Finddocuments" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Find documents</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:HiddenField ID="currentDateString" runat="server" />
        <table>
            <tr><td><asp:Label ID="lbl_to" runat="server" Text="To" /></td><td><asp:TextBox ID="txt_to" runat="server" /></td></tr>
            <tr><td><asp:Label ID="lbl_senton0" runat="server" Text="Sent on" /></td><td><asp:TextBox ID="txt_calsent" runat="server" /></td></tr>
            <tr><td><asp:Label ID="lblprjno" runat="server" Text="Project number" /><asp:Label ID="lblprjno0" runat="server" /></td><td><asp:TextBox ID="txt_prjno" runat="server" /></td></tr>
            <tr><td><asp:Label ID="lblprjname" runat="server" Text="Project name" /></td><td><asp:TextBox ID="txt_prjname" runat="server" /></td></tr>
            <tr><td><asp:Label ID="lblcontact" runat="server" Text="Contact" /></td><td><asp:TextBox ID="txt_contactname" runat="server" /></td></tr>
            <tr><td><asp:Label ID="lbl_lstvby" runat="server" Text="Last viewed by" /></td><td><asp:TextBox ID="txt_lvby" runat="server" /></td></tr>
        </table>
    </form>
</body>
</html>
