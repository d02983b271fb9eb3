<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="NewContactDocument.aspx.vb" Inherits="ElriTec.NewContactDocument" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- New document for a project or contact: from a template (quick documents / all templates) or an attached file
     (uploaded into the folder's _Temp with post-back "Attach_Document"); contacts to link; the project folder to
     save into (tvProjectStructure; hdnNodePath is the folder path with "\" written as "*|*"). The tab in use is
     hdnDocType: QuickDocks, AllDocks or AttachTab. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>New document</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; } .dlg { border: 1px solid #888; padding: 6px; background: #f4f4f4; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Label ID="lblDocIsUnsaved" runat="server" Text="The document is not saved yet." Visible="false" />
        <div>
            <a href="#" onclick="return fp_NewDocTab('QuickDocks');">Quick documents</a> |
            <a href="#" onclick="return fp_NewDocTab('AllDocks');">All templates</a> |
            <a href="#" onclick="return fp_NewDocTab('AttachTab');">Attach a file</a>
        </div>
        <div id="panelquickdocs" runat="server"><asp:TreeView ID="tv_quickdocs" runat="server" ShowLines="true" PopulateNodesFromClient="false" /></div>
        <div id="panelalldocs" runat="server" style="display: none;"><host:TreeView ID="tv" runat="server" ShowLines="true" PopulateNodesFromClient="false" /></div>
        <asp:Panel ID="panelattach" runat="server" style="display: none;">
            <asp:Panel ID="pnl_selectfolder" runat="server">
                <asp:RadioButtonList ID="rb_attachfolders" runat="server" RepeatDirection="Horizontal">
                    <asp:ListItem Text="Move File" Selected="True" />
                    <asp:ListItem Text="Duplicate File" />
                    <asp:ListItem Text="Link File" />
                </asp:RadioButtonList>
                <asp:Image ID="imgAttachmentInfo" runat="server" Visible="false" />
            </asp:Panel>
            <asp:Panel ID="Pnl_selectsource" runat="server">
                <asp:FileUpload ID="fileUploaddocument" runat="server" />
                <asp:Button ID="Button1" runat="server" Text="Attach" OnClientClick="__doPostBack('Attach_Document', ''); return false;" />
                <asp:TextBox ID="txt_pathdesc" runat="server" ReadOnly="true" />
                <asp:Button ID="btn_view" runat="server" Text="View" Enabled="false" />
                <asp:Button ID="btnLanchDoc" runat="server" Text="Open" />
            </asp:Panel>
        </asp:Panel>
        <asp:Panel ID="pnl_document_date_time" runat="server">
            <asp:RadioButtonList ID="rd_Dateoption" runat="server" RepeatDirection="Horizontal" onclick="fp_SetVal('hdnDateoption', this.querySelector('input:checked').value);">
                <asp:ListItem Value="0" Text="Today's date" />
                <asp:ListItem Value="1" Text="The file's date" />
            </asp:RadioButtonList>
        </asp:Panel>
        <div id="projectdet" runat="server">
            <asp:Panel ID="pnl_Assigned_Project" runat="server">
                Project <asp:TextBox ID="txt_Project_Number" runat="server" AutoPostBack="true" /> <asp:TextBox ID="txt_Project_Name" runat="server" AutoPostBack="true" />
            </asp:Panel>
            <asp:Panel ID="Pnl_Assigned_Contacts" runat="server">
                <asp:LinkButton ID="lnkAddContact" runat="server" Text="Contacts" OnClientClick="return false;" />
                <asp:DropDownList ID="ddlprojectContact" runat="server" onchange="fp_SetVal('hdn_contact', this.value);" />
                <asp:Button ID="btnAddContact" runat="server" Text="Add" OnClientClick="fp_SetVal('hdn_contact', fp_Val('ddlprojectContact'));" />
                <asp:Button ID="btnAddAllContact" runat="server" Text="Add all" />
                <asp:Button ID="btnContactSearch" runat="server" Text="Search" OnClientClick="return false;" />
                <asp:DataGrid ID="grd_Contacts" runat="server" AutoGenerateColumns="False">
                    <Columns>
                        <asp:BoundColumn DataField="document_contact_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                        <asp:TemplateColumn HeaderText="Default">
                            <ItemTemplate><asp:CheckBox ID="chkdefault" runat="server" Checked='<%# Eval("is_default_contact").ToString() = "1" %>' /></ItemTemplate>
                        </asp:TemplateColumn>
                        <asp:BoundColumn DataField="contact_name" HeaderText="Contact" />
                        <asp:BoundColumn DataField="company_name" HeaderText="Company" />
                        <asp:ButtonColumn CommandName="Delete" Text="Remove" />
                    </Columns>
                </asp:DataGrid>
            </asp:Panel>
            <asp:Panel ID="pnl_assigned_notebook" runat="server">Notebook <asp:TextBox ID="txt_assigned_notebook" runat="server" /></asp:Panel>
        </div>
        <asp:Panel ID="pnl_title_date" runat="server">
            Title <asp:TextBox ID="txt_title" runat="server" /> Date <asp:TextBox ID="txt_date" runat="server" />
            <asp:Label ID="lblSequenceNo" runat="server" Text="No." /> <asp:TextBox ID="txtSequenceNo" runat="server" />
            <br />Description <asp:TextBox ID="txt_Description" runat="server" TextMode="MultiLine" />
        </asp:Panel>
        <div>
            <asp:CheckBox ID="chk_Filter" runat="server" AutoPostBack="true" Text="Filter" />
            <asp:TextBox ID="txt_filter_title" runat="server" />
            <asp:DropDownList ID="ddlOperator" runat="server"><asp:ListItem Value="Contains" /><asp:ListItem Value="Starts with" /><asp:ListItem Value="Equals" /></asp:DropDownList>
            <asp:TextBox ID="txtContains" runat="server" />
            <asp:DropDownList ID="ddlTypeFilter" runat="server" />
            <asp:ImageButton ID="cmdFind" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" Width="16" AlternateText="Find" />
            <asp:TextBox ID="txt_filter" runat="server" CssClass="hid" />
        </div>
        <asp:Button ID="btn_create" runat="server" Text="Create" OnClientClick="return fp_NewDocCreate();" />
        <input type="button" value="Folder..." onclick="reOpenDocStructureDialog();" />
        <asp:Button ID="btn_cancel" runat="server" Text="Cancel" />
        <div id="dlgStructure" class="dlg" style="display: none;">
            Save into folder (choose one, then OK):
            <host:ValueTreeView ID="tvProjectStructure" runat="server" ShowLines="true" PopulateNodesFromClient="false" />
            <asp:Button ID="btnOk" runat="server" Text="OK" OnClientClick="return fp_NewDocFolderOk();" />
            <asp:Button ID="btnCancel" runat="server" Text="Cancel" OnClientClick="fp_DocShow('dlgStructure', false); return false;" />
        </div>
        <div id="dlgNoDoc" class="dlg" style="display: none;">
            <asp:Image ID="Image2" runat="server" Visible="false" />
            The template's file does not exist.
            <asp:Button ID="btnOkInfo" runat="server" Text="OK" OnClientClick="fp_DocShow('dlgNoDoc', false); return false;" />
            <asp:Button ID="btnNoDocExists" runat="server" Text="Close" OnClientClick="fp_DocShow('dlgNoDoc', false); return false;" />
        </div>
        <asp:HiddenField ID="gettabname" runat="server" />
        <asp:HiddenField ID="hdnDocPath" runat="server" />
        <asp:HiddenField ID="hdnDocType" runat="server" Value="QuickDocks" />
        <asp:HiddenField ID="hdn_contact" runat="server" />
        <asp:HiddenField ID="Hidden_Project_Number" runat="server" />
        <asp:HiddenField ID="Hidden_Project_Name" runat="server" />
        <asp:HiddenField ID="hdnTabSelected" runat="server" />
        <asp:HiddenField ID="hdnIsGeneralFolder" runat="server" />
        <asp:HiddenField ID="hdnUnsaved" runat="server" />
        <asp:HiddenField ID="hdnRadioAttachType" runat="server" />
        <asp:HiddenField ID="hdnAttachmentDocPath" runat="server" />
        <asp:HiddenField ID="hdnFlagRequireData" runat="server" />
        <asp:HiddenField ID="hdnCallFrom" runat="server" />
        <asp:HiddenField ID="hdnIsAssignedContact" runat="server" />
        <asp:HiddenField ID="hdnChekDialogState" runat="server" />
        <asp:HiddenField ID="hdnDateoption" runat="server" />
        <asp:HiddenField ID="hdnNodePath" runat="server" />
        <asp:HiddenField ID="hdnLoadSelectedProjectStructure" runat="server" />
        <asp:HiddenField ID="hdnSelectedNodeParentId" runat="server" />
        <asp:HiddenField ID="hdnIsSystemDoc" runat="server" />
        <asp:HiddenField ID="hdnCheckUniqueDocforProject" runat="server" />
        <asp:HiddenField ID="hdnFileUncPath" runat="server" />
    </form>
</body>
</html>
