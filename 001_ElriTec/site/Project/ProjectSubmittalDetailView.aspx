<%@ Page Language="vb" AutoEventWireup="false" EnableEventValidation="false" CodeBehind="ProjectSubmittalDetailview.aspx.vb" Inherits="ElriTec.ProjectSubmittalDetailview" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Submittal</title>
    <style type="text/css">.hid{display:none}</style>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <script type="text/javascript">var gs_LogID = '<%= ViewState("SubmittalID") %>', gs_LogPName = 'ProjectSubmittalDetailView.aspx', gs_LogCaller = 'Submittals';</script>
</head>
<body>
    <form id="TransactionDetailFrm" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <div>
            <asp:LinkButton ID="lnkNew" runat="server" Text="New" />
            <asp:LinkButton ID="LnkDel" runat="server" Text="Delete submittal" OnClientClick="return confirm('Are you sure you want to delete this submittal?');" />
            <asp:LinkButton ID="lnkbtnassignproject" runat="server" Text="Project" OnClientClick="__doPostBack('fp_AssignProject()',''); return false;" />
            <asp:LinkButton ID="lnkbtnviewproject" runat="server" Text="View project" />
            <asp:TextBox ID="txtclcprojectnamefull" runat="server" ReadOnly="true" />
        </div>
        <asp:Label ID="Label3" runat="server" Text="Submittals of the project" />
        <asp:DataGrid ID="gridSubmittals" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:TemplateColumn HeaderText="Number">
                    <ItemTemplate><a href="#" onclick="document.getElementById('hdn_selected_subID').value='<%# Eval("submittal_id") %>'; document.getElementById('btnBindData').click(); return false;"><%# Eval("submittal_nr") %></a></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="submittal_type" HeaderText="Type" />
                <asp:BoundColumn DataField="status" HeaderText="Status" />
                <asp:BoundColumn DataField="status_date" HeaderText="Status date" DataFormatString="{0:d}" />
                <asp:BoundColumn DataField="description" HeaderText="To-do" />
                <asp:BoundColumn DataField="event_date" HeaderText="To-do date" DataFormatString="{0:d}" />
            </Columns>
        </asp:DataGrid>
        <div>
            <asp:Label ID="Label5" runat="server" Text="Date" /> <asp:TextBox ID="txtCreatedDate" runat="server" />
            <asp:Label ID="Label6" runat="server" Text="Time" /> <asp:TextBox ID="txtCreateTime" runat="server" />
            <asp:Label ID="Label7" runat="server" Text="Number" /> <asp:TextBox ID="txtSbmittalno" runat="server" />
            <asp:Label ID="Label8" runat="server" Text="Type" /> <asp:DropDownList ID="ddlType" runat="server" />
            <asp:Label ID="Label9" runat="server" Text="Status" /> <asp:DropDownList ID="ddlStatus" runat="server" AutoPostBack="true" />
            <asp:Label ID="Label10" runat="server" Text="Description" /> <asp:TextBox ID="txtdescription" runat="server" />
            <asp:Label ID="Label11" runat="server" Text="CSI code" /> <asp:TextBox ID="txtCSICode" runat="server" />
            <asp:Label ID="Label12" runat="server" Text="CSI name" /> <asp:TextBox ID="txtCSIName" runat="server" />
            <asp:Label ID="Label13" runat="server" Text="Colour selection" /> <asp:TextBox ID="txtColorSel" runat="server" />
            <asp:Label ID="Label14" runat="server" Text="Material selection" /> <asp:TextBox ID="txtMatSel" runat="server" />
        </div>
        <div>
            <asp:LinkButton ID="lnkreceived" runat="server" Text="Received (to-do)" />
            <asp:TextBox ID="txtReceived" runat="server" /> Returned <asp:TextBox ID="txtReturned" runat="server" />
            Referred <asp:TextBox ID="txtReferred" runat="server" /> Returned to GC <asp:TextBox ID="txtReturnedGC" runat="server" />
            <asp:Label ID="Label15" runat="server" Text="Copies" />
            <asp:TextBox ID="txtCopyReceived" runat="server" /> <asp:TextBox ID="txtCopyReturned" runat="server" />
            <asp:TextBox ID="txtCopyReferred" runat="server" /> <asp:TextBox ID="txtCopyGC" runat="server" />
        </div>
        <div>
            <asp:LinkButton ID="lnkCreateToDo" runat="server" Text="Create Todo" />
            <asp:LinkButton ID="lnkViewToDo" runat="server" Text="View to-do" />
            <asp:CheckBox ID="chkToDo" runat="server" />
            <asp:Label ID="Label16" runat="server" Text="Planned" /> <asp:TextBox ID="txtPlanned" runat="server" />
            <asp:Label ID="Label17" runat="server" Text="Submitted by" /> <asp:DropDownList ID="ddlSubmittedby" runat="server" />
            <asp:Label ID="Label18" runat="server" Text="Responsible" /> <asp:DropDownList ID="ddlResponsibleuser" runat="server" />
            <asp:Label ID="Label19" runat="server" Text="Referred to" /> <asp:TextBox ID="txtReferredto" runat="server" />
            <asp:Label ID="Label20" runat="server" Text="Comments" /> <asp:TextBox ID="txtComments" runat="server" TextMode="MultiLine" />
        </div>
        <asp:Label ID="Label2" runat="server" Text="Status history" />
        <asp:DataGrid ID="Gridhistory" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundColumn DataField="submittal_status_history_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundColumn DataField="status_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundColumn DataField="status" HeaderText="Status" />
                <asp:BoundColumn DataField="status_date" HeaderText="Date" DataFormatString="{0:d}" />
                <asp:BoundColumn DataField="clc_user_name" HeaderText="By" />
                <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="btnDelHistory" runat="server" CommandName="Delete" AlternateText="Delete" /></ItemTemplate></asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        <asp:Label ID="Label1" runat="server" Text="Contacts" />
        <asp:LinkButton ID="lnkbtAssignContact" runat="server" Text="Find contact" OnClientClick="__doPostBack('fp_AssignContacts()',''); return false;" />
        <asp:DropDownList ID="ddlprojectContact" runat="server" />
        <asp:Button ID="btnAddContact" runat="server" Text="Add contact" OnClientClick="return fp_PickContact();" />
        <asp:Button ID="btnAddAllContact" runat="server" Text="Add all" />
        <asp:Button ID="btnContactSearch" runat="server" Text="Find contact" OnClientClick="__doPostBack('fp_AssignContacts()',''); return false;" />
        <asp:DataGrid ID="gridContact" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundColumn DataField="submittal_contact_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundColumn DataField="contact_name" HeaderText="Contact" />
                <asp:BoundColumn DataField="company_name" HeaderText="Company" />
                <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="lnkDelete" runat="server" CommandName="Delete" AlternateText="Remove" /></ItemTemplate></asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        <asp:Label ID="Label4" runat="server" Text="Documents" />
        <asp:LinkButton ID="lnkbtnAssignDoc" runat="server" Text="Add document" OnClientClick="__doPostBack('fp_AssignDocuments()',''); return false;" />
        <asp:DataGrid ID="gridDocs" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundColumn DataField="document_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                <asp:BoundColumn DataField="event_document_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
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
        <asp:Button ID="btnBindData" runat="server" Text="Show" style="display:none" />
        <asp:Button ID="donBtn" runat="server" Text="Done" />
        <asp:HiddenField ID="HiddenCSICode" runat="server" />
        <asp:HiddenField ID="HiddenCSIName" runat="server" />
        <asp:HiddenField ID="hdn_contact" runat="server" />
        <asp:HiddenField ID="hdn_selected_subID" runat="server" />
        <asp:HiddenField ID="hdnCurrentDate" runat="server" />
        <asp:HiddenField ID="hdnsecurity" runat="server" />
        <asp:HiddenField ID="hdnStoreDocPath" runat="server" />
        <asp:HiddenField ID="hdndisablelink" runat="server" />
        <asp:HiddenField ID="hdnModule" runat="server" />
        <asp:HiddenField ID="hdnDelSubmittal" runat="server" />
        <asp:HiddenField ID="hdnDelSubmittalall" runat="server" />
        <asp:HiddenField ID="hdnAOMode" runat="server" />
    </form>
</body>
</html>
