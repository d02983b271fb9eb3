Imports System.Data.SqlClient
Imports System.Data
Imports BQTimeLock2014Net
Imports System.IO

''' <summary>
''' Lists active, non-folder documents in a paged grid, building each query from the shared select,
''' join and where fragments plus filters taken from the query string, session and view state.
''' Page_Load ends the response when the session check fails; on first load it caches the security
''' flags and the color-scheme setting, and on postback it reads a command from the posted event
''' source field that either deletes the document held in hdnDocumentId or rebinds. Each bind hands
''' the listed ids to the DocumentIDs session value, which the paging branch and the print filter
''' reuse, and then restores the user's saved sort. Row binding wires the edit, delete and
''' missing-file cues; sorting cycles the header classes and saves them per user; the assign command
''' links a document to a note, submittal, drawing, RFI or event.
''' </summary>
Public Class DocumentList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' The select ends in " from ", so callers append " document ", then gs_JoinClaus, then a
    ''' WHERE. The contact_name subquery counts a document's document_contact rows: with two or more
    ''' it yields '[Multiple]', otherwise the name of the one linked contact. A null icon falls back
    ''' to Close.gif. Being Shared, the text is common to every request, which is why lf_BindGrid
    ''' copies gs_WhereClaus into a local before appending to it.
    ''' </summary>
    Public Shared gs_SQL = "SELECT  document.document_id,ISNULL(file_unc_path,'')as file_unc_path, " &
                                  "isNull(document.clc_file_type_icon,'../AO_Images/Close.gif') as clc_file_type_icon , " &
                                  "ISNULL(document.title,'') as 'Title', ISNULL(document.description,'') as 'Description'," &
                                  "ISNULL(project.project_number,'')as project_number,ISNULL(project.project_name,'')as project_name, " &
                                  "ISNULL(document.clc_file_type,'')as clc_file_type,convert(varchar(30),document.document_date)as document_date, " &
        "ISNULL(user_table.clc_user_name,'') as clc_user_name, " &
                                  "(Select case " &
                                  " when count(dc.document_id) >1 then '[Multiple]' " &
                                  "else (select isnull(c.contact_name,'') from contact c where  c.contact_id =max(convert(varchar(40), dc.contact_id))) end from document d1 left join document_contact dc  " &
                                  "on d1.document_id=dc.document_id where d1.document_id= document.document_id group by dc.document_id)as contact_name" &
                                  "  from "

    ''' <summary>
    ''' The left joins keep documents that have no project, but a document linked to two projects
    ''' comes back as two rows. The inner join drops any document whose created_by_id has no
    ''' user_table row.
    ''' </summary>
    Public Shared gs_JoinClaus = " Left JOIN document_project  on document.document_id=document_project.document_id " &
                                 "Left Outer Join project on project.project_id=document_project.project_id " &
                                 "INNER JOIN user_table ON document.created_by_id = user_table.user_id "
    ''' <summary>
    ''' A document counts as a non-folder when is_folder is null, 0 or empty, and rows whose
    ''' clc_file_type is 'Folder' are also excluded.
    ''' </summary>
    Public Shared gs_WhereClaus = "WHERE document.document_status = 'active' " &
                                  "and (document.is_folder is null or document.is_folder=0 OR document.is_folder='') " &
                                  "AND isnull(document.clc_file_type,'')<>'Folder'"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' When the stored ID does not match the current session id, the expiry message is written
        ' and Response.End stops the request, so nothing below runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()

        End If
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' Column index 12 is shown only when an AssignDocument query parameter is present; its
        ' value is never read.
        If Not Request.QueryString("AssignDocument") = Nothing Then
            grdDocus.Columns(12).Visible = True
        Else
            grdDocus.Columns(12).Visible = False
        End If
        ' The security array is read by position later: index 0 = "0" blocks deletes, and index 4
        ' = "0" limits lists to the current user's documents.
        If Not Page.IsPostBack Then
            Session("DocSec") = Security.gf_getSecurity(Security.SecModules.Documents)
            ' Kept in ViewState so grdDocus_RowDataBound can read it on postbacks without calling
            ' Document again.
            Me.ViewState("ShowDocColorScheme") = Document.Show_document_colorScheme(Session("gs_user_id").ToString)
            lf_BindGrid()
        End If
        If Page.IsPostBack Then
            ' The posted field holds a command rather than a control id: "Link" or "Both" deletes,
            ' and "_refreshGrid" rebinds while keeping the Find All mode.
            If Not IsNothing(Request.Form(postEventSourceID)) Then
                If Request.Form(postEventSourceID).Trim() = "Link" Or Request.Form(postEventSourceID).Trim() = "Both" Then
                    fp_DeleteDocumentFromGrid(Request.Form(postEventSourceID).Trim())
                ElseIf Request.Form(postEventSourceID).Trim() = "_refreshGrid" Then
                    If Me.ViewState("FindAll") = True Then    'Show All Document Not just current projects
                        lf_BindGrid(True)
                    Else
                        lf_BindGrid()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the document whose id is the text before "^" in hdnDocumentId, then its project
    ''' links and its contact links. "Link" removes database rows only, while "Both" also deletes
    ''' the file. Any exception, such as an id that is not a GUID, shows an alert and skips the
    ''' rebind, and rows deleted before the failure stay deleted.
    ''' </summary>
    Private Sub fp_DeleteDocumentFromGrid(ByVal DocType As String)
        Dim obj_document As Document
        Dim obj_document_project As document_project
        Dim obj_document_contact As document_contact
        Dim _docId As String
        Dim _file_Unc_Path As String
        Try
            ' Without delete permission the method returns with no message.
            If Session("DocSec")(0) = "0" Then Exit Sub

            obj_document = New ElriTec.Document
            obj_document_project = New document_project
            obj_document_contact = New document_contact
            _docId = hdnDocumentId.Value.Split("^")(0)
            ' The file path is fetched before any rows are deleted, and "Both" uses it afterwards.
            _file_Unc_Path = Document.getdocFileUNCPath(_docId, False, "")
            obj_document.Delete_document(Guid.Parse(_docId))
            obj_document_project.Delete_document_project(Guid.Parse(_docId), _docId)
            obj_document_contact.Delete_document_contact(Guid.Parse(_docId), _docId)
            If DocType = "Both" Then
                ' ff_LocalPath maps the stored UNC path to a local path, and the file is deleted
                ' only if it exists there.
                If File.Exists(TimeLockRegLic.ff_LocalPath(_file_Unc_Path)) Then File.Delete(TimeLockRegLic.ff_LocalPath(_file_Unc_Path))
            End If
            If Me.ViewState("FindAll") = True Then  'Show All Document Not just current projects
                lf_BindGrid(True)
            Else
                lf_BindGrid()
            End If
        Catch ex As Exception
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "_delErr", "alert('The document could not be deleted completely.');", True)
        End Try
    End Sub

    ''' <summary>
    ''' Branches are tested in order and the first match wins. _findAll wins over pFind, so calls
    ''' passing (True, True) list all documents. requestFromSearch hands binding to Search with no
    ''' SQL unless a quick find is asked for. The isFiltered and Page branches bind only when an id
    ''' parameter is present, and otherwise leave the grid as it was. The last branch is the default
    ''' project or contact list.
    ''' </summary>
    Private Sub lf_BindGrid(Optional ByVal _findAll As Boolean = False, Optional ByVal pFind As Boolean = False)
        Dim _docSec = Session("DocSec")
        Dim _whereClaus = gs_WhereClaus

        ' This restriction, like the active and non-folder filter, reaches only the Find All and
        ' default branches; the quick-find and filtered branches never use _whereClaus.
        If _docSec(4) = "0" Then  'View All Records
            _whereClaus += " And user_table.user_id='" + Session("gs_user_id") + "'"
        End If

        If _findAll Then
            Search.gf_BindGrid(Me, grdDocus, "document", True, gs_SQL + " document " + gs_JoinClaus + _whereClaus, 15)
        ElseIf Not (Page.Request.QueryString("requestFromSearch") Is Nothing) And Not pFind Then
            Search.gf_BindGrid(Me, grdDocus, "document", False, String.Empty, 15)
        ElseIf pFind Then
            ' gf_QuickSearchTable gets the base SQL without any WHERE, together with these column
            ' names and the trimmed search text.
            Dim queryFields As String() = {"document.title", "document.description", "project.project_number", "project.project_name", "document.clc_file_type", "user_table.clc_user_name", "contact.contact_name"}



            ' DataBind raises grdDocus_DataBinding, so the DocumentIDs session value is refreshed
            ' for quick-find results too.
            grdDocus.DataSource = gf_QuickSearchTable(gs_SQL + " document " + gs_JoinClaus, " document", queryFields, txtFind.Text.Trim)
            grdDocus.DataBind()

        ElseIf Not Request.QueryString("isFiltered") Is Nothing AndAlso Not Session("DocFilter") Is Nothing Then
            If Not Request.QueryString("Project_Id") Is Nothing AndAlso Request.QueryString("Project_Id").ToString <> "" Then
                Search.gf_BindGrid(Me, grdDocus, "document", True, gs_SQL + " document " + gs_JoinClaus + " WHERE  document_project.project_id='" & Request.QueryString("Project_Id").Replace("'", "''") & "' AND " & Session("DocFilter") & "", 15)
            End If

        ElseIf Not Request.QueryString("Page") Is Nothing AndAlso Not Session("DocumentIDs") Is Nothing Then
            If Not Request.QueryString("Project_Id") Is Nothing AndAlso Request.QueryString("Project_Id").ToString <> "" Then
                Search.gf_BindGrid(Me, grdDocus, "document", True, gs_SQL + " document " + gs_JoinClaus + " Where document.document_id in(" & Session("DocumentIDs") & ") AND document_project.project_id='" & Request.QueryString("Project_Id").Replace("'", "''") & "'", 15)
            End If

            If Not Request.QueryString("Contact_Id") Is Nothing AndAlso Request.QueryString("Contact_Id").ToString <> "" Then
                Search.gf_BindGrid(Me, grdDocus, "document", True, gs_SQL + " document " + gs_JoinClaus + " Where document.document_id in(" & Session("DocumentIDs") & ")", 15)
            End If
        Else
            ' Contact_Id assigns over the project filter rather than adding to it. For example,
            ' Project_Id=P and Contact_Id=C leave only " AND contact.contact_id='C'".
            Dim _projectFilter As String = ""
            If Not Request.QueryString("Project_Id") Is Nothing AndAlso Request.QueryString("Project_Id").ToString <> "" Then
                _projectFilter = " AND clc_project_id='" + Request.QueryString("Project_Id").Replace("'", "''") + "'"
            End If

            If Not Request.QueryString("Contact_Id") Is Nothing AndAlso Request.QueryString("Contact_Id").ToString <> "" Then
                _projectFilter = " AND contact.contact_id='" + Request.QueryString("Contact_Id").Replace("'", "''") + "'"
            End If

            If _projectFilter = " AND clc_project_id=" Then
                _projectFilter = ""
            End If
            Search.gf_BindGrid(Me, grdDocus, "document", True, gs_SQL + " document " + gs_JoinClaus + _whereClaus + _projectFilter, 15)
        End If
        ' Runs after every branch, so the saved sort column and header class are applied to each
        ' new bind.
        fp_getGridSortOrder()


        ' Stays 0 when no DataSource was set, for example when the isFiltered branch had no
        ' Project_Id.
        Dim dRecordCount As Single
        If grdDocus.DataSource IsNot Nothing Then
            Dim dt As New DataTable
            dt = CType(grdDocus.DataSource, DataTable)
            dRecordCount = dt.Rows.Count
        End If
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Tot", "gf_SetGridTotalRecords('grdDocus', " & dRecordCount & ", 25)", True)
    End Sub

    Private Sub grdDocus_DataBinding(sender As Object, e As EventArgs) Handles grdDocus.DataBinding
        ' Passes the bound data, the document_id column, the DocumentIDs key and a comma
        ' separator; that session value is later placed inside IN (...) by lf_BindGrid and the
        ' print filter.
        TypeHelper.gf_SetSessionListID(grdDocus.DataSource, "document_id", "DocumentIDs", ",")
    End Sub

    ''' <summary>
    ''' DataSource is not kept across postbacks, so the new page index is set first and the grid is
    ''' then requeried in the same mode. Find All applies only when no quick find is active;
    ''' otherwise pFind follows the QuickFind flag.
    ''' </summary>
    Private Sub grdDocus_PageIndexChanging(sender As Object, e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles grdDocus.PageIndexChanging
        Me.grdDocus.PageIndex = e.NewPageIndex
        If Me.ViewState("FindAll") = True And Not Me.ViewState("QuickFind") = True Then  'Show All Document Not just current projects
            lf_BindGrid(True)
        Else
            lf_BindGrid(False, CBool(Me.ViewState("QuickFind") = True))
        End If
    End Sub

    Private Sub grdDocus_RowCommand(sender As Object, e As GridViewCommandEventArgs) Handles grdDocus.RowCommand
        If e.CommandName = "cmdAssign" Then
            ' Needs a LogID in the query string and a non-empty CommandArgument, which is the
            ' document id; PName then picks the target page.
            If Not Request.QueryString("LogID") Is Nothing AndAlso e.CommandArgument <> "" Then
                Dim _docId As String = e.CommandArgument
                AssignDocumentToLogs(_docId, Request.QueryString("LogID"), Request.QueryString("PName"))

            End If
        End If
    End Sub

    ''' <summary>
    ''' For submittals and RFIs the event_id is looked up from the log row first, and the link goes
    ''' into event_document. Notes and drawings use their own link tables, and EventDetails treats
    ''' LogID as the event id. Each branch counts existing links and inserts only when the count is
    ''' 0, so assigning twice adds no duplicate. The client function then receives the target URL,
    ''' or an empty string for events and unknown PName values.
    ''' </summary>
    Private Sub AssignDocumentToLogs(ByVal DocId As String, ByVal LogID As String, PName As String)
        Try
            Dim _selectQuery As String = ""
            Dim _redirection As String = ""
            ' Stays 0 unless PName is the submittal or RFI page, the only branches that read it.
            Dim _eventID = 0
            If PName.Trim() = "ProjectSubmittalDetailView.aspx" Then
                _selectQuery = "SELECT  event_id  FROM submittal WHERE submittal_id='" + LogID.Replace("'", "''") + "';"
                _eventID = gf_ExecuteQueryScalar(_selectQuery, System.Web.HttpContext.Current.Session("cnGlobal"))
            End If
            If PName.Trim() = "ProjectRFIDetailView.aspx" Then
                _selectQuery = "SELECT  event_id  FROM rfi WHERE rfi_id='" + LogID.Replace("'", "''") + "';"
                _eventID = gf_ExecuteQueryScalar(_selectQuery, System.Web.HttpContext.Current.Session("cnGlobal"))
            End If

            If PName.Trim() = "ProjectNotesDetailView.aspx" Then
                _selectQuery = "SELECT " & vbTab & _
                                    "COUNT(dc.note_id) " & _
                                    "FROM  " & _
                                    "note_document  dc " & _
                                    "WHERE " & _
                                    "dc.ol_client_id = 1 " & _
                                    "AND dc.note_id = '" & LogID.Replace("'", "''") & "' " & _
                                    "AND dc.document_id = '" & DocId.Replace("'", "''") & "'"
                Dim _result As String = ""
                _result = gf_ExecuteQueryScalar(_selectQuery, System.Web.HttpContext.Current.Session("cnGlobal"))
                ' CInt on the count string; a non-numeric result throws and ends in the assign
                ' alert.
                If CInt(_result) = 0 Then
                    Dim obj_note_document = New note_document()
                    obj_note_document.note_document_id = Guid.NewGuid()
                    obj_note_document.document_id = Guid.Parse(DocId)
                    obj_note_document.ol_client_id = 1
                    obj_note_document.note_id = Guid.Parse(LogID)
                    obj_note_document.Insert_note_document()
                End If
                _redirection = " ../Project/ProjectNotesDetailView.aspx?noteID=" + LogID + ""
            ElseIf PName.Trim() = "ProjectSubmittalDetailView.aspx" Then
                _selectQuery = " SELECT " & _
                                    "COUNT(ed.event_id) " & _
                                    "FROM  " & _
                                    "event_document ed " & _
                                    " inner join submittal s on ed.event_id=s.event_id" & _
                                    " WHERE " & _
                                    "ed.ol_client_id = 1 " & _
                                    "AND s.submittal_id =  '" & LogID.Replace("'", "''") & "' " & _
                                    "AND ed.document_id= '" & DocId.Replace("'", "''") & "'"
                Dim _result As String = ""
                _result = gf_ExecuteQueryScalar(_selectQuery, System.Web.HttpContext.Current.Session("cnGlobal"))
                If CInt(_result) = 0 Then
                    Dim obj_event_document = New event_document()
                    obj_event_document.event_document_id = Guid.NewGuid()
                    obj_event_document.document_id = Guid.Parse(DocId)
                    obj_event_document.ol_client_id = 1
                    ' The event id found at the top is used, not LogID, because event_document
                    ' keys on the event.
                    obj_event_document.event_id = _eventID
                    obj_event_document.Insert_event_document()
                End If
                _redirection = " ../Project/ProjectSubmittalDetailView.aspx?submittalID=" + LogID + "&pEventID=" + CStr(_eventID) + ""
            ElseIf PName.Trim() = "ProjectDrawingDetailView.aspx" Then
                _selectQuery = "SELECT " & vbTab & _
                            "COUNT(d.drawing_id) " & _
                            "FROM  " & _
                            "drawing_document d " & _
                            "WHERE " & _
                            "d.ol_client_id = 1 " & _
                            "AND d.drawing_id = '" & LogID.Replace("'", "''") & "' " & _
                            "AND d.document_id = '" & DocId.Replace("'", "''") & "'"
                Dim _result As String = ""
                _result = gf_ExecuteQueryScalar(_selectQuery, System.Web.HttpContext.Current.Session("cnGlobal"))
                If CInt(_result) = 0 Then
                    Dim obj_drawing_document = New drawing_document()
                    obj_drawing_document.drawing_document_id = Guid.NewGuid()
                    obj_drawing_document.drawing_id = Guid.Parse(LogID)
                    obj_drawing_document.ol_client_id = 1
                    obj_drawing_document.document_id = Guid.Parse(DocId)
                    obj_drawing_document.Insert_drawing_document()
                End If
                _redirection = " ../Project/ProjectDrawingDetailView.aspx?drawingID=" + LogID + ""
            ElseIf PName.Trim() = "ProjectRFIDetailView.aspx" Then
                _selectQuery = " SELECT " & vbTab & _
                            "COUNT(ed.event_id) " & _
                            "FROM  " & _
                            "event_document ed " & _
                            " inner join rfi r on ed.event_id=r.event_id" & _
                            " WHERE " & _
                            "ed.ol_client_id = 1 " & _
                            "AND r.rfi_id =  '" & LogID.Replace("'", "''") & "' " & _
                            "AND ed.document_id= '" & DocId.Replace("'", "''") & "'"
                Dim _result As String = ""
                _result = gf_ExecuteQueryScalar(_selectQuery, System.Web.HttpContext.Current.Session("cnGlobal"))
                If CInt(_result) = 0 Then
                    Dim obj_event_document = New event_document()
                    obj_event_document.event_document_id = Guid.NewGuid()
                    obj_event_document.document_id = Guid.Parse(DocId)
                    obj_event_document.ol_client_id = 1
                    obj_event_document.event_id = _eventID
                    obj_event_document.Insert_event_document()
                End If
                _redirection = " ../Project/ProjectRFIDetailView.aspx?RFI_ID=" + LogID + ""
            ElseIf PName.Trim() = "EventDetails.aspx" Then
                _selectQuery = "SELECT " & vbTab & _
                            "COUNT(*) " & _
                            "FROM event_document e " & _
                            "WHERE " & _
                            "e.ol_client_id = 1 " & _
                            "AND e.event_id = '" & LogID.Replace("'", "''") & "' " & _
                            "AND e.document_id = '" & DocId.Replace("'", "''") & "'"
                Dim _result As String = ""
                _result = gf_ExecuteQueryScalar(_selectQuery, System.Web.HttpContext.Current.Session("cnGlobal"))
                If CInt(_result) = 0 Then
                    Dim obj_event_document = New event_document()
                    obj_event_document.event_document_id = Guid.NewGuid()
                    obj_event_document.document_id = Guid.Parse(DocId)
                    obj_event_document.ol_client_id = 1
                    ' Here LogID is the event id itself.
                    obj_event_document.event_id = LogID
                    obj_event_document.Insert_event_document()
                    ' The redirection is empty whether or not a link was inserted, so no detail
                    ' page is named for events.
                    _redirection = ""
                End If
            End If

            ' JavaScriptStringEncode keeps quotes in LogID from breaking the script literal.
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "_go", "_openAssignedWindows('" + System.Web.HttpUtility.JavaScriptStringEncode(_redirection) + "')", True)
        Catch ex As Exception
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "_assignErr", "alert('The document could not be assigned.');", True)
        End Try
    End Sub

    Private Sub grdDocus_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles grdDocus.RowDataBound

        ' Only data rows are wired; header, footer and pager rows are skipped, and a row with an
        ' empty document id exits at once.
        If Not e.Row.RowType = DataControlRowType.Footer And Not e.Row.RowType = DataControlRowType.Header And Not e.Row.RowType = DataControlRowType.Pager Then
            Dim _docId = CType(e.Row.FindControl("lblDocId"), Label).Text
            If Not _docId Is Nothing Then
                If _docId = "" Then Exit Sub
                Dim _fileUNCPath As String
                _fileUNCPath = CType(e.Row.FindControl("lblFileUncPath"), Label).Text
                _fileUNCPath = System.Web.HttpUtility.UrlEncode(_fileUNCPath)
                ' With the color scheme on, a row turns red when its path is non-empty but no file
                ' exists at the mapped local path; an empty path is never marked.
                If Me.ViewState("ShowDocColorScheme") = True Then
                    If CType(e.Row.FindControl("lblFileUncPath"), Label).Text <> "" AndAlso Not System.IO.File.Exists(TimeLockRegLic.ff_LocalPath(CType(e.Row.FindControl("lblFileUncPath"), Label).Text)) Then
                        e.Row.Style.Add("color", "red")
                    End If
                End If

                ' Email documents open EmailInfo, and all other types open ProjectDocumentInfoView
                ' with the URL-encoded file path.
                If Not e.Row.FindControl("lbl_file_type") Is Nothing AndAlso CType(e.Row.FindControl("lbl_file_type"), Label).Text.ToUpper = "EMAIL" Then
                    CType(e.Row.FindControl("lnkEditDoc"), WebControls.Image).Attributes.Add("onclick", "window.open('../DocumentManagement/EmailInfo.aspx?Id=" + _docId + "&Page=" + System.Web.HttpUtility.UrlEncode(Request.QueryString("Page")) + "&requestFrom=../ListForms/DocumentList.aspx','EmailInfo','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=640,width=920,left=80,top=50');")

                    ' Overwritten on every row, so after binding the field holds the last row's
                    ' "id^path"; each row's own value is embedded in its delete onclick and passed
                    ' to BtnCallType.
                    hdnDocumentId.Value = CType(e.Row.FindControl("lblDocId"), Label).Text + "^" + CType(e.Row.FindControl("lblFileUncPath"), Label).Text
                    ' Without delete permission the button shows the security message and cancels
                    ' the postback.
                    If Session("DocSec")(0) = "0" Then
                        CType(e.Row.FindControl("cmd_delete"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete', 'Documents');return false;")
                    Else
                        CType(e.Row.FindControl("cmd_delete"), WebControls.Image).Attributes.Add("onclick", "javascript:BtnCallType('" & hdnDocumentId.Value & "');return false;")
                    End If
                Else
                    CType(e.Row.FindControl("lnkEditDoc"), WebControls.Image).Attributes.Add("onclick", "window.open('../project/ProjectDocumentInfoView.aspx?docId=" + _docId + "&Page=" + System.Web.HttpUtility.UrlEncode(Request.QueryString("Page")) + "&requestFrom=../ListForms/DocumentList.aspx&docPath=" + _fileUNCPath.Replace("\", "/") + "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=600,width=1080,left=80,top=50');")
                    hdnDocumentId.Value = CType(e.Row.FindControl("lblDocId"), Label).Text + "^" + CType(e.Row.FindControl("lblFileUncPath"), Label).Text

                    If Session("DocSec")(0) = "0" Then
                        CType(e.Row.FindControl("cmd_delete"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete', 'Documents');return false;")
                    Else
                        CType(e.Row.FindControl("cmd_delete"), WebControls.Image).Attributes.Add("onclick", "javascript:BtnCallType('" & hdnDocumentId.Value & "');return false;")
                    End If



                End If

            End If

        End If

    End Sub

    Private Sub grdDocus_RowDeleting(sender As Object, e As GridViewDeleteEventArgs) Handles grdDocus.RowDeleting
    End Sub

    Private Sub grdDocus_RowUpdated(sender As Object, e As GridViewUpdatedEventArgs) Handles grdDocus.RowUpdated
    End Sub

    ''' <summary>
    ''' A rebind comes first when no griddatasource is held in view state, because DataSource is not
    ''' kept across postbacks. The direction toggle below is then overridden for the clicked column
    ''' by its header class.
    ''' </summary>
    Private Sub grdDocus_Sorting(sender As Object, e As GridViewSortEventArgs) Handles grdDocus.Sorting

        Dim _sortString As String

        If Me.ViewState("griddatasource") Is Nothing Then

            If Me.ViewState("FindAll") = True And Not Me.ViewState("QuickFind") = True Then  'Show All Document Not just current projects
                lf_BindGrid(True, True)
            Else
                lf_BindGrid(False, CBool(Me.ViewState("QuickFind") = True))
            End If
        End If

        If Not Me.ViewState("sSortDir") Is Nothing AndAlso Me.ViewState("sSortDir").ToString = "Asc" Then
            Me.ViewState("sSortDir") = "Desc"
        Else
            Me.ViewState("sSortDir") = "Asc"
        End If

        Me.ViewState("sortBy") = e.SortExpression


        'reset CSS classes to give sort icon to current column

        For i As Integer = 1 To Me.grdDocus.Columns.Count - 1
            If Me.grdDocus.Columns(i).SortExpression <> "" Then
                If e.SortExpression = Me.grdDocus.Columns(i).SortExpression Then
                    If Me.grdDocus.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                        Me.grdDocus.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                        _sortString = i & "|" & "gridHeaderSortDESC"
                        Me.ViewState("sSortDir") = "Desc"
                    ElseIf Me.grdDocus.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                        Me.grdDocus.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                        _sortString = i & "|" & "gridHeaderSortDESC"
                        Me.ViewState("sSortDir") = "Desc"
                    ElseIf Me.grdDocus.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                        Me.grdDocus.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC"
                        _sortString = i & "|" & "gridHeaderSortASC"
                        Me.ViewState("sSortDir") = "Asc"
                    Else
                        Me.grdDocus.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                    End If
                Else
                    Me.grdDocus.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            End If
        Next

        ' Saved per user as "column|class|expression", the format fp_getGridSortOrder splits. If
        ' the clicked column had another class, _sortString is Nothing and the value starts with
        ' "|".
        Dim _settingName As String = "ListDocumentListSortOrder|" + Session("gs_user_Id").ToString
        Dim _settingValue As String = _sortString & "|" & Me.ViewState("sortBy")

        gf_WriteSettings("", _settingName, _settingValue)

        ' TryCast gives Nothing when the source is not a DataTable, and then the grid is left
        ' unsorted.
        Dim dt As DataTable = TryCast(Me.grdDocus.DataSource, DataTable)


        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Dim dv As New DataView(dt)
            dv.Sort = e.SortExpression & " " & Me.ViewState("sSortDir").ToString
            Me.grdDocus.DataSource = dv
            Me.grdDocus.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Binds before setting the flags; the flags then steer later paging, sorting and refresh
    ''' postbacks.
    ''' </summary>
    Private Sub lnkbtnFindAll_Click(sender As Object, e As EventArgs) Handles lnkbtnFindAll.Click
        lf_BindGrid(True, True)
        Me.ViewState("FindAll") = True
        Me.ViewState("QuickFind") = False
    End Sub

    ''' <summary>
    ''' grdDocus.Rows holds only the current page, so only image rows shown on screen are flagged.
    ''' </summary>
    Private Sub updateAllThumbnails_Click(sender As Object, e As EventArgs) Handles updateAllThumbnails.Click
        Dim _allDocumentIdThumbnail As String = "("
        Dim _selectQuery As String = ""

        For Each row As Object In grdDocus.Rows
            If CType(row.FindControl("lbl_file_type"), Label).Text.Trim.ToUpper = "IMAGE" Then
                _allDocumentIdThumbnail &= "'" + CType(row.FindControl("lblDocId"), Label).Text.Trim + "',"
            End If
        Next

        ' The last character is trimmed: ids a and b give "('a','b',", which becomes "('a','b')".
        ' With no image rows the opening "(" itself is removed, leaving "IN)". Any exception from
        ' the update is ignored by the empty Catch.
        _allDocumentIdThumbnail = _allDocumentIdThumbnail.Substring(0, _allDocumentIdThumbnail.Length - 1) + ")"
        _selectQuery = "UPDATE document SET thumbnail='1' WHERE document_id IN" + _allDocumentIdThumbnail


        Try
            gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), _selectQuery)
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' A value of "3|gridHeaderSortASC|title" sets sortBy to title and gives column 3 the ASC
    ''' header class; an empty setting falls back to description. sSortDir is not restored here.
    ''' Parse errors are swallowed after sortBy is set, leaving the header classes unchanged.
    ''' </summary>
    Private Sub fp_getGridSortOrder()
        Dim _userSetting As String
        Dim _columnID As Integer

        Try
            Dim _defaultSetting As String = ""
            _userSetting = gf_GetSettings(_defaultSetting, "ListDocumentListSortOrder|" + Session("gs_user_Id"), "", "String")
            If _userSetting = "" Then
                Me.ViewState("sortBy") = "description"
            Else
                Me.ViewState("sortBy") = _userSetting.Split("|")(2)
                _columnID = CInt(_userSetting.Split("|")(0))
                Me.grdDocus.Columns(_columnID).HeaderStyle.CssClass = _userSetting.Split("|")(1)
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdFind_Click(sender As Object, e As ImageClickEventArgs) Handles cmdFind.Click
        ' QuickFind records whether there is search text, so paging and sorting know whether to
        ' rerun the quick search.
        Me.ViewState("QuickFind") = txtFind.Text.Trim <> ""
        If txtFind.Text.Trim <> "" Then
            lf_BindGrid(False, True)
        Else
            ' Empty search text lists all documents, but FindAll is not set.
            lf_BindGrid(True)
        End If
    End Sub

    Private Sub lnkPrintDocumentlist_Click(sender As Object, e As EventArgs) Handles lnkPrintDocumentlist.Click
        Try
            Dim _reportName As String = ""
            Dim _reportFilter As String = ""
            Dim _htmlString As String
            _reportName = "Document List"
            ' The report is filtered to the documents from the most recent bind, via the
            ' DocumentIDs session value.
            _reportFilter = "DOCID IN (" & Session("DocumentIDs") & ")"

            Dim SessionName As String = "ReportDocument_" & _reportName
            ' The viewer window opens only when PrintReport returns an empty string and a session
            ' entry named after the report exists; its name is URL-encoded into the link. Any
            ' exception shows the print alert instead.
            If report.PrintReport(_reportName, 0, _htmlString, Nothing, Nothing, Nothing, False, _reportFilter, "") = String.Empty Then
                If Not Session(SessionName) Is Nothing Then
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", "<script language=Javascript>window.open('../ReportCenter/ReportView.aspx?SessionName=" + Server.UrlEncode(SessionName) + "','_Blank','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
                End If
            End If

        Catch ex As Exception
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "_printErr", "alert('The document list could not be printed.');", True)
        End Try
    End Sub

End Class
