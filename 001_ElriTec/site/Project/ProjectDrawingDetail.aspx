<%@ Page Language="vb" AutoEventWireup="false" EnableEventValidation="false" CodeBehind="ProjectDrawingDetail.aspx.vb" Inherits="ElriTec.ProjectDrawingDetail" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Drawing detail</title>
    <style type="text/css">.hid{display:none}</style>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <script type="text/javascript">var gs_LogID = '<%= ViewState("DrawingID") %>', gs_LogPName = 'ProjectDrawingDetailView.aspx', gs_LogCaller = 'Drawings', gs_LogParent = true;</script>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <div id="divright" runat="server">
            <asp:LinkButton ID="lnlkAssingProject" runat="server" Text="Project" OnClientClick="__doPostBack('fp_AssignProject()',''); return false;" />
            <asp:LinkButton ID="lnkbtnviewproject" runat="server" Text="View project" />
            <asp:TextBox ID="txtclcprojectnamefull" runat="server" ReadOnly="true" />
        </div>
        <div>
            <asp:Label ID="Label5" runat="server" Text="Date" /> <asp:TextBox ID="txtCreatedDate" runat="server" />
            <asp:Label ID="Label6" runat="server" Text="Time" /> <asp:TextBox ID="txtCreateTime" runat="server" />
            <asp:Label ID="Label2" runat="server" Text="Issued" /> <asp:TextBox ID="txtDateIssued" runat="server" />
            <asp:Label ID="Label8" runat="server" Text="Status" /> <asp:DropDownList ID="ddlStatus" runat="server" />
            <asp:Label ID="Label3" runat="server" Text="Drawing no." /> <asp:TextBox ID="txtDrawingNo" runat="server" />
            <asp:Label ID="Label12" runat="server" Text="Latest rev." /> <asp:TextBox ID="txtLatestRevision" runat="server" />
            <asp:Label ID="Label13" runat="server" Text="Title" /> <asp:TextBox ID="txtDrawingTitle" runat="server" />
            <asp:Label ID="Label20" runat="server" Text="Comments" /> <asp:TextBox ID="txtComments" runat="server" TextMode="MultiLine" />
        </div>
        <asp:Label ID="Label1" runat="server" Text="Contacts" />
        <asp:DropDownList ID="ddlprojectContact" runat="server" />
        <asp:Button ID="btnAddContact" runat="server" Text="Add contact" OnClientClick="return fp_PickContact();" />
        <asp:Button ID="btnAddAllContact" runat="server" Text="Add all" />
        <asp:Button ID="btnContactSearch" runat="server" Text="Find contact" OnClientClick="__doPostBack('fp_AssignContacts()',''); return false;" />
        <asp:DataGrid ID="gridContact" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundColumn DataField="drawing_contact_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundColumn DataField="contact_name" HeaderText="Contact" />
                <asp:BoundColumn DataField="company_name" HeaderText="Company" />
                <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="lnkDelete" runat="server" CommandName="Delete" AlternateText="Remove" /></ItemTemplate></asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        <asp:Label ID="Label4" runat="server" Text="Documents" />
        <asp:LinkButton ID="lnkbtnAssignDocs" runat="server" Text="Add document" OnClientClick="__doPostBack('fp_AssignDocuments()',''); return false;" />
        <asp:DataGrid ID="gridDocs" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundColumn DataField="document_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundColumn DataField="drawing_document_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundColumn DataField="file_unc_path" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundColumn DataField="Title" HeaderText="Title" />
                <asp:BoundColumn DataField="description" HeaderText="Description" />
                <asp:BoundColumn DataField="Date" HeaderText="Date" DataFormatString="{0:d}" />
                <asp:BoundColumn DataField="clc_user_name" HeaderText="By" />
                <asp:BoundColumn DataField="clc_file_type" HeaderText="Type" />
                <asp:TemplateColumn><ItemTemplate><asp:Image ID="lnkEditDoc" runat="server" AlternateText="Open" /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="cmd_deleteDoc" runat="server" CommandName="Delete" AlternateText="Remove" /></ItemTemplate></asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        <asp:Button ID="donBtn" runat="server" Text="Done" />
        <asp:HiddenField ID="hdndrawingID" runat="server" />
        <asp:HiddenField ID="hdn_contact" runat="server" />
        <asp:HiddenField ID="hdnAssignDrawingContact" runat="server" />
        <asp:HiddenField ID="hdnAssignDrawingDocuments" runat="server" />
        <asp:HiddenField ID="hdnStoreDocPath" runat="server" />
        <asp:HiddenField ID="hdnEditSecurity" runat="server" />
        <asp:HiddenField ID="hdnAOMode" runat="server" />
    </form>
</body>
</html>
