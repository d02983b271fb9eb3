<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="PreferencesTempaletesEditor.aspx.vb" Inherits="ElriTec.DocumentsTemplate" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Preferences: PreferencesTempaletesEditor --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>ElriTec - Preferences: PreferencesTempaletesEditor</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; }</style>
</head>
<body>
    <form id="form1" runat="server" enctype="multipart/form-data">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <asp:Label ID="l1" runat="server" />
        <asp:Label ID="lblMissingDoc" runat="server" />
        <asp:TextBox ID="txtHiddenField" runat="server" />
        <asp:Label ID="Label1" runat="server" />
        <asp:LinkButton ID="lnkSaveAllTemplates" runat="server" Text="lnkSaveAllTemplates" />
        <asp:ImageButton ID="cmdAddRoot" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdAddRoot" ToolTip="cmdAddRoot" OnClientClick="return fp_DocFolderDialog('cmdAddRoot');" />
        <asp:ImageButton ID="cmdAddChild" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdAddChild" ToolTip="cmdAddChild" OnClientClick="return fp_DocFolderDialog('cmdAddChild');" />
        <asp:TreeView ID="tvTemplate" runat="server"></asp:TreeView>
        <asp:Label ID="lblJobCode" runat="server" />
        <asp:ImageButton ID="cmdSaveAs" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdSaveAs" ToolTip="cmdSaveAs" />
        <asp:LinkButton ID="lnkSave" runat="server" Text="lnkSave" />
        <asp:ImageButton ID="cmdDelete" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdDelete" ToolTip="cmdDelete" />
        <asp:LinkButton ID="lnkDelete" runat="server" Text="lnkDelete" />
        <asp:ImageButton ID="cmdLoadDefaults" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="cmdLoadDefaults" ToolTip="cmdLoadDefaults" />
        <asp:Panel ID="pnlInvoices" runat="server"></asp:Panel>
        <asp:TextBox ID="txtTitle3" runat="server" />
        <asp:Label ID="Label2" runat="server" />
        <asp:Panel ID="pnlInvoicesLower" runat="server"></asp:Panel>
        <asp:Label ID="Label3" runat="server" />
        <asp:Label ID="Label4" runat="server" />
        <asp:TextBox ID="txtInvDescription" runat="server" />
        <asp:ImageButton ID="imgAddInvoice" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="imgAddInvoice" ToolTip="imgAddInvoice" />
        <asp:DataGrid ID="gridInvoices" runat="server" AutoGenerateColumns="false" AllowSorting="true">
            <Columns>
                <asp:BoundColumn DataField="report_file_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:BoundColumn DataField="name" HeaderText="Name" />
                <asp:BoundColumn DataField="report_file" HeaderText="File" />
                <asp:TemplateColumn HeaderText="Opens first"><ItemTemplate><asp:CheckBox ID="chkIsCaller" runat="server" Checked='<%# Not IsDBNull(Eval("is_caller")) AndAlso CBool(Eval("is_caller")) %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:ButtonColumn CommandName="Delete" Text="Delete" />
                <asp:ButtonColumn CommandName="Update" Text="Save" />
                <asp:BoundColumn DataField="is_system_file" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
                <asp:BoundColumn DataField="report_file_join_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" FooterStyle-CssClass="hid" />
            </Columns>
        </asp:DataGrid>
        <asp:Panel ID="pnlTopControls" runat="server"></asp:Panel>
        <asp:TextBox ID="txtTitle" runat="server" />
        <asp:Label ID="lblTitle" runat="server" />
        <asp:TextBox ID="txtTemplate" runat="server" />
        <asp:Label ID="lblTemplate" runat="server" />
        <asp:CheckBox ID="chkAddToNewProjects" runat="server" Text="chkAddToNewProjects" />
        <div id="divDetails" runat="server"></div>
        <asp:TextBox ID="txtTitle2" runat="server" />
        <asp:Label ID="Label5" runat="server" />
        <asp:Label ID="lblTemplate2" runat="server" />
        <asp:CheckBox ID="chkShowInQuickDoc" runat="server" Text="chkShowInQuickDoc" />
        <asp:CheckBox ID="chkRequiresContactData" runat="server" Text="chkRequiresContactData" />
        <asp:Label ID="lblFileName" runat="server" />
        <asp:TextBox ID="txtFileName" runat="server" />
        <asp:TextBox ID="txtTemplate2" runat="server" />
        <asp:Label ID="lblCreate" runat="server" />
        <asp:ImageButton ID="ImgType" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" AlternateText="ImgType" ToolTip="ImgType" />
        <asp:DropDownList ID="ddCreate" runat="server"></asp:DropDownList>
        <asp:TextBox ID="txtDescription" runat="server" />
        <asp:Label ID="lblDescription" runat="server" />
        <asp:CheckBox ID="chkRequiresProjectData" runat="server" Text="chkRequiresProjectData" />
        <asp:CheckBox ID="chkUseSequenceNumber" runat="server" Text="chkUseSequenceNumber" />
        <asp:CheckBox ID="chkRestrictUsers" runat="server" Text="chkRestrictUsers" />
        <asp:CheckBox ID="chkUniqueForProject" runat="server" Text="chkUniqueForProject" />
        <asp:CheckBox ID="chkRTFFieldSubstitution" runat="server" Text="chkRTFFieldSubstitution" />
        <asp:Label ID="lblSize" runat="server" />
        <asp:TextBox ID="txtModifyDate" runat="server" />
        <asp:TextBox ID="txtSize" runat="server" />
        <asp:Label ID="lblDate" runat="server" />
        <asp:Label ID="lblFilePathMac" runat="server" />
        <asp:TextBox ID="txtFilePathMac" runat="server" />
        <asp:Label ID="lblFilePathPc" runat="server" />
        <asp:TextBox ID="txtFilePathPC" runat="server" />
        <asp:LinkButton ID="lnkAttachFile" runat="server" Text="lnkAttachFile" />
        <asp:LinkButton ID="lnkClearFile" runat="server" Text="lnkClearFile" />
        <asp:LinkButton ID="lnkEditTemplate" runat="server" Text="lnkEditTemplate" />
        <asp:LinkButton ID="lnkTestFile" runat="server" Text="lnkTestFile" />
        <asp:Panel ID="pnlSeq" runat="server"></asp:Panel>
        <asp:Label ID="Label6" runat="server" />
        <asp:TextBox ID="txtSequence" runat="server" />
        <asp:Panel ID="pnlDelete" runat="server"></asp:Panel>
        <asp:Label ID="lblFileDelete" runat="server" />
        <asp:Label ID="lblFolderDelete" runat="server" />
        <asp:Button ID="btnFileLink" runat="server" Text="btnFileLink" />
        <asp:Button ID="btnLink" runat="server" Text="btnLink" />
        <asp:Button ID="btnCancel" runat="server" Text="btnCancel" />
        <div id="dlgFolder" style="display: none;">
        <asp:TextBox ID="txtFolder" runat="server" />
        <asp:Button ID="btnOk" runat="server" Text="btnOk" OnClientClick="return fp_DocFolderOk();" />
        <asp:Button ID="btnDlgCancel" runat="server" Text="btnDlgCancel" OnClientClick="fp_DocShow('dlgFolder', false); return false;" />
        </div>
        <asp:FileUpload ID="dlgFileUpload" runat="server" />
        <asp:Button ID="btnUploadCancel" runat="server" Text="btnUploadCancel" />
        <asp:HiddenField ID="hdnPrefDocID" runat="server" />
        <asp:HiddenField ID="hdnParentID" runat="server" />
        <asp:HiddenField ID="hdnMainParentID" runat="server" />
        <asp:HiddenField ID="hdnNewFolder" runat="server" />
        <asp:Button ID="btnUploadDoc" runat="server" Text="btnUploadDoc" />
        <asp:HiddenField ID="hdnhasNode" runat="server" />
        <asp:HiddenField ID="hdnSelnode" runat="server" />
        <asp:HiddenField ID="hdnAttachFile" runat="server" />
        <asp:HiddenField ID="hdnTreeScrollPos" runat="server" />
    </form>
</body>
</html>
