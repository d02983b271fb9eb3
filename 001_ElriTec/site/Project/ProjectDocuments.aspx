<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Project_Documents.aspx.vb" Inherits="ElriTec.Project_Documents" %>
<%@ Register TagPrefix="host" Namespace="ElriTecHost" %>
<%-- Documents tab of a project (Session("pid")): the project's folder tree on disk, the documents of the chosen
     folder, new folders, template folders, move, delete/unlink. The dialogs post back under the event names
     Page_Load reads (All, One, Link, Both, OpenDoc, MoveDoc, MoveFolder, fp_deleteRedDocs). --%>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Project documents</title>
    <script type="text/javascript" src="../Masterpage.js"></script>
    <style type="text/css">.hid { display: none; } .dlg { border: 1px solid #888; padding: 6px; background: #f4f4f4; }</style>
</head>
<body>
    <form id="form1" runat="server">
        <host:ScriptManager ID="ScriptManager1" runat="server" />
        <div>
            <asp:LinkButton ID="cmdAddRoot" runat="server" Text="New folder" OnClientClick="return fp_DocFolderDialog('cmdAddRoot');" />
            <asp:LinkButton ID="cmdAddChild" runat="server" Text="New sub-folder" OnClientClick="return fp_DocFolderDialog('cmdAddChild');" />
            <asp:LinkButton ID="lnkbtnDeleteDocTemplate" runat="server" Text="Delete folder" OnClientClick="return confirm('Delete the selected folder?');" />
            <asp:LinkButton ID="lnkSaveNode" runat="server" Text="Save folder" />
            <asp:LinkButton ID="lnkSaveAll" runat="server" Text="Save all" />
            <asp:LinkButton ID="lnkProjectFolder" runat="server" Text="Project folder" OnClientClick="fp_DocShow('dlgProjectFolder', true); return false;" />
            <asp:LinkButton ID="lnkOpenProjectFolder" runat="server" Text="Template folders" OnClientClick="fp_DocShow('dlgTemplates', true); return false;" />
            <asp:LinkButton ID="lnkViewAll" runat="server" Text="View all" />
            <asp:Image ID="imgDocColorInfo" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" Width="12" ToolTip="Green: not saved; red: file missing" />
            Rows <asp:DropDownList ID="ddrowsel" runat="server" AutoPostBack="true">
                <asp:ListItem Value="10" /><asp:ListItem Value="20" Selected="True" /><asp:ListItem Value="50" /><asp:ListItem Value="100" />
            </asp:DropDownList>
        </div>
        <asp:Panel ID="pnlMain" runat="server">
            <asp:Label ID="lblUnsavedNode" runat="server" Text="Folders in green are not saved yet." />
            <table><tr><td style="vertical-align: top; width: 260px;">
                <asp:TreeView ID="tvDocuments" runat="server" ShowLines="true" PopulateNodesFromClient="false" />
            </td><td style="vertical-align: top;">
                <div>
                    <asp:CheckBox ID="chkUseFilter" runat="server" AutoPostBack="true" /><asp:Label ID="Label12" runat="server" Text="Filter" />
                    <asp:Label ID="Label8" runat="server" Text="Title" /> <asp:TextBox ID="txtTitle" runat="server" AutoPostBack="true" />
                    <asp:Label ID="Label15" runat="server" Text="Description" />
                    <asp:DropDownList ID="ddlOperator" runat="server" AutoPostBack="true">
                        <asp:ListItem Value="Contains" /><asp:ListItem Value="Starts with" /><asp:ListItem Value="Equals" />
                    </asp:DropDownList>
                    <asp:TextBox ID="txtContains" runat="server" AutoPostBack="true" />
                    <asp:Label ID="Label14" runat="server" Text="Type" /> <asp:DropDownList ID="ddlTypeFilter" runat="server" AutoPostBack="true" />
                    <asp:ImageButton ID="cmdFind" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" Width="16" AlternateText="Find" />
                    <asp:CheckBox ID="chkShowAll" runat="server" AutoPostBack="true" Text="Show all documents" />
                </div>
                <asp:DataGrid ID="grid" runat="server" AutoGenerateColumns="False" AllowSorting="True" AllowPaging="True" PageSize="20">
                    <Columns>
                        <asp:BoundColumn DataField="document_id" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                        <asp:BoundColumn DataField="file_unc_path" ItemStyle-CssClass="hid" HeaderStyle-CssClass="hid" />
                        <asp:TemplateColumn>
                            <ItemTemplate>
                                <asp:ImageButton ID="lnkEditDoc" runat="server" ImageUrl='<%# Eval("clc_file_type_icon").ToString() %>' Width="16" AlternateText="Open" ToolTip="Open" />
                            </ItemTemplate>
                        </asp:TemplateColumn>
                        <asp:TemplateColumn HeaderText="Title" SortExpression="title" HeaderStyle-CssClass="gridHeaderNoSort">
                            <ItemTemplate>
                                <asp:Label ID="lblFileTitle" runat="server" Text='<%# Eval("title") %>' />
                                <asp:HiddenField ID="hdnfileTitle" runat="server" Value='<%# Eval("title") %>' />
                            </ItemTemplate>
                        </asp:TemplateColumn>
                        <asp:BoundColumn DataField="description" HeaderText="Description" SortExpression="description" HeaderStyle-CssClass="gridHeaderNoSort" />
                        <asp:TemplateColumn HeaderText="Type" SortExpression="clc_file_type" HeaderStyle-CssClass="gridHeaderNoSort">
                            <ItemTemplate><asp:Label ID="lblType" runat="server" Text='<%# Eval("clc_file_type") %>' /></ItemTemplate>
                        </asp:TemplateColumn>
                        <asp:TemplateColumn HeaderText="Date" SortExpression="document_date" HeaderStyle-CssClass="gridHeaderNoSort">
                            <ItemTemplate><asp:Label ID="lbldocdate" runat="server" Text='<%# Eval("document_date", "{0:d}") %>' /></ItemTemplate>
                        </asp:TemplateColumn>
                        <asp:BoundColumn DataField="clc_user_name" HeaderText="Created by" SortExpression="clc_user_name" HeaderStyle-CssClass="gridHeaderNoSort" />
                        <asp:TemplateColumn>
                            <ItemTemplate>
                                <asp:ImageButton ID="cmd_deleteDoc" runat="server" ImageUrl="~/AO_Images/btn_cancel.svg" Width="16" AlternateText="Remove" ToolTip="Remove" />
                                <input type="checkbox" onclick="fp_DocRowCheck(this);" />
                            </ItemTemplate>
                        </asp:TemplateColumn>
                    </Columns>
                </asp:DataGrid>
            </td></tr></table>
        </asp:Panel>
        <div>
            Path <asp:TextBox ID="txtDocPath" runat="server" Width="400" ReadOnly="true" />
            <asp:Button ID="btnMove" runat="server" Text="Move selected to folder" OnClientClick="return fp_DocMove();" />
            <asp:Button ID="btnCancel" runat="server" Text="Clear selection" OnClientClick="fp_DocClearRows(); return false;" />
            <textarea id="taSelecedRowsinfo" runat="server" class="hid"></textarea>
        </div>
        <div id="dlgFolder" class="dlg" style="display: none;">
            Folder name <asp:TextBox ID="txtFolder" runat="server" />
            <asp:Button ID="btnOk" runat="server" Text="OK" OnClientClick="return fp_DocFolderOk();" />
            <asp:Button ID="btnDlgCancel" runat="server" Text="Cancel" OnClientClick="fp_DocShow('dlgFolder', false); return false;" />
        </div>
        <div id="dlgTemplates" class="dlg" style="display: none;">
            Template folders <asp:DropDownList ID="ddlDocTemplate" runat="server" />
            <asp:Button ID="btndocOk" runat="server" Text="Create" OnClientClick="return fp_DocTemplateOk();" />
            <asp:Button ID="btndocCancel" runat="server" Text="Cancel" OnClientClick="fp_DocShow('dlgTemplates', false); return false;" />
        </div>
        <div id="dlgDelete" class="dlg" style="display: none;">
            <asp:Image ID="Image1" runat="server" Visible="false" />
            <asp:Button ID="btnLinkDoc" runat="server" Text="Remove link" OnClientClick="__doPostBack('Link', ''); return false;" />
            <asp:Button ID="btnBothDoc" runat="server" Text="Delete document" OnClientClick="__doPostBack('Both', ''); return false;" />
            <asp:Button ID="btnCancelDoc" runat="server" Text="Cancel" OnClientClick="fp_DocShow('dlgDelete', false); return false;" />
        </div>
        <div id="dlgRedDocs" class="dlg" style="display: none;">
            <asp:Image ID="Image2" runat="server" Visible="false" />
            <asp:Button ID="btnReddocDoc" runat="server" Text="Delete file" OnClientClick="__doPostBack('fp_deleteRedDocs', fp_Val('hdnStoreDocPath')); return false;" />
            <asp:Button ID="btnRedDocsCancel" runat="server" Text="Cancel" OnClientClick="fp_DocShow('dlgRedDocs', false); return false;" />
            <asp:Button ID="btnOkInfo" runat="server" Text="OK" OnClientClick="fp_DocShow('dlgRedDocs', false); return false;" />
        </div>
        <div id="dlgProjectFolder" class="dlg" style="display: none;">
            <asp:Label ID="lblPathTip" runat="server" Text="The project's own document folder:" />
            <asp:TextBox ID="txtProjectFolder" runat="server" Width="380" />
            <asp:ImageButton ID="btnSetProjectFolder" runat="server" ImageUrl="~/AO_Images/btn_ok.svg" Width="16" AlternateText="Browse"
                OnClientClick="window.open('../FolderList/folderlist.aspx?frm=ProjectDocuments&txtBox=txtProjectFolder&RootFolder=&FileType=*&SelMode=Folder&IsAbsolutePath=True','List_Form','width=580,height=600,scrollbars=1,resizable=1'); return false;" />
            <asp:Button ID="btnProjectFolderOk" runat="server" Text="OK" OnClientClick="fp_SetVal('hdnProjectFolderPath', fp_Val('txtProjectFolder'));" />
            <asp:Button ID="btnProjectFolderCancel" runat="server" Text="Cancel" OnClientClick="fp_DocShow('dlgProjectFolder', false); return false;" />
        </div>
        <asp:HiddenField ID="hdnNewFolder" runat="server" />
        <asp:HiddenField ID="hdnParentID" runat="server" />
        <asp:HiddenField ID="hdnMainParentID" runat="server" />
        <asp:HiddenField ID="hdnDocPath" runat="server" />
        <asp:HiddenField ID="hdnStoreDocPath" runat="server" />
        <asp:HiddenField ID="hdn_PrefDocId" runat="server" />
        <asp:HiddenField ID="hdnDocumentId" runat="server" />
        <asp:HiddenField ID="hdnhasNode" runat="server" />
        <asp:HiddenField ID="hdnProjectFolderPath" runat="server" />
        <asp:HiddenField ID="hdnSelectedMoveFolder" runat="server" />
        <asp:HiddenField ID="hdnNodePath" runat="server" />
        <asp:HiddenField ID="hdnIsrowSelected" runat="server" />
        <asp:HiddenField ID="hdnScrollPos" runat="server" />
        <asp:HiddenField ID="hdnGridScrollPos" runat="server" />
        <asp:HiddenField ID="hdnCreateFolder" runat="server" />
    </form>
</body>
</html>
