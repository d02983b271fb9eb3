<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FolderList.aspx.vb" Inherits="ElriTec.FolderList" %>
<%-- Folder picker popup: a folder chosen in the tree is written into the opener's text box (updateWin). --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Select a folder</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="Label1" runat="server" Text="Select a folder" />
        <div>
            <asp:Label ID="Label2" runat="server" Text="Folder:" />
            <asp:TextBox ID="txtDirectory" runat="server" Width="380" />
            <asp:ImageButton ID="btnGo" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="Go" ToolTip="Go" Width="16" />
            <asp:LinkButton ID="LinkButton1" runat="server" Text="Close" OnClientClick="window.close(); return false;" />
        </div>
        <asp:TreeView ID="tv" runat="server" ShowLines="true" ExpandDepth="1" PopulateNodesFromClient="false" />
    </form>
</body>
</html>
