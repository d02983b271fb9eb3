Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports Jayrock.Json
Imports Jayrock.Json.Conversion
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class DocumentsTemplate
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Per-request table of every stored file_unc_path. fp_GetFileUNCPaths fills it at the start of
    ''' Page_Load, and CheckNodeIsSaved reads it when the tree is built and during the bulk save, so
    ''' those steps must run after Page_Load has filled it.
    ''' </summary>
    Private dtUNCPath As New DataTable


#Region "Page & LifeCycle Events"

    ''' <summary>
    ''' Checks the session first, then reloads the stored-path table on every request. A first load
    ''' reads the storage root and builds the tree and dropdowns; a postback dispatches the custom
    ''' client postbacks by their source name. Errors inside the Try are swallowed so the page still
    ''' renders.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Alert user if session has timed out after response.write
        If Session.Item("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        'Register the product flavor in a hidden field
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        'Register the product Mode in a hidden field
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        Try

            ' Runs before any tree building or bulk save in this request, because CheckNodeIsSaved
            ' reads dtUNCPath to colour unsaved items and to skip items that are already saved.
            fp_GetFileUNCPaths()

            If Not Me.Page.IsPostBack Then
                ' Reads the client's preference row; only doc_storage_path_win is used below.
                Dim strsql As String = "SELECT doc_storage_path_win, doc_storage_path_mac, doc_link_path_win, doc_link_path_mac FROM [preferences] WHERE ol_client_id = '" & Session("gs_ol_client") & "';"
                Dim dt As DataTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strsql)

                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then

                    ViewState("StoragePathWin") = dt.Rows(0)("doc_storage_path_win").ToString().Replace("/", "\")

                Else

                    ViewState("StoragePathWin") = ""

                End If

                ' This assignment follows the preferences lookup, so the root that
                ' fp_PopulateRootLevel, fp_SelectFile and cmdAddRoot_Click read from ViewState is
                ' the one returned by Document.DocumentPath.
                ViewState("StoragePathWin") = Document.DocumentPath("", 1)

                ' Per-user flag. When it is True, FillChildNodes and fill_SubChildNodes show in
                ' green every folder or file whose path is not in dtUNCPath.
                ViewState("ShowDocColorScheme") = Document.Show_document_colorScheme(Session.Item("gs_user_id").ToString)

                fp_PopulateRootLevel()

                fp_fillDropdowns()

            Else
                ' Client script posts back with a source name and an argument;
                ' "fp_AddNewRootFolder" carries the new folder's name as its argument. If the form
                ' has no source field, Equals on Nothing throws and the empty Catch skips the rest
                ' of this block, including fp_checkTreehasNode.
                If Request.Form(postEventSourceID).Equals("fp_AddNewRootFolder") Then
                    Dim lsFolderName As String = Request.Form(postEventArgumentID)
                    fp_AddNewRootFolder(lsFolderName)
                End If

                ' "AttachFile" replaces the selected file with the uploaded one, and
                ' "Attach_Document" uploads a new file into the selected folder. Trim makes
                ' whitespace around the posted name harmless.
                If Request.Form(postEventSourceID).Trim = "Attach_Document" Or Request.Form(postEventSourceID).Trim = "AttachFile" Then
                    If Request.Form(postEventSourceID).Trim = "AttachFile" Then
                        fpAttachFile()
                    Else
                        fp_SelectFile()
                    End If

                End If

            End If

            ' Runs on every request that gets this far, so the client always receives the hidden
            ' flag.
            fp_checkTreehasNode()


        Catch ex As Exception
        End Try

        If Not IsPostBack Then
            ' The page view is recorded once per visit, on the first non-postback load. It sits
            ' outside the Try, so it runs even if building the tree failed.
            Call AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Template:DocumentsTemplate", "")
        End If

    End Sub

#Region "TreeView"

    ''' <summary>
    ''' Fills the detail panels for the selected node. Node values have the layout
    ''' "type^extension^path^name^date^size", and field 2 (the path) is looked up in
    ''' pref_document_template. When a row exists the controls are filled from it; when none does,
    ''' the node is flagged as missing and the controls are filled from the node value itself.
    ''' Besides tree clicks, it is called directly with a Nothing sender after rebuilds and with
    ''' "dummy" after nodes are added.
    ''' </summary>
    Private Sub tvTemplate_SelectedNodeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvTemplate.SelectedNodeChanged
        Try

            If tvTemplate.SelectedNode Is Nothing Then Exit Sub

            ' Reset string, add new info
            fp_ClearControls()

            Dim strsql As String
            Dim dt As DataTable
            Dim dr As DataRow


            ' The root is recognised only by its display text, which is built the same way as in
            ' fp_PopulateRootLevel. Changing that label in one place without the other would stop
            ' the root panels from being locked.
            If tvTemplate.SelectedNode.Text = "ElriTec Templates".Replace("ElriTec", gs_ProductMode) Then  'if root folder is selected
                ' The root is not a template, so every edit panel and the delete link are
                ' disabled. The folder panel stays displayed, so the save and delete logic treats
                ' the root as a folder.
                pnlTopControls.Enabled = False
                pnlInvoices.Enabled = False
                pnlDelete.Enabled = False
                pnlSeq.Enabled = False
                pnlInvoicesLower.Enabled = False
                lnkDelete.Visible = False
                pnlTopControls.Style.Add("display", "block")

            Else
                pnlTopControls.Enabled = True
                pnlInvoices.Enabled = True
                pnlDelete.Enabled = True
                pnlSeq.Enabled = True
                pnlInvoicesLower.Enabled = True
                lnkDelete.Visible = True
            End If

            ' Enabled for every selection; cmdAddChild_Click itself refuses the root and file
            ' nodes.
            cmdAddChild.Enabled = True

            Dim lsValuePath = tvTemplate.SelectedNode.Value

            ' Field 2 of the node value is the full path. A value with fewer than three "^" fields
            ' throws here, and the outer Catch leaves the panels cleared.
            lsValuePath = lsValuePath.Split("^")(2)

            ' Prevent SQL Injection errors
            lsValuePath = lsValuePath.Replace("'", "''")
            lblMissingDoc.Visible = False

            strsql = "SELECT pref_document_template.*, pref_document_type.ext_type,pref_document_type.clc_image_scaled FROM pref_document_template LEFT JOIN pref_document_type ON "
            strsql = strsql & "pref_document_template.pref_document_type_id = pref_document_type.pref_document_type_id WHERE "
            ' Both the stored path and the node path are turned into backslashes, so rows saved
            ' with either separator match; for example "X/T/a.doc" and "X\T\a.doc" compare equal.
            strsql = strsql & "Replace([file_unc_path],'/','\') = '" & lsValuePath.Replace("/", "\") & "';"

            dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strsql)

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                dr = dt.Rows(0)

                hdnPrefDocID.Value = dt.Rows(0)("pref_document_template_id").ToString()

                ' A row with no parent_id is marked "TOP_PARENT" instead of an empty string.
                If dt.Rows(0)("parent_id").ToString() = String.Empty Then
                    hdnParentID.Value = "TOP_PARENT"
                Else
                    hdnParentID.Value = dt.Rows(0)("parent_id").ToString()
                End If

                ' Only the direct calls with a Nothing sender, from fp_PopulateRootLevel and
                ' fp_AddNewRootFolder, record the main parent. Tree clicks and the "dummy" calls
                ' leave hdnMainParentID unchanged.
                If sender Is Nothing Then
                    hdnMainParentID.Value = dt.Rows(0)("pref_document_template_id").ToString()
                End If

                ' Appending "" turns DBNull into an empty string, so a null is_invoice compares
                ' unequal to "1" and takes the non-invoice branch.
                If dr("is_invoice") & "" = "1" Then
                    fp_HideShowControls(1)

                    txtTitle3.Text = dr("file_title") & ""
                    txtInvDescription.Text = dr("file_description") & ""

                    ' Display the InvoicesLower panel if applicable (this depends on invoice_report_file_join_id)
                    If dr("invoice_report_file_join_id").ToString() <> "" Then
                        pnlInvoicesLower.Style.Add("display", "block")
                    Else
                        pnlInvoicesLower.Style.Add("display", "none")
                    End If

                    ' If the selected file is a system file or folder, prevent changes in the options.
                    If (dr("is_system_folder") IsNot DBNull.Value AndAlso dr("is_system_folder") <> 0) Or (dr("is_system_file") IsNot DBNull.Value AndAlso dr("is_system_file") <> 0) Then
                        ' The DBNull checks come first, and AndAlso stops before the numeric
                        ' compare, which would throw on DBNull. For system rows, column 4 of the
                        ' invoice grid is hidden and the add-invoice image becomes an alert that
                        ' cancels the click.
                        gridInvoices.Columns(4).Visible = False
                        imgAddInvoice.Attributes.Add("OnClick", "alert('You cannot change system files.\nYou can only manage your own template files.'); return false;")
                    Else
                        gridInvoices.Columns(4).Visible = True
                        imgAddInvoice.Attributes.Remove("OnClick")
                    End If
                Else
                    txtTitle.Text = dr("file_title") & ""
                    txtTitle2.Text = dr("file_title") & ""
                    ' ext_type comes from the left-joined type table, so a template with no
                    ' matching type shows an empty template name.
                    txtTemplate.Text = dr("ext_type").ToString() & ""
                    txtTemplate2.Text = dr("ext_type").ToString() & ""
                    ImgType.ImageUrl = dr("clc_image_scaled").ToString() & ""

                    ' Get the Modify Date and Size of the file
                    Dim docFileInfo As New FileInfo(TimeLockRegLic.ff_LocalPath(dr("file_unc_path").ToString))

                    ' Size is read only for non-folder types. If the file is missing on disk,
                    ' Length throws FileNotFoundException, and the outer Catch ends the handler
                    ' with the later fields left unfilled.
                    If txtTemplate.Text <> "Folder" AndAlso txtTemplate.Text <> "" Then
                        txtSize.Text = docFileInfo.Length
                    Else
                        txtSize.Text = ""
                    End If

                    ' IIf evaluates both branches, which does no harm here because reading a
                    ' DBNull column does not throw. DBNull becomes 0, which leaves the box
                    ' unchecked.
                    chkAddToNewProjects.Checked = IIf(IsDBNull(dr("add_to_projects")), 0, dr("add_to_projects"))

                    ' do not call fp_HideShowControls() for folders
                    ' This check is probably not necessary, there is already a condition before this point to identify folders
                    If dr("pref_document_type_id").ToString <> Session("constant_DocumentTypeFolder").ToString Then

                        fp_HideShowControls(2)

                        txtFileName.Text = dr("file_name") & ""
                        txtDescription.Text = dr("file_description") & ""
                        ' Guid.Empty.ToString is the value that fp_fillDropdowns gives its
                        ' inserted first row, so a null type selects that row. A value that is not
                        ' in the list throws, and the outer Catch leaves the remaining controls
                        ' unfilled.
                        ddCreate.SelectedValue = IIf(IsDBNull(dr("pref_document_type_id")), Guid.Empty.ToString, dr("pref_document_type_id").ToString)

                        ' Every checkbox follows the same pattern: DBNull leaves it unchecked, and
                        ' otherwise the column value is converted to Boolean.
                        chkShowInQuickDoc.Checked = IIf(IsDBNull(dr("is_quick_doc")), 0, dr("is_quick_doc"))
                        chkRequiresContactData.Checked = IIf(IsDBNull(dr("requires_contact_data")), 0, dr("requires_contact_data"))
                        chkRequiresProjectData.Checked = IIf(IsDBNull(dr("requires_project_data")), 0, dr("requires_project_data"))
                        chkUseSequenceNumber.Checked = IIf(IsDBNull(dr("is_sequenced")), 0, dr("is_sequenced"))
                        chkRestrictUsers.Checked = IIf(IsDBNull(dr("restrict_users")), 0, dr("restrict_users"))
                        chkUniqueForProject.Checked = IIf(IsDBNull(dr("unique_for_project")), 0, dr("unique_for_project"))
                        chkRTFFieldSubstitution.Checked = IIf(IsDBNull(dr("macro_created_file")), 0, dr("macro_created_file"))

                        ' Appending "" turns DBNull into an empty box.
                        txtSequence.Text = dr("sequence_number") & ""

                        ' Get the physical path of the file
                        If ViewState("StoragePathMac") <> "" And dr("file_path_mac") & "" <> "" Then

                            ' The Mac path is built from the stored Mac root plus "/Templates/"
                            ' and the file name. It is filled only when both the Mac root in
                            ' ViewState and the row's file_path_mac are non-empty.
                            txtFilePathMac.Text = ViewState("StoragePathMac").ToString() + "/Templates/" & dr("file_name") & ""

                        End If

                        If ViewState("StoragePathWin") <> "" And dr("file_title") & "" <> "" Then

                            ' The PC box shows the stored UNC path unchanged. The date lookup
                            ' below depends on this box being non-empty.
                            txtFilePathPC.Text = dr("file_unc_path").ToString

                        End If

                        Try
                            ' A failure here resets only the date and the size, unlike the outer
                            ' Catch, so the rest of the panel stays filled.
                            If txtFilePathPC.Text.Trim <> "" Then
                                Dim fileLocal As New FileInfo(TimeLockRegLic.ff_LocalPath(txtFilePathPC.Text))
                                txtModifyDate.Text = FormatDateTime(fileLocal.LastWriteTime, DateFormat.GeneralDate)
                            End If
                        Catch ex As Exception
                            txtModifyDate.Text = ""
                            txtSize.Text = "0"
                        End Try


                        ' The sequence panel's visibility follows the checkbox that was loaded
                        ' from is_sequenced.
                        If chkUseSequenceNumber.Checked Then
                            pnlSeq.Style.Add("display", "block")
                        Else
                            pnlSeq.Style.Add("display", "none")
                        End If

                    Else

                        ' Folder rows that reach this branch get the folder panel.
                        fp_HideShowControls(1)

                    End If

                End If

                ' This is the same DBNull-guarded test used above. System rows lose both delete
                ' controls, whatever their type.
                If (dr("is_system_folder") IsNot DBNull.Value AndAlso dr("is_system_folder") <> 0) Or (dr("is_system_file") IsNot DBNull.Value AndAlso dr("is_system_file") <> 0) Then
                    cmdDelete.Visible = False
                    lnkDelete.Visible = False
                Else
                    cmdDelete.Visible = True
                    lnkDelete.Visible = True
                End If
            Else
                'if there is no doc template
                'so probably a new file was uploaded
                ' Child of the tree
                ' New record - so make sure its got a valid pref_document_template_id
                If tvTemplate.SelectedNode.Parent Is Nothing Then
                    ' A root node without a stored row gets "None", which ff_New treats as having
                    ' no parent.
                    hdnParentID.Value = "None"
                Else
                    Dim lsValuePathParent = tvTemplate.SelectedNode.Parent.Value
                    lsValuePathParent = lsValuePathParent.Split("^")(2)
                    ' For a child, the parent's id is looked up by the parent's backslash path, so
                    ' that ff_New can set parent_id when this node is later saved as a new record.
                    hdnParentID.Value = pref_document_template.gf_GetIdFromPath(lsValuePathParent.Replace("/", "\"))

                End If


                ' The path entered is a file or folder but cannot find in the DB
                ' Displaying a warning to the user
                Dim lsTreeInfo() = tvTemplate.SelectedNode.Value.Split("^")
                ' hdnPrefDocID is cleared so that cmdSaveAs_Click treats the next save as an
                ' insert through ff_New.
                lblMissingDoc.Visible = True
                hdnPrefDocID.Value = ""
                ' Field indexes up to 5 are read only on the file branch. A node value with fewer
                ' fields throws into the outer Catch.
                If lsTreeInfo.Length > 0 Then
                    If lsTreeInfo(0) = "file" Then
                        pnlSeq.Style.Add("display", "none")
                        fp_HideShowControls(2)

                        txtTitle2.Text = lsTreeInfo(3)
                        txtFileName.Text = lsTreeInfo(3)

                        txtTemplate2.Text = lsTreeInfo(0)

                        ' Field 4 holds the creation time, written as text when the node was
                        ' built. IsDate guards against a blank or unparsable value and shows an
                        ' empty box instead.
                        txtModifyDate.Text = If(IsDate(lsTreeInfo(4)), CDate(lsTreeInfo(4)).ToShortDateString, "")

                        txtSize.Text = lsTreeInfo(5)

                        ' For unsaved files, field 2 (the full path) is shown in the Mac path box.
                        txtFilePathMac.Text = lsTreeInfo(2)

                        Dim lsExtension = Path.GetExtension(txtFileName.Text)

                        ' GetExtension returns the dot plus the extension, e.g. ".pdf", which
                        ' Split turns into {"", "pdf"}. A name without an extension gives {""}, so
                        ' index 1 throws into the outer Catch.
                        lsExtension = lsExtension.Split(".")(1)
                        Dim lsDocPrefId = pref_document_type.gf_GetDocType(lsExtension, False).ToString()
                        ' A non-empty type id both selects the dropdown entry and looks up that
                        ' type's scaled image; otherwise the image is cleared.
                        If lsDocPrefId <> "" Then
                            ddCreate.SelectedValue = lsDocPrefId
                            strsql = "SELECT  clc_image_scaled from pref_document_type where pref_document_type_id='" & ddCreate.SelectedValue.ToString() & "';"
                            ImgType.ImageUrl = gf_ExecuteQueryScalar(strsql, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
                        Else
                            ImgType.ImageUrl = Nothing
                        End If
                    Else
                        ' Folders without a stored row get the folder panel, with "add to
                        ' projects" unchecked.
                        fp_HideShowControls(1)

                        txtTitle.Text = lsTreeInfo(3)
                        txtTemplate.Text = lsTreeInfo(0)

                        chkAddToNewProjects.Checked = False

                    End If
                End If

            End If

            dt.Dispose()

            dr = Nothing

        Catch ex As Exception
        End Try
    End Sub

    Private Sub tvTemplate_TreeNodePopulate(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.TreeNodeEventArgs) Handles tvTemplate.TreeNodePopulate
        fp_PopulateSubLevel(e.Node.Value, e.Node)
    End Sub

    ''' <summary>
    ''' Sets hdnhasNode to "true" whenever the tree has a root node and to "false" otherwise, for
    ''' use by client script.
    ''' </summary>
    Private Sub fp_checkTreehasNode()
        Try
            If tvTemplate.Nodes.Count > 0 Then
                If tvTemplate.Nodes.Item(0).ChildNodes.Count >= 0 Then
                    hdnhasNode.Value = "true"
                Else
                    hdnhasNode.Value = "false"
                End If
            Else
                hdnhasNode.Value = "false"

            End If
        Catch ex As Exception

        End Try

    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Saves the selected node. A node with no stored row (empty hdnPrefDocID) is inserted through
    ''' ff_New, while an existing row is updated from whichever panel is displayed. The tree is then
    ''' rebuilt from disk and its expansion state restored. Any failure shows an alert instead of
    ''' the success message.
    ''' </summary>
    Private Sub cmdSaveAs_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdSaveAs.Click
        Try
            Dim lsOrigPath As String = Nothing
            Dim lbOrigDepthZero As Boolean = False

            If tvTemplate.SelectedNode Is Nothing Then Exit Sub

            Dim ozState As New TreeViewState

            ' Save current tree state
            ozState.SaveTreeView(tvTemplate, Me.GetType().ToString())

            Dim lsTreeInfo() = tvTemplate.SelectedNode.Value.Split("^")

            If hdnPrefDocID.Value = String.Empty Then ' If it's a NEW record

                Dim doc_type_id As String

                ' Folder nodes get the folder type. Files are typed by extension field 1 with the
                ' dot removed, so ".docx" becomes "docx".
                If lsTreeInfo(0).ToUpper = "FOLDER" Then

                    doc_type_id = pref_document_type.gf_GetDocType("Folder", True)

                Else

                    doc_type_id = pref_document_type.gf_GetDocType(lsTreeInfo(1).Replace(".", ""), False)

                End If

                'need to pass doc_type_id to insert
                ff_New(False, lsTreeInfo(3), lsTreeInfo(2), doc_type_id)

            Else ' If it's an EXISTING record

                ' The path and depth are read before the rebuild, because this node object no
                ' longer belongs to the tree once it is cleared.
                lsOrigPath = tvTemplate.SelectedNode.ValuePath
                lbOrigDepthZero = tvTemplate.SelectedNode.Depth = 0
                Dim lsOrigValue = tvTemplate.SelectedValue

                Dim odoc_template As New pref_document_template

                ' The panel whose display style is "block" decides which fields are written.
                ' fp_HideShowControls set that style when the node was selected, and WebControl
                ' styles persist across the postback in ViewState.
                If pnlTopControls.Style("display") = "block" Then 'if toplevel folder

                    odoc_template.file_title = txtTitle.Text

                    ' CInt(True) is -1 in Visual Basic, so multiplying by -1 stores 1 for checked
                    ' and 0 for unchecked.
                    odoc_template.add_to_projects = CInt(chkAddToNewProjects.Checked) * -1

                    odoc_template.is_invoice = 0
                    odoc_template.is_system_folder = 0
                    odoc_template.file_unc_path = tvTemplate.SelectedNode.Value.Split("^")(2)
                    odoc_template.file_name = ""

                ElseIf divDetails.Style("display") = "block" Then
                    odoc_template.file_title = txtTitle2.Text
                    odoc_template.file_description = txtDescription.Text

                    ' Both type columns take the same dropdown value. With no selection, the type
                    ' is derived from the file name instead.
                    If ddCreate.SelectedValue IsNot Nothing AndAlso ddCreate.SelectedValue.ToString <> "" Then

                        odoc_template.clc_file_type_id = Guid.Parse(ddCreate.SelectedItem.Value)
                        odoc_template.pref_document_type_id = Guid.Parse(ddCreate.SelectedValue)

                    Else
                        Dim ldDocTypeID As String = ""
                        If txtFileName.Text.Contains(".") Then
                            ' The text after the first dot is used, so "memo.doc" gives "doc". A
                            ' lookup result that is not a GUID makes Guid.Parse throw, and the
                            ' save ends in the alert.
                            ldDocTypeID = pref_document_type.gf_GetDocType(txtFileName.Text.Split(".")(1), False)
                            odoc_template.clc_file_type_id = Guid.Parse(ldDocTypeID)
                        End If

                    End If

                    odoc_template.is_quick_doc = CInt(chkShowInQuickDoc.Checked) * -1
                    odoc_template.requires_contact_data = CInt(chkRequiresContactData.Checked) * -1
                    odoc_template.requires_project_data = CInt(chkRequiresProjectData.Checked) * -1
                    odoc_template.is_sequenced = CInt(chkUseSequenceNumber.Checked) * -1
                    odoc_template.restrict_users = CInt(chkRestrictUsers.Checked) * -1
                    odoc_template.unique_for_project = CInt(chkUniqueForProject.Checked) * -1
                    odoc_template.macro_created_file = CInt(chkRTFFieldSubstitution.Checked) * -1
                    odoc_template.file_unc_path = tvTemplate.SelectedNode.Value.Split("^")(2)

                    ' A non-numeric sequence makes CInt throw, which ends in the "could not be
                    ' saved" alert.
                    If chkUseSequenceNumber.Checked And txtSequence.Text <> "" Then
                        odoc_template.sequence_number = CInt(txtSequence.Text)
                    End If

                    odoc_template.is_invoice = 0
                    odoc_template.is_system_folder = 0


                ElseIf pnlInvoices.Style("display") = "block" Then
                    odoc_template.file_title = txtTitle3.Text
                    odoc_template.file_description = txtInvDescription.Text
                    odoc_template.is_invoice = 1
                    odoc_template.is_system_folder = 0

                    odoc_template.file_unc_path = tvTemplate.SelectedNode.Value.Split("^")(2)
                End If

                ' The row is updated by the id held in hdnPrefDocID. An id that is not a GUID
                ' throws into the Catch.
                odoc_template.Update_pref_document_template(Guid.Parse(hdnPrefDocID.Value))

            End If

            ' The tree is rebuilt from disk so that new or renamed items appear, and the state
            ' saved above then re-expands the same branches.
            tvTemplate.Nodes.Clear()
            fp_PopulateRootLevel()
            'Restore Tree State
            ozState.RestoreTreeView(tvTemplate, Me.GetType().ToString())

            fp_SelectNode(lsOrigPath, lbOrigDepthZero)

            ' Shown only when every step above has succeeded.
            ScriptManager.RegisterStartupScript(Me.Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)

        Catch ex As Exception
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "saveError", "alert('The template could not be saved.');", True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same save as the image button. It then re-marks the node captured before the save
    ''' and asks the client to re-apply the selection style to the node named in hdnSelnode.
    ''' </summary>
    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        Try

            Dim seltreeNode As TreeNode

            Dim ozState As New TreeViewState

            If tvTemplate.SelectedNode IsNot Nothing Then
                seltreeNode = tvTemplate.SelectedNode

            End If

            ' Perform the usual routine
            cmdSaveAs_Click(Nothing, Nothing)

            If tvTemplate.SelectedNode IsNot Nothing Then
                seltreeNode.Selected = True
            End If

            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "SelNode", "ApplyCssSelectNode('" + hdnSelnode.Value + "');", True)

        Catch ex As Exception
        End Try
    End Sub

#Region "Form Events"

    ''' <summary>
    ''' Sets the client click behaviour just before rendering, after every event handler has run, so
    ''' it reflects the final selection of this request.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender

        Try

            If Not tvTemplate.SelectedNode Is Nothing Then
                ' With a selection, the save buttons post back normally. The delete buttons only
                ' reveal the client-side pnlDelete confirmation and return false; the buttons on
                ' that confirmation (btnLink, btnFileLink) do the actual delete.
                cmdSaveAs.Attributes.Remove("OnClick")

                lnkSave.Attributes.Remove("OnClick")

                cmdDelete.Attributes.Add("OnClick", " javascript: document.getElementById('pnlDelete').style.display='block'; return false;")
                lnkDelete.Attributes.Add("OnClick", " javascript: document.getElementById('pnlDelete').style.display='block'; return false;")


                ' The confirmation label follows the visible panel: folder wording for the folder
                ' panel and file wording otherwise.
                If pnlTopControls.Style("display") = "block" Then
                    lblFolderDelete.Style.Add("display", "block")
                    lblFileDelete.Style.Add("display", "none")
                ElseIf divDetails.Style("display") = "block" Then
                    lblFolderDelete.Style.Add("display", "none")
                    lblFileDelete.Style.Add("display", "block")
                Else
                    lblFileDelete.Style.Add("display", "block")
                    lblFolderDelete.Style.Add("display", "none")
                End If

            Else
                ' Without a selection, every button shows an alert and returns false, so no
                ' postback happens.
                cmdDelete.Attributes.Add("OnClick", "alert('Select a record first'); return false;")
                lnkDelete.Attributes.Add("OnClick", "alert('Select a record first'); return false;")
                cmdSaveAs.Attributes.Add("OnClick", "alert('Select a record first'); return false;")

                lnkSave.Attributes.Add("OnClick", "alert('Select a record first'); return false;")

            End If
        Catch ex As Exception

        End Try

    End Sub


#End Region

#Region "BUTTON EVENTS"


    ''' <summary>
    ''' Removes only the database records, because pIsLinkOnly defaults to True. Files and folders
    ''' on disk stay in place.
    ''' </summary>
    Private Sub btnLink_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLink.Click
        ff_Delete()
    End Sub


    ''' <summary>
    ''' Removes the records and then the file or folder on disk.
    ''' </summary>
    Private Sub btnFileLink_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFileLink.Click
        ff_Delete(False)
    End Sub


#End Region


    ''' <summary>
    ''' Deletes the selected node's template row and the rows of its direct children, which are
    ''' found by path. For invoices it also deletes the report_file rows and the report_file_join
    ''' row. With pIsLinkOnly False it also deletes the item on disk, and it then rebuilds the tree.
    ''' Returns True on success; an exception is swallowed and the default False is returned.
    ''' </summary>
    Private Function ff_Delete(Optional ByVal pIsLinkOnly As Boolean = True) As Boolean
        Try

            Dim ozState As New TreeViewState


            ' With no stored row there is nothing to delete in the database, but the disk deletion
            ' and the rebuild below still run.
            If hdnPrefDocID.Value = String.Empty Then ' If it's a NEW record

            Else ' If it's an EXISTING record

                'get invoice_report_file_join_id from pref_document_template
                Dim strSQL = ""
                Dim invoice_report_file_join_id As String = ""
                Dim reportFile As report_file
                Dim freportFileJoin As report_file_join

                ' The join id must be read now, because it is stored on the template row that is
                ' deleted below.
                If pnlInvoices.Style("display") = "block" Then
                    strSQL = "SELECT invoice_report_file_join_id FROM pref_document_template WHERE pref_document_template_id = '" & _
                        Replace(hdnPrefDocID.Value, "'", "''") & "';"
                    invoice_report_file_join_id = gf_ExecuteQueryScalar(strSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
                End If

                Dim odoc_template As New pref_document_template


                ' Only direct children are visited. A child whose path has no stored row returns
                ' "" and is skipped.
                If tvTemplate.SelectedNode.ChildNodes.Count > 0 Then
                    Dim node As TreeNode
                    For Each node In tvTemplate.SelectedNode.ChildNodes
                        Dim ldPref_Document_Template_ID As String = pref_document_template.gf_GetIdFromPath(node.Value.Split("^")(2).Replace("/", "\"))

                        If ldPref_Document_Template_ID <> "" Then
                            odoc_template.Delete_pref_document_template(Guid.Parse(ldPref_Document_Template_ID))
                        End If
                    Next
                End If

                ' The selected row is deleted after its children.
                odoc_template.Delete_pref_document_template(Guid.Parse(hdnPrefDocID.Value))

                'delete from report_file and report_file_join
                If invoice_report_file_join_id <> "" Then

                    reportFile = New report_file

                    ' The report_file rows are removed before the join row they point to.
                    reportFile.Delete_report_file_by_report_file_join_id(Guid.Parse(invoice_report_file_join_id))

                    freportFileJoin = New report_file_join

                    freportFileJoin.Delete_report_file_join(Guid.Parse(invoice_report_file_join_id))

                End If

            End If

            Dim selNode As TreeNode = tvTemplate.SelectedNode

            ' A node typed "file" whose local path exists is deleted as a file. Otherwise, an
            ' existing directory is deleted together with all its contents (recursive True). If
            ' neither exists, nothing happens on disk.
            If pIsLinkOnly = False Then
                If selNode.Value.Split("^")(0) = "file" And File.Exists(TimeLockRegLic.ff_LocalPath(selNode.Value.Split("^")(2))) Then

                    File.Delete(TimeLockRegLic.ff_LocalPath(selNode.Value.Split("^")(2)))

                ElseIf Directory.Exists(TimeLockRegLic.ff_LocalPath(selNode.Value.Split("^")(2))) Then
                    Directory.Delete(TimeLockRegLic.ff_LocalPath(selNode.Value.Split("^")(2)), True)

                End If
            End If

            ' Reset string, add new info
            fp_ClearControls()

            ' The tree is rebuilt from disk. After a link-only delete the item is still on disk,
            ' so it reappears as an unsaved node.
            tvTemplate.Nodes.Clear()
            fp_PopulateRootLevel()
            'Restore Tree State
            ozState.RestoreTreeView(tvTemplate, Me.GetType().ToString())

            Return True

        Catch ex As Exception
        End Try
    End Function

#Region "invoices tab"

    ''' <summary>
    ''' Cell 0 holds the report_file id and cell 7 holds the join id used to reload the grid, so
    ''' these positions must match the grid's column layout.
    ''' </summary>
    Private Sub gridInvoices_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridInvoices.DeleteCommand
        Try
            Dim reportFile As New report_file

            ' Delete record
            reportFile.Delete_report_file(Guid.Parse(e.Item.Cells(0).Text))
            fp_FillInvoiceGrid(e.Item.Cells(7).Text)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Cell 6 carries is_system_file from the join in fp_FillInvoiceGrid. For system files, a click
    ''' on the checkbox is cancelled on the client with an alert.
    ''' </summary>
    Private Sub gridInvoices_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridInvoices.ItemDataBound
        Try
            If e.Item.ItemType <> ListItemType.Footer Or e.Item.ItemType <> ListItemType.Header Then
                If e.Item.Cells(6).Text.ToString = "1" Then 'Is System file
                    CType(e.Item.FindControl("chkIsCaller"), CheckBox).Attributes.Add("onclick", "javascript:  alert('You cannot change system file settings.'); return false;")
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a new pref_document_template row for the selected node. It fills the row from the
    ''' dialog arguments or from the node value, and then from whichever panel is visible. When an
    ''' invoice panel is visible it also creates a report_file_join and a caller report_file. Unlike
    ''' the other handlers it rethrows, so the callers' Catch blocks see any failure.
    ''' </summary>
    Private Function ff_New(ByVal pFromDialog As Boolean, ByVal lsSelectedFileName As String, ByVal lsSelectedPath As String, ByVal lsDoc_Type_ID As String)
        Try

            Dim lsCurrentPath As String = ""
            ' Declaring a Guid as Nothing gives Guid.Empty. It becomes a new id only when an
            ' invoice panel is shown, and that decides is_invoice below.
            Dim reportfile_join_id As Guid = Nothing

            Dim odoc_template As New pref_document_template

            If pnlInvoices.Style("display") = "block" Or pnlInvoicesLower.Style("display") = "block" Then
                reportfile_join_id = Guid.NewGuid
            End If

            If pnlTopControls.Style("display") = "block" Or (pnlInvoices.Style("display") = "block" And pnlInvoicesLower.Style("display") = "none") Then

                lsCurrentPath = tvTemplate.SelectedNode.ValuePath.Split("^")(2)

            ElseIf divDetails.Style("display") = "block" Or pnlInvoicesLower.Style("display") = "block" Then

                lsCurrentPath = tvTemplate.SelectedNode.Parent.ValuePath

            End If

            odoc_template.is_top_level = 0


            Dim selTreeNode = tvTemplate.SelectedNode

            ' A fresh id is generated here; it is copied into hdnPrefDocID after the insert.
            odoc_template.pref_document_template_id = Guid.NewGuid()
            odoc_template.ol_client_id = CInt(Session.Item("gs_ol_client"))
            odoc_template.sort_order = 0
            odoc_template.created_by_id = Guid.Parse(Session.Item("gs_user_id"))

            If pFromDialog Then

                ' Cuts the extension from the name. For "memo.doc", LastIndexOf(".") is 4 and
                ' Substring(4, 4) is ".doc", which leaves "memo". A name without a dot makes
                ' Substring(-1, ...) throw, and the exception is rethrown.
                odoc_template.file_title = lsSelectedFileName.Replace(lsSelectedFileName.Substring(lsSelectedFileName.LastIndexOf("."), lsSelectedFileName.Length - lsSelectedFileName.LastIndexOf(".")), "")

                odoc_template.file_name = lsSelectedFileName

                ' The same extension is removed from the path to form the link stored in both
                ' platform path columns, so "...\memo.doc" becomes "...\memo".
                Dim lsTemplateLink As String = lsSelectedPath.Replace(lsSelectedFileName.Substring(lsSelectedFileName.LastIndexOf("."), lsSelectedFileName.Length - lsSelectedFileName.LastIndexOf(".")), "")

                odoc_template.file_path_mac = lsTemplateLink
                odoc_template.file_path_pc = lsTemplateLink
                odoc_template.file_unc_path = lsSelectedPath

            Else

                Dim lsTreeInfo() = tvTemplate.SelectedNode.Value.Split("^")

                ' For this fixed type id, the node name (field 3) becomes the title unchanged. For
                ' any other type, the extension is stripped as above.
                If lsDoc_Type_ID = "00000016-0000-0000-0000-000000000000" Then
                    odoc_template.file_title = lsTreeInfo(3)
                Else
                    odoc_template.file_title = lsSelectedFileName.Replace(lsSelectedFileName.Substring(lsSelectedFileName.LastIndexOf("."), lsSelectedFileName.Length - lsSelectedFileName.LastIndexOf(".")), "")

                End If

                ' The name and all three path columns come from node fields 3 and 2.
                odoc_template.file_name = lsTreeInfo(3)

                odoc_template.file_path_mac = lsTreeInfo(2)
                odoc_template.file_path_pc = lsTreeInfo(2)

                odoc_template.file_unc_path = lsTreeInfo(2)

            End If

            ' The panel fields override the values set above. The folder panel uses the title box
            ' only for that fixed type id.
            If pnlTopControls.Style("display") = "block" Then  'if toplevel folder
                If lsDoc_Type_ID = "00000016-0000-0000-0000-000000000000" Then
                    odoc_template.file_title = txtTitle.Text
                Else
                    odoc_template.file_title = lsSelectedFileName.Replace(lsSelectedFileName.Substring(lsSelectedFileName.LastIndexOf("."), lsSelectedFileName.Length - lsSelectedFileName.LastIndexOf(".")), "")
                End If

                odoc_template.add_to_projects = CInt(chkAddToNewProjects.Checked) * -1
                odoc_template.is_invoice = 0
                odoc_template.is_system_folder = 0

                ' Set again from node field 2, so every panel branch stores the selected node's
                ' path.
                odoc_template.file_unc_path = tvTemplate.SelectedNode.Value.Split("^")(2)
                If lsDoc_Type_ID <> String.Empty Then
                    odoc_template.clc_file_type_id = Guid.Parse(lsDoc_Type_ID)
                End If
            Else

                If divDetails.Style("display") = "block" Then
                    odoc_template.file_title = txtTitle2.Text
                    odoc_template.file_description = txtDescription.Text
                    ' Both type columns come from the dropdown's selected item.
                    ' pref_document_type_id may be replaced again below when a type id is passed
                    ' in.
                    If Not ddCreate.SelectedItem Is Nothing Then

                        odoc_template.clc_file_type_id = Guid.Parse(ddCreate.SelectedItem.Value)
                    End If
                    If Not ddCreate.SelectedItem Is Nothing Then
                        odoc_template.pref_document_type_id = Guid.Parse(ddCreate.SelectedItem.Value)

                    End If


                    odoc_template.is_quick_doc = CInt(chkShowInQuickDoc.Checked) * -1
                    odoc_template.requires_contact_data = CInt(chkRequiresContactData.Checked) * -1
                    odoc_template.requires_project_data = CInt(chkRequiresProjectData.Checked) * -1
                    odoc_template.is_sequenced = CInt(chkUseSequenceNumber.Checked) * -1
                    odoc_template.restrict_users = CInt(chkRestrictUsers.Checked) * -1
                    odoc_template.unique_for_project = CInt(chkUniqueForProject.Checked) * -1
                    odoc_template.macro_created_file = CInt(chkRTFFieldSubstitution.Checked) * -1
                    odoc_template.file_unc_path = tvTemplate.SelectedNode.Value.Split("^")(2)
                    If chkUseSequenceNumber.Checked And txtSequence.Text <> "" Then
                        odoc_template.sequence_number = CInt(txtSequence.Text)
                    End If

                    odoc_template.is_invoice = 0
                    odoc_template.is_system_folder = 0
                ElseIf pnlInvoices.Style("display") = "block" Then
                    odoc_template.file_title = txtTitle3.Text
                    odoc_template.file_description = txtInvDescription.Text
                    odoc_template.is_invoice = 1
                    odoc_template.is_system_folder = 0

                    odoc_template.file_unc_path = tvTemplate.SelectedNode.Value.Split("^")(2)
                End If

            End If

            ' "None" (in any case) and "" both mean no parent. Any other value must be a GUID;
            ' otherwise Guid.Parse throws and the insert does not happen.
            If (hdnParentID.Value <> "" And hdnParentID.Value.ToUpper <> "NONE") Then

                odoc_template.parent_id = Guid.Parse(hdnParentID.Value)    'comes as GUID from page load.
            End If

            ' A passed-in type id wins over the dropdown value set in the file branch.
            If lsDoc_Type_ID <> "" Then
                odoc_template.pref_document_type_id = Guid.Parse(lsDoc_Type_ID)
            End If

            odoc_template.is_system_file = 0
            odoc_template.create_date = Now
            odoc_template.modify_date = Now

            ' This final test overrides every is_invoice value set above, so the flag matches
            ' whether a join id exists.
            If reportfile_join_id <> Nothing AndAlso reportfile_join_id <> Guid.Empty Then
                odoc_template.invoice_report_file_join_id = reportfile_join_id
                odoc_template.is_invoice = 1
            Else
                odoc_template.is_invoice = 0
            End If

            'Here save new doc template record.
            odoc_template.Insert_pref_document_template()


            ' After the insert, the warning is hidden and hdnPrefDocID holds the new id. A later
            ' save on the same selection therefore updates the row instead of inserting it again.
            lblMissingDoc.Visible = False
            hdnPrefDocID.Value = odoc_template.pref_document_template_id.ToString
            If reportfile_join_id <> Nothing AndAlso reportfile_join_id <> Guid.Empty Then

                ' The join row and its first report_file are inserted after the template row that
                ' references the join id. The report file takes the passed-in file name and is
                ' flagged as caller (1).
                Dim reportFile As New report_file_join
                reportFile.report_file_join_id = reportfile_join_id
                reportFile.description = "Invoice template record"
                reportFile.Insert_report_file_join()

                Dim reportResult As New report_file
                reportResult.report_file_id = Guid.NewGuid
                reportResult.name = lsSelectedFileName
                reportResult.is_caller = 1
                reportResult.report_file_join_id = reportfile_join_id
                reportResult.Insert_report_file()


            End If


        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Add a row for file/folder in report_file table
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub imgAddInvoice_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles imgAddInvoice.Click
        Try
            ' The template id is read before fp_SelectFile runs, because fp_SelectFile ends in
            ' ff_New, which overwrites hdnPrefDocID with the new row's id.
            Dim lsTemplateID As String = hdnPrefDocID.Value
            ' fp_SelectFile uploads the chosen file into the selected folder and returns its path.
            ' It returns Nothing when the selection is a file or nothing is selected; Nothing then
            ' makes Replace throw, and the empty Catch skips adding the invoice row.
            Dim lsFilePath = fp_SelectFile()
            lsFilePath = lsFilePath.Replace("/", "\")
            ' Takes the text after the last backslash. For "A\B\c.doc", LastIndexOf is 3 and
            ' Substring(4, 5) gives "c.doc".
            Dim lsFileName = lsFilePath.Substring(lsFilePath.LastIndexOf("\") + 1, lsFilePath.Length - lsFilePath.LastIndexOf("\") - 1)

            Dim invoice_report_file_join_id As String = ""

            'get invoice_report_file_join_id from pref_document_template
            Dim strSQL = "SELECT invoice_report_file_join_id FROM pref_document_template WHERE pref_document_template_id = '" & _
                Replace(lsTemplateID, "'", "''") & "';"

            ' An empty or non-GUID result makes Guid.Parse throw below, so no report_file row is
            ' added for a template that has no join.
            invoice_report_file_join_id = gf_ExecuteQueryScalar(strSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

            Dim reportFile As New report_file

            ' Add record

            reportFile.report_file_id = Guid.NewGuid()
            reportFile.name = lsFileName
            reportFile.report_file_join_id = Guid.Parse(invoice_report_file_join_id)
            reportFile.Insert_report_file()

            ' Reloads the grid for the same join so that the new row appears.
            fp_FillInvoiceGrid(invoice_report_file_join_id)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Writes only is_caller, as 1 for checked and 0 for unchecked, because CInt(True) is -1. Cell
    ''' 0 must hold the report_file id.
    ''' </summary>
    Private Sub gridInvoices_UpdateCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridInvoices.UpdateCommand
        Try
            Dim reportFile As New report_file

            reportFile.is_caller = CInt(CType(e.Item.FindControl("chkIsCaller"), CheckBox).Checked) * -1
            reportFile.Update_report_file(Guid.Parse(e.Item.Cells(0).Text))
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Tree Population"

    ''' <summary>
    ''' Builds the whole tree from the storage root on disk: one root node, then every subfolder
    ''' recursively and the files at each level. It does nothing when the local root folder does not
    ''' exist. Afterwards it selects the root unless chkDoc is "D", and refreshes the panels by
    ''' calling tvTemplate_SelectedNodeChanged with a Nothing sender.
    ''' </summary>
    Private Sub fp_PopulateRootLevel(Optional ByVal chkDoc As Char = "N"c)
        Try
            Dim rootPath As String = ViewState("StoragePathWin")
            Dim di As DirectoryInfo = New DirectoryInfo(TimeLockRegLic.ff_LocalPath(rootPath))

            If di.Exists Then

                Dim newNode As New TreeNode

                newNode.Text = "ElriTec Templates".Replace("ElriTec", gs_ProductMode)
                tvTemplate.Nodes.Add(newNode)

                ' Subfolders are added before the root's own files, so folders come before files
                ' under each node.
                FillChildNodes(rootPath, newNode)

                fill_SubChildNodes(rootPath, newNode)

                ' The root value follows the "type^extension^path^name^date^" layout with an empty
                ' size field. It can be set after the children are filled because each child's
                ' value is built from the child's own path.
                newNode.Value = "folder^" & di.Extension & "^" & rootPath & "^" & di.Name & "^" & di.CreationTime & "^"

                tvTemplate.Nodes(0).Expanded = True

                ' fp_SelectFile passes "D" so that the rebuilt tree does not select the root.
                If chkDoc <> "D" Then

                    tvTemplate.Nodes(0).Selected = True
                End If

                ' The Nothing sender also stores the root row's id in hdnMainParentID. When no
                ' node is selected, the handler returns at once.
                tvTemplate_SelectedNodeChanged(Nothing, Nothing)

            End If

        Catch ex As Exception
        End Try
    End Sub

    Private Sub fp_PopulateNodes(ByVal dt As DataTable, ByVal nodes As TreeNodeCollection)

    End Sub


    Private Sub fp_PopulateSubLevel(ByVal pParent_id As String, ByVal pParentNode As TreeNode)
        Try

        Catch ex As Exception
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Binds the invoice grid to every report_file row of one join, with is_system_file joined from
    ''' the template that owns that join. Grid cells 0, 6 and 7 depend on this column set.
    ''' </summary>
    Sub fp_FillInvoiceGrid(ByVal pinvoice_report_file_join_id As String)

        Try

            Dim strsql As String
            Dim dt As DataTable

            ' Customization for the report ID
            strsql = "SELECT report_file.*, pref_document_template.is_system_file FROM report_file LEFT JOIN pref_document_template ON report_file.report_file_join_id = pref_document_template.invoice_report_file_join_id WHERE report_file_join_id = '" & Replace(pinvoice_report_file_join_id, "'", "''") & "';"

            dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strsql)

            gridInvoices.DataSource = dt
            gridInvoices.DataBind()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Binds the template-type dropdown to pref_document_type. It inserts a blank first entry whose
    ''' value is Guid.Empty, giving the list an empty choice for templates without a type.
    ''' </summary>
    Private Sub fp_fillDropdowns()
        Try

            Dim drNew As DataRow
            Dim dt As DataTable

            Dim strsql = "Select [pref_document_type_id], [ext_type] FROM [pref_document_type];"

            dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strsql)

            ddCreate.DataTextField = "ext_type"
            ddCreate.DataValueField = "pref_document_type_id"
            ' Column 0 is pref_document_type_id and column 1 is ext_type, following the order of
            ' the SELECT.
            drNew = dt.NewRow
            drNew(0) = Guid.Empty
            drNew(1) = ""
            dt.Rows.InsertAt(drNew, 0)
            ddCreate.DataSource = dt
            ddCreate.DataBind()

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns False for DBNull and otherwise converts the value to Boolean, where a nonzero number
    ''' gives True. A value that cannot be converted, such as a non-numeric string, makes the Catch
    ''' return False.
    ''' </summary>
    Function ff_IsNull(ByVal objParam As Object) As Boolean
        Try
            If IsDBNull(objParam) Then
                Return False
            Else

                Return objParam
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts a folder record named pFolderName. With txtHiddenField "1" it becomes a top-level
    ''' entry with a Guid.Empty parent; otherwise it goes under the selected folder, or under the
    ''' parent of a selected file or invoice entry. It then rebuilds the tree and reselects. Only
    ''' the database record is created here.
    ''' </summary>
    Sub fp_AddNewRootFolder(ByVal pFolderName As String)
        Try

            Dim ldParentID As String = ""
            Dim ldSelectedValue As String = ""
            Dim strsql As String
            Dim doc_template As New pref_document_template

            If txtHiddenField.Text = "1" Then
                ldParentID = Guid.Empty.ToString
                doc_template.is_top_level = 1
            Else

                If tvTemplate.SelectedNode Is Nothing Then
                    Exit Sub
                End If

                ' The parent follows the visible panel. When the folder panel or the upper invoice
                ' panel alone is shown, the selected node is the parent; when the file panel or
                ' the lower invoice panel is shown, the selected node's parent is.
                If pnlTopControls.Style("display") = "block" Or (pnlInvoices.Style("display") = "block" And pnlInvoicesLower.Style("display") = "none") Then

                    ldParentID = pref_document_template.gf_GetIdFromPath(tvTemplate.SelectedNode.Value.Split("^")(2).Replace("/", "\"))
                    ldSelectedValue = tvTemplate.SelectedNode.ValuePath

                ElseIf divDetails.Style("display") = "block" Or pnlInvoicesLower.Style("display") = "block" Then

                    ldParentID = pref_document_template.gf_GetIdFromPath(tvTemplate.SelectedNode.Parent.Value.Split("^")(2).Replace("/", "\"))
                    ldSelectedValue = tvTemplate.SelectedNode.Parent.ValuePath

                End If

                doc_template.is_top_level = 0

                ' Getting the root folder as parent
                Dim selNode As TreeNode = tvTemplate.SelectedNode

                ' Walking up to the node with no parent reaches the tree root, whose stored id
                ' becomes root_level_id. TryParse leaves the field at Guid.Empty when the lookup
                ' returns no GUID.
                While Not selNode.Parent Is Nothing
                    selNode = selNode.Parent
                End While


                Guid.TryParse(pref_document_template.gf_GetIdFromPath(selNode.Value.Split("^")(2).Replace("/", "\")), doc_template.root_level_id)
            End If

            doc_template.pref_document_template_id = Guid.NewGuid()
            doc_template.ol_client_id = CInt(Session.Item("gs_ol_client"))
            doc_template.created_by_id = Guid.Parse(Session.Item("gs_user_id"))
            doc_template.sort_order = 0

            doc_template.file_title = pFolderName
            doc_template.add_to_projects = CInt(chkAddToNewProjects.Checked) * -1
            doc_template.pref_document_type_id = Session("constant_DocumentTypeFolder")
            ' If neither panel branch ran, ldParentID is still "", so Guid.Parse throws and
            ' nothing is inserted.
            doc_template.parent_id = Guid.Parse(ldParentID)


            ' ... to create the sort_order field, I will get the max value and add one since
            ' the sort_order is not defined in the screen
            strsql = "SELECT max(sort_order) FROM pref_document_template WHERE ol_client_id = 1;"

            ' The new sort order is one past the current maximum, so "7" gives 8; an empty result
            ' gives 1.
            Dim sort_order_max As String = gf_ExecuteQueryScalar(strsql, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

            If sort_order_max = "" Then
                doc_template.sort_order = 1
            Else
                doc_template.sort_order = CInt(sort_order_max) + 1
            End If

            doc_template.is_system_folder = 0
            doc_template.create_date = Now
            doc_template.modify_date = Now

            doc_template.Insert_pref_document_template()

            tvTemplate.Nodes.Clear()
            fp_PopulateRootLevel()

            ' Top-level entries are found with their id as the value path. Nested ones are found
            ' by appending the id to the parent's value path with "/", the TreeView's path
            ' separator.
            If txtHiddenField.Text = "1" Then
                ldSelectedValue = doc_template.pref_document_template_id.ToString()

                Dim mynode As TreeNode = tvTemplate.FindNode(ldSelectedValue)

                ' FindNode returns Nothing when no node matches, and setting Selected on Nothing
                ' then throws into the Catch.
                mynode.Selected = True

            Else
                ldSelectedValue = ldSelectedValue & "/" & doc_template.pref_document_template_id.ToString()

                fp_SelectNode(ldSelectedValue, False)
            End If

            ' Refreshes the panels; the Nothing sender also updates hdnMainParentID.
            tvTemplate_SelectedNodeChanged(Nothing, Nothing)

        Catch ex As Exception
        End Try
    End Sub

    Sub fp_SelectNode(ByVal lsValuePath As String, Optional ByVal pIsParent As Boolean = True)

    End Sub


    ''' <summary>
    ''' Resets the detail fields before a new node is shown, so values from the previous selection
    ''' cannot be carried into a save.
    ''' </summary>
    Sub fp_ClearControls()
        txtTitle.Text = ""
        txtTitle2.Text = ""
        txtTitle3.Text = ""

        txtDescription.Text = ""
        txtInvDescription.Text = ""
        ' Setting SelectedValue to Nothing clears the dropdown's selection.
        ddCreate.SelectedValue = Nothing
        txtModifyDate.Text = ""
        txtSize.Text = ""

        chkShowInQuickDoc.Checked = False
        chkRequiresContactData.Checked = False
        chkRequiresProjectData.Checked = False
        chkRestrictUsers.Checked = False
        chkRTFFieldSubstitution.Checked = False
        chkUniqueForProject.Checked = False
        chkUseSequenceNumber.Checked = False
    End Sub

    ''' <summary>
    ''' Saves the uploaded file into the selected folder, adds and selects a node for it, and
    ''' inserts its template record through ff_New. It then rebuilds the tree without selecting the
    ''' root. Returns the stored path, or Nothing when nothing is selected, when the selection is a
    ''' file, or when any step throws.
    ''' </summary>
    Function fp_SelectFile() As String

        Try

            If tvTemplate.SelectedNode Is Nothing Then
                Exit Function
            End If
            Dim ozState As New TreeViewState


            ' Save current tree state
            ozState.SaveTreeView(tvTemplate, Me.GetType().ToString())


            Dim lsPath As String

            If tvTemplate.SelectedNode IsNot Nothing Then
                If tvTemplate.SelectedNode.Value.Split("^")(0).ToUpper = "FILE" Then
                    Exit Function
                Else
                    ' Trailing separators are trimmed so that exactly one "/" joins the folder and
                    ' the name; "X\T\" and "a.doc" give "X\T/a.doc". Path.GetFileName drops any
                    ' client-side directory part of the uploaded name.
                    lsPath = tvTemplate.SelectedNode.Value.Split("^")(2).TrimEnd("\"c, "/"c) + "/" + Path.GetFileName(dlgFileUpload.FileName)
                End If
            Else
                lsPath = ViewState("StoragePathWin") & Path.GetFileName(dlgFileUpload.FileName)
            End If

            ' Separators are turned into backslashes only for the disk write; the node and the
            ' record keep the mixed form.
            dlgFileUpload.SaveAs(TimeLockRegLic.ff_LocalPath(lsPath.Replace("/", "\")))


            Dim node As New TreeNode


            node.Text = dlgFileUpload.FileName

            ' Uses the same layout as nodes built from disk, with the current time as the date, 0
            ' as the size and an empty field 1.
            node.Value = "File^^" & lsPath & "^" & node.Text & "^" & Now & "^0"

            tvTemplate.SelectedNode.ChildNodes.Add(node)

            node.Selected = True

            ' Must run before ff_New. With no stored row, it sets hdnParentID from the folder's
            ' path and shows the file panel, and ff_New reads both. The "dummy" sender leaves
            ' hdnMainParentID unchanged.
            tvTemplate_SelectedNodeChanged("dummy", Nothing)


            Dim lsExtension As String = System.IO.Path.GetExtension(node.Text)
            ' ".doc" splits into {"", "doc"}. An upload without an extension makes index 1 throw
            ' after the file is saved and the node added, but before the record is inserted.
            lsExtension = lsExtension.Split(".")(1)
            Dim lsDocPrefId = pref_document_type.gf_GetDocType(lsExtension, False)

            ff_New(False, node.Text, lsPath, lsDocPrefId)

            tvTemplate.Nodes.Clear()
            fp_PopulateRootLevel("D"c)
            'Restore Tree State
            ozState.RestoreTreeView(tvTemplate, Me.GetType().ToString())

            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "SelNode", "ApplyCssSelectNode('" + hdnSelnode.Value + "');", True)

            Return lsPath
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Replaces the selected file with the uploaded one. The new file goes into the same parent
    ''' folder, every template row whose file_unc_path equals the old path is repointed to the new
    ''' path, name and type, and the upload is saved. Folder selections are ignored.
    ''' </summary>
    Private Sub fpAttachFile()
        Try
            Dim ozState As New TreeViewState

            ' Save current tree state
            ozState.SaveTreeView(tvTemplate, Me.GetType().ToString())

            Dim lsOldPath As String
            Dim lsPath As String
            Dim lsExtension As String
            Dim lsQuery As String
            Dim lsDocPrefId As String

            If tvTemplate.SelectedNode IsNot Nothing Then
                If tvTemplate.SelectedNode.Value.Split("^")(0).ToUpper <> "FILE" Then
                    Exit Sub
                Else

                    lsOldPath = tvTemplate.SelectedNode.Value.Split("^")(2)
                    ' The new path lies in the selected file's parent folder and is joined with a
                    ' backslash.
                    lsPath = tvTemplate.SelectedNode.Parent.Value.Split("^")(2) + "\" + Path.GetFileName(dlgFileUpload.FileName)

                    Dim treeFile As New FileInfo(dlgFileUpload.FileName)
                    lsExtension = treeFile.Extension()

                    ' Takes the extension without its dot, so ".xlsx" gives "xlsx". The same id is
                    ' written to both type columns.
                    lsDocPrefId = pref_document_type.gf_GetDocType(lsExtension.Split(".")(1), False)
                    ''Update pref_document_template
                    lsQuery = "UPDATE pref_document_template SET file_unc_path='" & Replace(lsPath, "'", "''") & "',file_name='" & Replace(dlgFileUpload.FileName, "'", "''") & "'  ,pref_document_type_id='" & Replace(lsDocPrefId, "'", "''") & "',clc_file_type_id='" & Replace(lsDocPrefId, "'", "''") & "'  where file_unc_path='" & Replace(lsOldPath, "'", "''") & "';"
                    gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), lsQuery)


                    ' The rows are updated before the upload is written, so a failing SaveAs
                    ' leaves them pointing at the new path.
                    dlgFileUpload.SaveAs(TimeLockRegLic.ff_LocalPath(lsPath))


                    tvTemplate.Nodes.Clear()
                    fp_PopulateRootLevel()
                    'Restore Tree State
                    ozState.RestoreTreeView(tvTemplate, Me.GetType().ToString())

                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Detaches the selected file from its records by setting file_unc_path to NULL wherever it
    ''' equals the node's path. The file on disk is left in place and the tree is rebuilt. Folder
    ''' selections are ignored.
    ''' </summary>
    Private Sub fpClearFile()
        Try

            Dim lsOldPath As String
            Dim lsDocPrefId As String

            Dim lsQuery As String
            If tvTemplate.SelectedNode IsNot Nothing Then
                If tvTemplate.SelectedNode.Value.Split("^")(0).ToUpper <> "FILE" Then
                    Exit Sub
                Else

                    lsOldPath = tvTemplate.SelectedNode.Value.Split("^")(2)
                    lsDocPrefId = pref_document_type.gf_GetDocType("Folder", True)

                    ''Update pref_document_template
                    lsQuery = "UPDATE pref_document_template SET file_unc_path=NULL where file_unc_path='" & Replace(lsOldPath, "'", "''") & "';"
                    gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), lsQuery)

                    tvTemplate.Nodes.Clear()
                    fp_PopulateRootLevel()

                End If
            End If


        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Adds a node for each visible subdirectory of pPath. For each one it recurses and then adds
    ''' that folder's files, so the whole folder tree under pPath is built depth-first.
    ''' </summary>
    Private Sub FillChildNodes(ByVal pPath As String, ByVal node As TreeNode)
        Try
            'Fill with directories
            Dim rootDirectory As DirectoryInfo
            Dim dirInfo As DirectoryInfo = New DirectoryInfo(TimeLockRegLic.ff_LocalPath(pPath))

            For Each rootDirectory In dirInfo.GetDirectories
                ' Attributes are compared for exact equality, so only folders whose attributes are
                ' exactly Directory|Hidden or exactly Hidden are skipped.
                If rootDirectory.Attributes = (FileAttributes.Directory Or FileAttributes.Hidden) Then
                    ' Do not want the FileFolder to be shown to the user
                ElseIf rootDirectory.Attributes = FileAttributes.Hidden Then
                    ' Do not want the FileFolder to be shown to the user
                Else
                    Dim newNode As TreeNode = New TreeNode(rootDirectory.Name)

                    ' displaying the color scheme for templates
                    If ViewState("ShowDocColorScheme") = True Then
                        ' A folder whose full path is not in dtUNCPath is shown in green. The
                        ' stored paths were turned into backslashes so that they match FullName.
                        If Not CheckNodeIsSaved(newNode, rootDirectory.FullName, True, dtUNCPath) Then
                            newNode.Text = "<FONT COLOR='green'>" & rootDirectory.Name & "</FONT>"
                        Else
                            newNode.Text = rootDirectory.Name
                        End If
                    Else
                        newNode.Text = rootDirectory.Name
                    End If

                    ' Node value layout: type, empty extension, full path, name, creation time and
                    ' size "0".
                    newNode.Value = "folder^^" & rootDirectory.FullName & "^" & rootDirectory.Name & "^" & rootDirectory.CreationTime & "^" & "0"

                    node.ChildNodes.Add(newNode)

                    FillChildNodes(pPath & "\" & rootDirectory.Name, newNode)

                    fill_SubChildNodes(rootDirectory.FullName, newNode)

                End If
            Next

        Catch ex As Exception
        End Try
    End Sub

    'FILES SECTION
    Private Sub fill_SubChildNodes(ByVal pPath As String, ByVal node As TreeNode)

        ' Adds one node per visible file directly in pPath, without recursing; FillChildNodes
        ' handles the subfolders.
        Try

            ' Fill with files
            Dim myDirInfo As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(pPath))

            If myDirInfo.Exists Then 'in case file was moved out of folder
                Dim rootFile As FileInfo

                For Each rootFile In myDirInfo.GetFiles

                    'To hide system files like 'desktop.ini','thumb.db' etc...
                    If rootFile.Attributes = (FileAttributes.Hidden Or FileAttributes.Archive) Then

                    ElseIf rootFile.Attributes = FileAttributes.Hidden Then

                    Else
                        ' As with folders, only files whose attributes are exactly Hidden|Archive
                        ' or exactly Hidden are skipped. A file with other attributes alongside
                        ' these is still listed.
                        Dim newNode As TreeNode = New TreeNode(rootFile.Name)

                        ' displaying the color scheme for templates
                        If ViewState("ShowDocColorScheme") = True Then
                            If Not CheckNodeIsSaved(newNode, rootFile.FullName, True, dtUNCPath) Then
                                newNode.Text = "<FONT COLOR='green'>" & rootFile.Name & "</FONT>"
                            Else
                                newNode.Text = rootFile.Name
                            End If
                        Else
                            newNode.Text = rootFile.Name
                        End If

                        ' Files carry their extension, dot included, in field 1 and their byte
                        ' length in field 5, which the detail panel shows as the size.
                        newNode.Value = "file^" & rootFile.Extension() & "^" & rootFile.FullName & "^" & rootFile.Name & "^" & rootFile.CreationTime & "^" & rootFile.Length
                        node.ChildNodes.Add(newNode)
                    End If
                Next
            End If


        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Hides all four detail panels, then shows the ones for pType: 1 shows the folder panel, 2 the
    ''' file details and 3 both invoice panels. Any other value leaves all of them hidden. The
    ''' styles persist across postbacks and decide which fields the save, insert and add-folder code
    ''' reads.
    ''' </summary>
    Private Sub fp_HideShowControls(ByVal pType As Short)
        Try
            pnlInvoices.Style.Add("display", "none")
            pnlInvoicesLower.Style.Add("display", "none")
            pnlTopControls.Style.Add("display", "none")
            divDetails.Style.Add("display", "none")

            Select Case pType
                Case 1 ' Folder (Root folder and other folders)
                    pnlTopControls.Style.Add("display", "block")

                Case 2 ' File
                    divDetails.Style.Add("display", "block")

                Case 3 ' Labels and Envelopes
                    pnlInvoices.Style.Add("display", "block")
                    pnlInvoicesLower.Style.Add("display", "block")

            End Select
        Catch ex As Exception
        End Try
    End Sub

    Private Sub UploadImage()

        Try

            If Not dlgFileUpload.FileName = "" Then
                ' Path.GetFileName keeps only the file name, so the upload lands directly in the
                ' application's imgs folder.
                dlgFileUpload.SaveAs(Server.MapPath("imgs\") & Path.GetFileName(dlgFileUpload.FileName))
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Uploads through fp_SelectFile, which also inserts the record. A Nothing result from it means
    ''' no upload took place.
    ''' </summary>
    Protected Sub btnUploadDoc_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUploadDoc.Click
        Try
            If tvTemplate.SelectedNode Is Nothing Then
                Exit Sub
            End If

            Dim lsPath = fp_SelectFile()

            Dim lsFileName As String
            Dim lsExtension As String
            Dim lsDocTypeID As String

            If lsPath = Nothing Then Exit Sub

            lsPath = lsPath.Replace("/", "\")
            lsFileName = lsPath.Substring(lsPath.LastIndexOf("\") + 1, lsPath.Length - lsPath.LastIndexOf("\") - 1)
            lsExtension = lsFileName.Substring(lsFileName.LastIndexOf(".") + 1, lsFileName.Length - lsFileName.LastIndexOf(".") - 1)
            lsDocTypeID = pref_document_type.gf_GetDocType(lsExtension, False)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Creates a folder named by hdnNewFolder directly under the storage root. It checks that the
    ''' path stays inside the root, adds and selects a node, creates the directory and inserts the
    ''' folder's record with no parent.
    ''' </summary>
    Protected Sub cmdAddRoot_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdAddRoot.Click
        Try
            Dim lsPath As String = ViewState("StoragePathWin") & hdnNewFolder.Value
            lsPath = lsPath.Replace("/", "\")

            ' Rejects names that would resolve outside the storage root, such as "..\x", before
            ' any node or directory is created.
            If Not fp_IsWithinFolder(CStr(ViewState("StoragePathWin")), lsPath) Then
                Exit Sub
            End If

            Dim lsFileName = lsPath.Substring(lsPath.LastIndexOf("\") + 1, lsPath.Length - lsPath.LastIndexOf("\") - 1)
            ' For a folder name without a dot, LastIndexOf is -1, so Substring(0, length) returns
            ' the whole name and "Letters" stays "Letters". When the name has a dot, only the part
            ' after the last dot is passed on.
            Dim lsExtension = lsFileName.Substring(lsFileName.LastIndexOf(".") + 1, lsFileName.Length - lsFileName.LastIndexOf(".") - 1)
            Dim lsDocTypeID = pref_document_type.gf_GetDocType(lsExtension, True)

            Dim node As New TreeNode

            node.Text = hdnNewFolder.Value
            node.Value = "folder^^" & lsPath & "^" & hdnNewFolder.Value & "^" & Now & "^" & "0"
            tvTemplate.Nodes.Item(0).ChildNodes.Add(node)
            node.Selected = True

            ' Runs before hdnParentID is set below, because the handler derives the parent from
            ' the root's path. The assignment after it makes ff_New store no parent.
            tvTemplate_SelectedNodeChanged("dummy", Nothing)

            ' The directory is created after the node is added; if creating it fails, the Catch
            ' skips the insert.
            Directory.CreateDirectory(TimeLockRegLic.ff_LocalPath(lsPath))
            hdnParentID.Value = "None"
            ff_New(False, lsFileName, lsPath, lsDocTypeID)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Add a sub-folder to the selected node and create a physical folder
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub cmdAddChild_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdAddChild.Click
        Try
            If tvTemplate.SelectedNode Is Nothing Then
                Exit Sub
            End If

            ' The root and file nodes cannot take children here; top-level folders are added by
            ' cmdAddRoot_Click.
            If tvTemplate.Nodes.Item(0).Selected Then
                Exit Sub
            End If

            If tvTemplate.SelectedNode IsNot Nothing Then
                If tvTemplate.SelectedNode.Value.Split("^")(0).ToUpper = "FILE" Then
                    Exit Sub
                End If
            End If

            Dim lsPath As String = tvTemplate.SelectedNode.Value.Split("^")(2) & "/" & hdnNewFolder.Value
            ' This parent id is replaced when tvTemplate_SelectedNodeChanged runs below for the
            ' new node, because that handler looks the parent up again from its backslash path.
            hdnParentID.Value = pref_document_template.gf_GetIdFromPath(tvTemplate.SelectedNode.Value.Split("^")(2))

            lsPath = lsPath.Replace("/", "\")

            ' The new path must resolve below the selected folder, so names such as "..\x" are
            ' refused before any node or directory is created.
            If Not fp_IsWithinFolder(tvTemplate.SelectedNode.Value.Split("^")(2).Replace("/", "\"), lsPath) Then
                Exit Sub
            End If

            Dim lsFileName = lsPath.Substring(lsPath.LastIndexOf("\") + 1, lsPath.Length - lsPath.LastIndexOf("\") - 1)

            Dim lsExtension = lsFileName.Substring(lsFileName.LastIndexOf(".") + 1, lsFileName.Length - lsFileName.LastIndexOf(".") - 1)

            Dim lsDocTypeID = pref_document_type.gf_GetDocType(lsExtension, True)

            Dim node As New TreeNode
            node.Text = hdnNewFolder.Value
            node.Value = "folder^^" & lsPath & "^" & hdnNewFolder.Value & "^" & Now & "^" & "0"
            tvTemplate.SelectedNode.ChildNodes.Add(node)

            node.Selected = True

            tvTemplate_SelectedNodeChanged("dummy", Nothing)

            Directory.CreateDirectory(TimeLockRegLic.ff_LocalPath(lsPath))

            ff_New(False, lsFileName, lsPath, lsDocTypeID)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Resolves both paths to absolute form, which applies any ".." segments, and checks, ignoring
    ''' case, that the path starts with the base plus a trailing separator. For base "D:\Tpl",
    ''' "D:\Tpl\A" passes while "D:\Tpl2\A" and "D:\Tpl\..\A" fail. An empty base resolves to the
    ''' current directory.
    ''' </summary>
    Private Function fp_IsWithinFolder(ByVal pBaseFolder As String, ByVal pPath As String) As Boolean
        Dim lsBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(pBaseFolder), ".", TimeLockRegLic.ff_LocalPath(pBaseFolder)))
        Dim lsFull As String = Path.GetFullPath(TimeLockRegLic.ff_LocalPath(pPath))
        If Not lsBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            lsBase &= Path.DirectorySeparatorChar
        End If
        Return lsFull.StartsWith(lsBase, StringComparison.OrdinalIgnoreCase)
    End Function

    Protected Sub lnkClearFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkClearFile.Click
        fpClearFile()

    End Sub

    ''' <summary>
    ''' Scans the template folders on disk and inserts a record for every folder and file that is
    ''' not yet stored.
    ''' </summary>
    Protected Sub lnkSaveAllTemplates_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSaveAllTemplates.Click

        Dim lsPath = Document.DocumentPath(Session("pid"), 1)
        fp_GetPhysicalParentFolders(lsPath)

    End Sub

    ''' <summary>
    ''' Walks the top-level folders under pPath. Each folder is saved before its subfolders and
    ''' files, so fp_SaveAllDocuments can find the parent row by path when it saves the children.
    ''' </summary>
    Private Sub fp_GetPhysicalParentFolders(ByVal pPath As String)
        Dim di As DirectoryInfo = New DirectoryInfo(TimeLockRegLic.ff_LocalPath(pPath))
        Dim isSystemFolder As Boolean
        Dim systemFolders As String
        For Each SubFolder As DirectoryInfo In di.GetDirectories
            isSystemFolder = False

            systemFolders = "Labels Envelopes Monarch Invoices General"
            ' Contains is a substring test on this one string, so "Invoices" matches. A matching
            ' top-level folder and the files directly inside it are stored as system items; its
            ' subfolders are not.
            If systemFolders.Contains(SubFolder.Name) Then
                isSystemFolder = True
            End If
            ' The parent path is the full path with "\" plus the name removed, so "D:\T\Labels"
            ' gives "D:\T".
            fp_SaveAllDocuments(SubFolder.Name, SubFolder.CreationTime, SubFolder.FullName.Replace("/", "\"), SubFolder.FullName.Replace("/", "\").Replace("\" + SubFolder.Name, ""), "Folder", isSystemFolder)

            fp_GetPhysicalSubFolders(SubFolder.FullName.Replace("/", "\"))
            fp_GetFiles(SubFolder.FullName.Replace("/", "\"), isSystemFolder)

        Next
    End Sub

    ''' <summary>
    ''' Saves each subfolder, then its files, then recurses, so every parent row exists before its
    ''' children look it up.
    ''' </summary>
    Private Sub fp_GetPhysicalSubFolders(ByVal pPath As String)
        Dim di As DirectoryInfo = New DirectoryInfo(TimeLockRegLic.ff_LocalPath(pPath))

        For Each SubFolder As DirectoryInfo In di.GetDirectories
            fp_SaveAllDocuments(SubFolder.Name, SubFolder.CreationTime, SubFolder.FullName.Replace("/", "\"), SubFolder.FullName.Replace("/", "\").Replace("\" + SubFolder.Name, ""), "Folder")

            fp_GetFiles(SubFolder.FullName.Replace("/", "\"))

            fp_GetPhysicalSubFolders(SubFolder.FullName.Replace("/", "\"))

        Next
    End Sub

    ''' <summary>
    ''' Saves every file directly in pPath, marking them as system files when isSystemFile is set.
    ''' </summary>
    Private Sub fp_GetFiles(ByVal pPath As String, Optional ByVal isSystemFile As Boolean = False)
        Try
            Dim SubFolder As DirectoryInfo
            Dim isSystemFileFolder As Boolean = False

            If isSystemFile Then
                isSystemFileFolder = True
            End If

            SubFolder = New DirectoryInfo(TimeLockRegLic.ff_LocalPath(pPath))

            For Each RootFile As FileInfo In SubFolder.GetFiles
                Dim newnode As New TreeNode(RootFile.Name)

                fp_SaveAllDocuments(RootFile.Name, RootFile.CreationTime, RootFile.FullName.Replace("/", "\"), RootFile.FullName.Replace("/", "\").Replace("\" + RootFile.Name, ""), "File", isSystemFileFolder)

            Next
        Catch ex As Exception
        End Try
    End Sub

    ' Save a file or folder in the table pref_document_template if it is not saved yet
    Private Sub fp_SaveAllDocuments(ByVal docName As String, ByVal docDate As DateTime, ByVal fileUncPath As String, ByVal parentPath As String, ByVal docType As String, Optional ByVal isSystemFileFolder As Boolean = False)
        ' Inserts a pref_document_template row for one file or folder found on disk, unless its
        ' path is already stored. The title, type, system flag and parent are derived from the
        ' arguments.
        Try
            Dim tNode As New TreeNode(docName)

            Dim lsDocTypeID As String
            Dim lsExtension As String
            Dim lsParentID As String
            Dim lsFilePath As String

            lsFilePath = fileUncPath

            tNode.Value = docType & "^^" & fileUncPath & "^" & docName & "^" & docDate & "^0"

            lblMissingDoc.Visible = False

            ' dtUNCPath was loaded once during Page_Load, so only items stored before this request
            ' are skipped. Each path is visited once during a scan, so a single run does not
            ' insert the same path twice.
            If CheckNodeIsSaved(tNode, fileUncPath, False, dtUNCPath) Then
                ' No need to save because the file/folder already exist
                Exit Sub
            End If

            ' Save doc template record here
            Dim doc_template As New pref_document_template

            doc_template.pref_document_template_id = Guid.NewGuid
            doc_template.file_name = docName
            doc_template.create_date = DateTime.Now
            doc_template.modify_date = docDate

            If docType = "File" Then ' Remove the extension from the file_title field
                ' The extension is stripped as in ff_New, so "memo.doc" gives "memo". A file name
                ' without a dot makes Substring throw, and the Catch skips that file.
                doc_template.file_title = docName.Replace(docName.Substring(docName.LastIndexOf("."), docName.Length - docName.LastIndexOf(".")), "")
            Else
                doc_template.file_title = docName
            End If

            doc_template.add_to_projects = 1 ' It's a requirement
            doc_template.ol_client_id = CInt(Session.Item("gs_ol_client"))
            doc_template.created_by_id = Guid.Parse(Session.Item("gs_user_id"))
            doc_template.modified_by_id = Guid.Parse(Session.Item("gs_user_id"))
            doc_template.file_name = docName

            doc_template.file_unc_path = lsFilePath.Replace("/", "\")
            doc_template.sort_order = 0

            ' Folders set is_system_folder and files set is_system_file. Folders require both
            ' project and contact data, while files require only contact data.
            If docType = "Folder" Then
                If isSystemFileFolder Then
                    doc_template.is_system_folder = 1
                Else
                    doc_template.is_system_folder = 0
                End If
                doc_template.requires_project_data = 1
                doc_template.requires_contact_data = 1

                lsDocTypeID = pref_document_type.gf_GetDocType(docType, True)
            Else
                If isSystemFileFolder Then
                    doc_template.is_system_file = 1
                Else
                    doc_template.is_system_file = 0
                End If
                doc_template.requires_project_data = 0
                doc_template.requires_contact_data = 1

                Dim docFile As New FileInfo(doc_template.file_name)

                lsExtension = docFile.Extension

                ' Without an extension, the whole name is used to look up the type.
                If lsExtension <> "" Then
                    lsDocTypeID = pref_document_type.gf_GetDocType(lsExtension.Split(".")(1), False)
                Else
                    lsDocTypeID = pref_document_type.gf_GetDocType(docName, False)
                End If

            End If

            ' A type lookup that does not return a GUID makes Guid.Parse throw, and the item is
            ' skipped.
            doc_template.clc_file_type_id = Guid.Parse(lsDocTypeID)

            doc_template.pref_document_type_id = Guid.Parse(lsDocTypeID)
            doc_template.restrict_users = 0 ' Set this value to 0 because it's not being used
            doc_template.macro_created_file = 0 ' Set this value to 0 because it's not being used
            doc_template.unique_for_project = 0 ' Set this value to 0 because it's not being used
            doc_template.is_quick_doc = 0 ' It's a requirement

            doc_template.file_path_pc = doc_template.file_unc_path ' Save the windows path in this field

            ' The parent row is found by an exact file_unc_path match on the backslash form. When
            ' none is found, the row is inserted without a parent_id.
            lsParentID = "SELECT pref_document_template_id FROM pref_document_template WHERE file_unc_path='" & parentPath.Replace("/", "\").Replace("'", "''") & "';"

            lsParentID = gf_ExecuteQueryScalar(lsParentID, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

            If lsParentID <> "" Then
                doc_template.parent_id = Guid.Parse(lsParentID)
            End If

            doc_template.Insert_pref_document_template()

            doc_template = Nothing

            lblMissingDoc.Visible = False


        Catch ex As Exception
        End Try

    End Sub

    ' Check if the path is already saved
    Private Function CheckNodeIsSaved(ByVal node As TreeNode, Optional ByVal fileUncPath As String = "", Optional ByVal checkForColorScheme As Boolean = False, Optional ByRef dt As DataTable = Nothing) As Boolean

        Try

            ' Looks for a row whose file_unc_path equals fileUncPath exactly, doubling single
            ' quotes for the Select filter syntax. A missing or empty table gives False, so every
            ' item counts as unsaved; an exception also ends in the default False.
            If Not (dt Is Nothing) AndAlso dt.Rows.Count > 0 Then

                Dim results As DataRow() = dt.Select("file_unc_path = '" & fileUncPath.Replace("'", "''").ToString & "'")

                If Not (results Is Nothing) AndAlso results.Length > 0 Then
                    Return True
                Else
                    Return False
                End If

            Else
                Return False
            End If

        Catch ex As Exception
        End Try

    End Function

#Region "File UNC Path List"
    ''' <summary>
    ''' Loads every non-null file_unc_path from both document and pref_document_template into
    ''' dtUNCPath. Slashes are turned into backslashes so the paths compare equal to FileInfo and
    ''' DirectoryInfo FullName values. If the query throws, the field keeps the empty table it was
    ''' initialised with.
    ''' </summary>
    Private Sub fp_GetFileUNCPaths()
        Dim strsql As String

        Try

            ' Get FileUNCPaths from document and pref_document_template
            strsql = "SELECT replace(file_unc_path,'/','\') AS file_Unc_path FROM document where file_unc_path is not null"
            strsql = strsql & " Union all "
            strsql = strsql & "SELECT replace(file_unc_path,'/','\') AS file_Unc_path FROM pref_document_template WHERE file_unc_path is not null;"

            dtUNCPath = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strsql)


        Catch ex As Exception
        End Try

    End Sub

#End Region


End Class
