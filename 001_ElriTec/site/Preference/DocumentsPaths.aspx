<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="DocumentsPaths.aspx.vb" Inherits="ElriTec.DocumentsPaths" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Preferences: DocumentsPaths --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences: DocumentsPaths</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="pnlTB" runat="server"></asp:Panel>
        <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdSave" ToolTip="cmdSave" />
        <asp:LinkButton ID="lnkSave" runat="server" Text="lnkSave" />
        <asp:Label ID="Label12" runat="server" />
        <asp:Panel ID="Panel1" runat="server"></asp:Panel>
        <asp:Label ID="Label13" runat="server" />
        <asp:TextBox ID="txtStoragePathMac" runat="server" />
        <asp:Label ID="Label14" runat="server" />
        <asp:TextBox ID="txtStoragePathWin" runat="server" />
        <asp:Label ID="Label15" runat="server" />
        <asp:TextBox ID="txtLinkPathMac" runat="server" />
        <asp:Label ID="Label16" runat="server" />
        <asp:TextBox ID="txtLinkPathWin" runat="server" />
        <asp:Label ID="lblLegacyInvoices" runat="server" />
        <asp:TextBox ID="txtLegacyInvoices" runat="server" />
        <asp:ImageButton ID="btnStoragePathMac" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnStoragePathMac" ToolTip="btnStoragePathMac" />
        <asp:ImageButton ID="btnStoragePathWin" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnStoragePathWin" ToolTip="btnStoragePathWin" />
        <asp:ImageButton ID="btnLinkPathMac" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnLinkPathMac" ToolTip="btnLinkPathMac" />
        <asp:ImageButton ID="btnLinkPathWin" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnLinkPathWin" ToolTip="btnLinkPathWin" />
        <asp:ImageButton ID="btnLinkLegacyInvoices" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnLinkLegacyInvoices" ToolTip="btnLinkLegacyInvoices" />
    </form>
</body>
</html>
