Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports Microsoft.VisualBasic
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Web

Partial Public Class Project_Documents
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Pipe-joined record of node texts already placed in the filtered tree; ff_getTreeNodes,
    ''' fp_findParentNodes and fpChildNodes append to it and test it with String.Contains, so the
    ''' test is a substring match on the whole joined string. A text such as "Plan" counts as
    ''' present once "|Plans" is in it. The field starts empty because each request gets a new page
    ''' instance, so it is only meaningful within one request.
    ''' </summary>
    Dim treeNodeAdded As String = ""
    ''' <summary>
    ''' Holds document_id and file_unc_path for every document row of the current project, reloaded
    ''' at the top of each Page_Load by fp_GetDocumentIds. CheckNodeIsSaved looks paths up here to
    ''' decide whether a folder is registered, which drives the green marking, the save-node action
    ''' and the download check. Rows inserted later in the same request are not added to it.
    ''' </summary>
    Dim dtDocumentIds As New DataTable

    ''' <summary>
    ''' Runs on every request. It first checks the session, then registers hidden fields and reloads
    ''' the project's document list. On the first request it sets up security, storage path,
    ''' templates, tree, an empty grid and the type filter, and restores filter inputs saved in
    ''' Session. On a postback it dispatches on the raw event-target string to the template, delete,
    ''' download, tree, move and unregistered-file handlers. Any exception in the body is swallowed,
    ''' so the page renders whatever state was reached.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Session("ID") must equal the current SessionID. Otherwise the timeout message is written
        ' and Response.End stops the request, which happens by throwing, so nothing after this
        ' block runs for an expired session.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", mdlGlobalDeclarations.gs_ProductMode)
        Try
            ' Loaded before the IsPostBack split so both first-load tree building and every
            ' postback handler see the current registered paths. Control event handlers run after
            ' Load, so they also rely on this table.
            fp_GetDocumentIds()
            If Not Page.IsPostBack Then
                'Get Security
                Session("DocSec") = Security.gf_getSecurity(Security.SecModules.Documents)
                hdnCreateFolder.Value = Security.gf_GetOneSecurity(Security.SecModules.Projects, "create_folder")
                Session("contactid") = Nothing

                ' Project storage root used by cmdAddRoot_Click, which appends the new folder name
                ' to it directly with no separator added.
                Me.ViewState("StoragePathWin") = Document.get_DocumentPath(Session("pid"), 0)
                ' When this flag is True, unregistered folders are drawn green in the tree, and
                ' grid rows are coloured red (file missing on disk) or green (file not
                ' registered).
                Me.ViewState("ShowDocColorScheme") = Document.Show_document_colorScheme(Session("gs_user_id").ToString())

                ' The order matters: fp_checkTreehasNode and the later grid code index
                ' tvDocuments.Nodes(0), which only exists once fp_PopulateRootLevel has added the
                ' root node.
                fp_getDocumentTemplates()
                fp_PopulateRootLevel()
                fp_checkTreehasNode()
                fp_FillGridSchemaOnly()
                fp_fillCombo()
                lblUnsavedNode.Visible = False
                ' Restores the filter inputs that the TextChanged and SelectedIndexChanged
                ' handlers at the end of the class keep in Session. Under late binding an unset
                ' value compares equal to "", so missing entries are skipped. When
                ' Doc_chkUseFilter was never stored, Boolean.Parse throws on it and the empty
                ' Catch ends the restore quietly; since it is the last step, nothing else is lost.
                Try
                    If Session("Doc_ddrowsel") <> "" Then
                        Me.ddrowsel.SelectedValue = Session("Doc_ddrowsel")
                    End If

                    If Session("Doc_txtTitle") <> "" Then
                        Me.txtTitle.Text = Session("Doc_txtTitle")
                    End If

                    If Session("Doc_ddlOperator") <> "" Then
                        Me.ddlOperator.SelectedValue = Session("Doc_ddlOperator")
                    End If

                    If Session("Doc_txtContains") <> "" Then
                        Me.txtContains.Text = Session("Doc_txtContains")
                    End If

                    If Session("Doc_ddlTypeFilter") <> "" Then
                        Me.ddlTypeFilter.SelectedValue = Session("Doc_ddlTypeFilter").ToString
                    End If

                    If Boolean.Parse(Session("Doc_chkUseFilter")) Then
                        Me.chkUseFilter.Checked = Boolean.Parse(Session("Doc_chkUseFilter"))
                        If chkUseFilter.Checked Then
                            ' Calling the handler directly re-runs ff_HandleFilters, so a
                            ' returning user sees the filtered grid and tree at once, and the flag
                            ' is written back to Session.
                            chkUseFilter_CheckedChanged(Nothing, Nothing)
                        End If
                    End If

                Catch ex1 As Exception

                End Try


                'Save user screen view
                If Not IsPostBack Then
                    ' Records the user's page view for this project through AOCulture; it only
                    ' happens on the first request.
                    AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Projects, "ProjectDocuments", Session("pid"))
                End If
            End If

            ' Postback dispatch reads the raw __EVENTTARGET form value. It is compared with fixed
            ' keywords: "All"/"One" create template folders, "Link"/"Both" delete a document
            ' record (Both also removes the file), "OpenDoc" streams a file,
            ' "MoveDoc"/"MoveFolder" move items, and "fp_deleteRedDocs" deletes an unregistered
            ' file whose path arrives in __EVENTARGUMENT. The keywords are distinct, so at most
            ' one branch fires.
            If (Page.IsPostBack) Then
                If Not IsNothing(Request.Form(postEventSourceID)) Then

                    If Request.Form(postEventSourceID).Trim = "All" Then
                        'Call the Procedure for Creating the Directory
                        CreateTemplateDirectory("All")
                    ElseIf Request.Form(postEventSourceID).Trim = "One" Then
                        CreateTemplateDirectory("One")
                    End If

                    If Request.Form(postEventSourceID).Trim = "Link" Or Request.Form(postEventSourceID).Trim = "Both" Then
                        fp_DeleteDocumentFromGrid(Request.Form(postEventSourceID).Trim)
                    End If

                    If Request.Form(postEventSourceID).Trim = "OpenDoc" Then
                        downLoadFile()
                    End If

                    ' Tree selection changes are routed through this keyword as well. With "show
                    ' all" checked the whole project is listed; with no selected node, only the
                    ' column headers are bound.
                    If Request.Form(postEventSourceID).Trim = "tvDocuments_SelectedNodeChanged" Then
                        If chkShowAll.Checked Then
                            fp_FillGrid()
                        Else
                            If tvDocuments.SelectedNode IsNot Nothing Then
                                fp_LoadSelectedDocuments()
                            Else
                                fp_FillGridSchemaOnly()
                            End If
                        End If
                    End If

                    If Request.Form(postEventSourceID).Trim = "MoveDoc" Or Request.Form(postEventSourceID).Trim = "MoveFolder" Then
                        fp_MoveDocuments(Request.Form(postEventSourceID).Trim)
                    End If

                    ''Red Documents delete
                    If Request.Form(postEventSourceID).Trim = "fp_deleteRedDocs" Then
                        fp_deleteRedDocs(Request.Form(postEventArgumentID).Trim)
                    End If
                End If
            End If

            ' The client keeps the chosen document path in hdnStoreDocPath; copying it into
            ' txtDocPath on every request keeps the visible box in step after each postback.
            If hdnStoreDocPath.Value <> "" Then
                txtDocPath.Text = hdnStoreDocPath.Value
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Streams the file named in hdnStoreDocPath, but only in two cases. The first is when the path
    ''' is exactly a file_unc_path of this project in dtDocumentIds. The second is when, after
    ''' ff_LocalPath and Path.GetFullPath, it lies under the project folder. Otherwise it returns
    ''' silently.
    ''' </summary>
    Private Sub downLoadFile()
        Try
            Dim lsPath = hdnStoreDocPath.Value
            ' Only a document of the project, or a file inside the project's folder
            Dim lsFolder As String = Document.get_DocumentPath(Session("pid"), 0)
            ' GetFullPath resolves ".." segments before the prefix test. For example, with folder
            ' D:\Docs\P1\ the input D:\Docs\P1\..\P2\a.doc becomes D:\Docs\P2\a.doc, fails
            ' StartsWith and is refused unless it is a registered path. When the project folder is
            ' empty, only registered paths pass. Quotes are doubled because DataTable.Select
            ' parses the filter as an expression.
            If dtDocumentIds.Select("file_unc_path = '" & lsPath.Replace("'", "''") & "'").Length = 0 AndAlso (lsFolder = "" OrElse Not Path.GetFullPath(TimeLockRegLic.ff_LocalPath(lsPath)).StartsWith(Path.GetFullPath(TimeLockRegLic.ff_LocalPath(lsFolder)), StringComparison.OrdinalIgnoreCase)) Then
                Exit Sub
            End If
            Document.gf_DownloadFile(Me, lsPath, "")

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Publishes to the client whether the root has any folder under it ("true"/"false"). It
    ''' indexes Nodes(0) without a check, so it must run after the root node exists; the callers'
    ''' Try blocks absorb the error otherwise.
    ''' </summary>
    Private Sub fp_checkTreehasNode()
        If tvDocuments.Nodes(0).ChildNodes.Count > 0 Then
            hdnhasNode.Value = "true"
        Else
            hdnhasNode.Value = "false"
        End If
    End Sub

    ''' <summary>
    ''' Deletes the document whose id is the first "^" part of hdnDocumentId, in the "id^path" form
    ''' written by grid_ItemDataBound. It removes the document, document_project and
    ''' document_contact rows; DocType "Both" also deletes the file on disk. The Finally block
    ''' rebuilds the grid whatever happened: with the root selected it refreshes the filtered or
    ''' whole-project list, and with a folder selected it reloads that folder.
    ''' </summary>
    Private Sub fp_DeleteDocumentFromGrid(ByVal DocType As String)
        Try
            Dim Document As Document
            Dim doc_project As document_project
            Dim doc_contact As document_contact
            Dim lsDocId As String

            Try
                Document = New Document
                doc_project = New document_project
                doc_contact = New document_contact

                lsDocId = hdnDocumentId.Value.Split("^")(0)

                ' The path is captured before the three delete calls and is only used in the
                ' "Both" branch. If the id does not parse, Guid.Parse throws, the inner Catch
                ' swallows it and nothing is deleted, but the Finally refresh still runs.
                Dim lsDocPath As String = Document.getdocFileUNCPath(lsDocId, False, "")

                Document.Delete_document(Guid.Parse(lsDocId))
                doc_project.Delete_document_project(Guid.Parse(lsDocId), lsDocId)
                doc_contact.Delete_document_contact(Guid.Parse(lsDocId), lsDocId)

                If DocType = "Both" Then
                    If File.Exists(TimeLockRegLic.ff_LocalPath(lsDocPath)) Then
                        File.Delete(TimeLockRegLic.ff_LocalPath(lsDocPath))
                    End If
                End If
            Catch ex As Exception
            End Try
        Finally
            If tvDocuments.SelectedNode IsNot Nothing Then
                If tvDocuments.Nodes(0).Selected Then
                    If chkUseFilter.Checked Then
                        ff_HandleFilters()
                    Else
                        fp_FillGrid()
                    End If
                Else
                    tvDocuments_SelectedNodeChanged(Nothing, Nothing)
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Fills ddlDocTemplate with templates flagged add_to_projects that have a path, the given file
    ''' type and are not system folders. It leaves out any template already referenced by a document
    ''' of this project, so each template disappears from the list once CreateTemplateDirectory has
    ''' used it.
    ''' </summary>
    Private Sub fp_getDocumentTemplates()

        Try
            Dim lsql As String
            Dim lDtTemp As New DataTable
            lsql = "SELECT file_title,pref_document_template_id FROM pref_document_template" & _
                     " WHERE add_to_projects=1 AND file_unc_path IS NOT NULL AND clc_file_type_id='00000016-0000-0000-0000-000000000000'" & _
                     " AND is_system_folder <>1" & _
                     " AND pref_document_template_id NOT IN (SELECT pref_document_template_id FROM document" & _
                     " WHERE clc_project_id='" & Session("pid") & "' AND pref_document_template_id IS NOT NULL) order by create_date;"

            lDtTemp = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsql)

            ' An "All" entry is inserted at index 0 with Guid.Empty as its value. When no template
            ' qualifies, the list is simply emptied, so the client sees no choices instead of a
            ' lone "All".
            If lDtTemp.Rows.Count > 0 Then
                Dim dr As DataRow = lDtTemp.NewRow
                dr(1) = Guid.Empty
                dr(0) = "All"
                lDtTemp.Rows.InsertAt(dr, 0)
                ddlDocTemplate.DataSource = lDtTemp
                ddlDocTemplate.DataTextField = "file_title"
                ddlDocTemplate.DataValueField = "pref_document_template_id"
                ddlDocTemplate.DataBind()
            Else
                ddlDocTemplate.Items.Clear()
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Creates project folders and document rows from templates. "One" uses the template id in
    ''' hdn_PrefDocId and then adds its descendant templates through fp_AddChildNodes. Any other
    ''' value walks every dropdown entry and, for each template that has a path, mirrors its
    ''' physical subfolders through fp_CreatechildLevelTemplates. Afterwards the tree and the
    ''' template list are rebuilt, so the used templates drop out of the dropdown.
    ''' </summary>
    Private Sub CreateTemplateDirectory(ByVal DirLength As String)

        Try
            Dim lsql As String
            Dim lDtTemp As New DataTable

            lsql = "SELECT * FROM pref_document_template" & _
                     " WHERE pref_document_type_id='00000016-0000-0000-0000-000000000000';"

            lDtTemp = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsql)

            If (DirLength = "One") Then
                If Not lDtTemp Is Nothing AndAlso lDtTemp.Rows.Count > 0 Then
                    Dim lDrRow As DataRow
                    Dim ldocId As String
                    If lDtTemp.Select("pref_document_template_id = '" & Me.hdn_PrefDocId.Value & "'").Length > 0 Then
                        lDrRow = lDtTemp.Select("pref_document_template_id = '" & Me.hdn_PrefDocId.Value & "'")(0)
                        ldocId = ff_AddTemplatesDocs("", lDrRow)
                    Else
                        Exit Sub
                    End If

                    ' ff_AddTemplatesDocs returns Nothing when its insert fails, and Nothing =
                    ' String.Empty is True in VB, so a failed root insert stops before any
                    ' children are attached.
                    If ldocId = String.Empty Then
                        Exit Sub
                    End If
                    ' fp_AddChildNodes reads the parent template id from hdn_PrefDocId, which
                    ' still holds the template just inserted, and ldocId becomes the parent
                    ' document for its children.
                    fp_AddChildNodes(lDtTemp, ldocId)

                End If
            Else
                If Not lDtTemp Is Nothing AndAlso lDtTemp.Rows.Count > 0 Then
                    For i As Integer = 0 To ddlDocTemplate.Items.Count - 1
                        Dim lDrRow As DataRow
                        Dim ldocId As String
                        Dim lsPath As String
                        If lDtTemp.Select("pref_document_template_id = '" & ddlDocTemplate.Items(i).Value & "'").Length > 0 Then
                            lDrRow = lDtTemp.Select("pref_document_template_id = '" & ddlDocTemplate.Items(i).Value & "'")(0)
                            ldocId = ff_AddTemplatesDocs("", lDrRow)

                            lsPath = lDrRow.Item("file_unc_path").ToString

                            If lsPath <> "" Then
                                fp_CreatechildLevelTemplates(lsPath, lDtTemp, ldocId)
                            End If
                        End If

                    Next
                End If
            End If

            ' Everything shown is rebuilt from disk and database. Nodes is cleared first because
            ' fp_PopulateRootLevel always adds a fresh root.
            tvDocuments.Nodes.Clear()
            fp_PopulateRootLevel()
            ddlDocTemplate.Items.Clear()
            fp_getDocumentTemplates()
            fp_checkTreehasNode()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Walks the immediate subdirectories of a template's physical folder. For each one it finds
    ''' the template row with the same full path, creates the matching folder under the parent
    ''' document's path in the project, then hands that template to fp_AddChildNodes through
    ''' hdn_PrefDocId. A missing directory ends the walk at once.
    ''' </summary>
    Private Sub fp_CreatechildLevelTemplates(ByVal prefDocpath As String, ByVal dtTemp As DataTable, ByVal parentId As String)
        Try
            Dim dirInfo As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(prefDocpath))
            If Not dirInfo.Exists Then
                Exit Sub
            End If
            Dim lDRow As DataRow
            Dim uncpath As String, prefDocId As String
            For Each child As DirectoryInfo In dirInfo.GetDirectories()

                ' Every subdirectory needs a template row whose file_unc_path equals its full
                ' name. When one has none, indexing (0) throws and the Catch ends the loop, so
                ' later subdirectories are not processed.
                lDRow = dtTemp.Select("file_unc_path = '" & child.FullName & "'")(0)
                uncpath = Document.getdocFileUNCPath(parentId, False, Session("pid").ToString) & "\" & child.Name
                prefDocId = ff_AddTemplatesDocs(uncpath, lDRow)
                If prefDocId <> "" Then
                    ' hdn_PrefDocId is the channel fp_AddChildNodes reads its parent template
                    ' from, so it is set just before the call.
                    Me.hdn_PrefDocId.Value = lDRow("pref_document_template_id").ToString
                    fp_AddChildNodes(dtTemp, prefDocId)
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Recursively inserts the template children of the template currently in hdn_PrefDocId, under
    ''' the document pParentId. The matching rows are captured at entry, so the recursion can
    ''' overwrite hdn_PrefDocId without disturbing this level's siblings. For example, template A
    ''' with children B and C, where B has child D, gives: call(A) selects [B,C]; B is inserted,
    ''' hdn=B, recursion selects [D]; D is inserted, hdn=D, recursion selects nothing; back in
    ''' call(A), C is inserted under A's document.
    ''' </summary>
    Private Sub fp_AddChildNodes(ByVal dtTemp As DataTable, ByVal pParentId As String)

        Dim rows As DataRow() = dtTemp.Select("parent_id = '" & Me.hdn_PrefDocId.Value & "' ")
        For Each row As DataRow In rows
            Dim getp As String = getparent(row("parent_id").ToString)

            ' getparent returns "id^name" for the parent template. A row is only materialized when
            ' that name part is non-empty.
            If getp.Split("^")(1) <> "" Then
                Dim prefDocpath As String
                If row("file_name").ToString = "" Then
                    prefDocpath = Document.getdocFileUNCPath(pParentId, False, Session("pid")) & "\" & row("file_title")
                Else
                    prefDocpath = Document.getdocFileUNCPath(pParentId, False, Session("pid")) & "\" & row("file_name")
                End If
                ' The child folder path is the parent document's path plus file_name, or plus
                ' file_title when file_name is blank; ff_AddTemplatesDocs creates the directory
                ' and the rows and returns the new document id for the next level.
                Dim prefDocId As String = ff_AddTemplatesDocs(prefDocpath, row, pParentId)
                Me.hdn_PrefDocId.Value = row("pref_document_template_id").ToString
                fp_AddChildNodes(dtTemp, prefDocId)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns "templateId^label" for one template, where the label is file_name or, when that is
    ''' empty, file_title. When no row matches, the exception from Rows(0) is swallowed and the
    ''' function returns Nothing.
    ''' </summary>
    Private Function getparent(ByVal prefdocid As String) As String
        Try
            Dim dt As New DataTable
            Dim lsParentId As String
            Dim lsql As String = "SELECT pref_document_template_id, file_title, file_name FROM pref_document_template" & _
                     " WHERE  pref_document_template_id='" & prefdocid & "';"
            dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsql)
            If dt.Rows(0).Item("file_name").ToString = String.Empty Then
                lsParentId = dt.Rows(0).Item("pref_document_template_id").ToString & "^" & dt.Rows(0).Item("file_title").ToString
            Else
                lsParentId = dt.Rows(0).Item("pref_document_template_id").ToString & "^" & dt.Rows(0).Item("file_name").ToString
            End If
            If dt.Rows.Count > 0 Then
                Return lsParentId
            Else
                Return Nothing
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Deletes the selected folder node and its template document records. It does nothing for no
    ''' selection or the root. It only acts when the folder exists on disk; linked folders (is_link
    ''' = 1) keep their directory and only lose their records. Afterwards the tree and template list
    ''' are rebuilt and the root is selected.
    ''' </summary>
    Private Sub delete_DocTemplate()
        Try
            Dim lNode As System.Web.UI.WebControls.TreeNode
            If tvDocuments.SelectedNode Is Nothing Then
                Exit Sub
            End If

            If tvDocuments.Nodes(0).Selected And tvDocuments.SelectedNode.Value = "Project Documents" Then
                Exit Sub
            End If

            Dim lsDocpath As String
            Dim lDocument As New Document

            ' Node values have the form type^^path^name^date^0, so index 2 of the split is the
            ' folder path. Slashes are normalised to backslashes to match stored paths.
            lsDocpath = tvDocuments.SelectedNode.Value.Split("^")(2).Replace("/", "\")
            Dim lsridPath As String = Document.get_DocumentPath(Session("pid"), 0) & tvDocuments.SelectedNode.Text
            If Directory.Exists(TimeLockRegLic.ff_LocalPath(lsDocpath)) Then
                If fp_checkIsLinkDoc(lsDocpath) = False Then
                    Directory.Delete(TimeLockRegLic.ff_LocalPath(lsDocpath), True)
                End If

                lsDocpath = lsDocpath.Replace("'", "''")
                lDocument.Delete_document_Template(lsDocpath)
                Dim selectedNode = tvDocuments.SelectedNode
                If tvDocuments.SelectedNode.ChildNodes.Count > 0 Then
                    ' Selection is used as a cursor. Each child is selected so fp_FindChildren,
                    ' which reads SelectedNode, walks that child's subtree depth-first. For Each
                    ' evaluates this collection once, so the loop still visits all direct children
                    ' of the original node.
                    For Each ChildNode As TreeNode In tvDocuments.SelectedNode.ChildNodes
                        ChildNode.Selected = True
                        fp_DeleteDocTemplateNode(ChildNode.Value.Split("^")(2).Replace("/", "\"))
                        fp_FindChildren()
                    Next
                End If

                ' The walk leaves the selection on a descendant, so the original node is
                ' reselected before it is removed from its parent or from the root collection.
                selectedNode.Selected = True
                lNode = tvDocuments.SelectedNode
                If lNode.Depth = 0 Then
                    tvDocuments.Nodes.Remove(lNode)
                Else
                    lNode.Parent.ChildNodes.Remove(lNode)
                End If

                tvDocuments.Nodes.Clear()
                fp_PopulateRootLevel()
                fp_getDocumentTemplates()
                If tvDocuments.Nodes.Count > 0 Then
                    tvDocuments.Nodes(0).Selected = True
                End If
                fp_checkTreehasNode()
            End If
            fp_checkTreehasNode()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads is_link for the document stored under this exact path. An empty result counts as 0,
    ''' and any error returns False, so delete_DocTemplate treats the folder as not linked and
    ''' removes the directory.
    ''' </summary>
    Private Function fp_checkIsLinkDoc(ByVal docPath As String) As Boolean
        Try
            Dim lsqql As String
            lsqql = "SELECT is_link " _
                          & " FROM document " _
                          & " WHERE file_unc_path = '" & docPath.Replace("'", "''") & "';"

            Dim lsResult = gf_ExecuteQueryScalar(lsqql, HttpContext.Current.Session("cnGlobal"))

            If lsResult = "" Then
                lsResult = "0"
            End If

            If CInt(lsResult) = 1 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recursive descent over SelectedNode's children. Each child is selected before recursing, so
    ''' every level reads its own subtree through the selection, and its template records are
    ''' deleted by path.
    ''' </summary>
    Private Sub fp_FindChildren()
        For Each n As Object In tvDocuments.SelectedNode.ChildNodes
            n.Selected = True
            fp_DeleteDocTemplateNode(n.Value.Split("^")(2).Replace("/", "\"))
            fp_FindChildren()
        Next
    End Sub

    ''' <summary>
    ''' The argument is a folder path taken from the node value, not an id; it is passed on
    ''' unchanged to Delete_document_Template.
    ''' </summary>
    Private Sub fp_DeleteDocTemplateNode(ByVal pdocId As String)
        Dim lDocument As New Document
        lDocument.Delete_document_Template(pdocId)
    End Sub

    ''' <summary>
    ''' Reads the Windows and Mac storage paths for the current client from preferences into
    ''' ViewState, converting "/" to "\". When there is no row, both are set to empty strings.
    ''' </summary>
    Private Sub fp_getDefaultPath()
        Dim lsql As String
        Dim ldt As New DataTable

        lsql = "SELECT doc_storage_path_win, doc_storage_path_mac, doc_link_path_win, doc_link_path_mac" & _
                     " FROM [preferences]" & _
                     " WHERE ol_client_id = '" & Session("gs_ol_client") & "';"

        ldt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsql)

        If ldt IsNot Nothing AndAlso ldt.Rows.Count > 0 Then
            Me.ViewState("StoragePathMac") = ldt.Rows(0).Item("doc_storage_path_mac").ToString.Replace("/", "\")
            Me.ViewState("StoragePathWin") = ldt.Rows(0).Item("doc_storage_path_win").ToString.Replace("/", "\")
        Else
            Me.ViewState("StoragePathMac") = ""
            Me.ViewState("StoragePathWin") = ""
        End If
    End Sub

    ''' <summary>
    ''' WHERE 1=2 returns no rows but keeps the document table's columns, so the grid binds showing
    ''' headers and an empty body. Paging is switched off and the page index reset, so a later page
    ''' index cannot exceed an empty source.
    ''' </summary>
    Private Sub fp_FillGridSchemaOnly()
        Dim lsProjectId As String = Session("pid").ToString()
        Dim lsql As String
        Dim lDtTemp As DataTable
        lsql = "SELECT * FROM document WHERE 1=2;"
        lDtTemp = New DataTable
        lDtTemp = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsql)
        grid.CurrentPageIndex = 0
        grid.AllowPaging = False
        grid.DataSource = lDtTemp
        grid.DataBind()
    End Sub

    ''' <summary>
    ''' Queries every active, non-folder document of the project, with the creator's name and the
    ''' e-mail send date, which replaces document_date when present. It then appends unregistered
    ''' files from every tree folder and binds according to mode. With "show all", the result is
    ''' bound. Otherwise, with the root selected and no filter, it is bound directly; with a folder
    ''' selected, that folder's list is loaded instead. The table is returned for ff_HandleFilters
    ''' to filter in memory.
    ''' </summary>
    Private Function fp_FillGrid(Optional ByVal lsCallFom As String = "") As DataTable
        Try
            grid.PageSize = Integer.Parse(ddrowsel.SelectedValue)
            grid.AllowPaging = True
            Dim lsProjectId As String = Session("pid").ToString()
            Dim lsql As String
            lsql = "SELECT  d.document_id ,isNull(d.clc_file_type_icon,'../AO_Images/Close.gif')as clc_file_type_icon , d.title as 'Title', d.description as 'Description',file_unc_path," _
                & "d.clc_file_type ,CASE WHEN E.email_sent_on IS NULL THEN d.document_date ELSE  E.email_sent_on END as 'document_date', d.created_by_id,ut.clc_user_name " _
                & "FROM document d INNER JOIN document_project b  ON d.document_id = b.document_id LEFT JOIN user_table ut ON d.created_by_id= ut.user_id LEFT JOIN Email E ON d.document_id=E.document_id "


            lsql = lsql & _
                        "WHERE b.project_id = '" & lsProjectId & "' " & _
                        "and d.document_status = 'active' and (d.is_folder is null OR  d.is_folder='')AND isnull(d.clc_file_type,'')<>'Folder' "
            ' Element 4 of the security array equal to "0" limits the list to the current user's
            ' own documents.
            If Session("DocSec")(4) = "0" Then
                lsql = lsql + "and d.created_by_id='" & Session("gs_user_id") + "'"
            End If
            ' OrderBy is a sort expression such as "Title DESC", written by fp_Sort or loaded by
            ' fp_getGridSortOrder; it is appended to the SQL as is. Without it, rows are grouped
            ' by parent_id.
            If Me.ViewState("OrderBy") <> "" Then
                lsql = lsql + " ORDER BY  " + Me.ViewState("OrderBy") + ""
            Else
                lsql = lsql + " ORDER BY d.parent_id asc "
            End If
            Dim dt As New DataTable
            dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsql)

            ' create uncpath
            fp_GetTreeviewsNodesUNCPath(dt)

            ' In "show all" mode the whole-project table is always bound. Paging is only enabled
            ' when there are rows, and fp_handleGridPaging pulls the page index back into range
            ' first.
            If chkShowAll.Checked Then
                If IsNothing(dt) Or dt.Rows.Count = 0 Then
                    grid.AllowPaging = False
                Else
                    grid.AllowPaging = True
                    grid.PageSize = ddrowsel.SelectedValue
                    fp_handleGridPaging(dt.Rows.Count)
                End If
                grid.DataSource = dt
                grid.DataBind()
            Else
                ' With no selection the root is selected, so the branches below always have a node
                ' to work from.
                If tvDocuments.SelectedNode Is Nothing And tvDocuments.Nodes.Count > 0 Then
                    tvDocuments.Nodes(0).Selected = True
                End If

                If tvDocuments.SelectedNode IsNot Nothing Then
                    If tvDocuments.Nodes(0).Selected Then
                        If chkUseFilter.Checked Then
                            ' Called from ff_HandleFilters, this path must not bind or reset
                            ' anything, because the caller binds its own filtered view. Other
                            ' callers with the filter on go through chkShowAll_CheckedChanged,
                            ' which clears the filter and shows the empty root grid.
                            If lsCallFom <> "ff_HandleFilters" Then
                                chkShowAll_CheckedChanged(Nothing, Nothing)
                            End If
                        Else
                            grid.DataSource = dt
                            grid.DataBind()
                        End If
                    Else
                        tvDocuments_SelectedNodeChanged(Nothing, Nothing)
                    End If
                End If
            End If
            Dim tot As Single
            If grid.DataSource IsNot Nothing Then
                tot = dt.Rows.Count
            End If
            fp_setGridtotalRecords(tot)
            Return dt
        Catch ex As Exception
            ' A DataBind with a page index beyond the new page count throws. Stepping back one
            ' page and rebinding recovers from the common case of the last page having emptied.
            If grid.CurrentPageIndex > 0 Then
                grid.CurrentPageIndex = grid.CurrentPageIndex - 1
                grid.DataBind()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Visits every folder node under the root, depth-first, and lets Match_SPhysicalFiles append
    ''' the files on disk that dt does not already list. The whole-project grid therefore also shows
    ''' unregistered files from every folder in the tree.
    ''' </summary>
    Private Sub fp_GetTreeviewsNodesUNCPath(ByVal dtTemp As DataTable)

        For Each lNode1 As TreeNode In tvDocuments.Nodes(0).ChildNodes
            ' *******************************************************
            ' Level 1
            Match_SPhysicalFiles(lNode1, lNode1.Value.Split("^")(2).ToString.Replace("/", "\"), dtTemp, False)
            fp_GetTreeviesSubNodesUNCPath(dtTemp, lNode1)

        Next
    End Sub

    ''' <summary>
    ''' Recursive step of fp_GetTreeviewsNodesUNCPath for deeper levels. The folder path is again
    ''' index 2 of the node value.
    ''' </summary>
    Private Sub fp_GetTreeviesSubNodesUNCPath(ByVal dtTemp As DataTable, ByVal tn As TreeNode)

        For Each lNode As TreeNode In tn.ChildNodes
            Match_SPhysicalFiles(lNode, lNode.Value.Split("^")(2).ToString.Replace("/", "\"), dtTemp, False)
            fp_GetTreeviesSubNodesUNCPath(dtTemp, lNode)
        Next
    End Sub

    ''' <summary>
    ''' Handles a header click. The ViewState pair fs_LastSortField/fs_LastSortOrder flips ASC/DESC
    ''' on a repeat click and starts at DESC for a new column. The header-class loop then sets
    ''' OrderBy again from the clicked column's current class, so the header appearance and the
    ''' order stay in step. The result is saved per user as "column|cssClass|orderBy" and the
    ''' current view is rebound.
    ''' </summary>
    Private Sub fp_Sort(ByVal e As DataGridSortCommandEventArgs)

        Try

            Dim lsSortString As String
            Dim liColumn As Integer
            Dim lsSortOrder As String
            Dim lskeyName As String

            ' Example: the first click on Title gives "Title DESC", the second gives "Title ASC",
            ' and a click on another column starts that column at DESC.
            If Me.ViewState("fs_LastSortField") = e.SortExpression.ToString Then
                If Me.ViewState("fs_LastSortOrder") = "ASC" Then
                    Me.ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
                    Me.ViewState("fs_LastSortOrder") = "DESC"
                Else
                    Me.ViewState("OrderBy") = e.SortExpression.ToString & " ASC"
                    Me.ViewState("fs_LastSortOrder") = "ASC"
                End If
            Else
                Me.ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
                Me.ViewState("fs_LastSortField") = e.SortExpression.ToString
                Me.ViewState("fs_LastSortOrder") = "DESC"
            End If

            ' Visually set Column Sort
            For liColumn = 1 To Me.grid.Columns.Count - 1
                ' Only sortable columns take part, and column 0 is never touched by the loop. The
                ' clicked column moves NoSort or ASC to DESC and DESC to ASC; every other sortable
                ' column is reset to NoSort.
                If Me.grid.Columns(liColumn).SortExpression <> "" Then
                    If e.SortExpression = Me.grid.Columns(liColumn).SortExpression Then
                        If Me.grid.Columns(liColumn).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                            Me.grid.Columns(liColumn).HeaderStyle.CssClass = "gridHeaderSortDESC"
                            lsSortString = liColumn & "|" & "gridHeaderSortDESC"
                            Me.ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
                        ElseIf Me.grid.Columns(liColumn).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                            Me.grid.Columns(liColumn).HeaderStyle.CssClass = "gridHeaderSortDESC"
                            lsSortString = liColumn & "|" & "gridHeaderSortDESC"
                            Me.ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
                        ElseIf Me.grid.Columns(liColumn).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                            Me.grid.Columns(liColumn).HeaderStyle.CssClass = "gridHeaderSortASC"
                            lsSortString = liColumn & "|" & "gridHeaderSortASC"
                            Me.ViewState("OrderBy") = e.SortExpression.ToString & " ASC"
                        Else
                            Me.grid.Columns(liColumn).HeaderStyle.CssClass = "gridHeaderNoSort"
                        End If
                    Else
                        Me.grid.Columns(liColumn).HeaderStyle.CssClass = "gridHeaderNoSort"
                    End If
                End If
            Next

            ' Save the changed SortOrder in the database
            lskeyName = "ProjectDocumentListSortOrder" & "|" & Session("gs_user_Id").ToString
            ' Stored as, for example, "2|gridHeaderSortASC|Title ASC"; fp_getGridSortOrder splits
            ' on "|" and reads parts 0, 1 and 2 back.
            lsSortOrder = lsSortString & "|" & Me.ViewState("OrderBy")
            gf_WriteSettings("", lskeyName, lsSortOrder)

            ' The new order is applied by re-querying. With the root selected and the filter on,
            ' the cached filtered table is sorted in a DataView instead, so the filter is not run
            ' again. A selected folder reloads through fp_LoadSelectedDocuments, which puts
            ' OrderBy in its SQL.
            If chkShowAll.Checked Then
                fp_FillGrid()
            Else
                If tvDocuments.SelectedNode IsNot Nothing Then
                    If tvDocuments.Nodes(0).Selected Then
                        If chkUseFilter.Checked Then
                            ' gridFilteredDatasource is the DataTable saved by ff_HandleFilters;
                            ' DataView.Sort takes the same "column DIR" text that the SQL ORDER BY
                            ' uses.
                            Dim dvFilteredDatasource As New DataView(Me.ViewState("gridFilteredDatasource"))
                            dvFilteredDatasource.Sort = Me.ViewState("OrderBy")
                            grid.DataSource = dvFilteredDatasource
                            grid.DataBind()
                        End If
                    Else
                        tvDocuments_SelectedNodeChanged(Nothing, Nothing)
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Lists the documents whose parent is the selected folder, plus the files on disk in that
    ''' folder that have no record. The root gets an empty grid; "show all" leaves the grid alone
    ''' after remembering the folder. An unregistered folder still lists its physical files, which
    ''' then appear green.
    ''' </summary>
    Private Sub fp_LoadSelectedDocuments()
        Try

            If tvDocuments.SelectedNode Is Nothing Then
                Exit Sub
            End If

            If tvDocuments.Nodes(0).Selected Then
                fp_FillGridSchemaOnly()
                hdnSelectedMoveFolder.Value = ""
                Exit Sub
            End If

            ' hdnSelectedMoveFolder keeps the full node value; fp_MoveDocuments and
            ' fp_MoveFolderwithFiles take the source folder path from its index 2.
            hdnSelectedMoveFolder.Value = tvDocuments.SelectedNode.Value
            If (chkShowAll.Checked) Then
                Exit Sub
            End If

            Dim isUnSaved As Boolean
            If CheckNodeIsSaved(tvDocuments.SelectedNode, tvDocuments.SelectedNode.Value.Split("^")(2).Replace("/", "\"), dtDocumentIds) = False Then
                isUnSaved = True
            Else
                isUnSaved = False
            End If

            Dim Parent As String = ""
            Dim lsSqlStatement As String
            Dim ProjectId As String = Session("pid").ToString()
            Dim lsPath As String = tvDocuments.SelectedNode.Value.Split("^")(2).ToString.Replace("/", "\")

            ' Replace on the stored column lets rows saved with "/" match the backslash form used
            ' by the tree.
            lsSqlStatement = "SELECT document_id,is_link" _
                                      & " FROM document" _
                                      & " WHERE Replace(file_unc_path,'/','\')='" & lsPath.Replace("'", "''") & "'" _
                                      & " AND clc_project_id='" & ProjectId & "';"

            Dim dt As New DataTable
            dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsSqlStatement)
            Dim ldocId As String
            Dim lsLink As String
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                lsSqlStatement = dt.Rows(0).Item("document_id").ToString
                lsLink = dt.Rows(0).Item("is_link").ToString
            Else
                lsSqlStatement = ""
                lsLink = "0"
            End If

            ldocId = lsSqlStatement
            If ldocId = "" Then ldocId = Guid.Empty.ToString
            ' TreeNode returns its Text when Value was never set, so the root's value is "Project
            ' Documents". This test therefore separates folders directly under the root, which get
            ' Guid.Empty as hdnParentID, from deeper folders, whose parent document id is looked
            ' up by the parent node's path.
            If tvDocuments.SelectedNode.Parent.Value <> "Project Documents" Then
                Dim lssql As String
                If tvDocuments.SelectedNode.Parent IsNot Nothing Then
                    Parent = tvDocuments.SelectedNode.Parent.Value.Split("^")(2).ToString.Replace("/", "\")
                    Parent = Parent.Replace("'", "''")

                    ' Both lookups are restricted to this project, because the same path string
                    ' could be stored for several projects.
                    lssql = "SELECT document_id" _
                         & " FROM document" _
                         & " WHERE Replace(file_unc_path,'/','\')='" & Parent & "'" _
                         & " AND clc_project_id='" & ProjectId & "';"

                    Parent = gf_ExecuteQueryScalar(lssql, HttpContext.Current.Session("cnGlobal"))
                    hdnParentID.Value = Parent

                    lsSqlStatement = "SELECT document_id" _
                             & " FROM document" _
                             & " WHERE file_unc_path='" & lsPath.Replace("'", "''") & "' " _
                             & " AND clc_project_id='" & ProjectId & "';"

                    lsSqlStatement = gf_ExecuteQueryScalar(lsSqlStatement, HttpContext.Current.Session("cnGlobal"))
                    ldocId = lsSqlStatement
                Else
                    hdnParentID.Value = ""
                    ldocId = Guid.Empty.ToString
                End If
            Else
                hdnParentID.Value = Guid.Empty.ToString
            End If

            ' An unregistered folder has no document id, so the listing query falls back to
            ' Guid.Empty as the parent id. Such a folder's grid is filled mainly by
            ' Match_SPhysicalFiles from disk.
            If isUnSaved Then
                ldocId = Guid.Empty.ToString
            End If

            If ldocId = "" Then
                ldocId = Guid.Empty.ToString
            End If

            If lsLink = "" Then
                lsLink = "0"
            End If

            ' Same column set and aliases as fp_FillGrid, so grid_ItemDataBound and the filter
            ' expressions work on either source. This version keeps only rows whose parent_id is
            ' the folder's id.
            lsSqlStatement = "SELECT  d.document_id , isNull(d.clc_file_type_icon,'../AO_Images/Close.gif')as clc_file_type_icon , d.title as 'Title', d.description as 'Description',file_unc_path," _
                            & "d.clc_file_type ,CASE WHEN E.email_sent_on IS NULL THEN d.document_date ELSE E.email_sent_on END as 'document_date', d.created_by_id,ut.clc_user_name " _
                            & "FROM document d " _
                            & "INNER JOIN document_project b ON  d.document_id = b.document_id " _
                            & "LEFT JOIN user_table ut ON  d.created_by_id= ut.user_id " _
                            & "LEFT JOIN Email E ON  d.document_id= E.document_id " _
                             & "WHERE b.project_id = '" & ProjectId & "' " _
                            & "and d.document_status = 'active' and (d.is_folder is null or d.is_folder=0)"
            lsSqlStatement = lsSqlStatement + "AND d.parent_id='" & ldocId & "'"

            If Session("DocSec")(4) = "0" Then
                lsSqlStatement = lsSqlStatement + "and d.created_by_id='" & Session("gs_user_id") + "'"
            End If

            If Me.ViewState("OrderBy") <> "" Then
                lsSqlStatement = lsSqlStatement + " ORDER BY  " + Me.ViewState("OrderBy") + ""
            End If
            dt = New DataTable
            dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsSqlStatement)

            ' Appends the folder's physical files that are not already listed as rows. The string
            ' flag is passed through unchanged.
            If isUnSaved Then
                Match_SPhysicalFiles(tvDocuments.SelectedNode, lsPath, dt, "True")
            Else
                Match_SPhysicalFiles(tvDocuments.SelectedNode, lsPath, dt, "False")
            End If

            grid.PageSize = Integer.Parse(ddrowsel.SelectedValue)

            ' Paging is only enabled when rows exist; fp_handleGridPaging resets the index when it
            ' would point past the new last page.
            If IsNothing(dt) Or dt.Rows.Count = 0 Then
                grid.AllowPaging = False
            Else
                grid.AllowPaging = True
                grid.PageSize = ddrowsel.SelectedValue
                fp_handleGridPaging(dt.Rows.Count)
            End If

            grid.DataSource = dt
            grid.DataBind()

            Dim tot As Single
            If grid.DataSource IsNot Nothing Then
                tot = dt.Rows.Count
            End If
            fp_setGridtotalRecords(tot)

        Catch ex As Exception
            If grid.CurrentPageIndex > 0 Then
                grid.CurrentPageIndex = grid.CurrentPageIndex - 1
                grid.DataBind()
            End If
        End Try
    End Sub

    ' Adds the physical files that are not in the database to the table
    Private Sub Match_SPhysicalFiles(ByVal node As TreeNode, ByVal dirPath As String, ByVal dt As DataTable, Optional ByVal IsNodeUnsaved As String = "")
        ' Appends one row per file in dirPath whose full path is not already a file_unc_path in
        ' dt. The row uses Guid.Empty as document_id, a type and icon looked up from the
        ' extension, the file name as title, the last write time as date and the current user as
        ' creator. A missing directory makes GetFiles throw, and the empty Catch leaves dt
        ' unchanged.
        Try
            Dim dirInfo As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(dirPath))
            Dim nonExistentFiles As Integer = dt.Rows.Count
            Dim lDtTemp As New DataTable

            ' Get Physical Files
            Dim lSDocPaths As List(Of String) = (From unc As DataRow In dt Select unc.Field(Of String)("file_unc_path")).DefaultIfEmpty().ToList()
            ' DefaultIfEmpty turns an empty sequence into one Nothing element, which is why the
            ' loop below skips Nothing. Comparison is an exact, case-sensitive string match on the
            ' backslash form of the path.
            Dim lFiles As List(Of FileInfo) = (From unc As FileInfo In dirInfo.GetFiles Where Not lSDocPaths.Contains(unc.FullName.Replace("/", "\")) Select unc).DefaultIfEmpty().ToList()

            For Each lFile In lFiles
                ' The attribute tests below are equality checks, so only files whose attributes
                ' are exactly Hidden or exactly Hidden plus Archive are skipped; a file that is
                ' Hidden plus ReadOnly is still listed.
                If lFile Is Nothing Then Continue For

                ' Ignore hidden Files
                If lFile.Attributes = (FileAttributes.Hidden Or FileAttributes.Archive) Or lFile.Attributes = FileAttributes.Hidden Then
                    Continue For
                End If

                Dim dRow As DataRow = dt.NewRow()

                Dim lsql As String
                Dim Ds As DataTable
                Dim lsDocType As String
                Dim lsext As String = lFile.Extension

                If lFile.Name.Contains(".") = True Then
                    ' The extension is used without its dot, for example ".pdf" gives "pdf". A
                    ' name without a dot falls back to Guid.Empty, so the pref_document_type
                    ' lookup finds nothing and the default icon is used.
                    lsDocType = pref_document_type.gf_GetDocType(lFile.Extension.Split(".")(CInt("1")), False)
                Else
                    lsDocType = Guid.Empty.ToString
                End If

                If lsDocType = "" Then lsDocType = Guid.Empty.ToString
                lsql = "SELECT  ext_type,clc_image_scaled from pref_document_type where pref_document_type_id='" & lsDocType & "';"
                Ds = New DataTable
                Ds = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsql)

                ' Guid.Empty as document_id is the marker grid_ItemDataBound uses to colour the
                ' row green and turn its buttons into save and delete-file actions.
                dRow("document_id") = Guid.Empty
                If lsDocType <> "00000000-0000-0000-0000-000000000000" AndAlso lsDocType <> "" Then
                    dRow("clc_file_type_icon") = Ds.Rows(0)("clc_image_scaled")
                    dRow("clc_file_type") = Ds.Rows(0)("ext_type")
                Else
                    dRow("clc_file_type_icon") = "../AO_Images/Close.gif"
                End If

                dRow("title") = lFile.Name
                dRow("description") = ""
                dRow("file_unc_path") = lFile.FullName.Replace("/", "\")
                ' DataColumnCollection lookups fall back to a case-insensitive match, so "title"
                ' and "description" address the "Title" and "Description" aliases of the grid
                ' queries.
                dRow("document_date") = File.GetLastWriteTime(TimeLockRegLic.ff_LocalPath(dRow("file_unc_path").ToString))
                dRow("created_by_id") = Session("gs_user_id")
                dRow("clc_user_name") = ""
                dt.Rows.Add(dRow)
            Next


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Fills the type filter from pref_document_type. A blank first row is inserted so that nothing
    ''' is selected by default; ff_HandleFilters reads an empty Text (the selected value) as "no
    ''' type filter".
    ''' </summary>
    Private Sub fp_fillCombo()
        Try
            Dim temprow As DataRow
            Dim Dt As DataTable
            Dim SQl As String
            SQl = "SELECT DISTINCT ext_type,pref_document_type_id FROM pref_document_type ORDER BY ext_type asc;"
            Dt = New DataTable
            Dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), SQl)
            temprow = Dt.NewRow
            Dt.Rows.InsertAt(temprow, 0)
            ddlTypeFilter.DataSource = Dt
            ddlTypeFilter.DataTextField = "ext_type"
            ddlTypeFilter.DataValueField = "pref_document_type_id"
            ddlTypeFilter.DataBind()

        Catch ex As Exception

        End Try

    End Sub

    ' Store the grid's document ids as comma delimited text in a session variable
    Private Sub grid_DataBinding(ByVal sender As Object, ByVal e As EventArgs) Handles grid.DataBinding
        Try
            ' Runs on every DataBind of the grid, whatever the source (DataTable, DataView or the
            ' cached filtered table), so the session list always matches what was last bound.
            TypeHelper.gf_SetSessionListID(grid.DataSource, "document_id", "DocumentIDs", ",")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub grid_DeleteCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles grid.DeleteCommand
    End Sub

    ''' <summary>
    ''' Page changes in filtered mode rebind the cached filtered table, because re-running the query
    ''' would drop the in-memory filter. Otherwise fp_FillGrid redraws the current mode.
    ''' </summary>
    Private Sub grid_PageIndexChanged(ByVal source As Object, ByVal e As DataGridPageChangedEventArgs) Handles grid.PageIndexChanged
        Try

            grid.CurrentPageIndex = e.NewPageIndex
            If chkUseFilter.Checked Then
                grid.DataSource = Me.ViewState("gridFilteredDatasource")
                grid.DataBind()
            Else
                fp_FillGrid()
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Decorates each data row. Cells 0 and 1 hold the document id and the file path. It colours
    ''' rows, points the edit icon at the e-mail or document detail window, and swaps the buttons
    ''' for unregistered files (id Guid.Empty). Those get a "Save this file" Update command, handled
    ''' in grid_ItemCommand, and a delete that calls deleteReddocsAlert. Registered rows get a
    ''' delete that passes "id^path" to BtnCallType.
    ''' </summary>
    Protected Sub grid_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles grid.ItemDataBound
        Try
            If Not (e.Item.ItemType = ListItemType.Footer Or e.Item.ItemType = ListItemType.Header) Then
                Dim documentId As String = e.Item.Cells(0).Text
                Dim docuFullName = e.Item.Cells(1).Text
                ' The path is prepared for a JavaScript string inside a query string. For example,
                ' C:\a\b'c.doc becomes C:\\a\\b''c.doc and is then URL-encoded, so it survives
                ' both the onclick literal and the docPath parameter.
                docuFullName = docuFullName.Replace("\", "\\").Replace("'", "''")
                docuFullName = HttpUtility.UrlEncode(docuFullName)
                ' E-mail rows are never coloured. Red marks a path with no file on disk; the green
                ' test runs afterwards, so a row that is both unregistered and missing shows
                ' green.
                If ViewState("ShowDocColorScheme") = True AndAlso (CType(e.Item.FindControl("lblType"), System.Web.UI.WebControls.Label).Text.ToUpper <> "EMAIL") Then
                    ' Check if link is broken (file Exist)
                    If Not File.Exists(TimeLockRegLic.ff_LocalPath(e.Item.Cells(1).Text)) Then
                        e.Item.Style.Add("color", "red")
                    End If
                    If documentId = Guid.Empty.ToString Then
                        e.Item.Style.Add("color", "green")
                    End If
                End If

                ' E-mail rows open the e-mail info window by document id. All other rows open the
                ' document info window with both id and encoded path, because unregistered files
                ' have no id of their own.
                If CType(e.Item.FindControl("lblType"), System.Web.UI.WebControls.Label).Text.ToUpper = "EMAIL" Then
                    'lnkEditDoc
                    CType(e.Item.FindControl("lnkEditDoc"), Image).Attributes.Add("onclick", "window.open('../DocumentManagement/EmailInfo.aspx?Page=Project&cancel=documentsTab&requestFrom=../Project/ProjectDetailView.aspx&Id=" & documentId & "','EmailInfo','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=640,width=920,left=80,top=50');return false;")
                Else
                    CType(e.Item.FindControl("lnkEditDoc"), Image).Attributes.Add("onclick", "window.open('../Project/ProjectDocumentInfoView.aspx?Page=Project&cancel=documentsTab&requestFrom=../Project/ProjectDetailView.aspx&docId=" & documentId & "&docPath=" & docuFullName & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=600,width=1080,left=80,top=50');return false;")
                End If
                ' Unregistered rows: the delete button is re-purposed to remove the file only.
                ' Delete security element 0 equal to "0" shows the security message instead.
                If e.Item.Cells(0).Text = "00000000-0000-0000-0000-000000000000" Then
                    CType(e.Item.FindControl("cmd_deleteDoc"), ImageButton).CommandName = "DeleteRedDocs"
                    CType(e.Item.FindControl("cmd_deleteDoc"), ImageButton).Attributes.Remove("onclick")
                    If Session("DocSec")(0) = "0" Then
                        CType(e.Item.FindControl("cmd_deleteDoc"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete', 'Document'); return false;")
                    Else
                        CType(e.Item.FindControl("cmd_deleteDoc"), ImageButton).Attributes.Add("onclick", "deleteReddocsAlert('" & e.Item.Cells(1).Text.Replace("\", "\\").Replace("'", "''") & "'); return false;")
                    End If
                    CType(e.Item.FindControl("lnkEditDoc"), ImageButton).Attributes.Remove("onclick")
                    CType(e.Item.FindControl("lnkEditDoc"), ImageButton).CommandName = "Update"
                    CType(e.Item.FindControl("lnkEditDoc"), ImageButton).ImageUrl = "~/imagescss/icons_Small/bullet_disk.png"
                    CType(e.Item.FindControl("lnkEditDoc"), ImageButton).ToolTip = "Save this file"
                Else
                    ' hdnDocumentId takes the "id^path" form that fp_DeleteDocumentFromGrid and
                    ' fp_MoveDocuments split on "^"; the same string is baked into the row's
                    ' delete click.
                    hdnDocumentId.Value = documentId & "^" & docuFullName
                    If Session("DocSec")(0) = "0" Then
                        CType(e.Item.FindControl("cmd_deleteDoc"), Image).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete', 'Document');return false;")
                    Else
                        CType(e.Item.FindControl("cmd_deleteDoc"), ImageButton).Attributes.Remove("onclick")
                        CType(e.Item.FindControl("cmd_deleteDoc"), ImageButton).Attributes.Add("onclick", "javascript:BtnCallType('" & hdnDocumentId.Value & "');return false;")
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds the "Project Documents" root, selects it, and builds the folder tree below it from the
    ''' project's storage path. Callers must clear Nodes first, because this always adds another
    ''' root. hdnDocPath receives "physicalPath^dbPath" for the client. When the path is empty
    ''' (Nothing = "" under VB comparison) only the bare root is added.
    ''' </summary>
    Private Sub fp_PopulateRootLevel()
        Try
            Dim lsUserid As String = Session("pnum")
            Dim lsphysicalPath As String
            Dim lsDBPath As String = ""
            Dim rootNode As TreeNode

            rootNode = New TreeNode("Project Documents")
            Me.tvDocuments.Nodes.Add(rootNode)
            Me.tvDocuments.Nodes(0).Selected = True
            lsphysicalPath = Document.get_DocumentPath(Session("pid"), 0)

            'Make sure directory exists
            Document.gf_Create_Directory(lsphysicalPath)

            If lsphysicalPath = Nothing Then
                Exit Sub
            Else
                lsDBPath = Document.get_DocumentPath(Session("pid"), 1)
                ' Slashes are only normalised when the path as given does not exist; an existing
                ' path keeps its original form in hdnDocPath and in the tree.
                If Not Directory.Exists(TimeLockRegLic.ff_LocalPath(lsphysicalPath)) Then
                    lsphysicalPath = lsphysicalPath.Replace("/", "\")
                    lsDBPath = lsDBPath.Replace("/", "\")
                End If
                hdnDocPath.Value = lsphysicalPath & "^" & lsDBPath
            End If

            ' FillChildNodes appends child.Name and "\" to this path, so the root path has to end
            ' with a separator for the child paths to be well formed.
            If Directory.Exists(TimeLockRegLic.ff_LocalPath(lsphysicalPath)) Then
                FillChildNodes(rootNode, lsphysicalPath)
                tvDocuments.Nodes(0).Expanded = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Registers one folder or file found inside a linked folder as a document with is_link = 1 and
    ''' a document_project row, unless dtDocumentIds already lists the path. The parent is the
    ''' project document stored under parentPath, if any. Types come from gf_GetDocType: by "Folder"
    ''' for folders, by the part after the first dot for files.
    ''' </summary>
    Private Sub fp_SaveLinkeddocs(ByVal docName As String, ByVal docDate As DateTime, ByVal fileUncPath As String, ByVal parentPath As String, ByVal docType As String)
        Try
            Dim newUncnode As New TreeNode(docName)
            newUncnode.Value = docType & "^^" & fileUncPath & "^" & docName & "^" & docDate & "^0"

            lblUnsavedNode.Visible = False
            ' The test uses the table loaded at Page_Load, so a path inserted earlier in the same
            ' request is not seen as saved yet.
            If CheckNodeIsSaved(newUncnode, fileUncPath, dtDocumentIds) Then
                Exit Sub
            End If

            ' Insert link docs
            Dim strdocId As String = ""
            strdocId = Session("pid")
            Dim lDocument As New Document

            Dim lsParentId As String
            Dim lsGetDocPath As String = fileUncPath
            Dim lsDocPath As String

            With lDocument
                .document_id = Guid.NewGuid()
                .file_name = docName
                .create_date = Date.Now

                Try
                    ' File times may be unreadable, for example on an unreachable share; both
                    ' dates then fall back to the current time.
                    .modify_date = AOCulture.gf_ConvertToSystemDate(File.GetLastWriteTime(TimeLockRegLic.ff_LocalPath(fileUncPath)))
                    .document_date = docDate
                Catch ex As Exception
                    .modify_date = Date.Now
                    .document_date = Date.Now
                End Try

                .title = docName
                lsDocPath = lsGetDocPath
                ' Session("pid") is the project id; without one, the row gets no parent, project
                ' fields or document_project link.
                If strdocId <> "" Then
                    Dim lsPParentSQl As String
                    lsPParentSQl = "SELECT d.document_id " & _
                                     " FROM document d INNER JOIN document_project dp on d.document_id=dp.document_id" & _
                                     " WHERE dp.project_id='" & strdocId & "' AND d.file_unc_path='" & parentPath.Replace("/", "\").Replace("'", "''") & "';"

                    lsParentId = gf_ExecuteQueryScalar(lsPParentSQl, HttpContext.Current.Session("cnGlobal"))
                    If lsParentId <> "" Then
                        .parent_id = Guid.Parse(lsParentId)
                    End If

                    .clc_project_id = Guid.Parse(strdocId)
                    .clc_project_number = Session("pnum")
                    .clc_project_name = Session("pname")
                End If

                .ol_client_id = 1
                .last_viewed_by_id = Guid.Parse(Session("gs_user_id"))
                .last_viewed_date = Date.Now
                .created_by_id = Guid.Parse(Session("gs_user_id"))
                .modified_by_id = Guid.Parse(Session("gs_user_id"))
                .document_status = "Active"
                .doc_path = lsDocPath.Replace("/", "\").Replace("'", "''")
                .file_name = docName
                .file_unc_path = lsDocPath.Replace("/", "\").Replace("'", "''")
                .is_link = 1

                Dim lsExt As String
                Dim lsFiletype As String

                ' For a file, the name is split at its first dot, so "plan.v2.pdf" looks up "v2"
                ' while clc_file_ext still stores ".pdf" from Path.GetExtension.
                If docType = "Folder" Then
                    lsFiletype = pref_document_type.gf_GetDocType(docType, True)
                Else
                    ' Assign file ext and icon
                    lsExt = System.IO.Path.GetExtension(fileUncPath)
                    .clc_file_ext = lsExt

                    If docName.Contains(".") = True Then
                        lsFiletype = pref_document_type.gf_GetDocType(docName.Split(".")(1), False)
                    Else
                        lsFiletype = pref_document_type.gf_GetDocType(docName, False)
                    End If

                End If

                ' When no type is found the type id is set to Guid.Empty and no icon is stored.
                If lsFiletype <> "" Then
                    .clc_file_type_id = Guid.Parse(lsFiletype)

                    Dim lsql As String
                    Dim Ds As DataTable
                    lsql = "SELECT  ext_type,clc_image_scaled from pref_document_type where pref_document_type_id='" & .clc_file_type_id.ToString() & "';"
                    Ds = New DataTable
                    Ds = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsql)
                    If Ds IsNot Nothing Then
                        .clc_file_type = Ds.Rows(0)("ext_type")
                        .clc_file_type_icon = Ds.Rows(0)("clc_image_scaled")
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

            If strdocId <> "" Then
                Dim doc_project As New document_project
                With doc_project
                    .document_project_id = Guid.NewGuid()
                    .document_id = lDocument.document_id
                    .project_id = Guid.Parse(strdocId)
                    .ol_client_id = lDocument.ol_client_id
                    .Insert_document_project()
                End With
            End If
            ' The id of the last registered item is kept in ViewState("docId").
            Me.ViewState("docId") = lDocument.document_id

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Selects the tree node whose value path is lsValuePath. With pIsParent False, it first
    ''' expands each ancestor by growing a prefix. For example, "A\B\C" expands "A", then "A\B", and
    ''' then selects "A\B\C". A missing node leaves the selection unchanged, and any error is
    ''' swallowed.
    ''' </summary>
    Public Sub fp_SelectNode(ByVal lsValuePath As String, Optional ByVal pIsParent As Boolean = True)
        Try
            Dim lsParentString As String()
            If pIsParent = False Then
                lsParentString = lsValuePath.Split("\")
                For i As Integer = 0 To lsParentString.Length - 2
                    tvDocuments.FindNode(lsParentString(0)).Expand()
                    lsParentString(0) = lsParentString(0) + "\" + lsParentString(i + 1)
                Next
            End If
            Dim node As TreeNode = tvDocuments.FindNode(lsValuePath)
            If Not node Is Nothing Then
                node.Selected = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when dt has a row whose file_unc_path equals fileUncPath exactly. As a side
    ''' effect it shows lblUnsavedNode on a miss and hides it on a hit, so the label reflects the
    ''' last check made. An empty or missing table returns False without touching the label.
    ''' </summary>
    Private Function CheckNodeIsSaved(ByVal node As TreeNode, Optional ByVal fileUncPath As String = "", Optional ByRef dt As DataTable = Nothing) As Boolean
        Try
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                ' Quotes are doubled because DataTable.Select parses the string as a filter
                ' expression.
                Dim drIsSaved() = dt.Select("file_unc_path = '" & fileUncPath.Replace("'", "''").ToString & "'")

                If Not drIsSaved Is Nothing AndAlso drIsSaved.Length > 0 Then
                    lblUnsavedNode.Visible = False
                    Return True
                Else
                    lblUnsavedNode.Visible = True
                    Return False
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads every document row of the project, whatever its status, into dtDocumentIds. On an
    ''' exception the field keeps the value it already had.
    ''' </summary>
    Private Sub fp_GetDocumentIds()
        Try
            Dim lssql As String
            lssql = "SELECT document_id,file_unc_path FROM document WHERE clc_project_id='" & Session("pid") & "';"

            dtDocumentIds = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lssql)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds one node per visible subdirectory of fullpath under node. Hidden folders and the
    ''' EMAILATTACHMENTS (any case), _Temp and Expense_Receipts folders are skipped. It recurses
    ''' through fp_FillChildDirs and attaches linked folders through fp_getlinkeddocInfo. With
    ''' IsLinkeddoc set, each folder and its files are also registered as linked documents.
    ''' </summary>
    Private Sub FillChildNodes(ByVal node As TreeNode, ByVal fullpath As String, Optional ByVal IsLinkeddoc As Boolean = False)

        Try
            Dim dirInfo As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(fullpath))
            For Each child As DirectoryInfo In dirInfo.GetDirectories
                Dim Childnode As TreeNode

                ' These are equality tests on the whole attribute set, so a folder is skipped only
                ' when its attributes are exactly Hidden or exactly Hidden plus Directory.
                If child.Attributes = (FileAttributes.Hidden Or FileAttributes.Directory) Or child.Attributes = FileAttributes.Hidden Then
                    Continue For
                End If
                Childnode = New TreeNode(child.Name)
                If Childnode.Text.ToUpper = "EMAILATTACHMENTS" Or Childnode.Text = "_Temp" Or Childnode.Text = "Expense_Receipts" Then
                    Continue For
                End If
                ' Unregistered folders get their name wrapped in a green FONT tag in the node
                ' text. lnkSaveNode_Click strips these tags after saving the folder.
                If ViewState("ShowDocColorScheme") = True Then
                    If Not CheckNodeIsSaved(Childnode, child.FullName, dtDocumentIds) Then
                        Childnode.Text = "<FONT COLOR='green'>" & child.Name & "</FONT>"
                    Else
                        Childnode.Text = child.Name
                    End If
                Else
                    Childnode.Text = child.Name
                End If
                ' Node value layout used across the page: for example
                ' "folder^^D:\Docs\P1\Plans^Plans^<creation time>^0" splits on "^" into six parts,
                ' with the full path at index 2 and the name at index 3.
                Childnode.Value = "folder" & "^^" & child.FullName & "^" & child.Name & "^" & child.CreationTime & "^0"
                node.ChildNodes.Add(Childnode)

                ' The root call leaves IsLinkeddoc at False, so this registration only happens
                ' when a caller asks for linked content.
                If IsLinkeddoc Then
                    fp_SaveLinkeddocs(child.Name, child.CreationTime, child.FullName.Replace("/", "\"), child.FullName.Replace("\" & child.Name, ""), "Folder")
                    fill_SubChildNodes(Childnode, child.FullName.Replace("/", "\"))
                End If
                ' Find Child Dirs
                fp_FillChildDirs(Childnode, fullpath & child.Name & "\", False)
                ' Find Linked Child Dirs
                fp_getlinkeddocInfo(child.FullName.Replace("/", "\"), Childnode)
                Dim lsPath As String = fullpath & child.Name & "\"
            Next

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Attaches a linked folder under node. It finds the document id for uncPath, then looks for a
    ''' linked folder record (is_link and is_folder both 1) of this project whose parent is that
    ''' document. Only the first such row becomes a node. Its files are registered, and each
    ''' immediate subdirectory is added, registered and filled recursively in linked mode.
    ''' </summary>
    Private Sub fp_getlinkeddocInfo(ByVal uncPath As String, ByVal node As TreeNode)
        Try
            Dim lsDocId As String
            ' An unregistered folder yields an empty id, replaced with Guid.Empty so the parent_id
            ' comparison in the query still has a GUID literal.
            lsDocId = Document.gf_GetIdFromPath(uncPath, "")
            If lsDocId = "" Then
                lsDocId = Guid.Empty.ToString
            End If
            Dim lsql As String
            Dim lsPath As String
            lsql = "SELECT * FROM document WHERE is_link=1 AND is_folder=1 AND clc_project_id='" & Session("pid") &
                "' AND parent_id='" & lsDocId & "'"
            Dim dtb As New DataTable
            dtb = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsql)
            If dtb IsNot Nothing AndAlso dtb.Rows.Count > 0 Then
                ' The linked folder itself already has a record (that is how it was found), so
                ' only its contents are passed to the registration helpers.
                Dim lsRootDir As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(dtb.Rows(0)("file_unc_path")))
                Dim lsRootNode As New TreeNode(lsRootDir.Name)
                lsRootNode.Value = "folder" & "^^" & lsRootDir.FullName & "^" & lsRootDir.Name & "^" & lsRootDir.CreationTime & "^0"
                node.ChildNodes.Add(lsRootNode)
                fill_SubChildNodes(lsRootNode, lsRootDir.FullName.Replace("/", "\"))
                For Each childDir As DirectoryInfo In lsRootDir.GetDirectories
                    Dim ChildLinknode As New TreeNode(childDir.Name)
                    ChildLinknode.Value = "folder" & "^^" & childDir.FullName & "^" & childDir.Name & "^" & childDir.CreationTime & "^0"
                    lsRootNode.ChildNodes.Add(ChildLinknode)
                    fp_SaveLinkeddocs(childDir.Name, childDir.CreationTime, childDir.FullName.Replace("/", "\"), childDir.FullName.Replace("\" & childDir.Name, ""), "Folder")
                    fp_FillChildDirs(ChildLinknode, childDir.FullName & "\", True)
                    fill_SubChildNodes(ChildLinknode, childDir.FullName.Replace("/", "\"))
                    lsPath = childDir.FullName & childDir.Name & "\"
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Recursive folder builder below the first level. Each visible subdirectory gets a coloured
    ''' node and a check for linked folders beneath it, then the recursion continues. In linked mode
    ''' each folder is also registered and, after its subtree, its files are registered too.
    ''' </summary>
    Private Sub fp_FillChildDirs(ByVal node As TreeNode, ByVal fullpath As String, Optional ByVal IsLinkeddoc As Boolean = False)
        Try
            Dim dirInfo As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(fullpath))

            For Each directory1 As DirectoryInfo In dirInfo.GetDirectories
                Dim node1 As TreeNode
                If directory1.Attributes = (FileAttributes.Hidden Or FileAttributes.Directory) Or directory1.Attributes = FileAttributes.Hidden Then
                    Continue For
                End If

                node1 = New TreeNode(directory1.Name)
                ' Same green marking as FillChildNodes, based on whether dtDocumentIds lists the
                ' folder's full path.
                If ViewState("ShowDocColorScheme") = True Then
                    If Not CheckNodeIsSaved(node1, directory1.FullName, dtDocumentIds) Then
                        node1.Text = "<FONT COLOR='green'>" & directory1.Name & "</FONT>"
                    Else
                        node1.Text = directory1.Name
                    End If
                Else
                    node1.Text = directory1.Name
                End If
                node1.Value = "folder" & "^^" & directory1.FullName & "^" & directory1.Name & "^" & directory1.CreationTime & "^0"
                node.ChildNodes.Add(node1)

                If IsLinkeddoc Then
                    fp_SaveLinkeddocs(directory1.Name, directory1.CreationTime, directory1.FullName.Replace("/", "\"), directory1.FullName.Replace("\" & directory1.Name, ""), "Folder")
                End If

                ' Find Linked Child Dirs
                fp_getlinkeddocInfo(directory1.FullName.Replace("/", "\"), node1)

                ' The linked flag is passed down unchanged, so everything beneath a linked folder
                ' is registered as linked as well.
                If IsLinkeddoc Then
                    fp_FillChildDirs(node1, fullpath & directory1.Name & "\", True)
                Else
                    fp_FillChildDirs(node1, fullpath & directory1.Name & "\", False)
                End If

                ' Find SubFiles
                If IsLinkeddoc Then
                    fill_SubChildNodes(node1, directory1.FullName.Replace("/", "\"))
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Registers every file directly inside dirPath (no subdirectories) through fp_SaveLinkeddocs,
    ''' using the file's directory as the parent path. No tree nodes are attached for files.
    ''' </summary>
    Private Sub fill_SubChildNodes(ByVal node As TreeNode, ByVal dirPath As String)

        Try
            Dim dirInfo As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(dirPath))
            Dim lsDocId As String

            For Each fileItem As FileInfo In dirInfo.GetFiles
                Dim nodeFile As New TreeNode(fileItem.Name)
                nodeFile.Text = fileItem.Name
                nodeFile.Value = fileItem.FullName
                lsDocId = node.Value.Split("^")(2).Replace("/", "\")
                fp_SaveLinkeddocs(fileItem.Name, fileItem.CreationTime, fileItem.FullName.Replace("/", "\"), fileItem.FullName.Replace("\" & fileItem.Name, ""), "File")
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Many methods call this handler directly with Nothing arguments to reload the grid for the
    ''' current selection.
    ''' </summary>
    Protected Sub tvDocuments_SelectedNodeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvDocuments.SelectedNodeChanged
        fp_LoadSelectedDocuments()
    End Sub

    ''' <summary>
    ''' Toggles the whole-project view. Checking it rebuilds the tree and lists every document.
    ''' Unchecking it shows the selected folder's documents, or the empty header grid for the root
    ''' or no selection. The text filter is always switched off here because the two modes exclude
    ''' each other.
    ''' </summary>
    Protected Sub chkShowAll_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkShowAll.CheckedChanged
        Try
            chkUseFilter.Checked = False
            ' The tree is cleared before fp_PopulateRootLevel because that method always adds a
            ' new root node.
            If chkShowAll.Checked Then
                tvDocuments.Nodes.Clear()
                fp_PopulateRootLevel()
                fp_FillGrid()
                lblUnsavedNode.Visible = False
            Else
                If chkUseFilter.Checked Then
                    cmdFind_Click(Nothing, Nothing)
                Else
                    If tvDocuments.SelectedNode IsNot Nothing Then
                        If tvDocuments.Nodes(0).Selected Then
                            fp_FillGridSchemaOnly()
                        Else
                            fp_LoadSelectedDocuments()
                        End If
                    Else
                        fp_FillGridSchemaOnly()
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Creates a top-level folder named by hdnNewFolder under the project storage root. It exits
    ''' when nothing is selected, the name is blank or the folder already exists. Then it adds and
    ''' selects the node, creates the directory, refreshes the grid and registers the folder as a
    ''' document.
    ''' </summary>
    Protected Sub cmdAddRoot_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAddRoot.Click
        Try
            If tvDocuments.SelectedNode Is Nothing Then Exit Sub
            If hdnNewFolder.Value.Trim = "" Then Exit Sub

            ' StoragePathWin comes from Document.get_DocumentPath in Page_Load; the name is
            ' appended with no separator.
            Dim lsNewFolderPath As String = ViewState("StoragePathWin") & hdnNewFolder.Value.Trim
            If System.IO.Directory.Exists(TimeLockRegLic.ff_LocalPath(lsNewFolderPath)) Then Exit Sub

            ' The title is the part after the last "/" and the type key the part after the last
            ' "."; LastIndexOf returning -1 makes each Substring keep the whole string. For
            ' example, D:\Docs\P1\Plans has neither character, so the whole path is passed to
            ' gf_GetDocType.
            Dim lsDocTitle As String = lsNewFolderPath.Substring(lsNewFolderPath.LastIndexOf("/") + 1, lsNewFolderPath.Length - lsNewFolderPath.LastIndexOf("/") - 1)
            Dim lsFiletype As String = lsDocTitle.Substring(lsDocTitle.LastIndexOf(".") + 1, lsDocTitle.Length - lsDocTitle.LastIndexOf(".") - 1)
            lsFiletype = pref_document_type.gf_GetDocType(lsFiletype, True)

            Dim newUncnode As New TreeNode
            newUncnode.Text = hdnNewFolder.Value

            ' The node value keeps the path at index 2 of the "^" split, which is all later code
            ' reads from a new node.
            newUncnode.Value = "folder" & "^^" & _
            lsNewFolderPath & "^" & Now & "^0"

            tvDocuments.Nodes(0).ChildNodes.Add(newUncnode)
            newUncnode.Selected = True
            System.IO.Directory.CreateDirectory(TimeLockRegLic.ff_LocalPath(lsNewFolderPath))

            ' The directory has to exist before InsertDocument, which reads its creation and last
            ' write times.
            tvDocuments_SelectedNodeChanged("dummy", Nothing)

            ' Insert in database
            InsertDocument(lsNewFolderPath, lsFiletype)
            fp_checkTreehasNode()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Creates a subfolder named by hdnNewFolder under the selected folder. It requires a
    ''' selection, at least one folder under the root, a non-blank name and a folder that does not
    ''' exist yet. The parent document id is resolved from the selected node's path and passed to
    ''' InsertDocument through hdnParentID.
    ''' </summary>
    Protected Sub cmdAddChild_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAddChild.Click
        Try
            Dim oParent As System.Web.UI.WebControls.TreeNode
            oParent = tvDocuments.SelectedNode
            Dim lsParentID As String
            Dim lsNewFolderPath As String


            If tvDocuments.SelectedNode Is Nothing Then Exit Sub
            ' Adding a child requires the root to have at least one folder; top-level folders are
            ' created by cmdAddRoot_Click.
            If tvDocuments.Nodes(0).ChildNodes.Count <= 0 Then Exit Sub

            If hdnNewFolder.Value.Trim = "" Then Exit Sub

            ' "/" is used to join and is converted to "\" only after the existence test and the
            ' parent id lookup.
            lsNewFolderPath = tvDocuments.SelectedNode.Value.Split("^")(2) & "/" & hdnNewFolder.Value.Trim
            If System.IO.Directory.Exists(TimeLockRegLic.ff_LocalPath(lsNewFolderPath)) Then Exit Sub


            lsParentID = Document.gf_GetIdFromPath(tvDocuments.SelectedNode.Value.Split("^")(2), "")
            lsNewFolderPath = lsNewFolderPath.Replace("/", "\")

            Dim lsDocTitle As String = lsNewFolderPath.Substring(lsNewFolderPath.LastIndexOf("/") + 1, lsNewFolderPath.Length - lsNewFolderPath.LastIndexOf("/") - 1)
            Dim lsFiletype As String = lsDocTitle.Substring(lsDocTitle.LastIndexOf(".") + 1, lsDocTitle.Length - lsDocTitle.LastIndexOf(".") - 1)
            lsFiletype = pref_document_type.gf_GetDocType(lsFiletype, True)

            Dim newUncnode As New TreeNode
            newUncnode.Text = hdnNewFolder.Value


            ' The extra "^" before the time still leaves the path at index 2 when the value is
            ' split.
            newUncnode.Value = "folder" & "^^" & _
               lsNewFolderPath & "^^" & Now & "^0"

            tvDocuments.SelectedNode.ChildNodes.Add(newUncnode)
            newUncnode.Selected = True
            System.IO.Directory.CreateDirectory(TimeLockRegLic.ff_LocalPath(lsNewFolderPath))

            ' The string sender only marks a direct call; the handler ignores its arguments and
            ' reloads the grid for the new, empty folder.
            tvDocuments_SelectedNodeChanged("dummy", Nothing)

            ' Insert in database
            hdnParentID.Value = lsParentID
            ' InsertDocument takes its parent_id from hdnParentID, so the value has to be set
            ' immediately before this call.
            InsertDocument(lsNewFolderPath, lsFiletype)
            ' oParent was captured before the selection moved to the new node, so it is still the
            ' folder the child was added to.
            oParent.Expanded = True
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
    End Sub

    ''' <summary>
    ''' Registers a newly created folder as a document and links it to the project. Title and file
    ''' name come from hdnNewFolder, dates from the directory itself, the parent from hdnParentID
    ''' when set, and the icon and project folder from lookups. Errors are swallowed, so a failed
    ''' insert leaves the folder on disk unregistered, shown green.
    ''' </summary>
    Private Sub InsertDocument(ByVal uncpath As String, ByVal prefdoctypeid As String)
        Try
            Dim lDocument As New Document
            Dim doc_project As New document_project
            Dim lsql As String

            With lDocument
                .document_id = Guid.NewGuid
                .create_date = Date.Now
                ' File.GetLastWriteTime and GetCreationTime read the directory, so it must already
                ' exist on disk.
                .modify_date = AOCulture.gf_ConvertToSystemDate(File.GetLastWriteTime(TimeLockRegLic.ff_LocalPath(uncpath)))
                .document_date = AOCulture.gf_ConvertToSystemDate(File.GetCreationTime(TimeLockRegLic.ff_LocalPath(uncpath)))
                .pref_document_type_id = Guid.Parse(prefdoctypeid)
                .title = hdnNewFolder.Value
                .ol_client_id = 1
                .clc_file_type_id = Guid.Parse(prefdoctypeid)
                .clc_file_type = "Folder"

                .created_by_id = Guid.Parse(Session("gs_user_id"))
                .modified_by_id = Guid.Parse(Session("gs_user_id"))
                .clc_project_number = Session("pnum")
                .clc_project_name = Session("pname")
                .clc_project_id = Guid.Parse(Session("pid"))
                ' hdnParentID is set by cmdAddChild_Click or fp_LoadSelectedDocuments. Empty means
                ' the folder is stored without a parent.
                If hdnParentID.Value <> "" Then .parent_id = Guid.Parse(hdnParentID.Value)
                lsql = "SELECT  clc_image_scaled from pref_document_type where pref_document_type_id='" & .clc_file_type_id.ToString() & "';"
                .clc_file_type_icon = gf_ExecuteQueryScalar(lsql, HttpContext.Current.Session("cnGlobal"))
                .clc_project_name_full = .clc_project_number & ": " & .clc_project_name
                .document_status = "Active"
                .doc_path = uncpath
                .is_folder = 1
                .file_name = hdnNewFolder.Value

                ' The project's folder value is copied onto the document; paths are stored as
                ' given, in backslash form.
                lsql = "SELECT  folder from project where project_id='" & Session("pid") & "';"
                .clc_project_folder = gf_ExecuteQueryScalar(lsql, HttpContext.Current.Session("cnGlobal"))
                .file_storage_structure = uncpath
                .file_unc_path = uncpath
                .Insert_document()
            End With

            With doc_project
                .document_project_id = Guid.NewGuid
                .document_id = lDocument.document_id
                .ol_client_id = 1
                .project_id = lDocument.clc_project_id
                .Insert_document_project()
            End With
            lblUnsavedNode.Visible = False
        Catch ex As Exception

        End Try
    End Sub

    Protected Sub lnkbtnDeleteDocTemplate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkbtnDeleteDocTemplate.Click
        delete_DocTemplate()

    End Sub

    ''' <summary>
    ''' Handles the Update command that grid_ItemDataBound sets on unregistered-file rows: it
    ''' registers the file as a document under the folder selected in the tree. In "show all" or
    ''' filter mode, the file's folder is selected first. A folder without a record gets an alert
    ''' instead, since the new row needs its parent's document id.
    ''' </summary>
    Private Sub grid_ItemCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles grid.ItemCommand
        Try
            If e.CommandName = "Update" Then
                If chkShowAll.Checked Or chkUseFilter.Checked Then
                    fpSelectFileParent(e.Item.Cells(1).Text)
                End If

                ' The selected folder must be in dtDocumentIds. Otherwise the parent_id lookup
                ' below would return nothing, so the user is told to save the folder first.
                If CheckNodeIsSaved(tvDocuments.SelectedNode, tvDocuments.SelectedNode.Value.Split("^")(2).Replace("/", "\"), dtDocumentIds) = False Then
                    ScriptManager.RegisterStartupScript(Page, Me.GetType(), "ShowMsg", "alert('Selected document cannot be saved. Save its parent in left side first');", True)
                    Exit Sub
                End If

                Dim Document As New Document()
                Dim doc_project As New document_project
                Dim lsql As String
                With Document
                    .document_id = Guid.NewGuid()
                    .create_date = Date.Now
                    .modify_date = AOCulture.gf_ConvertToSystemDate(File.GetLastWriteTime(TimeLockRegLic.ff_LocalPath(e.Item.Cells(1).Text)))
                    .document_date = AOCulture.gf_ConvertToSystemDate(CType(e.Item.FindControl("lbldocdate"), Label).Text)
                    .last_viewed_by_id = Guid.Parse(Session("gs_user_id"))
                    .last_viewed_date = Date.Now

                    Dim pFilename As String
                    pFilename = CType(e.Item.FindControl("hdnfileTitle"), HiddenField).Value

                    Dim lsExt As String
                    ' The extension is the text after the last dot, and the title drops it with
                    ' its dot. For example, "report.v2.pdf" gives extension "pdf" and title
                    ' "report.v2".
                    lsExt = pFilename.Substring(pFilename.LastIndexOf(".") + 1)

                    Dim pDocTypeID As String
                    pDocTypeID = pref_document_type.gf_GetDocType(lsExt, False)

                    lsql = "SELECT  pref_document_type_id,ext_type,clc_image_scaled from pref_document_type where pref_document_type_id='" & pDocTypeID & "';"
                    Dim Ds As DataTable
                    Ds = New DataTable
                    Ds = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsql)
                    If Ds IsNot Nothing Then
                        .pref_document_type_id = Ds.Rows(0)("pref_document_type_id")
                        .clc_file_type_icon = Ds.Rows(0)("clc_image_scaled")
                        .clc_file_type_id = .pref_document_type_id
                        .clc_file_type = Ds.Rows(0)("ext_type")
                    End If

                    .title = If(lsExt = "", pFilename, pFilename.Substring(0, pFilename.Length - lsExt.Length - 1))
                    .ol_client_id = 1
                    .created_by_id = Guid.Parse(Session("gs_user_id"))
                    .modified_by_id = Guid.Parse(Session("gs_user_id"))
                    .clc_project_number = Session("pnum")
                    .clc_project_name = Session("pname")
                    .clc_project_id = Guid.Parse(Session("pid"))

                    ' Guid.Parse throws when no parent row exists; the outer Catch then skips the
                    ' insert and the refresh.
                    lsql = "SELECT  document_id from document where file_unc_path='" & tvDocuments.SelectedNode.Value.Split("^")(2).Replace("/", "\").Replace("'", "''") & "' AND clc_project_id='" & Session("pid") & "';"
                    .parent_id = Guid.Parse(gf_ExecuteQueryScalar(lsql, HttpContext.Current.Session("cnGlobal")).ToString())

                    .clc_project_name_full = .clc_project_number & ": " & .clc_project_name
                    .document_status = "Active"
                    .doc_path = e.Item.Cells(1).Text
                    .file_name = CType(e.Item.FindControl("lblFileTitle"), Label).Text

                    lsql = "SELECT  folder from project where project_id='" & Session("pid") & "';"
                    .clc_project_folder = gf_ExecuteQueryScalar(lsql, HttpContext.Current.Session("cnGlobal"))
                    .file_storage_structure = e.Item.Cells(1).Text
                    .file_unc_path = e.Item.Cells(1).Text
                    Dim lsFileExt As String = System.IO.Path.GetExtension(.file_unc_path)
                    .clc_file_ext = lsFileExt
                    .Insert_document()
                End With

                With doc_project
                    .document_project_id = Guid.NewGuid
                    .document_id = Document.document_id
                    .ol_client_id = 1
                    .project_id = Document.clc_project_id
                    .Insert_document_project()
                End With

                ' The grid is refreshed so the saved file shows as a normal row, filtered or not
                ' according to the current mode.
                If tvDocuments.SelectedNode IsNot Nothing Then
                    If chkUseFilter.Checked Then
                        ff_HandleFilters()
                    Else
                        fp_FillGrid()
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Selects the tree node whose stored path equals the directory of pPath, searching top-level
    ''' folders first and then their subtrees through fpSelectFileSubNodesParent. If nothing
    ''' matches, the selection is left as it was.
    ''' </summary>
    Private Sub fpSelectFileParent(ByVal pPath As String)
        Try

            ' For example, D:\Docs\P1\A\f.pdf gives D:\Docs\P1\A, which is compared with index 2
            ' of each node value after "/" is replaced by "\".
            Dim lsFolderPath As String = System.IO.Path.GetDirectoryName(pPath)

            For Each lNode As TreeNode In tvDocuments.Nodes(0).ChildNodes
                If lNode.Value.Split("^")(2).Replace("/", "\") = lsFolderPath Then
                    lNode.Selected = True
                    Exit For
                Else
                    fpSelectFileSubNodesParent(lsFolderPath, lNode)
                End If
            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Recursive search over one subtree. Exit For only ends the level where the match was found.
    ''' </summary>
    Private Sub fpSelectFileSubNodesParent(ByVal pPath As String, ByVal tnode As TreeNode)

        Try

            For Each lNode As TreeNode In tnode.ChildNodes
                If lNode.Value.Split("^")(2).Replace("/", "\") = pPath Then
                    lNode.Selected = True
                    Exit For
                Else
                    fpSelectFileSubNodesParent(pPath, lNode)
                End If
            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Registers the selected tree folder as a Folder-type document linked to the project, using
    ''' the node text as title and file name and the node's path as doc_path, storage structure and
    ''' file_unc_path. It runs only from lnkSaveNode_Click, after that handler has checked that the
    ''' folder is not registered yet.
    ''' </summary>
    Private Sub InsertUnsavedNode()
        Try
            Dim Document As New Document
            Dim doc_project As New document_project

            ' Insert document
            Dim lsql As String
            With Document
                .document_id = Guid.NewGuid
                .create_date = Date.Now
                .modify_date = Date.Now
                .document_date = Date.Now
                ' The Folder type row must exist, because Rows(0) is read without a count check;
                ' if it does not, the Catch skips both inserts.
                Dim lsDocType As String = pref_document_type.gf_GetDocType("Folder", True)

                lsql = "SELECT pref_document_type_id,ext_type,clc_image_scaled from pref_document_type where pref_document_type_id='" & lsDocType & "';"

                Dim Ds As DataTable
                Ds = New DataTable
                Ds = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsql)
                .pref_document_type_id = Ds.Rows(0)("pref_document_type_id")
                .clc_file_type_icon = Ds.Rows(0)("clc_image_scaled")
                .title = tvDocuments.SelectedNode.Text
                .ol_client_id = 1
                .clc_file_type_id = .pref_document_type_id
                .clc_file_type = Ds.Rows(0)("ext_type")

                .created_by_id = Guid.Parse(Session("gs_user_id"))
                .modified_by_id = Guid.Parse(Session("gs_user_id"))
                .clc_project_number = Session("pnum")
                .clc_project_name = Session("pname")
                .clc_project_id = Guid.Parse(Session("pid"))
                lsql = "SELECT  document_id from document where file_unc_path='" & tvDocuments.SelectedNode.Value.Split("^")(2).Replace("/", "\").Replace("'", "''") & "';"
                lsql = gf_ExecuteQueryScalar(lsql, HttpContext.Current.Session("cnGlobal"))
                If lsql <> "" Then
                    .parent_id = Guid.Parse(lsql)
                End If
                .clc_project_name_full = .clc_project_number & ": " & .clc_project_name
                .document_status = "Active"
                .doc_path = tvDocuments.SelectedNode.Value.Split("^")(2).Replace("/", "\")
                .file_name = .title
                lsql = "SELECT  folder from project where project_id='" & Session("pid") & "';"
                .clc_project_folder = gf_ExecuteQueryScalar(lsql, HttpContext.Current.Session("cnGlobal"))
                .file_storage_structure = tvDocuments.SelectedNode.Value.Split("^")(2).Replace("/", "\")
                .file_unc_path = tvDocuments.SelectedNode.Value.Split("^")(2).Replace("/", "\")

                .Insert_document()
            End With

            With doc_project
                .document_project_id = Guid.NewGuid
                .document_id = Document.document_id
                .ol_client_id = 1
                .project_id = Document.clc_project_id
                .Insert_document_project()
            End With

        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Saves the selected, unregistered, non-root folder. Afterwards the green FONT markup is
    ''' stripped from the node text and the grid is reloaded, so the folder's files are listed
    ''' against its new id.
    ''' </summary>
    Protected Sub lnkSaveNode_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkSaveNode.Click
        Try
            If tvDocuments.SelectedNode IsNot Nothing Then
                If tvDocuments.SelectedNode.Text <> "Project Documents" Then
                    If CheckNodeIsSaved(tvDocuments.SelectedNode, tvDocuments.SelectedNode.Value.Split("^")(2).Replace("/", "\"), dtDocumentIds) = False Then
                        InsertUnsavedNode()
                        With tvDocuments.SelectedNode
                            ' These are exactly the tags FillChildNodes, fp_FillChildDirs and the
                            ' filter-tree builders wrap around unregistered folder names.
                            .Text = tvDocuments.SelectedNode.Text.Replace("<FONT COLOR='green'>", "")
                            .Text = tvDocuments.SelectedNode.Text.Replace("</FONT>", "")
                        End With

                        fp_LoadSelectedDocuments()
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets "show all" without raising its change handler, so the tree is not rebuilt here; only
    ''' the grid is refilled with the whole project.
    ''' </summary>
    Protected Sub lnkViewAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkViewAll.Click
        chkShowAll.Checked = True
        fp_FillGrid()
    End Sub

    ''' <summary>
    ''' Switches the in-memory filter on or off. "Show all" is cleared first because
    ''' ff_HandleFilters gives it priority, and the new state is saved in Session for the next
    ''' visit.
    ''' </summary>
    Protected Sub chkUseFilter_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkUseFilter.CheckedChanged
        Try
            chkShowAll.Checked = False
            ff_HandleFilters()
            Session("Doc_chkUseFilter") = chkUseFilter.Checked
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Saves the chosen type, and re-runs the filter at once only when filtering is enabled.
    ''' </summary>
    Protected Sub ddlTypeFilter_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlTypeFilter.SelectedIndexChanged
        Session("Doc_ddlTypeFilter") = ddlTypeFilter.SelectedValue
        If chkUseFilter.Checked Then
            cmdFind_Click(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Applies the title, description and type filter. With "show all" it just refills the grid.
    ''' With filtering off it rebuilds the tree and shows the empty grid. Otherwise it gets the
    ''' whole-project table from fp_FillGrid, filters it with a DataView RowFilter, binds the view,
    ''' caches the result for paging and sorting, and rebuilds the tree to show only folders that
    ''' hold matches.
    ''' </summary>
    Private Sub ff_HandleFilters()
        Dim ldtbResult As DataTable
        Dim strfilterValueMain As String
        Dim dvfilter As DataView
        Try
            ' "Show all" takes precedence over the filter.
            If chkShowAll.Checked Then
                fp_FillGrid()
                Exit Sub
            End If
            If Not chkUseFilter.Checked Then
                tvDocuments.Nodes.Clear()
                fp_PopulateRootLevel()
                If chkShowAll.Checked Then
                    fp_FillGrid()
                    Exit Sub
                End If
                fp_FillGridSchemaOnly()
                Exit Sub
            Else
                ' The tree is rebuilt in full before filtering, because fp_FillGrid walks every
                ' folder node to add unregistered files; the filtered tree from an earlier run
                ' would hide some folders.
                tvDocuments.Nodes.Clear()
                fp_PopulateRootLevel()
                fp_FillGridSchemaOnly()
            End If

            ldtbResult = New DataTable
            ' The caller tag makes fp_FillGrid return the data without binding it or resetting the
            ' filter.
            ldtbResult = fp_FillGrid("ff_HandleFilters")
            dvfilter = New DataView(ldtbResult)

            If ldtbResult Is Nothing Then
                Exit Sub
            End If

            ' Builds the DataView filter. For example, title "Plan", contains "draft", operator OR
            ' and type PDF give Title LIKE 'Plan%' OR Description LIKE 'draft%' AND clc_file_type
            ' LIKE 'PDF%', where AND binds before OR. The operator's selected value is inserted as
            ' is, and quotes in typed text are doubled.
            If txtTitle.Text.Trim <> String.Empty Then
                strfilterValueMain = "Title LIKE '" & txtTitle.Text.Trim.Replace("'", "''") & "%'"
                If txtContains.Text.Trim <> String.Empty Then
                    strfilterValueMain += " " & ddlOperator.Text
                End If
            End If
            If txtContains.Text.Trim <> String.Empty Then
                strfilterValueMain += " Description LIKE '" & txtContains.Text.Trim.Replace("'", "''") & "%'"
            End If

            ' The type clause is joined with AND whenever a title or description clause exists.
            ' The type clause compares the item's text, not its id.
            If strfilterValueMain <> "" AndAlso ddlTypeFilter.Text <> String.Empty Then
                strfilterValueMain += " AND "
            End If

            If ddlTypeFilter.Text <> String.Empty Then
                strfilterValueMain += " clc_file_type LIKE '" & ddlTypeFilter.SelectedItem.Text & "%'"
            End If
            ' The expression is also kept in Session("DocFilter"), and cleared there when there is
            ' no criterion.
            If strfilterValueMain <> "" Then
                dvfilter.RowFilter = strfilterValueMain

                Session("DocFilter") = strfilterValueMain
            Else
                Session("DocFilter") = Nothing
            End If

            ' Filtering with no criteria shows an empty tree and grid rather than every document.
            If strfilterValueMain = Nothing Then
                tvDocuments.Nodes(0).ChildNodes.Clear()
                fp_FillGridSchemaOnly()
            Else
                If IsNothing(ldtbResult) Or ldtbResult.Rows.Count = 0 Then
                    grid.AllowPaging = False
                Else
                    grid.PageSize = Integer.Parse(ddrowsel.SelectedValue)
                    grid.AllowPaging = True
                    fp_handleGridPaging(ldtbResult.Rows.Count)
                End If
                ' The grid is bound to the DataView before ff_getTreeNodes, which reads
                ' grid.DataSource as a DataView to find the matching paths.
                grid.DataSource = dvfilter
                grid.DataBind()

                ' ToTable copies only the rows that pass the filter. Paging and sorting rebind
                ' this copy instead of querying again.
                Me.ViewState("gridFilteredDatasource") = dvfilter.ToTable()
                ff_getTreeNodes()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the root's children with only the folders that contain matching files, read from
    ''' the grid's current DataView. For each match it takes the file's directory and lets
    ''' fp_findParentNodes add the chain from the top-level project folder down to it. An empty
    ''' result leaves just the root.
    ''' </summary>
    Private Sub ff_getTreeNodes()
        Try
            Dim ii As Integer
            Dim liNodeCount As Integer
            Dim lsFilePath As String
            Dim dirInfo As DirectoryInfo
            Dim lFileFullnames As New List(Of String)
            Dim topnode As New TreeNode("Project Documents")
            Dim ltreeNodes As New List(Of TreeNode)
            ' The cast assumes ff_HandleFilters has just bound a DataView; any other source type
            ' ends the method through the Catch.
            For Each row As DataRow In CType(grid.DataSource, DataView).ToTable().Rows
                lFileFullnames.Add(row.Item("file_unc_path").ToString.Replace("/", "\"))
            Next
            liNodeCount = tvDocuments.Nodes(0).ChildNodes.Count - 1
            If lFileFullnames.Count < 1 Then
                tvDocuments.Nodes(0).ChildNodes.Clear()
                Exit Sub
            Else
                ' Children are cleared before rebuilding, and treeNodeAdded, which starts empty
                ' for this request, prevents the same folder text being added twice.
                tvDocuments.Nodes(0).ChildNodes.Clear()
                For ii = 0 To lFileFullnames.Count - 1
                    If lFileFullnames.Item(ii).ToString = "" Then
                        Continue For
                    End If
                    Dim parentDir As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(lFileFullnames.Item(ii)))
                    Dim sFileParentPath = parentDir.Parent.FullName
                    lsFilePath = lFileFullnames.Item(ii)
                    ' Cuts the file name at the last backslash. For example, D:\Docs\P1\A\B\f.pdf
                    ' gives D:\Docs\P1\A\B.
                    lsFilePath = lsFilePath.Remove(lsFilePath.LastIndexOf("\"))
                    dirInfo = New DirectoryInfo(TimeLockRegLic.ff_LocalPath(lsFilePath))
                    If dirInfo.Exists Then
                        Dim newNode As New TreeNode(dirInfo.Name)
                        newNode.Text = dirInfo.Name
                        newNode.Value = "folder" & "^^" & dirInfo.FullName & "^" & dirInfo.Name & "^" & dirInfo.CreationTime & "^0"
                        ' fp_findParentNodes adds the top-level folder and the path to this
                        ' directory. The directory node itself is only added here when the root
                        ' still has no children.
                        fp_findParentNodes(newNode, dirInfo.FullName)

                        ' The added text is written into treeNodeAdded so fp_findParentNodes will
                        ' not add the same folder again.
                        If tvDocuments.Nodes(0).ChildNodes.Count = 0 Then
                            tvDocuments.Nodes(0).ChildNodes.Add(newNode)
                            treeNodeAdded = newNode.Text
                        End If
                    End If
                Next

                ' Add email nodes
                If ddlTypeFilter.SelectedItem.Text = "EMail" Then
                    ' When filtering for e-mails, a plain "Emails" node is added and selected,
                    ' because e-mail rows have no folder of their own to show.
                    Dim newNode As New TreeNode("Emails")
                    tvDocuments.Nodes(0).ChildNodes.Add(newNode)
                    newNode.Selected = True
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds the tree path for one directory of a matching file. It splits uncPath on "\" and
    ''' stops at the segment containing the project number (Session("pnum")). The next segment is
    ''' the top-level project folder. That folder becomes a root child, and the subfolders whose
    ''' names occur in uncPath are added under it through fpChildNodes.
    ''' </summary>
    Private Sub fp_findParentNodes(ByVal tnode As TreeNode, ByVal uncPath As String)
        Try
            Dim lsSourceUncPath As String = uncPath
            ' Paths that do not contain the project number are ignored, which keeps folders
            ' outside the project's storage out of the filtered tree.
            If uncPath.Contains(Session("pnum")) Then
                Dim lsDirectoryInfo As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(uncPath))
                If Directory.Exists(TimeLockRegLic.ff_LocalPath(uncPath)) Then
                    Dim newNode As New TreeNode(lsDirectoryInfo.FullName)
                    If ViewState("ShowDocColorScheme") = True Then
                        If Not CheckNodeIsSaved(newNode, lsDirectoryInfo.FullName, dtDocumentIds) Then
                            newNode.Text = "<FONT COLOR='green'>" & lsDirectoryInfo.Name & "</FONT>"
                        Else
                            newNode.Text = lsDirectoryInfo.Name
                        End If
                    Else
                        newNode.Text = lsDirectoryInfo.Name
                    End If

                    Dim lsParent As String()
                    Dim lsAddPath As String = ""
                    ' Worked example with project number P1 and uncPath D:\Docs\P1\A\B. The
                    ' segments are D:, Docs, P1, A, B. At P1 the prefix is D:\Docs\P1\ and the
                    ' next segment is A. Since A is not tnode.Text (B), the prefix becomes
                    ' D:\Docs\P1\A, node A is added, B is added under it, and fpChildNodes
                    ' continues below B.
                    lsParent = uncPath.Split("\")
                    For i As Integer = 0 To lsParent.Length - 1
                        If lsParent(i).ToString <> "" Then
                            lsAddPath = lsAddPath & lsParent(i).ToString & "\"
                            ' The test is a substring match, so any segment containing the project
                            ' number is treated as the project folder.
                            If lsParent(i).ToString.Contains(Session("pnum")) = True Then
                                Dim lsParentname As String = lsParent(i + 1).ToString
                                ' When the next segment is the directory itself, it is a top-level
                                ' folder and is added directly under the root.
                                If lsParentname = tnode.Text Then
                                    newNode.Value = "folder" & "^^" & lsDirectoryInfo.FullName & "^" & lsDirectoryInfo.Name & "^" & lsDirectoryInfo.CreationTime & "^0"
                                    If treeNodeAdded.Contains(newNode.Text) = False Then
                                        tvDocuments.Nodes(0).ChildNodes.Add(newNode)
                                        treeNodeAdded &= "|" & tnode.Text
                                    End If
                                Else
                                    lsAddPath = lsAddPath & lsParentname
                                    ' Empty segments are skipped while joining, which drops the
                                    ' leading "\\" of a share path; it is put back so the
                                    ' DirectoryInfo points at the same share.
                                    If uncPath.StartsWith("\\") AndAlso Not lsAddPath.StartsWith("\\") Then
                                        lsAddPath = "\\" + lsAddPath
                                    End If
                                    Dim lsNewAddPath As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(lsAddPath))
                                    If lsNewAddPath.Exists Then
                                        Dim newNodeptr As New TreeNode
                                        If ViewState("ShowDocColorScheme") = True Then
                                            If Not CheckNodeIsSaved(newNodeptr, lsNewAddPath.FullName, dtDocumentIds) Then
                                                newNodeptr.Text = "<FONT COLOR='green'>" & lsNewAddPath.Name & "</FONT>"
                                            Else
                                                newNodeptr.Text = lsNewAddPath.Name
                                            End If
                                        Else
                                            newNodeptr.Text = lsNewAddPath.Name
                                        End If
                                        newNodeptr.Value = "folder" & "^^" & lsNewAddPath.FullName & "^" & lsNewAddPath.Name & "^" & lsNewAddPath.CreationTime & "^0"
                                        ' Deduplication is by node text, which includes the FONT
                                        ' markup when green marking is on.
                                        If treeNodeAdded.Contains(newNodeptr.Text) = False Then
                                            tvDocuments.Nodes(0).ChildNodes.Add(newNodeptr)
                                            treeNodeAdded &= "|" & newNodeptr.Text
                                        End If
                                        ' Try for Child Nodes
                                        Dim subDir As DirectoryInfo() = lsNewAddPath.GetDirectories()
                                        ' Only subfolders whose names appear somewhere in uncPath
                                        ' are followed, so the tree shows the path to the match
                                        ' and not its siblings.
                                        For Each childdir As DirectoryInfo In subDir
                                            If uncPath.Contains(childdir.Name) Then
                                                Dim newNodeChild As New TreeNode(childdir.FullName)
                                                If ViewState("ShowDocColorScheme") = True Then
                                                    If Not CheckNodeIsSaved(newNodeChild, childdir.FullName, dtDocumentIds) Then
                                                        newNodeChild.Text = "<FONT COLOR='green'>" & childdir.Name & "</FONT>"
                                                    Else
                                                        newNodeChild.Text = childdir.Name
                                                    End If
                                                Else
                                                    newNodeChild.Text = childdir.Name
                                                End If
                                                newNodeChild.Value = "folder" & "^^" & childdir.FullName & "^" & childdir.Name & "^" & childdir.CreationTime & "^0"
                                                If treeNodeAdded.Contains(newNodeChild.Text) = False Then


                                                    ' With a text criterion the child goes straight
                                                    ' under the new top-level node. Otherwise it is
                                                    ' attached to whichever existing root child has the
                                                    ' same value, which may be a node added by an
                                                    ' earlier match.
                                                    If txtTitle.Text.Trim <> "" Or txtContains.Text.Trim <> "" Then 'Append only matched noded
                                                        newNodeptr.ChildNodes.Add(newNodeChild)
                                                        treeNodeAdded &= "|" & newNodeChild.Text
                                                        ' Find Child Dirs
                                                        fpChildNodes(uncPath, childdir.FullName, newNodeChild)
                                                    Else
                                                        'ADD all matching parentnodes
                                                        For Each childTreeNode As TreeNode In tvDocuments.Nodes(0).ChildNodes
                                                            If childTreeNode.Value = newNodeptr.Value Then
                                                                childTreeNode.ChildNodes.Add(newNodeChild)
                                                                treeNodeAdded &= "|" & newNodeChild.Text
                                                                ' Find Child Dirs
                                                                fpChildNodes(uncPath, childdir.FullName, newNodeChild)
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    Next

                End If

            End If

        Catch Ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Recursive step of the filtered tree: adds each subdirectory of pNodePath whose name occurs
    ''' in uncPath under pNode, coloured like the other builders, and keeps descending. As in
    ''' fp_findParentNodes, the name test is a substring test on the whole path.
    ''' </summary>
    Private Sub fpChildNodes(ByVal uncPath As String, ByVal pNodePath As String, ByVal pNode As TreeNode)
        Try

            Dim rootdir As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(pNodePath))
            For Each child In rootdir.GetDirectories
                If uncPath.Contains(child.Name) Then
                    Dim newNodeChild As New TreeNode(child.FullName)
                    If ViewState("ShowDocColorScheme") = True Then
                        If Not CheckNodeIsSaved(newNodeChild, child.FullName, dtDocumentIds) Then
                            newNodeChild.Text = "<FONT COLOR='green'>" & child.Name & "</FONT>"
                        Else
                            newNodeChild.Text = child.Name
                        End If
                    Else
                        newNodeChild.Text = child.Name
                    End If
                    newNodeChild.Value = "folder" & "^^" & child.FullName & "^" & child.Name & "^" & child.CreationTime & "^0"
                    ' A folder already in treeNodeAdded is not attached again, but its
                    ' subdirectories are still searched.
                    If treeNodeAdded.Contains(newNodeChild.Text) = False Then
                        treeNodeAdded &= "|" & newNodeChild.Text
                        pNode.ChildNodes.Add(newNodeChild)
                    End If
                    fpChildNodes(uncPath, child.FullName, newNodeChild)
                End If

            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Removes top-level folder nodes whose stored path (index 2) is not in sKeepNodes. The loop
    ''' bound is lowered after each removal so the index never runs past the shrinking collection.
    ''' </summary>
    Private Sub fp_RemoveRestNodes(ByVal pNode As TreeNode, ByVal sKeepNodes As List(Of String))

        Try
            Dim liCount As String = tvDocuments.Nodes(0).ChildNodes.Count - 1
            For ii As Integer = 0 To liCount
                If ii > liCount Then
                    Exit Sub
                End If
                If Not sKeepNodes.Contains(tvDocuments.Nodes(0).ChildNodes.Item(ii).Value.Split("^")(2)) Then
                    tvDocuments.Nodes(0).ChildNodes.Remove(tvDocuments.Nodes(0).ChildNodes.Item(ii))
                    liCount -= 1
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The Find button re-applies the filter with the current inputs.
    ''' </summary>
    Private Sub cmdFind_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdFind.Click
        ff_HandleFilters()
    End Sub

    ''' <summary>
    ''' Creates one project folder and its document and document_project rows from a template row,
    ''' returning the new document id, or Nothing on any error. When no path is given, it is built
    ''' as the project root plus file_title for a template without parent, or the parent's path plus
    ''' "\" plus file_title, falling back to the project root when that lookup is empty. The
    ''' directory is created if it is missing.
    ''' </summary>
    Private Function ff_AddTemplatesDocs(ByVal pPhysicalPath As String, ByVal dRow As DataRow, Optional ByVal pParentId As String = "") As String
        Dim lsDocId As String
        Try
            Dim Document As New Document
            Dim doc_project As New document_project

            Dim parentid As String
            parentid = dRow("parent_id").ToString
            Dim lsTempPath As String

            ' Example: with root D:\Docs\P1\ and title Plans, a template without a parent gives
            ' D:\Docs\P1\Plans. The project root is appended to with no separator, unlike the
            ' parent branch.
            If pPhysicalPath = "" Then
                If parentid = "" Then
                    lsTempPath = Document.get_DocumentPath(Session("pid"), 0)
                    pPhysicalPath = lsTempPath & dRow("file_title").ToString
                Else

                    lsTempPath = Document.getdocFileUNCPath(parentid, True, Session("pid"))

                    If lsTempPath <> "" Then
                        pPhysicalPath = lsTempPath & "\" & dRow("file_title").ToString
                    Else
                        lsTempPath = Document.get_DocumentPath(Session("pid"), 0)
                        pPhysicalPath = lsTempPath & dRow("file_title").ToString
                    End If
                End If
            End If

            Dim lsFileType As String
            With Document
                ' The directory is created before the insert, so a failed CreateDirectory skips
                ' the rows through the Catch.
                If pPhysicalPath <> "" Then
                    If Not Directory.Exists(TimeLockRegLic.ff_LocalPath(pPhysicalPath)) Then
                        Directory.CreateDirectory(TimeLockRegLic.ff_LocalPath(pPhysicalPath))
                    End If
                End If

                .document_id = Guid.NewGuid()
                .create_date = dRow("create_date")
                .modify_date = dRow("modify_date")
                .document_date = dRow("create_date")
                lsFileType = pref_document_type.gf_GetDocType("", True) 'Folders

                .is_folder = 1
                .clc_file_type = "Folder"

                If lsFileType <> String.Empty Then
                    .pref_document_type_id = Guid.Parse(lsFileType)
                End If


                ' Storing pref_document_template_id on the document is what makes
                ' fp_getDocumentTemplates leave this template out of the dropdown afterwards.
                .pref_document_template_id = dRow("pref_document_template_id")
                .description = dRow("file_description").ToString
                .title = dRow("file_title").ToString
                .sort_order = dRow("sort_order")
                .ol_client_id = dRow("ol_client_id")
                .created_by_id = Guid.Parse(Session("gs_user_id"))
                .modified_by_id = Guid.Parse(Session("gs_user_id"))
                .clc_project_id = Guid.Parse(Session("pid"))
                .document_status = "Active"
                .doc_path = dRow("file_path_pc")
                .file_name = dRow("file_name")
                .file_unc_path = pPhysicalPath

                If parentid <> "" Then
                    .parent_id = Guid.Parse(parentid)
                End If
                If Directory.Exists(TimeLockRegLic.ff_LocalPath(lsTempPath)) AndAlso Not Directory.Exists(TimeLockRegLic.ff_LocalPath(pPhysicalPath)) Then
                    Directory.CreateDirectory(TimeLockRegLic.ff_LocalPath(pPhysicalPath))
                End If
                ' An explicit parent document id from the caller wins over the template row's
                ' parent_id set above.
                If pParentId <> "" Then
                    .parent_id = Guid.Parse(pParentId)
                End If
                .Insert_document()
            End With

            With doc_project
                .document_project_id = Guid.NewGuid()
                .document_id = Document.document_id
                .project_id = Guid.Parse(Session("pid"))
                .ol_client_id = 1
                .Insert_document_project()
            End With

            lsDocId = Document.document_id.ToString
        Catch ex As Exception
        End Try
        ' lsDocId stays Nothing when anything above throws; callers test the result against
        ' String.Empty or "", which Nothing equals under VB comparison.
        Return lsDocId
    End Function

    ''' <summary>
    ''' Sorting is delegated so the same code can also be reached without a grid event.
    ''' </summary>
    Private Sub grid_SortCommand(ByVal source As Object, ByVal e As DataGridSortCommandEventArgs) Handles grid.SortCommand
        fp_Sort(e)
    End Sub



    Protected Sub btnProjectFolderOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnProjectFolderOk.Click
        fp_SetProjectFolderPath()
    End Sub

    ''' <summary>
    ''' Registers every folder and file under the project folder that is not yet recorded, then
    ''' rebuilds the tree; the grid is only refilled in "show all" mode.
    ''' </summary>
    Protected Sub lnkSaveAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSaveAll.Click
        Dim pPath As String
        pPath = Document.get_DocumentPath(Session("pid"), 0)
        ' dtDocumentIds is not reloaded after the inserts, so saved-state checks keep using the
        ' list read at Page_Load until the next request.
        fp_GetAllDocuments(pPath)

        tvDocuments.Nodes.Clear()
        fp_PopulateRootLevel()
        If chkShowAll.Checked Then
            fp_FillGrid()
            Exit Sub
        End If
    End Sub


    ''' <summary>
    ''' Points the project at a custom folder taken from hdnProjectFolderPath. Only paths beginning
    ''' with "\\" are accepted. The database and the template list are updated only when the folder
    ''' exists, but the tree is rebuilt for any accepted path.
    ''' </summary>
    Private Sub fp_SetProjectFolderPath()
        Try
            Dim lsPath As String = hdnProjectFolderPath.Value
            If lsPath <> "" Then
                If Not lsPath.StartsWith("\\") Then
                    Exit Sub
                End If
                If Directory.Exists(TimeLockRegLic.ff_LocalPath(lsPath)) Then
                    Document.gf_UpdateProjectCustomFolderPath(Session("pid"), lsPath)
                    fp_getDocumentTemplates()
                End If

                tvDocuments.Nodes.Clear()
                fp_PopulateRootLevel()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Any exception in the folder walk ends it at that point; rows already inserted stay in place.
    ''' </summary>
    Private Sub fp_GetAllDocuments(ByVal pPath As String)
        Try
            fp_GetPhysicalParentFolders(pPath)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Walks the project folder parent-first: each top-level folder is saved, then its subfolders
    ''' recursively, then its files. The order matters because fp_SaveAllDocuments finds a parent by
    ''' querying its path in the database, which only succeeds once the parent row exists.
    ''' </summary>
    Private Sub fp_GetPhysicalParentFolders(ByVal pPath As String)
        Dim rootdir As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(pPath))
        For Each child In rootdir.GetDirectories
            fp_SaveAllDocuments(child.Name, child.CreationTime, child.FullName.Replace("/", "\"), child.FullName.Replace("\" & child.Name, ""), "Folder")
            ' *********** Get Files
            fp_GetPhysicalSubFolders(child.FullName.Replace("/", "\"))
            fp_GetFiles(child.FullName.Replace("/", "\"))
        Next
    End Sub

    ''' <summary>
    ''' Recursive step: saves each subfolder and its files before descending, so every child finds
    ''' its parent's row.
    ''' </summary>
    Private Sub fp_GetPhysicalSubFolders(ByVal pPath As String)
        Dim rootdir As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(pPath))
        For Each child In rootdir.GetDirectories
            fp_SaveAllDocuments(child.Name, child.CreationTime, child.FullName.Replace("/", "\"), child.FullName.Replace("\" & child.Name, ""), "Folder")
            fp_GetFiles(child.FullName.Replace("/", "\"))
            fp_GetPhysicalSubFolders(child.FullName.Replace("/", "\"))
        Next
    End Sub

    ''' <summary>
    ''' Saves every file directly in pPath as a document. An unreadable folder only skips its own
    ''' files, because of the local Catch.
    ''' </summary>
    Private Sub fp_GetFiles(ByVal pPath As String)
        Try
            Dim rootdir As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(pPath))
            For Each child In rootdir.GetFiles
                Dim newNodeChild As New TreeNode(child.Name)
                fp_SaveAllDocuments(child.Name, child.CreationTime, child.FullName.Replace("/", "\"), child.FullName.Replace("\" & child.Name, ""), "File")
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Registers one folder or file as an ordinary (is_link = 0) project document unless
    ''' dtDocumentIds already lists its path. The parent is the project document stored under
    ''' parentPath. Dates come from the file's last write time, with fallbacks, and the type and
    ''' icon come from pref_document_type. It differs from fp_SaveLinkeddocs in the link flag, the
    ''' date source and how the extension is read.
    ''' </summary>
    Private Sub fp_SaveAllDocuments(ByVal docName As String, ByVal docDate As DateTime, ByVal fileUncPath As String, ByVal parentPath As String, ByVal docType As String)
        Try
            Dim newUncnode As New TreeNode(docName)
            newUncnode.Value = docType & "^^" & fileUncPath & "^" & docName & "^" & docDate & "^0"

            lblUnsavedNode.Visible = False
            ' Already recorded paths are skipped using the list from Page_Load.
            If CheckNodeIsSaved(newUncnode, fileUncPath, dtDocumentIds) Then
                Exit Sub
            End If
            ' Insert link docs
            Dim strdocId As String = ""
            strdocId = Session("pid")
            Dim lDocument As New Document

            Dim lsParentId As String
            Dim lsGetDocPath As String = fileUncPath
            Dim lsDocPath As String

            With lDocument
                .document_id = Guid.NewGuid()
                .file_name = docName
                .create_date = Date.Now
                Try
                    .modify_date = AOCulture.gf_ConvertToSystemDate(File.GetLastWriteTime(TimeLockRegLic.ff_LocalPath(fileUncPath)))
                Catch ex As Exception
                    .modify_date = Date.Now
                End Try

                .title = docName

                ' document_date prefers the last write time and falls back to the creation time
                ' passed in by the caller.
                Try
                    .document_date = AOCulture.gf_ConvertToSystemDate(File.GetLastWriteTime(TimeLockRegLic.ff_LocalPath(fileUncPath)))
                Catch ex As Exception
                    .document_date = docDate
                End Try

                lsDocPath = lsGetDocPath

                ' Without a project id the row gets no parent, project fields or project link.
                If strdocId <> "" Then
                    Dim lsPParentSQl As String
                    lsPParentSQl = "SELECT d.document_id " & _
                                     " FROM document d INNER JOIN document_project dp on d.document_id=dp.document_id" & _
                                     " WHERE dp.project_id='" & strdocId & "' AND d.file_unc_path='" & parentPath.Replace("/", "\").Replace("'", "''") & "';"

                    lsParentId = gf_ExecuteQueryScalar(lsPParentSQl, HttpContext.Current.Session("cnGlobal"))
                    If lsParentId <> "" Then
                        .parent_id = Guid.Parse(lsParentId)
                    End If

                    .clc_project_id = Guid.Parse(strdocId)
                    .clc_project_number = Session("pnum")
                    .clc_project_name = Session("pname")
                End If

                .ol_client_id = 1
                .last_viewed_by_id = Guid.Parse(Session("gs_user_id"))
                .last_viewed_date = Date.Now
                .created_by_id = Guid.Parse(Session("gs_user_id"))
                .modified_by_id = Guid.Parse(Session("gs_user_id"))
                .document_status = "Active"
                .doc_path = lsDocPath.Replace("/", "\")

                .file_name = docName

                .file_unc_path = lsDocPath.Replace("/", "\")

                ' Unlike fp_SaveLinkeddocs, paths are stored without doubling quotes.
                .is_link = 0

                Dim lsExt As String
                Dim lsFiletype As String

                If docType = "Folder" Then
                    lsFiletype = pref_document_type.gf_GetDocType(docType, True)
                Else
                    ' Assign file ext and icon
                    lsExt = System.IO.Path.GetExtension(fileUncPath)
                    .clc_file_ext = lsExt
                    ' The extension comes from the file name alone. For example, "plan.v2.pdf"
                    ' gives ".pdf", whose part after the dot, "pdf", selects the type.
                    Dim ffi As New FileInfo(TimeLockRegLic.ff_LocalPath(.file_name))
                    Dim xExt As String = ffi.Extension
                    If xExt <> "" Then
                        lsFiletype = pref_document_type.gf_GetDocType(xExt.Split(".")(1), False)
                    Else
                        lsFiletype = pref_document_type.gf_GetDocType(docName, False)
                    End If
                End If

                If lsFiletype <> "" Then
                    .clc_file_type_id = Guid.Parse(lsFiletype)

                    Dim lsql As String
                    Dim Ds As DataTable
                    lsql = "SELECT  ext_type,clc_image_scaled from pref_document_type where pref_document_type_id='" & .clc_file_type_id.ToString() & "';"
                    Ds = New DataTable
                    Ds = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsql)
                    If Ds IsNot Nothing Then
                        .clc_file_type = Ds.Rows(0)("ext_type")
                        .clc_file_type_icon = Ds.Rows(0)("clc_image_scaled")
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

            If strdocId <> "" Then
                Dim doc_project As New document_project
                With doc_project
                    .document_project_id = Guid.NewGuid()
                    .document_id = lDocument.document_id
                    .project_id = Guid.Parse(strdocId)
                    .ol_client_id = lDocument.ol_client_id

                    .Insert_document_project()
                End With
            End If
            Me.ViewState("docId") = lDocument.document_id
            lblUnsavedNode.Visible = False
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Changes the page size. The current mode's grid is rebound, the size is saved in Session, and
    ''' when a filter was saved as enabled it is switched on and re-applied.
    ''' </summary>
    Private Sub ddrowsel_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddrowsel.SelectedIndexChanged
        If chkShowAll.Checked Then
            fp_FillGrid()
        Else
            If tvDocuments.SelectedNode IsNot Nothing Then
                If tvDocuments.Nodes(0).Selected Then
                    If chkUseFilter.Checked Then
                        chkShowAll_CheckedChanged(Nothing, Nothing)
                    End If
                Else
                    tvDocuments_SelectedNodeChanged(Nothing, Nothing)
                End If
            End If
        End If

        Session("Doc_ddrowsel") = Me.ddrowsel.SelectedValue
        ' Session holds the filter flag as a Boolean from chkUseFilter_CheckedChanged; it is
        ' checked for Nothing first because Boolean.Parse would throw on it.
        If Session("Doc_chkUseFilter") IsNot Nothing AndAlso Boolean.Parse(Session("Doc_chkUseFilter")) Then
            Me.chkUseFilter.Checked = Boolean.Parse(Session("Doc_chkUseFilter"))
            If chkUseFilter.Checked Then
                chkUseFilter_CheckedChanged(Nothing, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves documents or a folder into the destination folder in hdnNodePath. "MoveDoc" moves each
    ''' selected file on disk and rewrites its parent_id and file_unc_path. "MoveFolder" first
    ''' rewrites the records of the folder tree, then moves the directory and rebuilds the tree.
    ''' </summary>
    Private Sub fp_MoveDocuments(ByVal docType As String)
        Try
            Dim lsProjectId = Session("pid").ToString()
            Dim lsDocid As String = hdnDocumentId.Value.Split("^")(0)
            Dim lsPath As String = hdnStoreDocPath.Value
            Dim lsDocOrFilepath As String
            ' The destination arrives encoded: backslashes are removed, "*|*" stands for a
            ' separator, and the result is URL-decoded. For example, D:*|*Docs*|*P1*|*A becomes
            ' D:\Docs\P1\A.
            hdnNodePath.Value = hdnNodePath.Value.Replace("\", "")
            hdnNodePath.Value = hdnNodePath.Value.Replace("*|*", "\")
            hdnNodePath.Value = Server.UrlDecode(hdnNodePath.Value)
            Dim lsDocIdPath As String()
            ' The selection is "^"-separated, each entry being "path*documentId". Empty and
            ' separator-only entries are skipped.
            lsDocIdPath = taSelecedRowsinfo.Value.ToString.Split("^")
            Dim lsql As String
            Dim docIdPath As String
            ' The destination's document id becomes the new parent_id of every moved item.
            Dim lsParentId As String = fp_parentId(hdnNodePath.Value)
            ' *****************************************************************
            If docType = "MoveDoc" Then
                ' Move Docs
                For Each docIdPath In lsDocIdPath
                    If docIdPath = "" Or docIdPath = "|" Or docIdPath = "^|^" Then
                        Continue For
                    Else
                        ' Part 1 of "path*id" is the document id and part 0 the file path.
                        lsDocid = docIdPath.Split("*")(1)
                        ' Move physically
                        Dim fileMove As New FileInfo(TimeLockRegLic.ff_LocalPath(docIdPath.Split("*")(0)))
                        If fileMove.Exists Then
                            ' The file keeps its name and goes directly into the destination
                            ' folder.
                            fileMove.MoveTo(TimeLockRegLic.ff_LocalPath(hdnNodePath.Value & "\" & fileMove.Name))
                            lsDocOrFilepath = hdnNodePath.Value & "\" & fileMove.Name
                        End If
                        lsql = "UPDATE document set parent_id='" & lsParentId & "', file_unc_path='" & lsDocOrFilepath.Replace("'", "''") & "' WHERE document_id='" & lsDocid.Replace("'", "''") & "';"
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsql)
                    End If
                Next
            Else
                ' Move the folder with its sub folders and files
                fp_MoveFolderwithFiles(lsParentId, hdnNodePath.Value)
                ' fp_MoveFolderwithFiles runs before the physical move because it walks the source
                ' directory to find the records to rewrite. If it refused the move, the flag is
                ' cleared and nothing on disk changes.
                If Me.ViewState("InvalidMove") = True Then
                    ViewState("InvalidMove") = False
                    Exit Sub
                End If
                ' ***********************************************************************
                ' Move Directory
                Dim dirs As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(hdnSelectedMoveFolder.Value.Split("^")(2)))
                ' The source folder path is index 2 of the node value saved by
                ' fp_LoadSelectedDocuments.
                If dirs.Exists Then
                    dirs.MoveTo(TimeLockRegLic.ff_LocalPath(hdnNodePath.Value & "\" & dirs.Name))
                End If
                ' The tree is rebuilt from disk so the moved folder appears in its new place.
                tvDocuments.Nodes.Clear()
                fp_PopulateRootLevel()
                tvDocuments_SelectedNodeChanged(Nothing, Nothing)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' Update the database paths of a moved folder
    Private Sub fp_MoveFolderwithFiles(ByVal parentid As String, ByVal NewUncpath As String)

        ' Rewrites the records of the folder being moved. The folder row gets the destination as
        ' parent and destination plus folder name as path, then its files, then its subfolders,
        ' level by level. Each level's parent is looked up by the new path of the row just
        ' rewritten, so a folder row must be updated before its children.
        Try
            Dim lsProjectId As String = Session("pid").ToString()

            Dim UncId As String
            Dim dirPath As DirectoryInfo = New DirectoryInfo(TimeLockRegLic.ff_LocalPath(hdnSelectedMoveFolder.Value.Split("^")(2)))

            If dirPath.Exists Then
                Dim newPath As DirectoryInfo
                newPath = New DirectoryInfo(TimeLockRegLic.ff_LocalPath(NewUncpath))
                ' Refuses the move when the destination path contains the source path. For
                ' example, moving D:\P1\A into D:\P1\A\B, or into D:\P1\A itself, sets InvalidMove
                ' and alerts the user.
                If newPath.FullName.Contains(dirPath.FullName) Then
                    Me.ViewState("InvalidMove") = True
                    ScriptManager.RegisterStartupScript(Page, Me.GetType(), "validateDir", "alert('Either source and destination are same or you cannot move a parent folder in a child folder!')", True)
                    Exit Sub
                End If


                ' Record ids are looked up by the folder's current, pre-move path within this
                ' project.
                UncId = Document.gf_GetIdFromPath(dirPath.FullName, lsProjectId)

                Dim lsNewUncpath As String = NewUncpath & "\" & dirPath.Name

                Dim lsUpdateSql As String = "UPDATE document set parent_id='" & parentid & "', file_unc_path='" & lsNewUncpath.Replace("'", "''") & "' WHERE document_id='" & UncId & "';"
                ' The folder row now carries the new path, so fp_parentId on that path finds it as
                ' the parent of its files and subfolders.
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsUpdateSql)

                ' Move Files
                fp_movefiles(dirPath.FullName, fp_parentId(dirPath.FullName), lsNewUncpath)

                ' Move SubFolderwithFiles
                fp_MoveSubFolderwithFiles(dirPath.FullName, fp_parentId(lsNewUncpath), lsNewUncpath)

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the records of each immediate subfolder of fromPath to sit under NewUncpath, then
    ''' its files, then deeper levels through fp_MoveSubChildFolderwithFiles. Paths on disk are read
    ''' from the old location, since the directory is only moved afterwards.
    ''' </summary>
    Private Sub fp_MoveSubFolderwithFiles(ByVal fromPath As String, ByVal parentid As String, ByVal NewUncpath As String)
        Try
            Dim dirInfo As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(fromPath))
            Dim UncId As String
            Dim lsProjectId As String = Session("pid").ToString()
            For Each child As DirectoryInfo In dirInfo.GetDirectories()
                Dim lsNewUncpath As String
                ' The id comes from the old path, while the new path is built from the destination
                ' plus the subfolder name.
                UncId = Document.gf_GetIdFromPath(child.FullName, lsProjectId)
                lsNewUncpath = NewUncpath & "\" & child.Name
                Dim lsUpdateSql As String = "UPDATE document set parent_id='" & parentid & "', file_unc_path='" & lsNewUncpath.Replace("'", "''") & "' WHERE document_id='" & UncId & "';"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsUpdateSql)
                ' Move Files
                fp_movefiles(child.FullName, fp_parentId(lsNewUncpath), lsNewUncpath)
                ' Move SubFolderwithFiles
                fp_MoveSubChildFolderwithFiles(child.FullName, fp_parentId(lsNewUncpath), lsNewUncpath)
            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Recursive rewrite for deeper levels. The parent id is recomputed from NewUncpath, whose row
    ''' has already been updated, so the passed-in value is replaced.
    ''' </summary>
    Private Sub fp_MoveSubChildFolderwithFiles(ByVal fromPath As String, ByVal parentid As String, ByVal NewUncpath As String)
        Try
            Dim dirInfo As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(fromPath))
            Dim UncId As String
            Dim lsProjectId As String = Session("pid").ToString()
            For Each child As DirectoryInfo In dirInfo.GetDirectories()
                Dim lsNewUncpath As String

                UncId = Document.gf_GetIdFromPath(child.FullName, lsProjectId)
                ' NewUncpath is this level's folder in its new location; its row has already been
                ' rewritten, so the lookup by path finds it.
                parentid = fp_parentId(NewUncpath)

                lsNewUncpath = NewUncpath & "\" & child.Name
                Dim lsUpdateSql As String = "UPDATE document set parent_id='" & parentid & "', file_unc_path='" & lsNewUncpath.Replace("'", "''") & "' WHERE document_id='" & UncId & "';"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsUpdateSql)
                ' Move Files
                fp_movefiles(child.FullName, fp_parentId(lsNewUncpath), lsNewUncpath)
                ' Move SubFolderwithFiles
                fp_MoveSubChildFolderwithFiles(child.FullName, fp_parentId(lsNewUncpath), lsNewUncpath)
            Next

        Catch ex As Exception

        End Try
    End Sub

    ' Update the database paths of the files of a moved folder
    Private Sub fp_movefiles(ByVal dirPath As String, ByVal parentid As String, ByVal NewUncpath As String)
        ' Rewrites the record of each file in dirPath to the new folder path. Each file's id is
        ' found by its old path, and the parent is recomputed from NewUncpath, so the parentid
        ' passed in is replaced.
        Try
            Dim lsProjectId As String = Session("pid").ToString()
            Dim dirInfo As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(dirPath))
            Dim UncId As String
            For Each child As FileInfo In dirInfo.GetFiles()
                If child.Exists Then
                    Dim lsNewUncpath As String
                    parentid = fp_parentId(NewUncpath)
                    lsNewUncpath = NewUncpath & "\" & child.Name
                    ' The old path is built from dirPath plus the file name, the form under which
                    ' the file was stored.
                    UncId = Document.gf_GetIdFromPath(dirPath & "\" & child.Name, lsProjectId)

                    Dim lsUpdateSql As String = "UPDATE document set parent_id='" & parentid & "', file_unc_path='" & lsNewUncpath.Replace("'", "''") & "' WHERE document_id='" & UncId & "';"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsUpdateSql)
                End If
            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the document id stored for ppath exactly within this project, as text; used to turn
    ''' a destination path into a parent_id.
    ''' </summary>
    Private Function fp_parentId(ByVal ppath As String) As String
        Try
            Dim lsProjectId As String = Session("pid").ToString()
            Dim lsql As String

            lsql = "select document_id from document where file_unc_path='" & ppath.Replace("'", "''") & "' and clc_project_id='" & lsProjectId & "';"

            lsql = gf_ExecuteQueryScalar(lsql, HttpContext.Current.Session("cnGlobal"))
            Return lsql
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Puts the page index back to 0 when it lies beyond the new page count or when every row fits
    ''' on one page. For example, 45 rows at 20 per page give pages 0 to 2: index 3 exceeds 2.25 and
    ''' is reset, while index 2 is kept. With 15 rows, every index is reset.
    ''' </summary>
    Private Sub fp_handleGridPaging(ByVal totRecords As Integer)
        Try
            Dim pageSize As Integer = ddrowsel.SelectedValue
            If grid.CurrentPageIndex > totRecords / pageSize Or totRecords <= pageSize Then
                grid.CurrentPageIndex = 0
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Deletes an unregistered file whose path arrived as the postback argument, then refreshes the
    ''' grid for the current mode. The file is only touched when its directory is one of the folders
    ''' currently in the tree, which keeps the delete inside the displayed project folders.
    ''' </summary>
    Private Sub fp_deleteRedDocs(ByVal docpath As String)
        Try
            If docpath = "" Then
                Exit Sub
            End If
            ' The path goes through ff_LocalPath before the check, so the directory compared is
            ' the one the delete would act on.
            Dim lsDocFile As New FileInfo(TimeLockRegLic.ff_LocalPath(docpath))
            ' The root node's value has no path part, so files lying directly in the project
            ' folder never pass this check.
            If Not fp_IsTreeFolder(tvDocuments.Nodes, lsDocFile.DirectoryName.TrimEnd("\"c)) Then
                Exit Sub
            End If
            If lsDocFile.Exists Then
                lsDocFile.Delete()
                If tvDocuments.SelectedNode IsNot Nothing Then
                    If tvDocuments.Nodes(0).Selected Then
                        If chkUseFilter.Checked Then
                            ff_HandleFilters()
                        Else
                            fp_FillGrid()
                        End If
                    Else
                        tvDocuments_SelectedNodeChanged(Nothing, Nothing)
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' Checks whether the given directory is one of the folders shown in the tree
    Private Function fp_IsTreeFolder(ByVal nodes As TreeNodeCollection, ByVal dirPath As String) As Boolean
        ' Depth-first search of the tree for a folder whose stored path, normalised with
        ' GetFullPath and without trailing backslashes, equals dirPath, ignoring case.
        For Each lNode As TreeNode In nodes
            Dim lsParts As String() = lNode.Value.Split("^")
            If lsParts.Length > 2 AndAlso lsParts(2) <> "" Then
                Try
                    ' A node path that GetFullPath rejects is skipped rather than ending the
                    ' search.
                    Dim lsNodePath As String = Path.GetFullPath(lsParts(2).Replace("/", "\")).TrimEnd("\"c)
                    If String.Equals(lsNodePath, dirPath, StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                Catch ex As Exception
                End Try
            End If
            If fp_IsTreeFolder(lNode.ChildNodes, dirPath) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Sends the row count to the client grid script. The saved sort is loaded first so the OrderBy
    ''' and header class it sets are in place for the next rebind; the current binding has already
    ''' used the previous order.
    ''' </summary>
    Private Sub fp_setGridtotalRecords(ByVal totalrec As Single)
        Try
            fp_getGridSortOrder() 'Set the current Grid Sort Order
            ScriptManager.RegisterStartupScript(Page, Me.GetType(), "Tot", "gf_SetGridTotalRecords('grid', " & totalrec & ", 15)", True)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Restores the user's saved sort, stored by fp_Sort as "column|cssClass|orderBy". When nothing
    ''' is saved, the order falls back to document_date ascending and no header is marked.
    ''' </summary>
    Private Sub fp_getGridSortOrder()
        Try
            Dim lskeyName As String
            Dim lsSortOrder As String
            Dim liColumn As Integer

            lskeyName = "ProjectDocumentListSortOrder|" + Session("gs_user_Id")
            lsSortOrder = gf_GetSettings("", lskeyName, "", "String")

            ' check if Not Nothing
            If lsSortOrder = "" Then
                Me.ViewState("OrderBy") = "document_date ASC"
                Exit Sub
            End If

            ' Split Sort String
            Me.ViewState("OrderBy") = lsSortOrder.Split("|")(2)
            ' Example: "3|gridHeaderSortASC|Title ASC" sets OrderBy to "Title ASC" and gives
            ' column 3 the ascending header class. A malformed value ends the method in the Catch.
            liColumn = lsSortOrder.Split("|")(0)

            ' Set the sort Css for the Column
            Me.grid.Columns(liColumn).HeaderStyle.CssClass = lsSortOrder.Split("|")(1)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' TextChanged fires on the next postback; storing the value lets Page_Load put it back on a
    ''' later first visit to the page.
    ''' </summary>
    Private Sub txtTitle_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtTitle.TextChanged
        Session("Doc_txtTitle") = Me.txtTitle.Text
    End Sub

    Private Sub ddlOperator_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlOperator.SelectedIndexChanged
        Session("Doc_ddlOperator") = Me.ddlOperator.SelectedValue
    End Sub

    Private Sub txtContains_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtContains.TextChanged
        Session("Doc_txtContains") = Me.txtContains.Text
    End Sub

End Class
