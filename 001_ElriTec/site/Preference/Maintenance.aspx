<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Maintenance.aspx.vb" Inherits="ElriTec.Maintenance" %>
<%-- Preferences: Maintenance --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>ElriTec - Preferences: Maintenance</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Panel ID="pnlTabBox" runat="server"></asp:Panel>
        <asp:Label ID="lblOptimizeDB" runat="server" />
        <asp:Button ID="btnOptimize" runat="server" Text="btnOptimize" />
        <asp:CheckBox ID="chkDelDocs" runat="server" Text="chkDelDocs" />
        <asp:Label ID="lblRecalculate" runat="server" />
        <asp:Button ID="btnRecAcct" runat="server" Text="btnRecAcct" />
        <asp:HiddenField ID="selectedtab" runat="server" />
        <asp:HiddenField ID="hdnProgress" runat="server" />
        <asp:HiddenField ID="hdnAOMode" runat="server" />
    </form>
</body>
</html>
