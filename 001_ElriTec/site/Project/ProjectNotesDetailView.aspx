<%@ Page Language="vb" AutoEventWireup="false" EnableEventValidation="false" CodeBehind="ProjectNotesDetailview.aspx.vb" Inherits="ElriTec.ProjectNotesDetailview_aspx" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Note</title>
    <style type="text/css">.hid{display:none}</style>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <script type="text/javascript">var gs_LogID = '<%= ViewState("noteID") %>', gs_LogPName = 'ProjectNotesDetailView.aspx', gs_LogCaller = 'Notes';</script>
</head>
<body>
    <form id="NotesDetailFrm" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <div>
            <a id="lnkfind" runat="server" href="../Search/NotesSearch.aspx">Find</a>
            <a id="lnkrefind" runat="server" href="../Search/NotesSearch.aspx">Find again</a>
            <asp:LinkButton ID="LnkDel" runat="server" Text="Delete note" OnClientClick="return confirm('Are you sure you want to delete this note?');" />
            <asp:LinkButton ID="lnkPrintNote" runat="server" Text="Print" />
        </div>
        <div>
            <asp:Label ID="Label7" runat="server" Text="From" /> <asp:TextBox ID="txtfilterNoteFrom" runat="server" AutoPostBack="true" />
            <asp:Label ID="Label9" runat="server" Text="To" /> <asp:TextBox ID="txtfilterNoteTo" runat="server" AutoPostBack="true" />
            <asp:ImageButton ID="clr_filter" runat="server" AlternateText="Clear filter" />
            <asp:Label ID="Label10" runat="server" Text="Created by" /> <asp:DropDownList ID="ddlfilterCreatedBy" runat="server" AutoPostBack="true" />
            <asp:Label ID="Label11" runat="server" Text="Type" /> <asp:DropDownList ID="ddlfilterType" runat="server" AutoPostBack="true" />
            <asp:TextBox ID="txtfilterNoteComment" runat="server" />
        </div>
        <asp:DataGrid ID="gridNotes" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundColumn DataField="note_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundColumn DataField="create_date" HeaderText="Date" DataFormatString="{0:d}" />
                <asp:BoundColumn DataField="create_Time" HeaderText="Time" />
                <asp:BoundColumn DataField="clc_user_name" HeaderText="By" />
                <asp:BoundColumn DataField="clc_note_type" HeaderText="Type" />
                <asp:BoundColumn DataField="clc_contact_name" HeaderText="Contact" />
                <asp:HyperLinkColumn DataTextField="note_comment" HeaderText="Note" DataNavigateUrlField="note_id" DataNavigateUrlFormatString="ProjectNotesDetailview.aspx?Page=Project&LogPage=Project&noteID={0}" />
            </Columns>
        </asp:DataGrid>
        <div>
            <asp:Label ID="Label5" runat="server" Text="Date" /> <asp:TextBox ID="txtCreatedDate" runat="server" />
            <asp:Label ID="Label6" runat="server" Text="Time" /> <asp:TextBox ID="txtCreateTime" runat="server" />
            <asp:LinkButton ID="lnlkAssingProject" runat="server" Text="Project" OnClientClick="__doPostBack('fp_AssignProject()',''); return false;" /> <asp:LinkButton ID="lnkbtnviewproject" runat="server" Text="View project" />
            <asp:TextBox ID="txtclcprojectnamefull" runat="server" ReadOnly="true" />
            <asp:Label ID="Label8" runat="server" Text="Type" /> <asp:DropDownList ID="ddlNoteType" runat="server" />
            <asp:Label ID="Label20" runat="server" Text="Note" /> <asp:TextBox ID="txtComments" runat="server" TextMode="MultiLine" />
        </div>
        <asp:Label ID="Label1" runat="server" Text="Contacts" />
        <asp:DropDownList ID="ddlprojectContact" runat="server" />
        <asp:Button ID="btnAddContact" runat="server" Text="Add contact" OnClientClick="return fp_PickContact();" />
        <asp:Button ID="btnAddAllContact" runat="server" Text="Add all" />
        <asp:Button ID="btnContactSearch" runat="server" Text="Find contact" OnClientClick="__doPostBack('fp_AssignContacts()',''); return false;" />
        <asp:DataGrid ID="gridContact" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundColumn DataField="note_contact_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundColumn DataField="contact_name" HeaderText="Contact" />
                <asp:BoundColumn DataField="company_name" HeaderText="Company" />
                <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="lnkDelete" runat="server" CommandName="Delete" AlternateText="Remove" /></ItemTemplate></asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        <asp:Label ID="Label4" runat="server" Text="Documents" />
        <a href="#" onclick="__doPostBack('fp_AssignDocuments()',''); return false;">Add document</a>
        <asp:DataGrid ID="gridDocs" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundColumn DataField="document_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundColumn DataField="note_document_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundColumn DataField="file_unc_path" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundColumn DataField="Title" HeaderText="Title" />
                <asp:BoundColumn DataField="Description" HeaderText="Description" />
                <asp:BoundColumn DataField="Date" HeaderText="Date" DataFormatString="{0:d}" />
                <asp:BoundColumn DataField="clc_user_name" HeaderText="By" />
                <asp:BoundColumn DataField="clc_file_type" HeaderText="Type" />
                <asp:TemplateColumn><ItemTemplate><asp:Image ID="lnkEditDoc" runat="server" AlternateText="Open" /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="cmd_deleteDoc" runat="server" CommandName="Delete" AlternateText="Remove" /></ItemTemplate></asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        <asp:Button ID="donBtn" runat="server" Text="Done" />
        <asp:HiddenField ID="hdn_contact" runat="server" />
        <asp:HiddenField ID="hdnAssignNotesContact" runat="server" />
        <asp:HiddenField ID="hdnAssignNotesDocument" runat="server" />
        <asp:HiddenField ID="hdnDelNotes" runat="server" />
        <asp:HiddenField ID="hdnDelNotesall" runat="server" />
        <asp:HiddenField ID="hdnContactName" runat="server" />
        <asp:HiddenField ID="hdnStoreDocPath" runat="server" />
        <asp:HiddenField ID="hdnEditSecurity" runat="server" />
        <asp:HiddenField ID="hdnModule" runat="server" />
        <asp:HiddenField ID="hdnAOMode" runat="server" />
    </form>
</body>
</html>
