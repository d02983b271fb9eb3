<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ProjectPublicationDetailView.aspx.vb" Inherits="ElriTec.ProjectPublicationDetailView" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Publication</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="ProjectTeam" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:DataGrid ID="gridPublications" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundColumn DataField="project_publication_id" HeaderText="Id" />
                <asp:TemplateColumn HeaderText="Publication">
                    <ItemTemplate><asp:TextBox ID="txtPublicationName" runat="server" Text='<%# Eval("publication_name") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="Year">
                    <ItemTemplate><asp:TextBox ID="txtPublicationYear" runat="server" Text='<%# Eval("publication_year") %>' /></ItemTemplate>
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
        <asp:Label ID="Label1" runat="server" />
        <asp:TextBox ID="txt_Page" runat="server" />
        <asp:TextBox ID="txt_Title" runat="server" />
        <asp:Label ID="Label3" runat="server" />
        <asp:TextBox ID="txt_Author" runat="server" />
        <asp:LinkButton ID="lnkURL" runat="server" Text="URL" />
        <asp:TextBox ID="txt_Url" runat="server" />
        <asp:Label ID="lbldes" runat="server" />
        <asp:TextBox ID="txt_Des" runat="server" />
        <asp:TextBox ID="txt_PubName" runat="server" />
        <asp:TextBox ID="txt_Year" runat="server" />
        <asp:Label ID="Label7" runat="server" />
        <asp:Label ID="Label8" runat="server" />
        <asp:Label ID="Label9" runat="server" />
        <asp:HiddenField ID="hdn_ProjectPublicationID" runat="server" />
        <asp:HiddenField ID="hdnchkUse" runat="server" />
    </form>
</body>
</html>
