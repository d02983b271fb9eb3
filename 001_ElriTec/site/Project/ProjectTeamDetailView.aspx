<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectTeamDetailView.aspx.vb" Inherits="ElriTec.ProjectTeamDetailView" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Team member</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="ProjectTeam" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:DataGrid ID="gridTeam" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundColumn DataField="clc_user_name" HeaderText="Member" />
                <asp:BoundColumn DataField="member_role" HeaderText="Role" />
                <asp:HyperLinkColumn Text="Open" DataNavigateUrlField="project_member_id" DataNavigateUrlFormatString="ProjectTeamDetailView.aspx?pass_id={0}" />
            </Columns>
        </asp:DataGrid>
        <asp:Label ID="Label5" runat="server" />
        <asp:CheckBox ID="chkUse" runat="server" Text="Use" />
        <asp:Label ID="Label1" runat="server" />
        <asp:TextBox ID="txtName" runat="server" />
        <asp:LinkButton ID="lnkReloadMaster" runat="server" Text="Reload Master" />
        <asp:Label ID="Label20" runat="server" />
        <asp:TextBox ID="txtBio" runat="server" TextMode="MultiLine" />
        <asp:Image ID="ImgMember" runat="server" AlternateText="Img Member" />
        <asp:FileUpload ID="fileUploadMember" runat="server" />
        <asp:LinkButton ID="lnkbtnClearImage" runat="server" Text="Clear Image" />
        <asp:Button ID="donBtn" runat="server" Text="Done" />
        <asp:FileUpload ID="fileUploaddocument" runat="server" />
        <asp:Button ID="Button1" runat="server" Text="Button1" />
        <asp:HiddenField ID="hdn_MemberId" runat="server" />
        <asp:HiddenField ID="hdn_UserId" runat="server" />
        <asp:HiddenField ID="hdn_imgpath" runat="server" />
        <asp:Button ID="btnUploadDoc" runat="server" Text="Upload Doc" />
        <asp:HiddenField ID="hdnPhotoPath" runat="server" />
    </form>
</body>
</html>
