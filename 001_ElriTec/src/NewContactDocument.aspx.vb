Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Builds and serves the page that creates a new document for a project or a contact, either by
''' copying a template chosen from a tree or by attaching, duplicating or linking files and folders
''' the user supplies. Page_Load fills the template trees, the quick-document list, the project
''' folder tree and the contact list on first load, and afterwards routes client postbacks by event
''' name to the attach, save and create routines. Every save path builds a Document record, links it
''' to the project through document_project, stores its id in ViewState("docId") and only then calls
''' AssignDocumentContact, which writes the contacts held in ViewState("dt_Contact"). Hidden fields
''' carry state between browser and server: Hidden_Project_Name holds "id|.id", node values hold
''' "kind^ext^path^name^created^length", and hdnDocType picks the save routine. Most routines
''' swallow exceptions, so a failure part-way leaves whatever was already inserted or copied and
''' gives the user no message.
''' </summary>
Public Class NewContactDocument
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Scratch DataSet that several tree-filling methods overwrite and then reset to Nothing, so no
    ''' value in it survives from one method to the next.
    ''' </summary>
    Dim dataset As New DataSet
    ''' <summary>
    ''' Recreated inside each method that queries through it; no connection is kept on the page
    ''' instance between calls.
    ''' </summary>
    Dim sqlnative As SQLNative
    ''' <summary>
    ''' SQL text buffer shared by the tree-filling methods and cleared after use.
    ''' </summary>
    Dim sql_data As String = String.Empty
    ''' <summary>
    ''' Working copy of the pending contact list. A new page instance starts it empty, so methods
    ''' that need the current list reload it from ViewState("dt_Contact") first.
    ''' </summary>
    Dim dtContact As New DataTable
    ''' <summary>
    ''' Page-level SQL buffer used by fp_GetDatForAjaxSearch for both of its project queries.
    ''' </summary>
    Dim ls_sql As String = ""
    ''' <summary>
    ''' File paths already recorded as documents or templates. FillChildNodes and fill_SubChildNodes
    ''' read it to color unsaved nodes, so it must be loaded before any tree is built.
    ''' </summary>
    Dim dtUNCPath As New DataTable
    ''' <summary>
    ''' Runs on every request: validates the session, prepares dialog and color state, fills all
    ''' lists on the first load, and on postbacks dispatches by the posted event name.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' A session whose stored ID differs from the live SessionID is treated as expired; the
            ' timeout text is written and the response ends, so nothing below runs for that
            ' request.
            If (Session("ID") <> Session.SessionID) Then
                Me.MaintainScrollPositionOnPostBack = False
                gp_DisplaySessionTimeOutMessage()
                Response.Write(gs_SessionExpireMessageRoot)
                Response.End()
            End If

            JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
            JS.RegisterHiddenField("hdnMode", gs_ProductMode)
            ' Any selected node in the project structure tree means the folder-choice dialog was
            ' open, so the startup script below reopens it after the round trip.
            If tvProjectStructure.SelectedNode IsNot Nothing Then
                hdnChekDialogState.Value = "true"
            Else
                hdnChekDialogState.Value = "false"
            End If
            If hdnChekDialogState.Value = "true" Then
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "opendialog", "reOpenDocStructureDialog();", True)
            End If
            ' Read once per request; FillChildNodes, fill_SubChildNodes and fp_showquick_docs all
            ' check this flag before adding color markup to node text.
            Me.ViewState("ShowDocColorScheme") = Document.Show_document_colorScheme(Session("gs_user_id").ToString())
            If Me.ViewState("ShowDocColorScheme") = True Then
                ' Must come before fp_PopulateRootLevel and fp_project_docs, which compare every
                ' folder and file against dtUNCPath while they build nodes.
                fp_GetFileUNCPaths()
            End If
            ' First load only: set defaults from the query string and session, then fill every
            ' tree and list.
            If (Not IsPostBack) Then
                rd_Dateoption.Items(0).Selected = True
                hdnDateoption.Value = "0"
                ' Project values carried in the session are kept only when the page was opened
                ' from the project page; any other caller starts without a project.
                If Request.QueryString("Page") <> "Project" Then
                    Session("pid") = Nothing
                    Session("pnum") = Nothing
                    Session("pname") = Nothing
                End If
                ' pass_id holds "docPath^templateRoot"; part 0 becomes the document folder and
                ' part 1 is used by fp_PopulateRootLevel as the template root.
                If Request.QueryString("pass_id") IsNot Nothing Then
                    hdnDocPath.Value = Request.QueryString("pass_id").Split("^")(0)
                End If

                ' Without a docId the page creates a new document; with one, the id is kept in
                ' ViewState for later contact handling.
                If Request.QueryString("docId") = Nothing Then

                    ' Project page without a contact: the hidden project fields are set to the
                    ' session project id in the "id|.id" form that later code splits on "|".
                    If Request.QueryString("Page") = "Project" And Session("contactid") = Nothing Then
                        Hidden_Project_Number.Value = Session("pid")
                        Hidden_Project_Name.Value = Session("pid") & "|." & Session("pid")
                        ' Clears any leftover upload folder from an earlier visit so a later Save
                        ' does not pick up stale files.
                        If System.IO.Directory.Exists(TimeLockRegLic.ff_LocalPath(hdnDocPath.Value & "_Temp")) Then
                            Directory.Delete(TimeLockRegLic.ff_LocalPath(hdnDocPath.Value & "_Temp"), True)
                        End If
                    End If
                Else
                    ViewState("docId") = Request.QueryString("docId")
                End If
                'If Date is coming from page let's show it

                If Not Session("ClientDate") Is Nothing Then
                    txt_date.Text = Session("ClientDate")
                Else
                    txt_date.Text = DateTime.Now
                End If

                ' Contact mode: the contact becomes the first, default row of the pending contact
                ' list, and the document folder switches to the contact's own folder.
                If Not Session("contactid") Is Nothing Then
                    hdn_contact.Value = Session("contactid")
                    'Add Default Contact
                    AddTemporaryContact()

                    hdnDocPath.Value = Document.get_DocumentPath(Session("contactid").ToString, 2)
                    ' Turns the base path into the contact folder; for a base of "Docs/Contacts/"
                    ' and contact 42 this yields "Docs\Contacts\C42\".
                    hdnDocPath.Value = hdnDocPath.Value.Replace("/", "\") & "C" & hdn_contact.Value & "\"
                    If System.IO.Directory.Exists(TimeLockRegLic.ff_LocalPath(hdnDocPath.Value & "_Temp")) Then
                        Directory.Delete(TimeLockRegLic.ff_LocalPath(hdnDocPath.Value & "_Temp"), True)
                    End If
                End If
                ' Order matters: the contact dropdown and trees are filled first, then the AJAX
                ' search sources, and only then is the project set from session or query string
                ' before fp_project_docs builds the project folder tree.
                fp_Fill_Project_Contact_Dropdownlist()
                fp_PopulateRootLevel()
                fp_showquick_docs()
                fp_populate_ddtype()
                'This method sets Ajax serch data sources
                fp_GetDatForAjaxSearch()
                ' Repeats the project assignment for the project page so the visible number and
                ' name boxes match the hidden id.
                If Session("pid") IsNot Nothing Then
                    If Request.QueryString("Page") = "Project" And Session("Contactid") = Nothing Then
                        Hidden_Project_Name.Value = Session("pid") & "|." & Session("pid")
                        txt_Project_Number.Text = Session("pnum")
                        txt_Project_Name.Text = Session("pname")
                    End If
                End If

                ' projectId is "id^number^name"; for "abc^P-10^Bridge" the hidden value becomes
                ' "abc|.abc", the number box "P-10" and the name box "Bridge".
                If Request.QueryString("projectId") IsNot Nothing Then
                    If Request.QueryString("projectId").ToString() <> "" Then
                        Hidden_Project_Name.Value = Request.QueryString("projectId").Split("^")(0) & "|." & Request.QueryString("projectId").Split("^")(0)
                        txt_Project_Number.Text = Request.QueryString("projectId").Split("^")(1)
                        txt_Project_Name.Text = Request.QueryString("projectId").Split("^")(2)
                    End If
                End If
                ' Loads the link path that ff_DocPath returns, then builds the project folder tree
                ' for the chosen project.
                fp_getDefaultDocLinkPath()
                Call fp_project_docs("Project")

            Else
                ' Each postback starts with the unsaved warning hidden; it reappears only if a
                ' save or bind on this request fails to find its template.
                lblDocIsUnsaved.Visible = False
            End If
            ' Takes the culture-specific formatting off the date box so server code reads a plain
            ' date; NewContactDocument_PreRender puts it back before rendering.
            gf_RemoveFormat(AOCulture.Format.DateFormat, txt_date)

            If Page.IsPostBack Then

                ' Client script posts named events; each name below maps to one action, and after
                ' any of them the project tree and contact dropdown are rebuilt so they reflect
                ' the current project.
                If Not IsNothing(Request.Form(postEventSourceID)) Then

                    ' Uploads the chosen file into a fresh _Temp folder; the user confirms it
                    ' later with Save_Attach_Document.
                    If Request.Form(postEventSourceID).Trim() = "Attach_Document" Then

                        fp_AttachFiles()
                    End If
                    If Request.Form(postEventSourceID).Trim() = "Save_Attach_Document" Then

                        ' Moves, copies or links the staged item according to the selected option
                        ' text, for example "Move File" or "Link Folder".
                        Call Save_AttachmentDocument(rb_attachfolders.SelectedItem.Text)
                    End If
                    ' Rebuilds the project folder tree when the project changes on the client and
                    ' keeps the dialog marked open.
                    If Request.Form(postEventSourceID).Trim() = "LoadProjectStructure" Then
                        fp_project_docs("Client")
                        hdnChekDialogState.Value = "true"
                    End If
                    ' Creates the document inside the contact's folder instead of a project
                    ' folder.
                    If Request.Form(postEventSourceID).Trim() = "CreateContactDoc" Then
                        Call CreateContactDocument()

                    End If
                    ' Runs after whichever action above, so for LoadProjectStructure the project
                    ' tree is built twice on that request.
                    fp_project_docs("Client")
                    fp_Fill_Project_Contact_Dropdownlist()
                End If
            End If
        Catch ex As Exception
        Finally
            ' Runs even when Response.End above aborts the request, so the date and currency
            ' settings are always attached to the page.
            gf_AddDateFormatAndCurrencyInfo(Me)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the client's document link path from preferences into ViewState("DocLinkPath") with
    ''' backslashes; ff_DocPath turns it back into forward slashes.
    ''' </summary>
    Private Sub fp_getDefaultDocLinkPath()
        Try
            Dim ls_sql As String
            Dim dt As DataTable
            ls_sql = "SELECT  doc_link_path_win FROM [preferences] WHERE ol_client_id = '" & Session("gs_ol_client") & "';"
            dt = mdlData.gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                ' No row, or any failure, leaves an empty string, so ff_DocPath never sees a
                ' missing preference as an error.
                Me.ViewState("DocLinkPath") = dt.Rows(0)("doc_link_path_win").ToString.Replace("/", "\")
            Else
                Me.ViewState("DocLinkPath") = ""
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Fills the two session lists read by the client GetItems calls set up in
    ''' NewContactDocument_PreRender: one keyed on project number and one on project name.
    ''' </summary>
    Private Sub fp_GetDatForAjaxSearch()
        If Session("Contactid") IsNot Nothing Then
            ' Each row is "key |. id |. number: name"; for number "P-10", name "Bridge" and id g
            ' the number list row is "P-10 |. g |. P-10: Bridge". In contact mode only that
            ' contact's projects are offered.
            ls_sql = "SELECT p.project_number + ' |. ' +  CAST(p.project_id AS VARCHAR(100)) + ' |. ' +   p.project_number + ': ' + p.project_name as ID From Project p INNER JOIN project_contact pc ON p.project_id=pc.project_id WHERE pc.contact_id='" & Session("Contactid") & "'"
        Else
            ls_sql = "SELECT project_number + ' |. ' +  CAST(project_id AS VARCHAR(100)) + ' |. ' +   project_number + ': ' + project_name as ID From Project;"
        End If
        ' The session key must match the name passed to GetItems in the textbox handlers, or the
        ' client search gets no data.
        Session("ProjectNumber_ajax") = mdlData.gf_GetDataTable(Session("cnGlobal"), ls_sql, 0, 4, Session("MaximumRecords"), True)
        If Session("Contactid") IsNot Nothing Then
            ' Same layout as the number list but keyed on the project name, so typing a name finds
            ' the project.
            ls_sql = "SELECT p.project_name + ' |. ' +  CAST(p.project_id AS VARCHAR(100)) + ' |. ' +   p.project_number + ': ' + p.project_name as ID From Project p INNER JOIN project_contact pc ON p.project_id=pc.project_id WHERE pc.contact_id='" & Session("Contactid") & "'"
        Else
            ls_sql = "SELECT project_name + ' |. ' + CAST(project_id AS VARCHAR(100)) + ' |. ' + project_number + ': ' + project_name as ID From Project;"
        End If
        Session("ProjectName_ajax") = mdlData.gf_GetDataTable(Session("cnGlobal"), ls_sql, 0, 4, Session("MaximumRecords"), True)
    End Sub

    ''' <summary>
    ''' Adds the client-side project search to both project boxes and puts back the date formatting
    ''' removed in Page_Load.
    ''' </summary>
    Private Sub NewContactDocument_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' Any text containing "[" is cleared before searching, so a selected display value is not
        ' sent again as a search term.
        txt_Project_Number.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'ProjectNumber_ajax',false)")
        txt_Project_Number.Attributes.Add("autocomplete", "off")
        txt_Project_Number.Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'ProjectNumber_ajax',true)")
        txt_Project_Name.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'ProjectName_ajax',false)")
        txt_Project_Name.Attributes.Add("autocomplete", "off")
        txt_Project_Name.Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'ProjectName_ajax',true)")
        gf_ApplyFormat(AOCulture.Format.DateFormat, txt_date)
    End Sub
    ''' <summary>
    ''' Lists top-level template folders from the database into tv, each node's value being the
    ''' template's parent_id.
    ''' </summary>
    Private Sub fp_showall_docs()
        sqlnative = New SQLNative
        tv.Nodes.Clear()
        sql_data = "SELECT pref_document_template_id,file_title,parent_id FROM pref_document_template WHERE (parent_id  is null or folder_level=1 ) AND (add_to_projects = 1 OR is_system_folder = 1)  AND (is_invoice IS NULL OR is_invoice = 0) AND (is_project_data_report IS NULL OR is_project_data_report = 0) AND (is_project_summary_report IS NULL OR is_project_summary_report = 0) AND is_top_level = 1  ORDER BY sort_order "
        dataset = sqlnative.ExecuteSqlDataSet(sql_data)
        Dim folder As New TreeNode
        Dim ChildFolder As New TreeNode
        For Each row In dataset.Tables(0).Rows
            folder = New TreeNode
            folder.Text = row("file_title")
            ' Convert.ToString makes a null parent_id an empty value rather than an exception.
            folder.Value = Convert.ToString(row("parent_id"))
            folder.Expanded = False
            folder.SelectAction = TreeNodeSelectAction.SelectExpand
            tv.Nodes.Add(folder)

        Next

        dataset = Nothing
        sql_data = String.Empty
    End Sub
    ''' <summary>
    ''' Rebuilds tvProjectStructure as a single "Project Documents" root over the project's document
    ''' folder, showing folders only.
    ''' </summary>
    Private Sub fp_project_docs(Optional pCaller As String = "Project")

        ' Both the empty value and the bare "|." separator mean no project is selected, so the
        ' tree is left as it was.
        If Hidden_Project_Name.Value = "" Or Hidden_Project_Name.Value = "|." Then
            Return
        End If


        ' The project id is everything before the first "|" of "id|.id".
        Dim ls_project_id As String = Hidden_Project_Name.Value.Split("|")(0)
        Dim pathprojectdocs As String = ""


        pathprojectdocs = Document.get_DocumentPath(ls_project_id, 0)

        tvProjectStructure.Nodes.Clear()
        Dim Projectdoc As New TreeNode("Project Documents")

        tvProjectStructure.Nodes.Add(Projectdoc)
        Dim sPath As String = pathprojectdocs
        ' A non-empty tree name makes FillChildNodes skip adding files, so this tree lists folders
        ' only.
        FillChildNodes(sPath, Projectdoc, "ProjectDocs")
        tvProjectStructure.Nodes(0).Expanded = True
    End Sub

    ''' <summary>
    ''' Contact-mode save: makes sure the contact folder exists, records it in
    ''' ViewState("contactDocPath"), saves the selected template there and closes the window.
    ''' </summary>
    Private Sub CreateContactDocument()

        Try

            ' Only the "Contact Document" caller creates the folder and saves; other callers go
            ' straight to closing the window.
            If hdnCallFrom.Value = "Contact Document" Then
                Dim LsContactPath As String

                ' The contact folder is the base document path plus "C" and the contact id, for
                ' example base "Docs/" and contact 42 give "Docs\C42".
                LsContactPath = Document.get_DocumentPath("", 2) + "C" & Session("contactid")
                LsContactPath = LsContactPath.Replace("/", "\")
                If Not System.IO.Directory.Exists(TimeLockRegLic.ff_LocalPath(LsContactPath)) Then

                    System.IO.Directory.CreateDirectory(TimeLockRegLic.ff_LocalPath(LsContactPath))
                    Dim dirl As DirectoryInfo
                    dirl = New DirectoryInfo(TimeLockRegLic.ff_LocalPath(LsContactPath))
                    gp_ApplyFolderPermission(dirl)
                End If


                ' fp_SaveFileQuickDocument and fp_SaveFileAllDocument read this to build the
                ' target path and to skip looking up a project parent folder.
                ViewState("contactDocPath") = LsContactPath

                If hdnDocType.Value = "QuickDocks" Then
                    fp_SaveFileQuickDocument()
                ElseIf hdnDocType.Value = "AllDocks" Then
                    fp_SaveFileAllDocument()
                End If
            End If



            ' Registered on every path through the method, so the popup closes and asks its opener
            ' to refresh even when nothing was saved.
            ClientScript.RegisterStartupScript(Page.GetType(), "closeme", "<script> window.close();try{window.opener.window.refreshWindowFromChild();}catch(e){}</script>")
        Catch ex As Exception

        End Try

    End Sub

    'Fill Pathe root Directory
    Private Sub fp_PopulateRootLevel()
        ' Builds the root of tv from the template folder, either the second part of pass_id or the
        ' session project's template path, then adds its subfolders and files.
        Try
            Dim sPath As String
            ' A pass_id in the query string takes priority over the session project.
            If Request.QueryString("pass_id") <> Nothing Then

                sPath = Request.QueryString("pass_id").Split("^")(1)
                Dim dir As DirectoryInfo = New DirectoryInfo(TimeLockRegLic.ff_LocalPath(sPath))
                Dim treenode = New TreeNode
                treenode.Text = "ElriTec Templates"
                ' The fixed product word in the label is replaced by the current product mode, so
                ' the root's caption follows gs_ProductMode.
                treenode.Text = treenode.Text.Replace("ElriTec", gs_ProductMode)
                tv.Nodes.Add(treenode)

                ' Subfolders are added recursively, then the root's own files are added after
                ' them.
                FillChildNodes(sPath, treenode)
                fill_SubChildNodes(sPath, treenode)
                ' The root value uses the same "kind^ext^path^name^created^length" layout as other
                ' nodes, with the unmapped sPath in position 2; fpalldpcsFilter compares filtered
                ' paths against that part.
                treenode.Value = "folder^" & dir.Extension & "^" & sPath & "^" & dir.Name & "^" & dir.CreationTime & "^"
                tv.Nodes(0).Expanded = True
                tv.Nodes(0).Selected = True
            Else
                sPath = Document.get_DocumentPath(Session("pid"), 1)
                Dim dir As DirectoryInfo = New DirectoryInfo(TimeLockRegLic.ff_LocalPath(sPath))
                Dim treenode = New TreeNode
                treenode.Text = "ElriTec Templates"
                treenode.Text = treenode.Text.Replace("ElriTec", gs_ProductMode)
                tv.Nodes.Add(treenode)

                FillChildNodes(sPath, treenode)
                fill_SubChildNodes(sPath, treenode)
                treenode.Value = "folder^" & dir.Extension & "^" & sPath & "^" & dir.Name & "^" & dir.CreationTime & "^"
                tv.Nodes(0).Expanded = True
                tv.Nodes(0).Selected = True

            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Adds one node per visible subfolder of pPath and recurses into each; when TreeViewName is
    ''' empty it also adds each folder's files, so the same routine serves the full template tree
    ''' and the folders-only project tree.
    ''' </summary>
    Private Sub FillChildNodes(ByVal pPath As String, ByVal node As TreeNode, Optional ByVal TreeViewName As String = "")
        Try
            Dim di As DirectoryInfo = New DirectoryInfo(TimeLockRegLic.ff_LocalPath(pPath))
            Dim child As DirectoryInfo
            For Each child In di.GetDirectories()
                ' Only folders whose attributes are exactly Hidden plus Directory are skipped; a
                ' hidden folder with any further flag is still shown.
                If child.Attributes = (FileAttributes.Hidden Or FileAttributes.Directory) Then
                Else
                    Dim sub_node As New TreeNode(child.Name)
                    ' With coloring on, a folder whose path is not in dtUNCPath is shown in green,
                    ' marking it as not yet recorded in the database.
                    If Me.ViewState("ShowDocColorScheme") = True Then
                        If Not CheckNodeIsSaved(sub_node, child.FullName, TreeViewName, dtUNCPath) = True Then
                            sub_node.Text = "<FONT COLOR='green'>" + child.Name + "</FONT>"
                        Else
                            sub_node.Text = child.Name
                        End If
                    Else
                        sub_node.Text = child.Name
                    End If

                    ' Email attachment, _Temp and Expense_Receipts folders are never shown, and
                    ' their contents are not walked.
                    If sub_node.Text.ToUpper = "EMAILATTACHMENTS" Or sub_node.Text = "_Temp" Or sub_node.Text = "Expense_Receipts" Then
                    Else
                        ' Folder value: kind "folder", empty extension, full path, name, creation
                        ' time and size "0"; other code reads the path from part 2.
                        sub_node.Value = "folder^^" & child.FullName & "^" & child.Name & "^" & child.CreationTime & "^0"
                        node.ChildNodes.Add(sub_node)

                        ' Recursion goes through the unmapped pPath joined with the name, so every
                        ' level is mapped again by ff_LocalPath.
                        FillChildNodes(pPath & "\" & child.Name, sub_node, TreeViewName)
                        ' Files are added only for the unnamed full template tree; the named
                        ' project tree stays folder-only.
                        If TreeViewName = "" Then
                            fill_SubChildNodes(child.FullName, sub_node, TreeViewName)
                        End If

                    End If
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds each visible file of a folder as a child node. It has no error handling of its own, so
    ''' a failure here is caught by the calling FillChildNodes or fp_PopulateRootLevel and stops the
    ''' rest of that branch.
    ''' </summary>
    Private Sub fill_SubChildNodes(ByVal pPath As String, ByVal node As TreeNode, Optional ByVal TreeViewName As String = "")
        Dim di As DirectoryInfo = New DirectoryInfo(TimeLockRegLic.ff_LocalPath(pPath))
        Dim child As FileInfo
        For Each child In di.GetFiles()
            ' Skips files that are exactly Hidden or exactly Hidden plus Archive; a hidden file
            ' with other flags, such as ReadOnly, is still listed.
            If child.Attributes = (FileAttributes.Hidden Or FileAttributes.Archive) Or child.Attributes = FileAttributes.Hidden Then
            Else
                Dim sub_node As New TreeNode(child.Name)
                If Me.ViewState("ShowDocColorScheme") = True Then
                    If Not CheckNodeIsSaved(sub_node, child.FullName, TreeViewName, dtUNCPath) = True Then
                        sub_node.Text = "<FONT COLOR='green'>" + child.Name + "</FONT>"
                    Else
                        sub_node.Text = child.Name
                    End If
                Else
                    sub_node.Text = child.Name
                End If

                ' File value example: "file^.docx^D:\T\Letter.docx^Letter.docx^<created>^2048";
                ' tv_SelectedNodeChanged reads the path back from part 2.
                sub_node.Value = "file^" & child.Extension & "^" & child.FullName & "^" & child.Name & "^" & child.CreationTime & "^" & child.Length
                node.ChildNodes.Add(sub_node)
            End If
        Next
    End Sub
    'Fill treeviews
    Private Sub fp_showquick_docs()
        ' Fills tv_quickdocs with the client's quick-document templates ordered by title, each
        ' node's value being the template id.
        Try
            sqlnative = New SQLNative
            tv_quickdocs.Nodes.Clear()
            ' The template list excludes one fixed file type id and keeps only rows with a path
            ' value.
            sql_data = "SELECT  pref_document_template_id,file_name,file_unc_path FROM pref_document_template WHERE is_quick_doc =1 AND ol_client_id = 1 AND clc_file_type_id <> '00000016-0000-0000-0000-000000000000' AND (file_unc_path IS NOT NULL OR file_unc_path<>'') ORDER  by file_title;"
            dataset = sqlnative.ExecuteSqlDataSet(sql_data)
            Dim templatefile As New TreeNode
            For Each row In dataset.Tables(0).Rows
                templatefile = New TreeNode
                ' With coloring on, a template whose file is missing on disk is shown in red.
                If Me.ViewState("ShowDocColorScheme") = True Then
                    If File.Exists(TimeLockRegLic.ff_LocalPath(row("file_unc_path"))) Then
                        templatefile.Text = row("file_name")
                    Else
                        templatefile.Text = "<FONT COLOR='red'>" + row("file_name") + "</FONT>"
                    End If
                Else
                    templatefile.Text = row("file_name")
                End If

                ' The value is the bare 36-character template id; fp_bindData uses that length to
                ' tell these nodes from tv nodes, whose values are longer.
                templatefile.Value = row("pref_document_template_id").ToString
                templatefile.Expanded = False
                tv_quickdocs.Nodes.Add(templatefile)
            Next

            dataset = Nothing
            sql_data = String.Empty
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Binds the type filter dropdown to the document types, with a blank first entry meaning no
    ''' type filter.
    ''' </summary>
    Private Sub fp_populate_ddtype()
        Try

            Dim dt As New DataTable
            Dim ls_sql As String
            Dim dr As DataRow
            ls_sql = "SELECT DISTINCT ext_type,pref_document_type_id FROM pref_document_type ORDER BY ext_type asc;"

            dt = mdlData.gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
            ' The empty row inserted at index 0 becomes the blank first item that ff_HandleFilters
            ' treats as no type selected.
            dr = dt.NewRow
            dt.Rows.InsertAt(dr, 0)
            ddlTypeFilter.DataSource = dt
            ddlTypeFilter.DataTextField = "ext_type"
            ddlTypeFilter.DataValueField = "pref_document_type_id"
            ddlTypeFilter.DataBind()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Binds the contact grid to the session contact's row; when no row matches, the grid and the
    ''' scratch fields are left unchanged.
    ''' </summary>
    Private Sub fp_bind_grdcontacts()
        sqlnative = New SQLNative
        sql_data = "select contact_id,contact_name,company_name  from contact  WHERE contact_id ='" & Session("ContactId") & "'"
        dataset = sqlnative.ExecuteSqlDataSet(sql_data)
        If dataset.Tables(0).Rows.Count > 0 Then
            grd_Contacts.DataSource = dataset.Tables(0)
            grd_Contacts.DataBind()

            dataset = Nothing
            sql_data = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' A folder clears the chosen document type so no save runs; a file is checked on disk and in
    ''' the template table before its details are loaded.
    ''' </summary>
    Protected Sub tv_SelectedNodeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tv.SelectedNodeChanged
        Dim ls_Selectednode As String = tv.SelectedNode.Value
        If ls_Selectednode.Split("^")(0) = "folder" Then
            hdnDocType.Value = ""
        Else
            ' Part 2 of the value is the file path; it is normalised to backslashes because
            ' templates are looked up by their stored backslash path.
            If lf_CheckFileExists(tv.SelectedNode.Value.Split("^")(2).Replace("/", "\"), "AllDocs") Then
                fp_bindData(tv.SelectedNode.Value, Document.get_DocumentPath(Session("pid"), 0) + tv.SelectedNode.Text)
                fp_IsSystemDocument()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Main Create action: resolves the target folder, runs the save routine for the active tab,
    ''' and asks the client to open the new file when the save did not flag the template as missing.
    ''' </summary>
    Protected Sub btn_create_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_create.Click
        Try
            ' The root "Project Documents" node cannot be a target; choosing it reopens the folder
            ' dialog and stops.
            If tvProjectStructure.Nodes(0).Selected Then
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "opendialog", "reOpenDocStructureDialog();", True)
                Return
            End If
            ' The client encodes separators as "*|*"; for "Docs*|*Old%20Files" the steps give
            ' "Docs\Old%20Files" and then "Docs\Old Files", stored as the target folder.
            hdnNodePath.Value = hdnNodePath.Value.Replace("\", "")
            Dim Path As String = hdnNodePath.Value
            Path = Path.Replace("*|*", "\")
            Path = Server.UrlDecode(Path)
            Me.ViewState("TVProjectNodePath") = Path
            ' hdnDocType names the active tab: AttachTab, QuickDocks or AllDocks; any other value
            ' saves nothing.
            If hdnDocType.Value = "AttachTab" Then
                Call Save_AttachmentDocument(rb_attachfolders.SelectedItem.Text)
                Return
            ElseIf hdnDocType.Value = "QuickDocks" Then
                ' With no folder chosen, the folder already recorded for this template's parent in
                ' the project is used instead, if there is one.
                If Me.ViewState("TVProjectNodePath").ToString = "" Then
                    getUncPathForAutoDocs("QuickDocks")
                End If
                fp_SaveFileQuickDocument()
            ElseIf hdnDocType.Value = "AllDocks" Then
                If Me.ViewState("TVProjectNodePath").ToString = "" Then
                    getUncPathForAutoDocs("AllDocks")
                End If
                fp_SaveFileAllDocument()
            End If
            ' lblDocIsUnsaved is shown when the template was not found, so the launch script is
            ' only added after a save that found its template.
            If lblDocIsUnsaved.Visible = False Then

                Dim LauncFileunc As String
                ' Single quotes are escaped because the path is placed inside a quoted JavaScript
                ' string; "O'Brien.docx" becomes "O\'Brien.docx".
                If hdnFileUncPath.Value.Contains("'") Then
                    LauncFileunc = hdnFileUncPath.Value.Replace("'", "\'")
                Else
                    LauncFileunc = hdnFileUncPath.Value
                End If
                ClientScript.RegisterStartupScript(Page.GetType(), "stropenApplet", "<script>try{gf_LaunchDoc('" & LauncFileunc & "');}catch(e){}</script>")
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Finds the existing project folder document created from the selected template's parent and
    ''' makes it the save target.
    ''' </summary>
    Private Sub getUncPathForAutoDocs(ByVal docType As String)
        Try
            Dim result As String
            Dim Pid As String
            ' The project comes from the hidden field when it holds a real id, otherwise from the
            ' session.
            If Hidden_Project_Name.Value <> "|." AndAlso Hidden_Project_Name.Value <> "" Then
                Pid = Hidden_Project_Name.Value.Split("|")(0)
            Else
                Pid = Session("pid")
            End If
            ' hdnSelectedNodeParentId is set by fp_bindData; without it there is no parent
            ' template to look up.
            If hdnSelectedNodeParentId.Value = "" Then
                Return
            End If
            result = "SELECT file_unc_path from document WHERE pref_document_template_id='" & hdnSelectedNodeParentId.Value.Replace("'", "''") & "' AND clc_project_id='" & Replace(Pid, "'", "''") & "';"
            result = mdlData.gf_ExecuteQueryScalar(result, HttpContext.Current.Session("cnGlobal"))
            ' A hit also sets hdnCheckUniqueDocforProject to "Yes", which makes both save routines
            ' refuse a second document from the same template in this project.
            If result <> "" Then
                Me.ViewState("TVProjectNodePath") = result
                hdnCheckUniqueDocforProject.Value = "Yes"
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Sets hdnIsSystemDoc: "Yes" when the selected template has no parent or its parent is a
    ''' system folder template, otherwise "No", after which fp_hasNoparentInProjectStructure may
    ''' still switch it to "Yes".
    ''' </summary>
    Private Sub fp_IsSystemDocument()
        Try
            ' A template with no parent is treated as a system document, and the project folder
            ' check is skipped.
            If hdnSelectedNodeParentId.Value = "" Then
                hdnIsSystemDoc.Value = "Yes"
                Return
            End If
            ' Lists the system folder templates that are added to projects and have a path, so the
            ' parent id can be matched against them.
            Dim ls_sql As String = "SELECT pref_document_template_id FROM pref_document_template WHERE add_to_projects=1 AND file_unc_path IS NOT NULL AND clc_file_type_id='00000016-0000-0000-0000-000000000000' AND is_system_folder =1;"
            Dim dt As New DataTable
            dt = mdlData.gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Dim arr(dt.Rows.Count) As String
                For i As Integer = 0 To dt.Rows.Count - 1
                    arr(i) = dt.Rows(i)(0).ToString()
                Next
                ' The parent id is compared as text with each system folder template id.
                If arr.Contains(hdnSelectedNodeParentId.Value) Then
                    hdnIsSystemDoc.Value = "Yes"
                Else
                    hdnIsSystemDoc.Value = "No"
                End If
            Else
                hdnIsSystemDoc.Value = "No"
            End If
            ' Runs for both outcomes above, so a project that lacks the parent folder can override
            ' "No".
            fp_hasNoparentInProjectStructure()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Sets hdnIsSystemDoc to "Yes" when the project has no document for the selected template's
    ''' parent folder, or that document's folder no longer exists on disk; it never sets "No".
    ''' </summary>
    Private Sub fp_hasNoparentInProjectStructure()
        Try
            Dim result As String
            Dim PID As String = ""
            ' A bare "|." means no project in the hidden field, so the session project is used.
            If Hidden_Project_Name.Value <> "|." Then
                PID = Hidden_Project_Name.Value.Split("|")(0)
            Else
                PID = Session("pid")
            End If
            ' In Visual Basic an empty string equals Nothing, so an empty project id also returns
            ' here without querying.
            If PID = Nothing Then
                Return
            End If
            result = "SELECT file_unc_path from document WHERE pref_document_template_id='" & hdnSelectedNodeParentId.Value.Replace("'", "''") & "' AND clc_project_id='" & PID.Replace("'", "''") & "';"
            result = mdlData.gf_ExecuteQueryScalar(result, HttpContext.Current.Session("cnGlobal"))
            ' No recorded parent folder in this project means the folder structure is missing, so
            ' the document is handled as a system one.
            If result = "" Then
                hdnIsSystemDoc.Value = "Yes"
                Return
            End If
            ' A recorded folder that has been removed from disk counts the same as a missing
            ' record.
            Dim dir As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(result))
            If dir.Exists = False Then
                hdnIsSystemDoc.Value = "Yes"
            End If

        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Stages an uploaded file in a fresh _Temp folder under the project, or under the contact when
    ''' there is no project, and prefills title, date and path fields for the later
    ''' Save_AttachmentDocument step.
    ''' </summary>
    Private Sub fp_AttachFiles()
        Dim FilePath As String
        Dim lsProjectID As String
        Dim lsDocName As String
        Try
            ' The project check compares with ".|", the reverse of the "|." empty marker used for
            ' Hidden_Project_Name.
            If Not Me.Hidden_Project_Number.Value = "" And Not Me.Hidden_Project_Number.Value = ".|" Then

                FilePath = Document.get_DocumentPath(Hidden_Project_Number.Value, 0)
                FilePath = FilePath + "_Temp/"
            Else
                lsProjectID = Session("ContactId")
                If lsProjectID <> "" Then
                    ' The contact staging folder is the contact base path plus "C", the contact id
                    ' and "/_Temp/", for example ".../C42/_Temp/".
                    FilePath = Document.get_DocumentPath(Hidden_Project_Number.Value, 2) & "C" & lsProjectID & "/_Temp/"
                Else
                    Alert.Show("Project field is empty")
                    Return
                End If
            End If

            FilePath = FilePath.Replace("/", "\")
            ' The staging folder is deleted and recreated, so it only ever holds the upload from
            ' this request.
            If System.IO.Directory.Exists(TimeLockRegLic.ff_LocalPath(FilePath)) Then
                Directory.Delete(TimeLockRegLic.ff_LocalPath(FilePath), True)
                System.IO.Directory.CreateDirectory(TimeLockRegLic.ff_LocalPath(FilePath))
            Else
                System.IO.Directory.CreateDirectory(TimeLockRegLic.ff_LocalPath(FilePath))
            End If
            Dim dic As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(FilePath))
            Try
                Call gp_ApplyFolderPermission(dic)
            Catch ex As Exception
            End Try
            hdnUnsaved.Value = "Saved"
            ' Only "Move File" and "Duplicate File" store the upload here; the folder and link
            ' options stage nothing and rely on hdnAttachmentDocPath at save time.
            Select Case rb_attachfolders.SelectedItem.Text
                Case "Move File"
                    If Not fileUploaddocument Is Nothing AndAlso fileUploaddocument.FileName.ToString() = "" Then
                        Alert.Show("Please select a file.")
                        Return
                    End If
                    ' The upload is written under its own file name, so the later save moves or
                    ' copies exactly the files found in this folder.
                    fileUploaddocument.SaveAs(TimeLockRegLic.ff_LocalPath(FilePath + fileUploaddocument.FileName))

                    If Not Session("ClientDate") Is Nothing Then
                        Me.txt_date.Text = Session("ClientDate").Date()
                    Else
                        Me.txt_date.Text = DateTime.Now
                    End If
                    ' This title is overwritten below by the file name without its extension.
                    Me.txt_title.Text = fileUploaddocument.PostedFile.FileName
                    fileUploaddocument.PostedFile.InputStream.Dispose()

                    Call gp_ApplyFolderFilePermission(FilePath + fileUploaddocument.FileName)

                    If IO.File.Exists(TimeLockRegLic.ff_LocalPath(FilePath & "/" & fileUploaddocument.FileName)) Then
                        txt_pathdesc.Text = (FilePath + fileUploaddocument.FileName)
                        btn_view.Enabled = True
                    End If

                Case "Move Folder"

                ' Duplicate saves the upload without the date, permission and existence steps done
                ' for Move File.
                Case "Duplicate File"
                    fileUploaddocument.SaveAs(TimeLockRegLic.ff_LocalPath(FilePath + fileUploaddocument.FileName))

                Case "Duplicate Folder"

                Case "Link File"

                Case "Link Folder"

            End Select


            ' Runs for every option, so the path box shows only the bare file name and
            ' ViewState("TempDoc") remembers the staging folder for downLoadFile and
            ' Save_AttachmentDocument.
            txt_pathdesc.Text = fileUploaddocument.FileName
            btn_view.Enabled = True
            Me.ViewState("TempDoc") = FilePath
            Dim ls_ext As String = ""
            ' The extension is removed to make the title; "report.pdf" has extension ".pdf" and
            ' gives title "report".
            ls_ext = Path.GetExtension(txt_pathdesc.Text)
            txt_title.Text = txt_pathdesc.Text.Replace(ls_ext, "")
            txt_filter.Text = ""
        Catch ex As Exception

        End Try
    End Sub
    ' View File
    Private Sub downLoadFile()
        ' Sends the staged upload to the browser. The file path is the staging folder from
        ' ViewState("TempDoc") plus the name shown in the path box; an empty name sends nothing.
        Try
            If txt_pathdesc.Text.Trim.Equals("") Then
                Exit Sub
            End If
            ' Joining can produce doubled or forward slashes, so they are normalised before the
            ' path is checked.
            Dim filename As String = CType(Me.ViewState("TempDoc"), String) & txt_pathdesc.Text
            If Not filename = "" Then
                filename = filename.Replace("/", "\")
                filename = filename.Replace("\\", "\")
                ' The attached file stays inside its _Temp folder
                If Not Path.GetFullPath(TimeLockRegLic.ff_LocalPath(filename)).StartsWith(Path.GetFullPath(TimeLockRegLic.ff_LocalPath(CType(Me.ViewState("TempDoc"), String))), StringComparison.OrdinalIgnoreCase) Then
                    Exit Sub
                End If
                ' Only a path that still starts with the staging folder after full resolution
                ' reaches the download; a name such as "..\x.docx" resolves outside it and is
                ' dropped.
                Document.gf_DownloadFile(Me, filename, "")
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Completes an attachment: resolves the target folder, then moves, copies or links the staged
    ''' file or the chosen folder according to docType, records each item as a document, clears the
    ''' staging folder and asks the client to open the last recorded path.
    ''' </summary>
    Private Sub Save_AttachmentDocument(ByVal docType As String)
        Try
            Dim path As String
            ' As in btn_create_Click, the project tree root is not a valid target and reopens the
            ' folder dialog.
            If Not tvProjectStructure.SelectedNode Is Nothing AndAlso tvProjectStructure.Nodes(0).Selected Then
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "opendialog", "reOpenDocStructureDialog();", True)
                Return
            End If
            ' The folder chosen in the project tree wins; otherwise the contact folder is used and
            ' created with permissions if missing.
            If Not Me.ViewState("TVProjectNodePath") Is Nothing Then
                path = Me.ViewState("TVProjectNodePath")
            Else
                path = Document.get_DocumentPath("", 2) + "C" & Session("contactid")
                path = path.Replace("/", "\")
                If Not System.IO.Directory.Exists(TimeLockRegLic.ff_LocalPath(path)) Then
                    System.IO.Directory.CreateDirectory(TimeLockRegLic.ff_LocalPath(path))
                    Dim dirl As DirectoryInfo
                    dirl = New DirectoryInfo(TimeLockRegLic.ff_LocalPath(path))
                    gp_ApplyFolderPermission(dirl)
                End If

            End If
            Dim docObj As Document = New Document()
            Dim fileName As String
            Dim targetedPath As String
            Dim fileExtension As String
            Select Case docType
                ' Every file in the staging folder is copied to the target, and the staged copy is
                ' removed only after the target exists, so a failed copy leaves the source in
                ' place.
                Case "Move File"
                    Dim path1 As String()
                    path1 = Directory.GetFiles(TimeLockRegLic.ff_LocalPath(Me.ViewState("TempDoc")))
                    For Each Filepath As String In path1
                        Dim objfileinfo As FileInfo = New FileInfo(TimeLockRegLic.ff_LocalPath(Filepath))
                        targetedPath = path + "/" + objfileinfo.Name
                        objfileinfo.CopyTo(TimeLockRegLic.ff_LocalPath(targetedPath), True)
                        If File.Exists(TimeLockRegLic.ff_LocalPath(targetedPath)) Then
                            File.Delete(TimeLockRegLic.ff_LocalPath(Me.ViewState("TempDoc") + "/" + objfileinfo.Name))
                        End If

                        Dim tempdate As DateTime
                        If Not Session("ClientDate") Is Nothing Then
                            ' Moved files are dated with the client date, not the file's own
                            ' creation time.
                            tempdate = Session("ClientDate").Date()
                        Else
                            tempdate = DateTime.Now
                        End If

                        InsertAttachMentDocument(objfileinfo.Name, tempdate, path, "File", targetedPath)

                    Next
                    txt_pathdesc.Text = path + "/" & fileUploaddocument.FileName
                    btn_view.Enabled = True
                ' The source folder is removed only when fp_SaveAttachDocs returns True, so a
                ' rejected drive root or a failed copy keeps the original.
                Case "Move Folder"
                    If fp_SaveAttachDocs(path, False) Then
                        System.IO.Directory.Delete(TimeLockRegLic.ff_LocalPath(hdnAttachmentDocPath.Value), True)
                    End If
                ' Duplicated files keep their creation time as the date passed to
                ' InsertAttachMentDocument.
                Case "Duplicate File"
                    Dim path1 As String()
                    path1 = Directory.GetFiles(TimeLockRegLic.ff_LocalPath(Me.ViewState("TempDoc")))
                    For Each Filepath As String In path1
                        Dim objfileinfo As FileInfo = New FileInfo(TimeLockRegLic.ff_LocalPath(Filepath))
                        targetedPath = path & "/" & objfileinfo.Name
                        objfileinfo.CopyTo(TimeLockRegLic.ff_LocalPath(targetedPath), True)
                        InsertAttachMentDocument(objfileinfo.Name, objfileinfo.CreationTime, path, "File", targetedPath)

                        ' After the first file the staging folder is deleted and the loop stops;
                        ' the staging folder holds only one upload because fp_AttachFiles
                        ' recreates it each time.
                        If System.IO.Directory.Exists(TimeLockRegLic.ff_LocalPath(Me.ViewState("TempDoc"))) Then
                            System.IO.Directory.Delete(TimeLockRegLic.ff_LocalPath(Me.ViewState("TempDoc")), True)
                            Exit For
                        End If
                    Next
                    txt_pathdesc.Text = path + "/" & fileUploaddocument.FileName
                    btn_view.Enabled = True
                ' Duplicate Folder copies the tree like Move Folder but never deletes the source.
                Case "Duplicate Folder"
                    fp_SaveAttachDocs(path, False)

                Case "Link File"
                    Dim fileInfo As FileInfo
                    fileInfo = New FileInfo(TimeLockRegLic.ff_LocalPath(hdnAttachmentDocPath.Value))
                    ' A link to a file must point at an existing file; a folder path or a missing
                    ' file is rejected with a message.
                    If Not fileInfo.Exists Then
                        Alert.Show("Selected file does not exist or you are trying to link a folder")
                        Return
                    End If
                    fp_SaveLinkFileFolder(path, hdnAttachmentDocPath.Value, "File")
                Case "Link Folder"
                    fp_SaveLinkFileFolder(path, hdnAttachmentDocPath.Value, "Folder")
            End Select
            ' The staging folder is removed after every attach action, whether or not anything was
            ' saved.
            If System.IO.Directory.Exists(TimeLockRegLic.ff_LocalPath(Me.ViewState("TempDoc"))) Then
                System.IO.Directory.Delete(TimeLockRegLic.ff_LocalPath(Me.ViewState("TempDoc")), True)
            End If

            ' hdnFileUncPath holds the path of the last document recorded by this action, escaped
            ' for the JavaScript string as in btn_create_Click.
            Dim LauncFileuncpath As String
            If hdnFileUncPath.Value.Contains("'") Then
                LauncFileuncpath = hdnFileUncPath.Value.Replace("'", "\'")
            Else
                LauncFileuncpath = hdnFileUncPath.Value
            End If
            ClientScript.RegisterStartupScript(Page.GetType(), "stropenApplet", "<script>try{gf_LaunchDoc('" & LauncFileuncpath & "')}catch(e){}</script>")
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Copies the folder named in hdnAttachmentDocPath into fileUncPath, recording the folder, its
    ''' files and, through getSubFolders, every nested folder as documents; returns False if the
    ''' folder is a drive root or any step throws.
    ''' </summary>
    Private Function fp_SaveAttachDocs(ByVal fileUncPath As String, Optional ByVal pIsFile As Boolean = False) As Boolean
        Try
            Const folder = "Folder"
            Const file = "File"
            Dim objdirlist As DirectoryInfo
            objdirlist = New DirectoryInfo(TimeLockRegLic.ff_LocalPath(hdnAttachmentDocPath.Value))
            Dim lsType As String = "Folder"
            Dim dirName As String = objdirlist.Name
            Dim docDate As DateTime = objdirlist.CreationTime
            ' A drive root's DirectoryInfo name keeps its colon, as in "C:\", so drive roots are
            ' refused here.
            If objdirlist.Name.Contains(":") Then
                Return False
            End If
            If pIsFile Then
                lsType = "File"
            End If
            ' The folder record is inserted first so that InsertAttachMentDocument calls for its
            ' files, which look up a parent by folder path, can find it.
            InsertAttachMentDocument(dirName, docDate, fileUncPath, lsType, objdirlist.FullName)
            If lsType = "File" Then

            End If

            ' pIsFile is never True from the calls in this page, so the folder branch always runs
            ' there.
            If lsType = folder Then
                System.IO.Directory.CreateDirectory(TimeLockRegLic.ff_LocalPath(fileUncPath & "\" & dirName))
                Dim di_permission As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(fileUncPath & "\" & dirName))
                gp_ApplyFolderPermission(di_permission)
                Dim path As String()
                ' Only the files directly in the source folder are copied here; nested folders are
                ' handled by getSubFolders.
                path = Directory.GetFiles(TimeLockRegLic.ff_LocalPath(hdnAttachmentDocPath.Value))
                For Each Filepath As String In path
                    Dim objfileinfo As FileInfo = New FileInfo(TimeLockRegLic.ff_LocalPath(Filepath))
                    InsertAttachMentDocument(objfileinfo.Name, objfileinfo.CreationTime, fileUncPath & "\" & dirName, "File", objfileinfo.FullName)

                    objfileinfo.CopyTo(TimeLockRegLic.ff_LocalPath(fileUncPath & "\" & dirName & "\" & objfileinfo.Name), True)
                Next
                ' Continues the copy one level down, using the newly created target folder as the
                ' parent of the next level.
                getSubFolders(objdirlist.Name, di_permission.FullName, hdnAttachmentDocPath.Value)
            End If
            Return True
        Catch ex As Exception
            ' False tells the Move Folder case to keep the source folder.
            Return False
        End Try


    End Function


    ''' <summary>
    ''' Checks the link permission, refuses drive roots, and records a link to the path in
    ''' hdnAttachmentDocPath through fp_SaveLinkeddocs without copying anything.
    ''' </summary>
    Private Sub fp_SaveLinkFileFolder(ByVal pParentPath As String, ByVal pLinkedPath As String, ByVal pType As String)
        Try
            ' Without the link_files right the user is told and nothing is recorded.
            If Not Security.gf_GetOneSecurity(Security.SecModules.Documents, "link_files") Then

                Alert.Show("You do not have the Permission for the following \n Documents - Link Files\\Folders")
                Return
            End If
            Dim objdirlist As DirectoryInfo
            objdirlist = New DirectoryInfo(TimeLockRegLic.ff_LocalPath(hdnAttachmentDocPath.Value))
            Const folder = "Folder"
            Const file = "File"
            Dim lsType As String = pType
            Dim dirName As String = objdirlist.Name
            Dim docDate As DateTime = objdirlist.CreationTime
            If objdirlist.Name.Contains(":") Then
                Return
            End If
            ' The linked path is passed both as the stored path and as the source of the date and
            ' name; pParentPath becomes the folder looked up as the parent.
            fp_SaveLinkeddocs(dirName, docDate, pLinkedPath, pParentPath, lsType, objdirlist.FullName)

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Records a link document: the stored path is the original location, is_link is 1, the parent
    ''' is the project document whose path equals parentPath, and the project link and contacts are
    ''' written afterwards.
    ''' </summary>
    Private Sub fp_SaveLinkeddocs(ByVal docName As String, ByVal docDate As DateTime, ByVal fileUncPath As String, ByVal parentPath As String, ByVal docType As String, ByVal docFullName As String)
        Try
            Dim LspDocTypeID As String
            Dim lsProjectId As String = ""
            Dim lsParentId As String
            Dim dt_pref_document_type As DataTable
            Dim newObj As Document
            Dim newObjLinkDoc As document_project
            Dim LsFileExt As String
            ' A bare "|." leaves the project id empty, which skips the parent lookup, the project
            ' fields and the document_project row.
            If Hidden_Project_Name.Value <> "|." Then
                lsProjectId = Hidden_Project_Name.Value.Split("|")(0)
            End If
            If Not Security.gf_GetOneSecurity(Security.SecModules.Documents, "link_files") Then
                Alert.Show("You do not have the Permission for the following \n Documents - Link Files\\Folders")
                Return
            End If
            newObj = New Document
            With newObj
                .document_id = Guid.NewGuid()
                .file_name = docName
                If rd_Dateoption.SelectedItem Is Nothing Then
                    rd_Dateoption.Items(0).Selected = True
                End If

                ' Date option "0" or empty uses the client date, "1" uses the item's creation
                ' time, and any other value falls back to the client date.
                If Me.hdnDateoption.Value = "0" Or Me.hdnDateoption.Value = "" Then
                    If Not Session("ClientDate") Is Nothing Then
                        .document_date = Session("ClientDate").Date()
                    Else
                        .document_date = DateTime.Now()
                    End If

                ElseIf Me.hdnDateoption.Value = "1" Then
                    .document_date = docDate
                Else
                    If Not Session("ClientDate") Is Nothing Then
                        .document_date = Session("ClientDate").Date()
                    Else
                        .document_date = DateTime.Now()
                    End If
                End If

                ' The modified date comes from the linked item's last write time on disk.
                .modify_date = File.GetLastWriteTime(TimeLockRegLic.ff_LocalPath(fileUncPath))
                .create_date = DateTime.Now
                .description = txt_Description.Text
                .title = docName
                Dim path As String = fileUncPath
                Dim lsParentDocId As String
                ' The parent is the document in this project whose stored path matches the target
                ' folder with backslashes; when none matches, parent_id is left unset.
                If lsProjectId <> "" Then
                    lsParentDocId = "SELECT d.document_id  FROM document d INNER JOIN document_project dp on d.document_id=dp.document_id WHERE dp.project_id='" & lsProjectId.Replace("'", "''") & "' AND d.file_unc_path='" & parentPath.Replace("/", "\").Replace("'", "''") & "';"

                    lsParentDocId = mdlData.gf_ExecuteQueryScalar(lsParentDocId, HttpContext.Current.Session("cnGlobal"))
                    If lsParentDocId <> "" Then
                        .parent_id = Guid.Parse(lsParentDocId)
                    End If
                    ' This parse throws if the hidden field holds something other than a Guid
                    ' before "|", which abandons the link before anything is inserted.
                    .clc_project_id = Guid.Parse(lsProjectId)
                    .clc_project_number = txt_Project_Number.Text.Trim
                    .clc_project_name = txt_Project_Name.Text.Trim

                End If

                .ol_client_id = 1
                .last_viewed_by_id = Guid.Parse(Session("gs_user_id"))
                If Not Session("ClientDate") Is Nothing Then
                    .last_viewed_date = Session("ClientDate").Date()
                Else
                    .last_viewed_date = DateTime.Now()
                End If

                .created_by_id = Guid.Parse(Session("gs_user_id"))
                .modified_by_id = Guid.Parse(Session("gs_user_id"))
                .document_status = "Active"

                ' Both path fields hold the linked location itself, so opening the document opens
                ' the original.
                .doc_path = path.Replace("/", "\")
                .file_name = docName
                .file_unc_path = path.Replace("/", "\")
                hdnFileUncPath.Value = .file_unc_path
                ' Marks the record as a link rather than a copied file.
                .is_link = 1

                ' Folders get the folder document type; files get the type matched to their
                ' extension.
                If docType = "Folder" Then
                    .is_folder = 1
                    LspDocTypeID = pref_document_type.gf_GetDocType(docType, True)
                Else
                    LsFileExt = System.IO.Path.GetExtension(fileUncPath)
                    .clc_file_ext = LsFileExt
                    If docName.Contains(".") Then
                        ' The type lookup takes the text after the first dot, so "plan.pdf" looks
                        ' up "pdf".
                        LspDocTypeID = pref_document_type.gf_GetDocType(docName.Split(".")(1), False)
                    Else
                        LspDocTypeID = pref_document_type.gf_GetDocType(docName, False)
                    End If
                End If
                ' When a type was found, its display type and icon are copied onto the document
                ' from pref_document_type.
                If LspDocTypeID <> "" Then
                    .clc_file_type_id = Guid.Parse(LspDocTypeID)

                    Dim ls_sql As String = "SELECT  ext_type,clc_image_scaled from pref_document_type where pref_document_type_id='" & .clc_file_type_id.ToString & "';"
                    dt_pref_document_type = New DataTable
                    dt_pref_document_type = mdlData.gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)

                    If Not dt_pref_document_type Is Nothing Then
                        .clc_file_type = dt_pref_document_type.Rows(0)("ext_type")
                        .clc_file_type_icon = dt_pref_document_type.Rows(0)("clc_image_scaled").ToString()
                    End If

                Else
                    .clc_file_type_id = Guid.Parse("00000000-0000-0000-0000-000000000000")
                End If
                If docType = "Folder" Then
                    .is_folder = 1
                Else
                    .is_folder = 0
                End If

                .Insert_document()
            End With

            ' The document_project row ties the new document to the project; contact-only
            ' documents get none.
            If lsProjectId <> "" Then
                newObjLinkDoc = New document_project()
                With newObjLinkDoc
                    .document_project_id = Guid.NewGuid
                    .document_id = newObj.document_id
                    .project_id = Guid.Parse(lsProjectId)
                    .ol_client_id = newObj.ol_client_id
                    .Insert_document_project()
                End With
            End If

            ' AssignDocumentContact reads ViewState("docId"), so it must be set before that call.
            Me.ViewState("docId") = newObj.document_id
            AssignDocumentContact()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Records one copied file or folder as a document at fileUncPath\docName, with its parent
    ''' being the project document stored at fileUncPath, then writes the project link and pending
    ''' contacts.
    ''' </summary>
    Private Sub InsertAttachMentDocument(ByVal docName As String, ByVal docDate As DateTime, ByVal fileUncPath As String, ByVal docType As String, ByVal docFullName As String)
        Try
            Dim LspDocTypeID As String
            Dim lsProjectId As String = ""
            Dim lsParentId As String
            Dim dt_pref_document_type As DataTable
            Dim newObj As Document
            Dim newObjLinkDoc As document_project
            Dim LsFileExt As String
            ' As in fp_SaveLinkeddocs, a bare "|." means no project and skips every
            ' project-specific step.
            If Hidden_Project_Name.Value <> "|." Then
                lsProjectId = Hidden_Project_Name.Value.Split("|")(0)
            End If
            newObj = New Document
            With newObj
                .document_id = Guid.NewGuid()
                .file_name = docName
                If rd_Dateoption.SelectedItem Is Nothing Then
                    rd_Dateoption.Items(0).Selected = True
                End If

                ' Date option "0" uses the client date and "1" the item's creation time; unlike
                ' fp_SaveLinkeddocs an empty option goes to the final fallback, which also uses
                ' the client date.
                If Me.hdnDateoption.Value = "0" Then
                    If Not Session("ClientDate") Is Nothing Then
                        .document_date = Session("ClientDate").Date()
                    Else
                        .document_date = DateTime.Now()
                    End If

                ElseIf Me.hdnDateoption.Value = "1" Then
                    .document_date = docDate
                Else
                    If Not Session("ClientDate") Is Nothing Then
                        .document_date = Session("ClientDate").Date()
                    Else
                        .document_date = DateTime.Now()
                    End If
                End If

                .create_date = DateTime.Now
                .modify_date = File.GetLastWriteTime(TimeLockRegLic.ff_LocalPath(fileUncPath))
                .description = txt_Description.Text
                .title = docName
                ' The stored path is the folder plus the name; "Docs/P1" and "a.pdf" become
                ' "Docs\P1\a.pdf".
                Dim path As String = fileUncPath & "/" & docName
                path = path.Replace("/", "\")

                ' The parent lookup uses the containing folder's path, which is why folders are
                ' recorded before the files inside them.
                If lsProjectId <> "" Then
                    lsParentId = "SELECT d.document_id  FROM document d INNER JOIN document_project dp on d.document_id=dp.document_id WHERE dp.project_id='" & lsProjectId.Replace("'", "''") & "' AND d.file_unc_path='" & fileUncPath.Replace("/", "\").Replace("'", "''") & "';"

                    lsParentId = mdlData.gf_ExecuteQueryScalar(lsParentId, HttpContext.Current.Session("cnGlobal"))
                    If lsParentId <> "" Then
                        .parent_id = Guid.Parse(lsParentId)
                    End If
                    .clc_project_id = Guid.Parse(lsProjectId)
                    .clc_project_number = txt_Project_Number.Text.Trim
                    .clc_project_name = txt_Project_Name.Text.Trim

                End If

                .ol_client_id = 1
                .last_viewed_by_id = Guid.Parse(Session("gs_user_id"))
                If Not Session("ClientDate") Is Nothing Then
                    .last_viewed_date = Session("ClientDate").Date()
                Else
                    .last_viewed_date = DateTime.Now()
                End If

                .created_by_id = Guid.Parse(Session("gs_user_id"))
                .modified_by_id = Guid.Parse(Session("gs_user_id"))
                .document_status = "Active"
                .doc_path = path
                .file_name = docName
                .file_unc_path = path
                hdnFileUncPath.Value = .file_unc_path
                ' Copied items are not links, so is_link is 0.
                .is_link = 0
                If docType = "Folder" Then
                    LspDocTypeID = pref_document_type.gf_GetDocType(docType, True)
                Else
                    LsFileExt = System.IO.Path.GetExtension(docFullName)
                    .clc_file_ext = LsFileExt
                    ' The type lookup uses the text after the last dot, so "plan.v2.pdf" looks up
                    ' "pdf".
                    If docName.Contains(".") Then
                        LspDocTypeID = pref_document_type.gf_GetDocType(docName.Substring(docName.LastIndexOf(".") + 1), False)
                    Else
                        LspDocTypeID = pref_document_type.gf_GetDocType(docName, False)
                    End If
                End If
                If LspDocTypeID <> "" Then
                    .clc_file_type_id = Guid.Parse(LspDocTypeID)

                    Dim ls_sql As String = "SELECT  ext_type,clc_image_scaled from pref_document_type where pref_document_type_id='" & .clc_file_type_id.ToString & "';"
                    dt_pref_document_type = New DataTable
                    dt_pref_document_type = mdlData.gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)

                    If Not dt_pref_document_type Is Nothing Then
                        .clc_file_type = dt_pref_document_type.Rows(0)("ext_type")
                        .clc_file_type_icon = dt_pref_document_type.Rows(0)("clc_image_scaled").ToString()
                    End If

                Else
                    .clc_file_type_id = Guid.Parse("00000000-0000-0000-0000-000000000000")
                End If
                If docType = "Folder" Then
                    .is_folder = 1
                Else
                    .is_folder = 0
                End If

                ' Insert happens before the project link and contacts; if a later step fails, the
                ' document row stays.
                .Insert_document()

            End With

            If lsProjectId <> "" Then
                newObjLinkDoc = New document_project()
                With newObjLinkDoc
                    .document_project_id = Guid.NewGuid
                    .document_id = newObj.document_id
                    .project_id = Guid.Parse(lsProjectId)
                    .ol_client_id = newObj.ol_client_id
                    .Insert_document_project()
                End With
            End If

            ' hdnFileUncPath and docId are overwritten on every call, so after a folder copy they
            ' hold the last item recorded.
            Me.ViewState("docId") = newObj.document_id
            AssignDocumentContact()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Walks each subfolder of orignialPath: records it under fileUncPath, creates and permissions
    ''' the matching folder, records and copies its files, and recurses, so the target mirrors the
    ''' source depth by depth.
    ''' </summary>
    Private Sub getSubFolders(ByVal dirs As String, ByVal fileUncPath As String, ByVal orignialPath As String)

        Dim objdirlist As DirectoryInfo
        Try
            objdirlist = New DirectoryInfo(TimeLockRegLic.ff_LocalPath(orignialPath))
            For Each di1 As DirectoryInfo In objdirlist.GetDirectories()
                Dim path As String = di1.FullName
                Dim subObjdirlist As DirectoryInfo
                ' The folder record comes before its files, matching the parent-by-path lookup in
                ' InsertAttachMentDocument.
                InsertAttachMentDocument(di1.Name, di1.CreationTime, fileUncPath, "Folder", di1.FullName)
                System.IO.Directory.CreateDirectory(TimeLockRegLic.ff_LocalPath(fileUncPath & "\" & di1.Name))
                subObjdirlist = New DirectoryInfo(TimeLockRegLic.ff_LocalPath(fileUncPath & "\" & di1.Name))

                gp_ApplyFolderPermission(subObjdirlist)

                Dim Objfileinfo As FileInfo

                ' Each file is recorded with its creation time and then copied, overwriting any
                ' file of the same name in the target.
                For Each fname As String In Directory.GetFiles(TimeLockRegLic.ff_LocalPath(path))
                    Objfileinfo = New FileInfo(TimeLockRegLic.ff_LocalPath(fname))
                    InsertAttachMentDocument(Objfileinfo.Name, Objfileinfo.CreationTime, subObjdirlist.FullName, "File", Objfileinfo.FullName)
                    Objfileinfo.CopyTo(TimeLockRegLic.ff_LocalPath(subObjdirlist.FullName & "\" + Objfileinfo.Name), True)
                Next
                ' Recursion passes the new target folder and the current source folder, so nested
                ' paths stay aligned at every level.
                getSubFolders(di1.Name, subObjdirlist.FullName, di1.FullName)
            Next
        Catch ex As Exception

        End Try
    End Sub

    'Save All DocumentFle
    Private Sub fp_SaveFileAllDocument()
        ' Creates a document from the template selected in tv: looks up the template by its path,
        ' applies the restriction and once-per-project rules, inserts the record, writes contacts,
        ' copies the template file to the target when absent, runs merge fields if the template
        ' asks for it, and links the document to the project.
        Try
            Dim LsProjectID As String
            Dim lsParentPath As String
            Dim lsFileUNCPath As String
            Dim lsdocTempId As String
            Dim lspref_document_template As String
            Dim Obj As Document
            Dim objDocProject As document_project
            Dim ls_extension As String
            Dim Lsdoctitle As String
            Dim lscontact_id As String
            Dim DT As DataTable
            Dim lsSql As String
            Dim lsDocPath As String
            Dim LsfileExt As String
            Dim ls_filename As String
            Dim DtImage As DataTable
            Dim lsObjProjectDocMergefield As project_doc_mergefield
            Dim lsPrefix As String

            ' The project id is the part of Hidden_Project_Name before "|"; for "|." this is empty
            ' and the project-only steps below are skipped.
            LsProjectID = Hidden_Project_Name.Value.Split("|")(0)

            Obj = New Document
            objDocProject = New document_project

            ' The parent folder path is part 2 of the selected node's parent value; a root node
            ' with no parent throws here and the catch ends the save.
            lsParentPath = tv.SelectedNode.Parent.Value.Split("^")(2).ToString.Replace("/", "\")
            lsFileUNCPath = tv.SelectedNode.Value.Split("^")(2)
            ' The extension is the text after the first dot of the node text, so "Letter.docx"
            ' gives ".docx"; a name with no dot throws and nothing is saved.
            ls_extension = "." & tv.SelectedNode.Text.Split(".")(1)

            ' The template row is matched on its stored backslash path, the same form
            ' FillChildNodes puts into node values.
            lsSql = "SELECT * FROM pref_document_template WHERE file_unc_path ='" & lsFileUNCPath.Replace("/", "\").Replace("'", "''") & "';"
            DT = New DataTable
            DT = mdlData.gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsSql)
            If DT.Rows.Count > 0 Then
                With Obj
                    ' Restricted templates stop the save unless the user holds the restricted
                    ' right.
                    If Security.gf_GetOneSecurity(Security.SecModules.Documents, "restricted") = False AndAlso Document.gf_ValidateDocumentforRestrictUser(DT.Rows(0)("pref_document_template_id").ToString) = True Then
                        Alert.Show("You do not have the Permission for the following " & vbCr & " Documents - Create Restricted Documents")
                        Exit Sub

                    End If
                    ' The once-per-project check only applies when getUncPathForAutoDocs marked
                    ' this template and a project is set.
                    If hdnCheckUniqueDocforProject.Value = "Yes" And LsProjectID <> "" Then
                        If Document.gf_ValidateDocumentUniqueforProject(DT.Rows(0)("pref_document_template_id").ToString(), LsProjectID) = True Then
                            Alert.Show("This document can only be created once for each project")
                            Exit Sub
                        End If
                    End If
                    .document_id = Guid.NewGuid()
                    .create_date = DateTime.Now
                    If Not Session("ClientDate") Is Nothing Then
                        .document_date = Session("ClientDate").Date()
                    Else
                        .document_date = DateTime.Now()
                    End If
                    If DT.Rows(0)("pref_document_type_id").ToString <> "" Then
                        .pref_document_type_id = DT.Rows(0)("pref_document_type_id")
                    End If
                    .pref_document_template_id = DT.Rows(0)("pref_document_template_id")

                    .description = txt_Description.Text
                    .title = txt_title.Text
                    ' With no contact folder the document is filed under a project folder, which
                    ' must already be recorded as a document of this project; if it is not, the
                    ' Guid parse throws and nothing is saved.
                    If Me.ViewState("contactDocPath") = String.Empty Then
                        lsParentPath = Me.ViewState("TVProjectNodePath")
                        lsParentPath = mdlData.gf_ExecuteQueryScalar("SELECT d.document_id  FROM document d INNER JOIN document_project dp on d.document_id=dp.document_id WHERE dp.project_id='" & LsProjectID.Replace("'", "''") & "' AND d.file_unc_path='" & lsParentPath.Replace("/", "\").Replace("'", "''") & "';", HttpContext.Current.Session("cnGlobal"))
                        .parent_id = Guid.Parse(lsParentPath)
                    End If

                    .sort_order = DT.Rows(0)("sort_order")
                    .ol_client_id = 1
                    .last_viewed_by_id = Guid.Parse(Session("gs_user_id"))
                    If Not Session("ClientDate") Is Nothing Then
                        .last_viewed_date = Session("ClientDate").Date()
                    Else
                        .last_viewed_date = DateTime.Now()
                    End If
                    .created_by_id = Guid.Parse(Session("gs_user_id"))
                    .modified_by_id = Guid.Parse(Session("gs_user_id"))
                    If Not txtSequenceNo.Text.Trim = "" Then
                        .sequence_nr = txtSequenceNo.Text.Trim
                    End If
                    If LsProjectID <> "" Then
                        .clc_project_id = Guid.Parse(LsProjectID)
                    End If
                    .document_status = "Active"

                    .doc_path = DT.Rows(0)("file_path_pc")
                    .file_name = DT.Rows(0)("file_name")
                    lspref_document_template = DT.Rows(0)("file_unc_path").ToString()
                    ' The file type comes from the template; when it is the one fixed id checked
                    ' below and the file name has a dot, it is replaced by the type matched from
                    ' the extension.
                    If DT.Rows(0)("clc_file_type_id").ToString <> Nothing Then
                        .clc_file_type_id = DT.Rows(0)("clc_file_type_id")
                        If .clc_file_type_id = Guid.Parse("00000016-0000-0000-0000-000000000000") AndAlso .file_name.Contains(".") Then
                            .clc_file_type_id = Guid.Parse(pref_document_type.gf_GetDocType(.file_name.Split(".")(1), False))
                        End If
                        Dim ls_sql As String = "SELECT  ext_type,clc_image_scaled from pref_document_type where pref_document_type_id='" & .clc_file_type_id.ToString & "';"
                        DtImage = New DataTable
                        DtImage = mdlData.gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)

                        .clc_file_type = DtImage.Rows(0)("ext_type")
                        .clc_file_type_icon = DtImage.Rows(0)("clc_image_scaled").ToString()
                    End If

                    ' Project number and name joined as "number^name" go to
                    ' Document.getDocumentPrefix; when either box is empty the prefix stays unset.
                    If txt_Project_Number.Text.Trim() <> "" AndAlso txt_Project_Name.Text.Trim() <> "" Then
                        lsPrefix = txt_Project_Number.Text.Trim() & "^" & txt_Project_Name.Text.Trim()
                    End If
                    ' The file is placed in the contact folder when CreateContactDocument set one,
                    ' otherwise in the folder chosen in the project tree.
                    If Me.ViewState("contactDocPath") <> Nothing Then
                        .file_unc_path = (Me.ViewState("contactDocPath") & "\" & Document.getDocumentPrefix(tv.SelectedNode.Text, txt_title.Text, lsPrefix, hdnNodePath.Value))
                    Else
                        .file_unc_path = (Me.ViewState("TVProjectNodePath") & "\" & Document.getDocumentPrefix(tv.SelectedNode.Text, txt_title.Text, lsPrefix, hdnNodePath.Value))
                    End If

                    hdnFileUncPath.Value = .file_unc_path
                    If txt_Project_Number.Text.Trim <> "" Then
                        .clc_project_number = txt_Project_Number.Text.Trim
                        .clc_project_name = txt_Project_Name.Text.Trim
                    End If
                    ls_filename = System.IO.Path.GetFileName(lspref_document_template)
                    LsfileExt = System.IO.Path.GetExtension(lspref_document_template)
                    .clc_file_ext = LsfileExt

                    ' The record and its contacts are written before the file is copied; a copy
                    ' failure afterwards leaves the record.
                    .Insert_document()
                    Me.ViewState("docId") = Obj.document_id
                    AssignDocumentContact()
                    ' A template path without an extension is treated as a folder, and the
                    ' template's file name is appended to find the file to copy.
                    If LsfileExt = "" Then
                        lspref_document_template = lspref_document_template & "\" & .file_name
                        If System.IO.File.Exists(TimeLockRegLic.ff_LocalPath(.file_unc_path)) = False Then
                            System.IO.File.Copy(TimeLockRegLic.ff_LocalPath(lspref_document_template), TimeLockRegLic.ff_LocalPath(.file_unc_path))

                        End If
                    Else
                        ' An existing file at the target is kept, not overwritten, and merge
                        ' fields run only when the copy was made here.
                        If System.IO.File.Exists(TimeLockRegLic.ff_LocalPath(.file_unc_path)) = False Then
                            System.IO.File.Copy(TimeLockRegLic.ff_LocalPath(lspref_document_template), TimeLockRegLic.ff_LocalPath(.file_unc_path))

                            ' Merge fields are filled after AssignDocumentContact, which sets
                            ' ViewState("defaultcontactId") used as the contact for merging.
                            If DT.Rows(0)("macro_created_file").ToString = "1" Then
                                lsObjProjectDocMergefield = New project_doc_mergefield
                                lsObjProjectDocMergefield.pProjID = LsProjectID
                                lsObjProjectDocMergefield.pDocID = Obj.document_id.ToString
                                lsObjProjectDocMergefield.pUserID = Obj.created_by_id.ToString
                                If Me.ViewState("defaultcontactId") IsNot Nothing Then
                                    lsObjProjectDocMergefield.pContactID = Me.ViewState("defaultcontactId").ToString
                                End If

                                lsObjProjectDocMergefield.gf_ReplaceMergeFields(.file_unc_path)

                            End If

                        End If

                    End If
                    .modify_date = IO.File.GetLastWriteTime(TimeLockRegLic.ff_LocalPath(.file_unc_path))
                End With
                ' Links the new document to the project; contact-only documents get no
                ' document_project row.
                If LsProjectID <> "" Then
                    With objDocProject
                        .document_project_id = Guid.NewGuid
                        .document_id = Obj.document_id
                        .project_id = Guid.Parse(LsProjectID)
                        .ol_client_id = Obj.ol_client_id
                        .Insert_document_project()
                    End With
                End If
            Else
                ' A missing template shows the unsaved label, which also stops btn_create_Click
                ' from launching a file.
                lblDocIsUnsaved.Visible = True
                Exit Sub
            End If

        Catch ex As Exception
        End Try

    End Sub

    ' Save Quick Document
    Private Sub fp_SaveFileQuickDocument()
        ' Same flow as fp_SaveFileAllDocument but for the quick-document tree, whose node value is
        ' the template id, and it copies the file before inserting the record.
        Try
            Dim LsProjectID As String
            Dim lsFileUNCPAth As String
            Dim lsdocTempId As String
            Dim lspref_document_template As String
            Dim Obj As Document
            Dim objDocProject As document_project
            Dim ls_extension As String
            Dim Lsdoctitle As String
            Dim lscontact_id As String
            Dim DT As DataTable
            Dim lsSql As String
            Dim lsDocPath As String
            Dim LsfileExt As String
            Dim ls_filename As String
            Dim DtImage As DataTable
            Dim lsObjProjectDocMergefield As project_doc_mergefield
            Dim lsPrefix As String

            ' As in fp_SaveFileAllDocument, "|." yields an empty project id and skips project
            ' steps.
            LsProjectID = Hidden_Project_Name.Value.Split("|")(0)


            Obj = New Document
            objDocProject = New document_project

            If tv_quickdocs.SelectedNode.Text.Contains(".") Then
                LsfileExt = System.IO.Path.GetExtension(tv_quickdocs.SelectedNode.Text)
            End If
            ' The selected quick-doc node's value is the template id set in fp_showquick_docs.
            lsSql = "SELECT * FROM pref_document_template WHERE pref_document_template_id ='" & tv_quickdocs.SelectedNode.Value & "';"
            DT = New DataTable
            DT = mdlData.gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsSql)
            If DT.Rows.Count > 0 Then
                With Obj
                    If Security.gf_GetOneSecurity(Security.SecModules.Documents, "restricted") = False AndAlso Document.gf_ValidateDocumentforRestrictUser(DT.Rows(0)("pref_document_template_id").ToString) = True Then
                        Alert.Show("You do not have the Permission for the following " & vbCr & " Documents - Create Restricted Documents")
                        Exit Sub

                    End If
                    ' Marked templates may be created only once per project; getUncPathForAutoDocs
                    ' sets the mark.
                    If hdnCheckUniqueDocforProject.Value = "Yes" And LsProjectID <> "" Then
                        If Document.gf_ValidateDocumentUniqueforProject(DT.Rows(0)("pref_document_template_id").ToString(), LsProjectID) = True Then
                            Alert.Show("This document can only be created once for each project")
                            Exit Sub
                        End If
                    End If
                    .document_id = Guid.NewGuid
                    If Not Session("ClientDate") Is Nothing Then
                        .document_date = Session("ClientDate").Date()
                    Else
                        .document_date = DateTime.Now()
                    End If
                    .create_date = DateTime.Now

                    If DT.Rows(0)("pref_document_type_id").ToString <> "" Then
                        .pref_document_type_id = DT.Rows(0)("pref_document_type_id")
                    End If
                    .pref_document_template_id = DT.Rows(0)("pref_document_template_id")
                    .description = txt_Description.Text
                    .title = txt_title.Text
                    ' With no contact folder, the parent is the project document at the chosen
                    ' folder; an unrecorded folder makes the parse throw and the save is dropped.
                    If Me.ViewState("contactDocPath") = String.Empty Then
                        lsFileUNCPAth = Me.ViewState("TVProjectNodePath")
                        lsFileUNCPAth = mdlData.gf_ExecuteQueryScalar("SELECT d.document_id  FROM document d INNER JOIN document_project dp on d.document_id=dp.document_id WHERE dp.project_id='" & LsProjectID.Replace("'", "''") & "' AND d.file_unc_path='" & lsFileUNCPAth.Replace("/", "\").Replace("'", "''") & "';", HttpContext.Current.Session("cnGlobal"))

                        .parent_id = Guid.Parse(lsFileUNCPAth)

                    End If

                    .sort_order = DT.Rows(0)("sort_order")
                    .ol_client_id = 1
                    .last_viewed_by_id = Guid.Parse(Session("gs_user_id"))
                    If Not Session("ClientDate") Is Nothing Then
                        .last_viewed_date = Session("ClientDate").Date()
                    Else
                        .last_viewed_date = DateTime.Now()
                    End If
                    .created_by_id = Guid.Parse(Session("gs_user_id"))
                    .modified_by_id = Guid.Parse(Session("gs_user_id"))
                    If Not txtSequenceNo.Text.Trim = "" Then
                        .sequence_nr = txtSequenceNo.Text.Trim
                    End If

                    If LsProjectID <> "" Then
                        .clc_project_id = Guid.Parse(LsProjectID)
                    End If
                    .document_status = "Active"

                    .doc_path = DT.Rows(0)("file_path_pc").ToString.Replace("/", "\")
                    .file_name = DT.Rows(0)("file_name")
                    If txt_Project_Number.Text.Trim() <> "" AndAlso txt_Project_Name.Text.Trim() <> "" Then
                        lsPrefix = txt_Project_Number.Text.Trim() & "^" & txt_Project_Name.Text.Trim()
                    End If
                    ' Target is the contact folder when set, otherwise the chosen project folder,
                    ' joined with the name from Document.getDocumentPrefix.
                    If Me.ViewState("contactDocPath") <> Nothing Then
                        .file_unc_path = (Me.ViewState("contactDocPath") & "\" & Document.getDocumentPrefix(tv_quickdocs.SelectedNode.Text, txt_title.Text, lsPrefix, hdnNodePath.Value))
                    Else
                        .file_unc_path = (Me.ViewState("TVProjectNodePath") & "\" & Document.getDocumentPrefix(tv_quickdocs.SelectedNode.Text, txt_title.Text, lsPrefix, hdnNodePath.Value))
                    End If

                    .file_unc_path = .file_unc_path.Replace("/", "\")
                    hdnFileUncPath.Value = .file_unc_path
                    If txt_Project_Number.Text.Trim <> "" Then
                        .clc_project_number = txt_Project_Number.Text.Trim
                        .clc_project_name = txt_Project_Name.Text.Trim
                    End If
                    lspref_document_template = DT.Rows(0)("file_unc_path").ToString()
                    ' A template without a stored path copies nothing, but the record is still
                    ' inserted below.
                    If lspref_document_template <> "" Then
                        ls_filename = System.IO.Path.GetFileName(lspref_document_template)
                        LsfileExt = System.IO.Path.GetExtension(lspref_document_template)
                        ' A path without an extension is treated as a folder and the template file
                        ' name is appended, as in fp_SaveFileAllDocument.
                        If LsfileExt = "" Then
                            lspref_document_template = lspref_document_template & "\" & .file_name
                            If System.IO.File.Exists(TimeLockRegLic.ff_LocalPath(.file_unc_path)) = False Then
                                System.IO.File.Copy(TimeLockRegLic.ff_LocalPath(lspref_document_template), TimeLockRegLic.ff_LocalPath(.file_unc_path))
                            End If
                        Else
                            .clc_file_ext = LsfileExt
                            If System.IO.File.Exists(TimeLockRegLic.ff_LocalPath(.file_unc_path)) = False Then
                                System.IO.File.Copy(TimeLockRegLic.ff_LocalPath(lspref_document_template), TimeLockRegLic.ff_LocalPath(.file_unc_path))
                            End If
                        End If

                    End If
                    .modify_date = IO.File.GetLastWriteTime(TimeLockRegLic.ff_LocalPath(.file_unc_path))
                    ' The file type and icon come from the template's type without the extension
                    ' fallback used for the full template tree.
                    If DT.Rows(0)("clc_file_type_id").ToString <> Nothing Then
                        .clc_file_type_id = DT.Rows(0)("clc_file_type_id")
                        Dim ls_sql As String = "SELECT  ext_type,clc_image_scaled from pref_document_type where pref_document_type_id='" & .clc_file_type_id.ToString & "';"
                        DtImage = New DataTable
                        DtImage = mdlData.gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
                        .clc_file_type = DtImage.Rows(0)("ext_type")
                        .clc_file_type_icon = DtImage.Rows(0)("clc_image_scaled").ToString()
                    End If

                    .Insert_document()
                End With

                If LsProjectID <> "" Then
                    With objDocProject
                        .document_project_id = Guid.NewGuid
                        .document_id = Obj.document_id
                        .project_id = Guid.Parse(LsProjectID)
                        .ol_client_id = Obj.ol_client_id
                        .Insert_document_project()
                    End With
                End If
                ' docId is set before AssignDocumentContact, which writes contacts against it and
                ' sets the default contact used just below.
                Me.ViewState("docId") = Obj.document_id
                AssignDocumentContact()
                ' Here merge fields run for macro templates whether or not the copy above
                ' happened.
                If DT.Rows(0)("macro_created_file").ToString = "1" Then
                    lsObjProjectDocMergefield = New project_doc_mergefield
                    lsObjProjectDocMergefield.pProjID = LsProjectID
                    lsObjProjectDocMergefield.pDocID = Obj.document_id.ToString
                    lsObjProjectDocMergefield.pUserID = Obj.created_by_id.ToString
                    If Me.ViewState("defaultcontactId") IsNot Nothing Then
                        lsObjProjectDocMergefield.pContactID = Me.ViewState("defaultcontactId").ToString
                    End If


                    lsObjProjectDocMergefield.gf_ReplaceMergeFields(Obj.file_unc_path)

                End If

            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' The quick-doc value is a template id, so the existence check uses the default lookup by id.
    ''' </summary>
    Private Sub tv_quickdocs_SelectedNodeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tv_quickdocs.SelectedNodeChanged
        If lf_CheckFileExists(tv_quickdocs.SelectedNode.Value) Then
            fp_bindData(tv_quickdocs.SelectedNode.Value, Document.get_DocumentPath(Session("pid"), 0) + tv_quickdocs.SelectedNode.Text)
            fp_IsSystemDocument()
        End If
    End Sub
    ''' <summary>
    ''' Clears the form, loads the template's description, title, sequence number, parent and
    ''' required-data flags, and marks the form unsaved when the template is not found.
    ''' </summary>
    Private Sub fp_bindData(ByVal docTemplateId As String, ByVal uncpath As String)
        Dim dt As DataTable
        Dim ls_sql As String
        Try
            clearCtrls()
            dt = New DataTable

            ' A bare template id is 36 characters, while tv node values are "file^ext^path^..."
            ' and always longer, so length picks the lookup by path or by id.
            If docTemplateId.Length > 36 Then
                ls_sql = "SELECT  file_description,file_title,parent_id,requires_project_data,requires_contact_data,sequence_number,pref_document_template_id,file_unc_path  FROM pref_document_template WHERE file_unc_path='" & docTemplateId.Split("^")(2).Replace("/", "\").Replace("'", "''") & "';"

            Else
                ls_sql = "SELECT  file_description,file_title,parent_id,requires_project_data,requires_contact_data,sequence_number,pref_document_template_id,file_unc_path  FROM pref_document_template WHERE pref_document_template_id='" & docTemplateId & "';"

            End If
            dt = mdlData.gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                txt_Description.Text = dt.Rows(0)("file_description").ToString()
                txt_title.Text = dt.Rows(0)("file_title").ToString()
                txt_filter.Text = uncpath
                ' Only templates with a non-zero sequence number show the sequence box.
                If dt.Rows(0)("sequence_number").ToString <> "" AndAlso dt.Rows(0)("sequence_number") <> 0 Then
                    txtSequenceNo.Visible = True
                    lblSequenceNo.Visible = True
                    txtSequenceNo.Text = dt.Rows(0)("sequence_number").ToString
                    ' The suggested number is the highest used for this template plus one: a
                    ' maximum of 7 gives 8.
                    ls_sql = "SELECT MAX(sequence_nr) FROM document WHERE pref_document_template_id='" & dt.Rows(0)("pref_document_template_id").ToString & "';"
                    ls_sql = mdlData.gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("cnGlobal"))
                    If ls_sql = "" Then
                        ls_sql = "0"
                    End If
                    ' With no documents yet the empty result becomes "0" and the template's own
                    ' start number is shown, for example 100.
                    If CInt(ls_sql) > 0 Then
                        txtSequenceNo.Text = CInt(ls_sql) + 1
                    Else
                        txtSequenceNo.Text = dt.Rows(0)("sequence_number").ToString
                    End If
                Else
                    txtSequenceNo.Visible = False
                    lblSequenceNo.Visible = False
                    txtSequenceNo.Text = ""
                End If
                ' Used by fp_IsSystemDocument, fp_hasNoparentInProjectStructure and
                ' getUncPathForAutoDocs.
                hdnSelectedNodeParentId.Value = dt.Rows(0)("parent_id").ToString
                ' Stored as "projectFlag^contactFlag" for client script.
                hdnFlagRequireData.Value = dt.Rows(0)("requires_project_data") & "^" & dt.Rows(0)("requires_contact_data")
                If dt.Rows(0)("parent_id").ToString <> Nothing Then

                    ' The parent template's path is shown as the assigned folder, with
                    ' "\Templates\" removed: "\Templates\Letters" becomes "Letters".
                    ls_sql = "SELECT  file_path_pc  FROM pref_document_template WHERE pref_document_template_id='" & dt.Rows(0)("parent_id").ToString & "';"
                    ls_sql = mdlData.gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("cnGlobal"))
                    If ls_sql <> "" Then
                        If ls_sql.Contains("\Templates\") = True Then
                            ls_sql = ls_sql.Replace("\Templates\", "")
                        End If
                        txt_assigned_notebook.Text = ls_sql
                    End If
                End If
                lblDocIsUnsaved.Visible = False
                hdnUnsaved.Value = "Saved"

                If Not Session("ClientDate") Is Nothing Then
                    txt_date.Text = Session("ClientDate").Date()
                Else
                    txt_date.Text = DateTime.Now
                End If

            Else
                ' A template missing from the database leaves the cleared form and flags it
                ' unsaved.
                lblDocIsUnsaved.Visible = True
                hdnUnsaved.Value = "Unsaved"

            End If
        Catch ex As Exception
            ' On any error the date is still reset, so the date box is never left empty.
            If Not Session("ClientDate") Is Nothing Then
                txt_date.Text = Session("ClientDate").Date()
            Else
                txt_date.Text = DateTime.Now
            End If

        End Try
    End Sub
    ''' <summary>
    ''' Clears the text fields that fp_bindData fills, so no value from a previous template remains.
    ''' </summary>
    Private Sub clearCtrls()
        txt_assigned_notebook.Text = ""
        txt_Description.Text = ""
        txt_title.Text = ""
        txt_filter.Text = ""
    End Sub
    ''' <summary>
    ''' Binds the contact dropdown to the project's active contacts, shown as "name - role" when a
    ''' role exists, with a blank first entry.
    ''' </summary>
    Private Sub fp_Fill_Project_Contact_Dropdownlist()
        Try
            Dim ls_projectId As String
            Dim ls_sql As String
            ' The project id is the text before "|" in Hidden_Project_Number.
            ls_projectId = Hidden_Project_Number.Value.Split("|")(0)
            If ls_projectId = "" Then
                If Not Session("contactid") Is Nothing Then
                    ' In contact mode without a project field, the project id comes from the
                    ' "Projectid" query value, part 0 of "id^number^name".
                    ls_projectId = Request.QueryString("Projectid").Split("^")(0)
                Else
                    Return
                End If
            End If
            ls_sql = ""
            ls_sql = "SELECT contact.contact_id,case when contact_role is null then contact.contact_name else contact.contact_name + ' - ' + contact_role end as contact_name " & _
                "FROM project_contact, contact WHERE project_contact.project_id = '" & ls_projectId.Replace("'", "''") & "' AND " & _
                "project_contact.is_active = 1 AND contact.contact_id = project_contact.contact_id " & _
                "ORDER BY contact.contact_name "
            ' The contact query text is kept in ViewState under "_SQLContacts".
            ViewState("_SQLContacts") = ls_sql

            Dim dt As New DataTable()

            Dim dr As DataRow = dt.NewRow()

            Dim dT_Temp As DataTable
            dT_Temp = mdlData.gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
            ' A blank row is inserted at index 0; btnAddAllContact_Click skips dropdown items
            ' whose text is empty.
            dr = dT_Temp.NewRow()
            dr(1) = ""
            dr(0) = System.Guid.Empty
            dT_Temp.Rows.InsertAt(dr, 0)
            ddlprojectContact.Items.Add("")
            ddlprojectContact.DataSource = dT_Temp
            ddlprojectContact.DataTextField = "Contact_Name"
            ddlprojectContact.DataValueField = "contact_id"
            ddlprojectContact.DataBind()
            dT_Temp.Dispose()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Adds the contact selected on the client to the pending list.
    ''' </summary>
    Protected Sub btnAddContact_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddContact.Click
        AddTemporaryContact()
    End Sub
    ''' <summary>
    ''' Adds the contact in hdn_contact to the pending list in ViewState("dt_Contact"), keeps
    ''' exactly one default where possible, and rebinds the grid; a contact already in the list is
    ''' not added again.
    ''' </summary>
    Private Sub AddTemporaryContact()
        Try
            ' Earlier additions live in ViewState, so the list is restored before the new row is
            ' added.
            If Me.ViewState("dt_Contact") IsNot Nothing Then
                dtContact = CType(Me.ViewState("dt_Contact"), DataTable)
            End If
            Dim ls_projectID As String
            ls_projectID = Hidden_Project_Number.Value.Split("|")(0)
            ' The schema is created only on first use; it matches the columns that
            ' fp_UpdateContactDatatable and the grid read.
            If dtContact.Columns.Count = 0 Then
                dtContact.Columns.Add("document_contact_id", Type.GetType("System.Guid"))
                dtContact.Columns.Add("contact_id", Type.GetType("System.Guid"))
                dtContact.Columns.Add("ol_client_id", Type.GetType("System.Double"))
                dtContact.Columns.Add("document_id", Type.GetType("System.Guid"))
                dtContact.Columns.Add("is_default_contact", Type.GetType("System.Int32"))
                dtContact.Columns.Add("contact_name", Type.GetType("System.String"))
                dtContact.Columns.Add("company_name", Type.GetType("System.String"))
            End If
            Dim dt_Getcontact As New DataTable
            Dim LsSql As String
            ' In contact mode the contact is looked up directly; otherwise it must belong to the
            ' project, and a contact outside it returns no row, so the Rows(0) access below throws
            ' and nothing is added.
            If Session("contactid") IsNot Nothing Then

                LsSql = "SELECT contact_name,company_name FROM contact WHERE contact_id='" & hdn_contact.Value.Replace("'", "''") & "';"
            Else
                LsSql = "SELECT c.contact_name,c.company_name,isnull(pc.is_default,0)as is_default FROM contact c left outer join project_contact pc on c.contact_id=pc.contact_id WHERE c.contact_id='" & hdn_contact.Value.Replace("'", "''") & "' AND pc.project_id='" & ls_projectID.Replace("'", "''") & "';"
            End If

            dt_Getcontact = mdlData.gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), LsSql)
            Dim row As DataRow
            row = dtContact.NewRow
            row("document_contact_id") = Guid.NewGuid
            row("contact_id") = Guid.Parse(hdn_contact.Value)
            Dim HasDefaultContactCount As Integer
            Dim HasDefaultContact As Boolean

            ' In contact mode the page's own contact is always the default.
            If Session("contactid") IsNot Nothing Then

                row("is_default_contact") = 1

            Else
                ' The first contact added to an empty list becomes the default.
                If dtContact.Rows.Count = 0 Then
                    row("is_default_contact") = 1

                Else

                    For i = 0 To dtContact.Rows.Count - 1
                        If dtContact.Rows(i)("is_default_contact") = 1 Then
                            HasDefaultContact = True

                        End If
                    Next
                    ' If no existing row is default, the first existing row is made default
                    ' instead; otherwise the new row is added as non-default.
                    If HasDefaultContact = False Then
                        dtContact.Rows(0)("is_default_contact") = 1
                    Else
                        row("is_default_contact") = 0
                    End If
                End If
            End If
            row("contact_name") = dt_Getcontact.Rows(0)("contact_name")
            row("company_name") = dt_Getcontact.Rows(0)("company_name")
            row("ol_client_id") = 1
            Dim dr_element As DataRow()
            Dim hasContact As Boolean
            If dtContact.Rows.Count > 0 Then
                ' The duplicate check matches on contact_id, so adding the same contact twice
                ' leaves one row.
                dr_element = dtContact.Select("contact_id='" & hdn_contact.Value & "'")
                If dr_element.Length > 0 Then
                    hasContact = True
                End If
            End If

            ' ViewState is updated only when a row was actually added.
            If hasContact = False Then
                dtContact.Rows.Add(row)
                If dtContact.Rows.Count > 0 Then
                    grd_Contacts.DataSource = dtContact
                    grd_Contacts.DataBind()

                    hdnIsAssignedContact.Value = "Yes"
                End If
                Me.ViewState("dt_Contact") = dtContact
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Writes the pending contacts for the document in ViewState("docId"); any error is ignored so
    ''' a failed contact write does not undo the saved document.
    ''' </summary>
    Private Sub AssignDocumentContact()
        Try
            fp_UpdateContactDatatable()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the pending list with every contact in the project dropdown, taking each contact's
    ''' default flag from the project.
    ''' </summary>
    Protected Sub btnAddAllContact_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddAllContact.Click
        Try
            Dim dt_Getcontact As DataTable
            Dim ls_projectID As String
            Dim is_default As Boolean
            ' The project id comes from the same sources as in
            ' fp_Fill_Project_Contact_Dropdownlist.
            ls_projectID = Hidden_Project_Number.Value.Split("|")(0)
            If ls_projectID = "" Then
                If Not Session("contactid") Is Nothing Then
                    ls_projectID = Request.QueryString("Projectid").Split("^")(0)
                Else
                    Return
                End If
            End If


            dt_Getcontact = New DataTable


            ' dtContact is not reloaded from ViewState here, so the result contains only the
            ' dropdown contacts and replaces any earlier list.
            dtContact.Columns.Add("document_contact_id", Type.GetType("System.Guid"))
            dtContact.Columns.Add("contact_id", Type.GetType("System.Guid"))
            dtContact.Columns.Add("ol_client_id", Type.GetType("System.Double"))
            dtContact.Columns.Add("document_id", Type.GetType("System.Guid"))
            dtContact.Columns.Add("is_default_contact", Type.GetType("System.Int32"))
            dtContact.Columns.Add("contact_name", Type.GetType("System.String"))
            dtContact.Columns.Add("company_name", Type.GetType("System.String"))
            Dim row As DataRow
            For i = 0 To ddlprojectContact.Items.Count - 1
                ' The blank first dropdown entry is skipped.
                If ddlprojectContact.Items(i).Text = "" Then
                    Continue For
                End If

                Dim ls_sql As String = "SELECT c.contact_name,c.company_name,isnull(pc.is_default,0)as is_default FROM contact c left outer join project_contact pc on c.contact_id=pc.contact_id WHERE c.contact_id='" & ddlprojectContact.Items(i).Value.Replace("'", "''") & "' AND pc.project_id='" & ls_projectID.Replace("'", "''") & "';"
                Dim dt As New DataTable
                dt = mdlData.gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
                row = dtContact.NewRow
                row("document_contact_id") = Guid.NewGuid
                row("contact_id") = Guid.Parse(ddlprojectContact.Items(i).Value)
                ' is_default comes from project_contact, with a null default treated as 0.
                row("is_default_contact") = dt.Rows(0)("is_default")
                row("contact_name") = dt.Rows(0)("contact_name").ToString
                row("company_name") = dt.Rows(0)("company_name")
                row("ol_client_id") = 1
                If row("is_default_contact") = 1 Then
                    is_default = True
                End If

                dtContact.Rows.Add(row)
            Next
            If dtContact.Rows.Count > 0 Then
                ' When no project contact is default, the first row becomes the default.
                If is_default = False Then
                    dtContact.Rows(0)("is_default_contact") = 1
                    dtContact.AcceptChanges()
                End If
                grd_Contacts.DataSource = dtContact
                grd_Contacts.DataBind()
                hdnIsAssignedContact.Value = "Yes"
            End If
            ' Saved even when the list is empty.
            Me.ViewState("dt_Contact") = dtContact
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Binds the grid to the contacts already stored for ViewState("docId").
    ''' </summary>
    Private Sub fp_fillAssignedContacts()
        Try
            Dim ls_sql As String = ""
            If Not Me.ViewState("docId") Is Nothing Then
                ls_sql = "SELECT dc.document_contact_id,dc.is_default_contact,c.contact_name,c.company_name FROM document_contact dc INNER JOIN contact c on dc.contact_id=c.contact_id Where dc.document_id='" & Me.ViewState("docId").ToString() & "';"
                Dim dt As New DataTable
                dt = mdlData.gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
                grd_Contacts.DataSource = dt
                grd_Contacts.DataBind()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Removes the clicked contact from the pending list, rebinds the grid and, in project mode,
    ''' makes the first remaining contact default when none is.
    ''' </summary>
    Private Sub grd_Contacts_DeleteCommand(ByVal source As Object, _
        ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) _
    Handles grd_Contacts.DeleteCommand

        Try
            dtContact = CType(Me.ViewState("dt_Contact"), DataTable)

            ' Cell 0 holds document_contact_id; DefaultIfEmpty gives a one-item list holding
            ' Nothing when no row matches, which the check below handles.
            Dim rv = (From r In dtContact.AsEnumerable() _
                                Where r.Field(Of Guid)("document_contact_id") = Guid.Parse(e.Item.Cells(0).Text) _
                                Select r).DefaultIfEmpty.ToList

            Dim rowSelect As Integer = 0

            If Not rv Is Nothing AndAlso Not rv(0) Is Nothing Then
                rv(0).Delete()
            End If

            ' AcceptChanges removes the deleted row physically, so later loops over Rows do not
            ' meet it.
            dtContact.AcceptChanges()

            grd_Contacts.DataSource = dtContact
            grd_Contacts.DataBind()
            Me.ViewState("dt_Contact") = dtContact
            ' hdnIsAssignedContact tells the client whether any contact remains.
            If dtContact.Rows.Count > 0 Then
                hdnIsAssignedContact.Value = "Yes"
            Else
                hdnIsAssignedContact.Value = "No"
            End If

            Dim drr As DataRow = dtContact.NewRow()
            ' In contact mode the method ends here; the page's contact stays the default without a
            ' further check.
            If Not Session("contactid") Is Nothing Then
                drr("is_default_contact") = 1
                Return
            End If
            ' Ensures one default remains after deleting the default contact.
            If dtContact.Rows.Count > 0 Then
                Dim HasDefaultContact As Boolean
                For i = 0 To dtContact.Rows.Count - 1
                    If dtContact.Rows(i)("is_default_contact") = 1 Then
                        HasDefaultContact = True

                    End If
                Next

                If Not HasDefaultContact = True Then
                    dtContact.Rows(0)("is_default_contact") = 1
                    dtContact.AcceptChanges()
                End If

                grd_Contacts.DataSource = dtContact
                grd_Contacts.DataBind()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Removes the staging folder, if any, and closes the window without saving.
    ''' </summary>
    Protected Sub btn_cancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_cancel.Click
        If Not Me.ViewState("TempDoc") Is Nothing AndAlso System.IO.Directory.Exists(TimeLockRegLic.ff_LocalPath(Me.ViewState("TempDoc"))) Then
            Directory.Delete(TimeLockRegLic.ff_LocalPath(Me.ViewState("TempDoc")), True)
        End If
        ClientScript.RegisterStartupScript(Page.GetType, "closeme", "<script> window.close();</script>")
    End Sub
    Protected Sub btn_view_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_view.Click

    End Sub
    ''' <summary>
    ''' Changing the project rebuilds the project folder tree.
    ''' </summary>
    Protected Sub txt_Project_Name_TextChanged(sender As Object, e As EventArgs) Handles txt_Project_Name.TextChanged
        fp_project_docs("Project")
    End Sub

    Protected Sub txt_Project_Number_TextChanged(sender As Object, e As EventArgs) Handles txt_Project_Number.TextChanged
        fp_project_docs("Project")
    End Sub
    ''' <summary>
    ''' Sends the staged upload to the browser through downLoadFile.
    ''' </summary>
    Protected Sub btnLanchDoc_Click(sender As Object, e As EventArgs) Handles btnLanchDoc.Click
        downLoadFile()
    End Sub

#Region "Function Returns the DocPath"
    ''' <summary>
    ''' Returns the preference link path loaded by fp_getDefaultDocLinkPath, with forward slashes.
    ''' </summary>
    Public Function ff_DocPath() As String
        Try
            Dim sDocPath As String = CStr(Me.ViewState("DocLinkPath"))
            ' "\\share\docs" becomes "//share/docs".
            sDocPath = sDocPath.Replace("\", "/")
            Return sDocPath
        Catch ex As Exception
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Writes each pending contact as a document_contact row for ViewState("docId"), taking the
    ''' default flag from the grid checkboxes and skipping contacts already stored for that
    ''' document.
    ''' </summary>
    Private Sub fp_UpdateContactDatatable()
        Try
            Dim cmd_Command As document_contact = New document_contact
            Dim ls_result As String
            Dim ls_sql As String = ""
            ' The pending list comes from ViewState because this page instance starts with an
            ' empty table.
            If Me.ViewState("dt_Contact") IsNot Nothing Then
                dtContact = CType(Me.ViewState("dt_Contact"), DataTable)
            End If
            If dtContact.Rows.Count > 0 Then
                ' Grid rows and table rows are matched by index, which relies on the grid having
                ' been bound to dtContact in the same order.
                For loop_index As Integer = 0 To grd_Contacts.Items.Count - 1
                    Dim dr_valid() As DataRow
                    dr_valid = dtContact.Select(Convert.ToString("document_contact_id") & " = '" & Convert.ToString(grd_Contacts.Items(loop_index).Cells(0).Text) & "'")
                    If dr_valid.Length > 0 Then
                        Dim chkdefault As New CheckBox
                        chkdefault = grd_Contacts.Items(loop_index).FindControl("chkdefault")
                        ' The checkbox state overrides the default flag stored in the list.
                        If chkdefault.Checked = True Then
                            dtContact.Rows(loop_index)("is_default_contact") = "1"
                        Else
                            dtContact.Rows(loop_index)("is_default_contact") = "0"
                        End If

                        dtContact.AcceptChanges()
                        ' Counts existing rows for this document and contact so a repeated save
                        ' does not insert the same contact twice.
                        ls_sql = "SELECT COUNT(dc.document_id) FROM document_contact dc WHERE dc.ol_client_id = 1 AND dc.document_id = '" & Me.ViewState("docId").ToString() & "' AND dc.contact_id = '" & dtContact.Rows(loop_index)("contact_id").ToString() & "'"
                        ls_result = mdlData.gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("cnGlobal"))
                        ' The same document_contact object is reused for each insert with a fresh
                        ' id.
                        If CInt(ls_result) = 0 Then
                            cmd_Command.document_contact_id = System.Guid.NewGuid
                            cmd_Command.contact_id = CType(dtContact.Rows(loop_index)("contact_id"), Guid)
                            cmd_Command.ol_client_id = 1
                            cmd_Command.document_id = Guid.Parse(Me.ViewState("docId").ToString)
                            cmd_Command.is_default_contact = CType(dtContact.Rows(loop_index)("is_default_contact"), Nullable(Of Integer))
                            cmd_Command.Insert_document_contact()
                            ' The default contact is remembered for the merge-field step that
                            ' follows in the save routines.
                            If cmd_Command.is_default_contact = 1 Then
                                Me.ViewState("defaultcontactId") = cmd_Command.contact_id
                            End If
                        End If

                    End If
                Next
            End If

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Wires each row's default checkbox to a client function, passing the checkbox's client id.
    ''' </summary>
    Private Sub grd_Contacts_ItemDataBound(ByVal sender As Object, _
       ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) _
    Handles grd_Contacts.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or _
             e.Item.ItemType = ListItemType.AlternatingItem Or _
             e.Item.ItemType = ListItemType.SelectedItem Then
            If e.Item.FindControl("chkdefault") IsNot Nothing Then
                Dim chkdefault As CheckBox
                chkdefault = e.Item.FindControl("chkdefault")
                chkdefault.Attributes.Add("onclick", "return SelectOnlyOneCheckboxInGrid('" & CType(e.Item.FindControl("chkdefault"), CheckBox).ClientID & "');")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Toggling the filter rebuilds both template trees, either filtered or in full.
    ''' </summary>
    Private Sub chk_Filter_CheckedChanged(sender As Object, e As EventArgs) Handles chk_Filter.CheckedChanged
        ff_HandleFilters()
    End Sub

    ''' <summary>
    ''' Without the filter box checked, both trees are rebuilt in full; otherwise a WHERE fragment
    ''' is built from title, description and type and applied to the quick-doc list and to tv.
    ''' </summary>
    Private Sub ff_HandleFilters()
        Try

            ' Unchecked restores both trees from disk and the database.
            If chk_Filter.Checked = False Then
                tv.Nodes.Clear()
                tv_quickdocs.Nodes.Clear()
                fp_PopulateRootLevel()
                fp_showquick_docs()
                Exit Sub
            End If
            Const cSelect As String = ""
            Dim lsFilter As String = ""
            Dim lsTemp As String = ""
            ' The title filter matches titles that start with the text.
            If txt_filter_title.Text.Trim <> String.Empty Then
                lsFilter = "file_title LIKE '" & txt_filter_title.Text.Trim.Replace("'", "''") & "%'"
                If txtContains.Text.Trim <> String.Empty Then

                    ' The operator from ddlOperator joins the title and description tests only
                    ' when both are given.
                    lsFilter = lsFilter & " " & ddlOperator.Text
                End If
            End If

            If txtContains.Text.Trim <> String.Empty Then
                ' For title "Inv", description "tax" and operator "OR" the fragment becomes
                ' "file_title LIKE 'Inv%' OR file_description LIKE 'tax%'".
                lsFilter = lsFilter + " file_description LIKE '" & txtContains.Text.Trim.Replace("'", "''") & "%'"
            End If

            If lsFilter <> "" AndAlso ddlTypeFilter.Text <> String.Empty Then
                lsFilter = lsFilter + " AND "

            End If
            ' A selected type adds "AND clc_file_type_id LIKE 'id%'"; the blank first type item
            ' adds nothing.
            If ddlTypeFilter.Text <> String.Empty Then

                lsFilter = lsFilter + " clc_file_type_id LIKE '" & ddlTypeFilter.SelectedItem.Value.Replace("'", "''") & "%'"
            End If
            ' An empty fragment equals Nothing in Visual Basic, so with no criteria both trees are
            ' emptied except the tv root.
            If lsFilter = Nothing Then
                tv.Nodes(0).ChildNodes.Clear()
                tv_quickdocs.Nodes.Clear()
                Exit Sub
            End If
            ' The quick-doc tree is filtered first, then tv.
            fp_QuicdocsFilter(lsFilter)
            fpalldpcsFilter(lsFilter)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Replaces the children of the tv root with the templates matching the filter, placing files
    ''' in the root folder directly under it and grouping the rest under a folder node.
    ''' </summary>
    Private Sub fpalldpcsFilter(fFilter As String)
        Try
            Dim lsGroupdocs As New List(Of String)
            Dim dt As New DataTable
            Dim ls_sql As String = ""
            Dim lsParentDocUncPath As String
            ' fFilter is inserted after "AND" as built by ff_HandleFilters.
            ls_sql = "SELECT  pref_document_template_id,file_name,file_unc_path FROM pref_document_template WHERE  ol_client_id = 1  AND " & fFilter & " ORDER  by file_title "
            dt = mdlData.gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
            If dt Is Nothing AndAlso dt.Rows.Count < 1 Then
                Return
            End If

            ' Paths are normalised to backslashes so they can be compared with node values.
            For Each pdr As DataRow In dt.Rows
                lsGroupdocs.Add(pdr("file_unc_path").ToString.Replace("/", "\"))
            Next
            If lsGroupdocs.Count < 1 Then
                tv.Nodes(0).ChildNodes.Clear()

                Return
            End If
            ' Existing children are cleared before the filtered nodes are added.
            tv.Nodes(0).ChildNodes.Clear()
            Dim FolderTree As New TreeNode
            For i = 0 To lsGroupdocs.Count() - 1
                If lsGroupdocs(i).ToString = "" Then
                    Continue For
                End If
                Dim ParentDir = New DirectoryInfo(TimeLockRegLic.ff_LocalPath(lsGroupdocs(i)))
                Dim ParentDirPath As String = ParentDir.Parent.FullName 'Parent dir
                ' The parent folder is the path up to its last backslash: "T\Letters\A.docx" gives
                ' "T\Letters".
                lsParentDocUncPath = lsGroupdocs(i).Remove(lsGroupdocs(i).LastIndexOf("\"))
                Dim dir As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(lsParentDocUncPath))
                FolderTree.Text = dir.Name
                FolderTree.Value = "folder^^" & dir.FullName & "^" & dir.Name & "^" & dir.CreationTime & "^0"
                If dir.Exists Then
                    ' A file whose parent folder plus "\" equals the root value's path part sits
                    ' in the root folder and is added directly under the root.
                    If lsParentDocUncPath & "\" = tv.Nodes(0).Value.Split("^")(2) Then
                        Dim ChildFile = New FileInfo(TimeLockRegLic.ff_LocalPath(lsGroupdocs(i).ToString))
                        Dim FileTree As New TreeNode(ChildFile.Name)
                        FileTree.Value = "file" & "^" & ChildFile.Extension & "^" & ChildFile.FullName & "^" & ChildFile.Name & "^" & ChildFile.CreationTime & "^" & ChildFile.Length
                        tv.Nodes(0).ChildNodes.Add(FileTree)

                    Else

                        ' For other files the single FolderTree node is attached to the root, and
                        ' each file is then added beneath it.
                        If tv.Nodes(0).ChildNodes.Count = 0 Then
                            tv.Nodes(0).ChildNodes.Add(FolderTree)
                        End If
                        For nodeindex As Integer = 0 To tv.Nodes(0).ChildNodes.Count - 1 'Parent Folder Level Check
                            Dim lsNodePath As String = tv.Nodes(0).ChildNodes(nodeindex).Value.Split("^")(2)
                            If tv.Nodes(0).ChildNodes(nodeindex).Value.Split("^")(2) = dir.FullName Then
                                Continue For
                            End If
                            If Not tv.Nodes(0).ChildNodes(nodeindex).Value.Split("^")(0) = "file" Then

                                FolderTree.Value = "folder^^" & dir.FullName & "^" & dir.Name & "^" & dir.CreationTime & "^0"
                                tv.Nodes(0).ChildNodes.Add(FolderTree)
                            End If
                        Next

                        ' Files outside the root folder are added as children of FolderTree.
                        Dim Childfile = New FileInfo(TimeLockRegLic.ff_LocalPath(lsGroupdocs(i).ToString))
                        Dim filetree As New TreeNode(Childfile.Name)
                        filetree.Value = "file" & "^" & Childfile.Extension & "^" & Childfile.FullName & "^" & Childfile.Name & "^" & Childfile.CreationTime & "^" & Childfile.Length
                        FolderTree.ChildNodes.Add(filetree)

                    End If

                End If

            Next


            ' Choosing the EMail type also adds a selected "Emails" node under the root.
            If ddlTypeFilter.SelectedItem.Text = "EMail" Then
                Dim etnode As New TreeNode("Emails")
                tv.Nodes(0).ChildNodes.Add(etnode)
                etnode.Selected = True
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds tv_quickdocs with the quick-doc templates matching the filter; unlike
    ''' fp_showquick_docs, no missing-file coloring is applied.
    ''' </summary>
    Private Sub fp_QuicdocsFilter(fFilter As String)
        Try
            sqlnative = New SQLNative
            Dim ls_sql As String = ""
            tv_quickdocs.Nodes.Clear()
            ' The filter fragment from ff_HandleFilters is inserted after the fixed quick-doc
            ' conditions.
            ls_sql = "SELECT  pref_document_template_id,file_name,file_unc_path FROM pref_document_template WHERE is_quick_doc =1 AND ol_client_id = 1  AND " & fFilter & " ORDER  by file_title "
            dataset = sqlnative.ExecuteSqlDataSet(ls_sql)
            Dim templatefile As New TreeNode

            For Each row In dataset.Tables(0).Rows

                templatefile = New TreeNode
                templatefile.Text = row("file_name")
                templatefile.Value = row("pref_document_template_id").ToString
                templatefile.Expanded = False
                tv_quickdocs.Nodes.Add(templatefile)
            Next
            dataset = Nothing
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' The find button reruns the same filter logic as toggling the checkbox.
    ''' </summary>
    Protected Sub cmdFind_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdFind.Click
        chk_Filter_CheckedChanged(Nothing, Nothing)
    End Sub
#Region "Checks File Existance in system"
    ''' <summary>
    ''' Returns True only when the template exists in the database and its file exists on disk, and
    ''' registers a client alert naming which check failed.
    ''' </summary>
    Private Function lf_CheckFileExists(ByVal pTemplateId As String, Optional ByVal TvName As String = "") As Boolean
        Try
            Dim ls_sql As String
            ' With no tree name the argument is a template id; with "AllDocs" it is a file path.
            If TvName = "" Then
                ls_sql = "SELECT  file_unc_path FROM pref_document_template WHERE pref_document_template_id= '" & gf_CleanString(pTemplateId) & "';"

            End If
            If TvName = "AllDocs" Then
                ls_sql = "SELECT file_unc_path FROM pref_document_template WHERE file_unc_path= '" & gf_CleanString(pTemplateId) & "';"
            End If
            ls_sql = mdlData.gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("cnGlobal"))
            ' An empty result means the template is not in the database, reported as
            ' "NotDatabase"; a database row without its file is reported as "NotPhysical".
            If Not ls_sql = "" Then
                If File.Exists(TimeLockRegLic.ff_LocalPath(ls_sql)) Then
                    Return True
                Else
                    ScriptManager.RegisterStartupScript(Me, Me.GetType(), "docnotexists", "fp_showAlertIfNodocExists('NotPhysical');", True)

                    Return False
                End If
            Else
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "docnotexists", "fp_showAlertIfNodocExists('NotDatabase');", True)
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region
    'Fill Document Structure With NodeCOlor
    Private Function CheckNodeIsSaved(ByVal node As TreeNode, Optional ByVal fileUncPath As String = "", Optional ByVal ProjectDocsStructure As String = "", Optional ByRef dt As DataTable = Nothing) As Boolean
        ' Returns True when fileUncPath appears in dt, which is dtUNCPath from the tree builders;
        ' an empty or missing table returns False, so every node is then colored as unsaved.
        Try
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Dim dr() As DataRow
                ' Quotes in the path are doubled so DataTable.Select can parse the filter
                ' expression.
                dr = dt.Select("file_unc_path = '" & fileUncPath.Replace("'", "''").ToString & "'")
                If Not dr Is Nothing AndAlso dr.Length > 0 Then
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


    ''' <summary>
    ''' Loads every recorded document path and template path into dtUNCPath for the unsaved-node
    ''' coloring.
    ''' </summary>
    Private Sub fp_GetFileUNCPaths()
        Dim ls_sql As String
        Try
            ' Forward slashes are turned into backslashes in SQL so the stored paths compare equal
            ' to the DirectoryInfo and FileInfo full names used when building nodes.
            ls_sql = "SELECT replace(file_unc_path,'/','\') AS file_Unc_path FROM document where file_unc_path is not null"
            ls_sql = ls_sql & " Union all "
            ls_sql = ls_sql & "SELECT replace(file_unc_path,'/','\') AS file_Unc_path FROM pref_document_template WHERE file_unc_path is not null;"
            dtUNCPath = mdlData.gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
        Catch ex As Exception
        End Try
    End Sub
End Class
