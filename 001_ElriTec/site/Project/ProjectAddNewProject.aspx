<%@ Page Language="vb" AutoEventWireup="false" EnableEventValidation="false" CodeBehind="ProjectAddNewProject.aspx.vb" Inherits="ElriTec.ProjectAddNewProject" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>New project</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Panel ID="pnlmain" runat="server"></asp:Panel>
        <asp:Panel ID="pnlproject" runat="server"></asp:Panel>
        <asp:RadioButton ID="radBillable" runat="server" GroupName="grpKind" Text="Billable" />
        <asp:RadioButton ID="radRFP" runat="server" GroupName="grpKind" Text="RFP" />
        <asp:RadioButton ID="radInternal" runat="server" GroupName="grpKind" Text="Internal" />
        <asp:DataGrid ID="gridTemplates" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="15">
            <Columns>
                <asp:BoundColumn DataField="project_id" HeaderText="Id" />
                <asp:BoundColumn DataField="project_name" HeaderText="Template / project" />
                <asp:ButtonColumn Text="Select" CommandName="Select" />
            </Columns>
            <SelectedItemStyle Font-Bold="true" />
        </asp:DataGrid>
        <asp:Button ID="btnCancelProject" runat="server" Text="Cancel" OnClientClick="window.close(); return false;" />
        <asp:Button ID="btnContProject" runat="server" Text="Continue" />
        <asp:Panel ID="pnlclient" runat="server"></asp:Panel>
        <asp:Panel ID="Panel6" runat="server"></asp:Panel>
        <asp:TextBox ID="txtsearch" runat="server" />
        <asp:ImageButton ID="cmd_find" runat="server" AlternateText="Find" />
        <asp:LinkButton ID="lnkfind" runat="server" Text="Find" />
        <asp:DataGrid ID="grid" runat="server" AutoGenerateColumns="false" PageSize="15">
            <Columns>
                <asp:BoundColumn DataField="contact_id" HeaderText="Id" />
                <asp:BoundColumn DataField="contact_name" HeaderText="Client" />
                <asp:BoundColumn DataField="company_name" HeaderText="Company" />
                <asp:ButtonColumn Text="Select" CommandName="Select" />
            </Columns>
            <SelectedItemStyle Font-Bold="true" />
            <PagerStyle Mode="NumericPages" />
        </asp:DataGrid>
        <div id="divTemplateMsg" runat="server" style="display:none">The new project is copied from the selected project.</div>
        <asp:Panel ID="pnlprjName" runat="server"></asp:Panel>
        <span id="spanprjname" runat="server">Project name:</span>
        <asp:TextBox ID="txtprjName" runat="server" />
        <span id="spanprjno" runat="server">Project number:</span>
        <asp:TextBox ID="txtprjNo" runat="server" />
        <asp:Button ID="btnCancelClient" runat="server" Text="Cancel" OnClientClick="window.close(); return false;" />
        <asp:Button ID="btnback" runat="server" Text="Back" />
        <asp:Button ID="btnContClient" runat="server" Text="Create project" />
        <asp:Button ID="btnDocOk" runat="server" Text="OK" />
        <input type="hidden" id="Hidden_Contact_Id" runat="server" />
        <asp:HiddenField ID="hdnshowpnl" runat="server" />
        <asp:HiddenField ID="hdnshowpnl2" runat="server" />
        <asp:HiddenField ID="hdnmatchpid" runat="server" />
        <asp:HiddenField ID="hdnPid" runat="server" />
        <asp:HiddenField ID="hdnPnum" runat="server" />
        <asp:HiddenField ID="hdnPname" runat="server" />
        <asp:HiddenField ID="hdnDocErr" runat="server" />
        <asp:HiddenField ID="hdnProjectProcess" runat="server" />
    </form>
</body>
</html>
