<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectAwardDetailView.aspx.vb" Inherits="ElriTec.ProjectAwardDetailView" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Award</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="ProjectAward" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:DataGrid ID="gridAward" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundColumn DataField="project_award_id" HeaderText="Id" />
                <asp:TemplateColumn HeaderText="Award">
                    <ItemTemplate><asp:TextBox ID="txtAwardName" runat="server" Text='<%# Eval("name") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Year">
                    <ItemTemplate><asp:TextBox ID="txtAwardYear" runat="server" Text='<%# Eval("award_year") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Use">
                    <ItemTemplate><asp:CheckBox ID="chkFlagUse" runat="server" Checked='<%# Val(Eval("flag_use") & "") <> 0 %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:ButtonColumn Text="Save" CommandName="Update" />
                <asp:ButtonColumn Text="Delete" CommandName="Delete" />
            </Columns>
        </asp:DataGrid>
        <asp:LinkButton ID="lnknew" runat="server" Text="new" />
        <asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" />
        <asp:LinkButton ID="lnkSave" runat="server" Text="Save" />
        <asp:Label ID="Label5" runat="server" />
        <asp:CheckBox ID="chkUse" runat="server" Text="Use" />
        <asp:Label ID="Label6" runat="server" />
        <asp:TextBox ID="txt_Des" runat="server" />
        <asp:TextBox ID="txt_Award_Name" runat="server" />
        <asp:TextBox ID="txt_Year" runat="server" />
        <asp:Label ID="Label8" runat="server" />
        <asp:Label ID="Label9" runat="server" />
        <asp:Label ID="Label1" runat="server" />
        <asp:Image ID="ImgAward" runat="server" AlternateText="Img Award" />
        <asp:LinkButton ID="lnkbtnClearImage" runat="server" Text="Clear Image" />
        <asp:Button ID="btnDone" runat="server" Text="Done" />
        <asp:FileUpload ID="fileUploaddocument" runat="server" />
        <asp:Button ID="Button1" runat="server" Text="Button1" />
        <asp:HiddenField ID="hdn_ProjectAwardId" runat="server" />
        <asp:HiddenField ID="hdn_imgpath" runat="server" />
        <asp:HiddenField ID="hdnPhotoPath" runat="server" />
    </form>
</body>
</html>
