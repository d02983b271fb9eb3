<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="WebAccessURLs.aspx.vb" Inherits="ElriTec.WebAccessURLs" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Preferences: WebAccessURLs --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences: WebAccessURLs</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="pnlTB" runat="server"></asp:Panel>
        <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdSave" ToolTip="cmdSave" />
        <asp:LinkButton ID="lnkSave" runat="server" Text="lnkSave" />
        <asp:Label ID="Label1" runat="server" />
        <asp:Panel ID="Panel1" runat="server"></asp:Panel>
        <asp:Label ID="Label2" runat="server" />
        <asp:DropDownList ID="ddDefaultWebSite" runat="server" AutoPostBack="true"></asp:DropDownList>
        <asp:ImageButton ID="btnAdd" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnAdd" ToolTip="btnAdd" OnClientClick="fp_ShowPanel('pnlAdd', true);return false;" />
        <asp:ImageButton ID="btnDelete" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="btnDelete" ToolTip="btnDelete" />
        <asp:Label ID="Label3" runat="server" />
        <asp:TextBox ID="txtName" runat="server" />
        <asp:Label ID="Label4" runat="server" />
        <asp:TextBox ID="txtMapURL" runat="server" />
        <asp:Label ID="Label5" runat="server" />
        <asp:TextBox ID="txtDirectionsURL" runat="server" />
        <asp:Label ID="Label6" runat="server" />
        <asp:TextBox ID="txtFlashHelpURL" runat="server" />
        <asp:ImageButton ID="imgGo" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="imgGo" ToolTip="imgGo" />
        <asp:Panel ID="pnlAdd" runat="server" style="display:none">
        <asp:Label ID="Label7" runat="server" />
        <asp:TextBox ID="txtAdd" runat="server" />
        <asp:Button ID="btnCancel" runat="server" Text="btnCancel" OnClientClick="fp_ShowPanel('pnlAdd', false);return false;" />
        <asp:Button ID="btnDone" runat="server" Text="btnDone" OnClientClick="__doPostBack('fp_addNewUrl', document.getElementById('txtAdd').value);return false;" />
        </asp:Panel>
    </form>
</body>
</html>
