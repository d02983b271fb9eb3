<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectPhotoDetailView.aspx.vb" Inherits="ElriTec.ProjectPhotoDetailView" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Photo</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="ProjectTeam" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:DataGrid ID="gridTeam" runat="server" AutoGenerateColumns="true" />
        <asp:Label ID="Label5" runat="server" />
        <asp:CheckBox ID="chkUse" runat="server" Text="Use" />
        <asp:TextBox ID="txttitle" runat="server" />
        <asp:Label ID="Label1" runat="server" />
        <asp:Label ID="Label20" runat="server" />
        <asp:TextBox ID="txtBio" runat="server" />
        <asp:Button ID="donBtn" runat="server" Text="don Btn" />
        <asp:Label ID="Label21" runat="server" />
        <asp:TextBox ID="txtBio0" runat="server" />
        <asp:HiddenField ID="hdn_contact" runat="server" />
    </form>
</body>
</html>
