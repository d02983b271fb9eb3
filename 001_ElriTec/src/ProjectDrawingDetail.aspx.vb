Option Explicit On

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BQTimeLock2014Net
Partial Public Class ProjectDrawingDetail
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Runs on every request. It rejects requests whose session no longer matches. On first load it
    ''' either opens an existing drawing (drawingID in the query string) or creates a new one. On
    ''' postback it saves the record when the client posted back with one of the three assign
    ''' function names as event target.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'check other session const
        If Session("ID") <> Session.SessionID() Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        ' Copies the session mode into a hidden field so client script can read it.
        hdnAOMode.Value = Session("Mode")

        ' Exposes product flavor and mode to client script as hidden fields, registered on every
        ' request including postbacks.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        Try
            'the web page name to assign to the _currwindowLog property
            Session("_currwindowLog") = "pnlDrawing"
            If Not IsPostBack Then
                'Here check rights for assign contacts
                If Session("DrawingSec")(0) = "0" Then
                    hdnAssignDrawingContact.Value = "false"
                Else
                    hdnAssignDrawingContact.Value = "true"
                End If


                'Here check rights for assign documents
                If Session("DrawingSec")(1) = "0" Then
                    hdnAssignDrawingDocuments.Value = "false"
                Else
                    hdnAssignDrawingDocuments.Value = "true"
                End If

                ' In VB a string compared with Nothing is compared with "", so this is true only
                ' for a non-empty query value.
                If Request.QueryString("Project_ID") <> Nothing Then
                    ' Single quotes are doubled because Project_ID is later concatenated inside
                    ' quoted SQL literals.
                    Me.ViewState("Project_ID") = Request.QueryString("Project_ID").Replace("'", "''") & ""
                Else
                    Me.ViewState("Project_ID") = Session("pid") & ""
                End If

                ' Appending "" turns a missing session value into "", so a non-empty new_pid
                ' overrides both sources above; fp_fillAssignedProject() later clears it so the
                ' override applies once.
                If Session("new_pid") & "" <> Nothing Then
                    Me.ViewState("Project_ID") = Session("new_pid") & ""
                End If

                'Fill necessary dropdownlists

                fp_fillCombo()
                ' A drawingID in the query string selects the edit path; its absence means a new
                ' drawing is inserted immediately.
                If Request.QueryString("drawingID") <> Nothing Then
                    ' Quotes doubled for the same reason as Project_ID, since DrawingID is placed
                    ' in SQL literals by the fill methods.
                    Me.ViewState("DrawingID") = Request.QueryString("drawingID").Replace("'", "''")

                    'Fill Drawing data
                    fp_fillDrawingData()
                    'Fill assigned projects
                    fp_fillAssignedProject()
                    fp_Fill_Project_Contact_Dropdownlist()
                    fp_fillAssignedContacts()


                    fp_fillAssignedDocuments()


                Else
                    'here set and create Drawing_ID
                    'Create date and date issued
                    If Not Session("ClientDate") Is Nothing Then
                        ' The client-supplied date is preferred over server time so the defaults
                        ' match the user's clock.
                        Me.txtCreatedDate.Text = Session("ClientDate").Date()
                    Else
                        Me.txtCreatedDate.Text = Now().Date()
                    End If
                    If Not Session("ClientDate") Is Nothing Then
                        ' "hh:mm tt" gives 12-hour time, e.g. 14:05 becomes "02:05 PM".
                        Me.txtCreateTime.Text = String.Format("{0:hh:mm tt}", Session("ClientDate"))
                    Else
                        Me.txtCreateTime.Text = TimeOfDay.ToString("hh:mm tt")
                    End If



                    ' txtDateIssued must be filled before fp_Create_New_Record, which reads it
                    ' with CDate to set date_issued.
                    If Not Session("ClientDate") Is Nothing Then
                        Me.txtDateIssued.Text = Session("ClientDate").Date()
                    Else
                        Me.txtDateIssued.Text = Now().Date()
                    End If


                    'Project full name [Generally, the project_number + project_name]
                    txtclcprojectnamefull.Text = Session("pnum") & ":" & " " & Session("pname")
                    ' With both pnum and pname empty the text is ": ", which trims to ":", so the
                    ' box is cleared instead of showing a lone colon.
                    If (txtclcprojectnamefull.Text.Trim = ":") Then
                        txtclcprojectnamefull.Text = ""
                    End If
                    ' Inserts the drawing and its project and contact links, stores the new ID in
                    ' ViewState("DrawingID"), and queues a redirect to the detail view; the fills
                    ' below then read the new record.
                    fp_Create_New_Record()

                    fp_fillAssignedContacts()
                    fp_Fill_Project_Contact_Dropdownlist()
                    fp_fillDrawingData()
                    fp_fillAssignedContacts()

                End If


                ' Runs after DrawingID is known on both paths, because the contact query excludes
                ' contacts already linked to that drawing and stores its SQL for
                ' btnAddAllContact_Click.
                fp_Fill_Project_Contact_Dropdownlist()

                'Fill asigned documents
                fp_fillAssignedDocuments()
                If Me.ViewState("Project_ID").ToString.ToUpper = "" Then
                    fp_fillAssignedProject(Me.ViewState("Project_ID"))
                End If
                ' Locks the edit fields according to the edit rights for the drawing's creator.
                If Request.QueryString("drawingID") = Nothing = False Or Request.QueryString("drawingID") Is String.Empty = False Then
                    fp_ValidateEditSecurity()
                End If
            End If
            ' Strips the display date format from the date boxes on postback so later code parses
            ' raw dates; Page_PreRender applies it again before rendering.
            If Me.Page.IsPostBack = True Then
                Call gf_RemoveFormat(AOCulture.Format.Date, New Control() {txtCreatedDate, txtDateIssued})
            End If

            If Me.Page.IsPostBack = True Then
                ' postEventSourceID is the __EVENTTARGET form field, which here may carry a client
                ' function name instead of a control ID.
                If Not IsNothing(Request.Form(postEventSourceID)) Then
                    Dim eventControlStr As String = Request.Form(postEventSourceID).Trim()

                    ' Only these three names save the record; the name is then sent back as
                    ' startup script so the client continues its assign step after the save.
                    If eventControlStr = "fp_AssignProject()" Or eventControlStr = "fp_AssignContacts()" Or eventControlStr = "fp_AssignDocuments()" Then
                        fp_Update_Existing_Record(eventControlStr)
                    Else
                        eventControlStr = ""
                    End If

                End If
            End If

            Call gf_AddDateFormatInfo(Me)
        Catch ex As Exception

        End Try

        ' Also runs when the Try block throws, so the page always gets its date format
        ' information.
        Call gf_AddDateFormatInfo(Me)
    End Sub


    ''' <summary>
    ''' Disables every editable field and flags hdnEditSecurity when the user is the creator
    ''' (createUserID from the query string) but lacks the own-edit right (index 7), or is not the
    ''' creator and lacks the others-edit right (index 8).
    ''' </summary>
    Public Sub fp_ValidateEditSecurity()
        If (Session("DrawingSec")(7) = 0 And Session("gs_user_id") = (Request.QueryString("createUserID") & "")) Or (Session("DrawingSec")(8) = 0 And Not (Session("gs_user_id") = (Request.QueryString("createUserID") & ""))) Then
            hdnEditSecurity.Value = "true"
            txtCreatedDate.Enabled = False
            txtCreateTime.Enabled = False
            txtDateIssued.Enabled = False
            txtDrawingNo.Enabled = False
            txtDrawingTitle.Enabled = False
            txtLatestRevision.Enabled = False
            ddlStatus.Enabled = False
            txtComments.Enabled = False
        End If
    End Sub

    Private Sub downLoadFile()
        Try
            ' The file path comes from a hidden field set on the client; errors from the download
            ' are caught and ignored.
            Dim filepath As String = hdnStoreDocPath.Value
            Call Document.gf_DownloadFile(Me, filepath, "")
        Catch
        End Try
    End Sub
    '------------------------------------------------------------------------------------------

    'populates datagrid with all assigned projects for a given drawing
    Private Sub fp_fillAssignedProject()
        Dim ls_Sql As String
        Dim dt As New DataTable
        Dim ls_ProjectID As String = ""

        ' A missing ViewState value becomes "" so the trim and early exit below handle it.
        If Me.ViewState("Project_ID") <> Nothing Then
            ls_ProjectID = Me.ViewState("Project_ID")
        Else
            ls_ProjectID = ""
        End If

        ls_ProjectID = ls_ProjectID.Trim()

        If ls_ProjectID = "" Then Exit Sub
        ' The text is built as number, colon, name with no space, e.g. "P-12" and "Tower" give
        ' "P-12:Tower"; it is cached in FullProjectName so fp_fillDrawingData shows it instead of
        ' the stored column.
        ls_Sql = "SELECT project_name,project_number FROM project WHERE project_id='" & ls_ProjectID & "';"

        dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_Sql)
        If dt.Rows.Count > 0 Then

            'Project full name [Generally, the project_number + project_name]
            txtclcprojectnamefull.Text = dt.Rows(0)("project_number") & ":" & "" & dt.Rows(0)("project_name")
            Me.ViewState("FullProjectName") = txtclcprojectnamefull.Text.Trim()
        Else
            Me.ViewState("FullProjectName") = Nothing
        End If
        ' Clears new_pid so the override in Page_Load does not apply to later loads.
        Session("new_pid") = String.Empty
    End Sub
    ''' <summary>
    ''' Same lookup as the parameterless overload, but for an explicit project ID, and it leaves
    ''' new_pid untouched.
    ''' </summary>
    Private Sub fp_fillAssignedProject(ByVal pid As String)

        Dim ls_Sql As String
        Dim dt As New DataTable
        If pid = "" Then Exit Sub
        ls_Sql = "SELECT project_name,project_number FROM project WHERE project_id='" & pid & "';"

        dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_Sql)
        If dt.Rows.Count > 0 Then

            'Project full name [Generally, the project_number + project_name]
            txtclcprojectnamefull.Text = dt.Rows(0)("project_number") & ":" & "" & dt.Rows(0)("project_name")
            Me.ViewState("FullProjectName") = txtclcprojectnamefull.Text.Trim()
        Else
            Me.ViewState("FullProjectName") = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Inserts a drawing row, then a drawing_project row and a drawing_contact row that both reuse
    ''' the drawing's new GUID, so the links always point to the record just inserted.
    ''' </summary>
    Private Sub fp_Create_New_Record()
        Try
            ' A drawing ID kept in Session("Recall") from an earlier creation is restored once and
            ' then cleared; it is set again at the end of this method.
            If Session("Recall") <> Nothing Then
                Me.ViewState("DrawingID") = Session("Recall")
                Session("Recall") = Nothing
            End If
            'Drawing ID
            Dim ls_DrawingNR As String = ""

            Dim ls_ProjectID As String = ""
            Dim ls_Desc As String = ""
            Dim moObj_Drawing As New Records.drawing
            Dim moObj_DrawingProject As New drawing_project
            Dim moObj_DrawiContac As New drawing_contact

            ls_ProjectID = Me.ViewState("Project_ID") & ""


            With moObj_Drawing
                moObj_Drawing.drawing_id = System.Guid.NewGuid()
                .ol_client_id = 1
                If Not Session("ClientDate") Is Nothing Then
                    .create_date = Session("ClientDate").Date()
                Else
                    .create_date = DateTime.Now()
                End If
                ' Relies on Page_Load having filled txtDateIssued; an unparseable date throws and
                ' the outer Catch skips the whole insert.
                .date_issued = CDate(Me.txtDateIssued.Text)
                ' The session user ID must be a GUID; otherwise Parse throws and nothing is
                ' inserted.
                .created_by_id = System.Guid.Parse(Session("gs_user_id"))
                .modified_by_id = System.Guid.Parse(Session("gs_user_id"))

                Dim ldt_project As DataTable
                Dim ls_sql As String = ""


                If (ls_ProjectID <> "") Then
                    ls_sql = "SELECT project_name,project_number FROM project WHERE project_id='" & ls_ProjectID & "' "
                    ldt_project = New DataTable
                    ldt_project = gf_GetDataTable2(Session("cnGlobal"), ls_sql)
                    If ldt_project.Rows.Count > 0 Then
                        .clc_project_name = ldt_project.Rows(0)("project_name").ToString()
                        .clc_project_number = ldt_project.Rows(0)("project_number").ToString()
                        ' Here the full name joins number and name with a space, e.g. "P-12
                        ' Tower", unlike the colon form used by fp_fillAssignedProject.
                        .clc_project_name_full = .clc_project_number & " " & .clc_project_name
                        txtclcprojectnamefull.Text = .clc_project_name_full
                    End If
                End If

                ' On a fresh page the status list starts with the blank entry whose value is
                ' Guid.Empty, so this parses to an empty GUID unless a status was chosen.
                .status_id = System.Guid.Parse(Me.ddlStatus.SelectedItem.Value)

                .Insert_drawing()

            End With
            With moObj_DrawingProject
                moObj_DrawingProject.drawing_project_id = System.Guid.NewGuid()
                moObj_DrawingProject.drawing_id = moObj_Drawing.drawing_id
                ' project_id is set only when a project is known; the link row is still inserted
                ' without it.
                If Me.ViewState("Project_ID").ToString() <> "" Then
                    moObj_DrawingProject.project_id = System.Guid.Parse(ls_ProjectID)
                Else
                    Me.ViewState("Project_ID") = ""
                End If
                moObj_DrawingProject.ol_client_id = 1
                moObj_DrawingProject.Insert_drawing_project()
            End With
            Dim contactID As String = ""
            With moObj_DrawiContac
                moObj_DrawiContac.drawing_contact_id = System.Guid.NewGuid()
                moObj_DrawiContac.drawing_id = moObj_Drawing.drawing_id


                ' The contact comes from the session when present, otherwise from the project's
                ' own contact_id; an empty result leaves contact_id unset before the insert.
                If Session("ContactId") <> Nothing Then
                    moObj_DrawiContac.contact_id = System.Guid.Parse(Session("ContactId"))
                Else
                    Dim ls_sql As String
                    ls_sql = "SELECT contact_id FROM project WHERE project_id='" & ls_ProjectID & "'"
                    contactID = gf_ExecuteQueryScalar(ls_sql, Session("cnGlobal"))
                    If contactID <> "" Then
                        moObj_DrawiContac.contact_id = System.Guid.Parse(contactID)
                    End If
                End If

                moObj_DrawiContac.ol_client_id = 1
                moObj_DrawiContac.Insert_drawing_contact()
            End With
            Me.ViewState("DrawingID") = moObj_Drawing.drawing_id

            ' Defaults to "Project" when no LogPage is given; the value is encoded with
            ' fp_ScriptUrlParam because it goes into a quoted JavaScript URL.
            Dim ls_LogPage As String = "" & Request.QueryString("LogPage") & ""
            If ls_LogPage = "" Then
                ls_LogPage = "Project"
            End If

            Dim ls_LogPageParam As String = fp_ScriptUrlParam(ls_LogPage)
            ' Navigates the parent window to the detail view for the new drawing, so a create is
            ' followed by a reload in edit mode.
            System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "keyp3", "parent.window.location='../Project/ProjectDrawingDetailView.aspx?Page=" & ls_LogPageParam & "&LogPage=" & ls_LogPageParam & "&drawingID=" & moObj_Drawing.drawing_id.ToString & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=705,width=1120,left=80,top=18'", True)
            Session("Recall") = Me.ViewState("DrawingID")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Loads the drawing's fields into the controls from the first row returned, using the
    ''' ViewState DrawingID and, when set, the project.
    ''' </summary>
    Private Sub fp_fillDrawingData()
        Try

            Dim ls_sql As String
            Dim ldt_Docview As DataTable
            Dim ls_ProjectID As String = ""
            If Me.ViewState("Project_ID") <> Nothing Then
                ls_ProjectID = Me.ViewState("Project_ID")
            Else
                ls_ProjectID = ""
            End If
            ls_ProjectID = ls_ProjectID.Trim()

            ' The left join on drawing_project can return one row per linked project; filtering by
            ' Project_ID and ordering by date_issued decides which row is used.
            ls_sql = "SELECT D.drawing_id, D.drawing_nr, D.clc_project_number,D.clc_project_name,D.create_date,D.latest_revision, D.title, D.status_id, D.date_issued,D.comments,D.clc_project_name_full,ut.clc_user_name FROM drawing D " & _
                "LEFT JOIN drawing_project DP " & _
                "ON D.drawing_id = DP.drawing_id " & _
                "LEFT OUTER JOIN [user_table] ut " & _
                "on D.created_by_id=ut.user_id WHERE " & _
                "D.ol_client_id =1 AND D.drawing_id='" & Me.ViewState("DrawingID").ToString & "'"
            If ls_ProjectID <> "" Then
                ls_sql &= " AND DP.project_id='" & ls_ProjectID & "'"
            End If
            ls_sql &= " ORDER BY D.date_issued DESC;"

            ldt_Docview = New DataTable
            ldt_Docview = gf_GetDataTable2(Session("cnGlobal"), ls_sql)

            If ldt_Docview.Rows.Count > 0 Then
                ' Each column is copied only when not DBNull, so controls keep their defaults for
                ' missing values.
                If ldt_Docview.Rows(0)("drawing_id") IsNot DBNull.Value Then
                    Me.ViewState("DrawingID") = ldt_Docview.Rows(0)("drawing_id")
                End If

                If ldt_Docview.Rows(0)("create_date") IsNot DBNull.Value Then
                    Me.txtCreatedDate.Text = CDate(ldt_Docview.Rows(0)("create_date")).Date()
                End If
                If ldt_Docview.Rows(0)("create_date") IsNot DBNull.Value Then
                    Me.txtCreateTime.Text = String.Format("{0:hh:mm tt}", Session("ClientDate"))
                End If
                If ldt_Docview.Rows(0)("date_issued") IsNot DBNull.Value Then
                    Me.txtDateIssued.Text = ldt_Docview.Rows(0)("date_issued")
                End If

                If (ldt_Docview.Rows(0)("drawing_nr") Is DBNull.Value = False) Then
                    Me.txtDrawingNo.Text = ldt_Docview.Rows(0)("drawing_nr").ToString
                End If

                If (ldt_Docview.Rows(0)("latest_revision") Is DBNull.Value = False) Then
                    Me.txtLatestRevision.Text = ldt_Docview.Rows(0)("latest_revision").ToString
                End If

                If (ldt_Docview.Rows(0)("Title") Is DBNull.Value = False) Then
                    Me.txtDrawingTitle.Text = ldt_Docview.Rows(0)("Title").ToString
                End If

                If (ldt_Docview.Rows(0)("comments") Is DBNull.Value = False) Then
                    Me.txtComments.Text = ldt_Docview.Rows(0)("comments").ToString
                End If

                'Set Project full name
                If Me.ViewState("FullProjectName") IsNot Nothing Then
                    Me.txtclcprojectnamefull.Text = Me.ViewState("FullProjectName")
                Else
                    If (ldt_Docview.Rows(0)("clc_project_name_full") Is DBNull.Value = False) Then
                        Me.txtclcprojectnamefull.Text = ldt_Docview.Rows(0)("clc_project_name_full").ToString
                    End If
                End If


                If (ldt_Docview.Rows(0)("status_id") Is DBNull.Value = False) Then
                    ' Selecting a status ID not in ddlStatus throws, and the Catch then skips the
                    ' rest of the fill.
                    Me.ddlStatus.SelectedValue = ldt_Docview.Rows(0)("status_id").ToString
                End If

            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Fills the status list from value list 14, sorted by description.
    ''' </summary>
    Private Sub fp_fillCombo()

        Try

            Dim ldt_Main As New DataTable
            Dim ldr_New As DataRow
            Dim ls_sql As String = ""

            ls_sql = ""
            ls_sql = "SELECT DISTINCT vl_values_id,description FROM value_lists_values WHERE vl_id='14' order by description;"
            ldt_Main = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)

            ldr_New = ldt_Main.NewRow()
            ' A blank first row with Guid.Empty as its value gives a parseable value when no
            ' status is chosen.
            ldr_New(0) = System.Guid.Empty.ToString
            ldr_New(1) = ""
            ldt_Main.Rows.InsertAt(ldr_New, 0)
            Me.ddlStatus.Items.Add("")
            Me.ddlStatus.DataSource = ldt_Main
            Me.ddlStatus.DataTextField = "description"
            Me.ddlStatus.DataValueField = "vl_values_id"
            Me.ddlStatus.DataBind()

            ldt_Main.Dispose()

        Catch ex As Exception
        End Try

    End Sub

    'Show assigned documents for current drawing
    Private Sub fp_fillAssignedDocuments()

        'drawing_document_id is selected in order to delete record from drawing_document
        Dim ls_sql As String = ""
        ' Without a DrawingID nothing is queried and the grid is left unbound.
        If Me.ViewState("DrawingID") IsNot Nothing Then
            ' Missing file type icons fall back to a default image, and drawing_document_id is
            ' returned so gridDocs_DeleteCommand can remove the link.
            ls_sql = "SELECT  dd.drawing_document_id, d.document_id , isNull(d.clc_file_type_icon,'../AO_Images/Close.gif')as clc_file_type_icon , d.title as 'Title', d.description,file_unc_path,"
            ls_sql &= "d.clc_file_type ,d.document_date as 'Date', d.created_by_id,ut.clc_user_name "
            ls_sql &= "FROM document d "
            ls_sql &= "LEFT JOIN document_project b ON  d.document_id = b.document_id "
            ls_sql &= "LEFT JOIN user_table ut ON  d.created_by_id= ut.user_id "
            ls_sql &= "LEFT JOIN drawing_document dd  ON  d.document_id= dd.document_id "
            ls_sql &= "WHERE  dd.drawing_id = '" & Me.ViewState("DrawingID").ToString & "' "
            ' Only active documents are listed; rows flagged as folders are excluded.
            ls_sql &= "and d.document_status = 'active' and (d.is_folder is null or d.is_folder=0);"

            Dim ldt_GridList As New DataTable

            ldt_GridList = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
            If ldt_GridList Is Nothing = False Or ldt_GridList.Rows.Count > 0 Then
                gridDocs.DataSource = ldt_GridList
                gridDocs.DataBind()
            End If
        End If

    End Sub
    'Updates a Drawing record
    '------------------------------------------------------------------------------------------
    Private Sub fp_Update_Existing_Record(Optional ByVal procName As String = "")
        ' Saves the form back to the drawing identified by ViewState("DrawingID"); an exception
        ' anywhere skips the update and the startup script.
        Try
            'Drawing ID
            Dim ls_DrawingNR As String
            Dim ls_ProjectID As String
            Dim moObj_Drawing As New Records.drawing
            With moObj_Drawing
                .ol_client_id = 1

                ' The display format is applied to the date boxes while the complete dates are
                ' resolved and removed right after; keep the two calls paired, because postback
                ' code expects the unformatted state.
                Call gf_ApplyFormat(AOCulture.Format.Date, New Control() {txtCreatedDate, txtDateIssued})


                ' The table, column, key and current text are all passed, so the helper works from
                ' both the stored row and the edited value.
                .create_date = Project.gf_getCompleteDate("create_date", "drawing", "drawing_id", Me.ViewState("DrawingID").ToString, Me.txtCreatedDate.Text.Trim)
                .date_issued = Project.gf_getCompleteDate("date_issued", "drawing", "drawing_id", Me.ViewState("DrawingID").ToString, Me.txtDateIssued.Text.Trim)

                Call gf_RemoveFormat(AOCulture.Format.Date, New Control() {txtCreatedDate, txtDateIssued})


                .drawing_nr = Me.txtDrawingNo.Text

                ' Empty text boxes leave these properties unset on the record.
                If Me.txtLatestRevision.Text <> "" Then
                    .latest_revision = Me.txtLatestRevision.Text
                End If

                If Me.txtDrawingTitle.Text <> "" Then
                    .title = Me.txtDrawingTitle.Text
                End If

                If Me.txtComments.Text <> "" Then
                    .comments = Me.txtComments.Text
                End If

                .created_by_id = System.Guid.Parse(Session("gs_user_id"))

                .modified_by_id = System.Guid.Parse(Session("gs_user_id"))
                ' Project name and number come from the session, not from the text box.
                .clc_project_name = Session("pname")
                .clc_project_number = Session("pnum")
                'Added clc_project_name_full
                If (Me.txtclcprojectnamefull.Text <> "") Then
                    .clc_project_name_full = Me.txtclcprojectnamefull.Text
                End If
                ' A non-empty selection is needed before the selected value is parsed as the
                ' status GUID.
                If (Me.ddlStatus.Text <> Nothing) Then
                    .status_id = System.Guid.Parse(Me.ddlStatus.SelectedItem.Value)
                End If
                ' DrawingID must hold a GUID string; both new and loaded drawings store one.
                .Update_drawing(System.Guid.Parse(Me.ViewState("DrawingID").ToString))
            End With
            If procName <> "" Then
                System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "callProcedures", procName, True)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Links the contact held in hdn_contact to the drawing only when no link exists yet, so
    ''' repeated clicks make no duplicates.
    ''' </summary>
    Protected Sub btnAddContact_Click(sender As Object, e As EventArgs) Handles btnAddContact.Click
        Try


            Dim Obj_DrawiContac As New drawing_contact
            Dim ls_sql As String = ""
            Dim li_ContactCount As String
            ls_sql = "SELECT COUNT(d.drawing_id) FROM  drawing_contact d WHERE d.ol_client_id = 1 AND d.drawing_id = '" & Me.ViewState("DrawingID").ToString & "' AND d.contact_id = '" & Me.hdn_contact.Value.Replace("'", "''") & "'"
            li_ContactCount = gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("cnGlobal"))

            ' A count of 0 means there is no existing link. After the insert both the grid and the
            ' dropdown are refreshed, and the dropdown query leaves out the new contact.
            If CInt(li_ContactCount) = 0 Then
                With Obj_DrawiContac
                    .drawing_contact_id = System.Guid.NewGuid()
                    .contact_id = System.Guid.Parse(Me.hdn_contact.Value)
                    .ol_client_id = 1
                    .drawing_id = System.Guid.Parse(Me.ViewState("DrawingID").ToString)
                    .Insert_drawing_contact()
                End With
                fp_fillAssignedContacts()
                fp_Fill_Project_Contact_Dropdownlist()
            End If

        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Re-runs the contact query saved by fp_Fill_Project_Contact_Dropdownlist, so that method must
    ''' have run on this page first, and links every listed contact not yet on the drawing.
    ''' </summary>
    Protected Sub btnAddAllContact_Click(sender As Object, e As EventArgs) Handles btnAddAllContact.Click
        Dim ls_ProjectID As String
        Try
            ls_ProjectID = Me.ViewState("Project_ID").ToString
            Dim Obj_DrawiContac As New drawing_contact
            Dim ls_sql As String = ""
            Dim li_ContactCount As String
            Dim i As Integer
            ls_sql = Me.ViewState("_SQLContacts")
            Dim ldt_Main As New DataTable
            ldt_Main = gf_GetDataTable2(Session("cnGlobal"), ls_sql)
            If ldt_Main Is Nothing = False Or ldt_Main.Rows.Count > 0 Then
                For i = 0 To ldt_Main.Rows.Count - 1
                    ls_sql = ""
                    ' DataTable column lookup ignores case, so "contactid" finds the ContactID
                    ' column.
                    ls_sql = "SELECT COUNT(drawing_id) FROM drawing_contact WHERE drawing_id='" & Me.ViewState("DrawingID").ToString() & "' AND contact_id='" & ldt_Main.Rows(i).Item("contactid").ToString & "';"
                    li_ContactCount = gf_ExecuteQueryScalar(ls_sql, Session("cnGlobal"))

                    ' Rows with an empty contact ID are skipped, and so are contacts already
                    ' linked, so running this twice adds nothing new.
                    If ldt_Main.Rows(i).Item("contactid").ToString <> "" AndAlso Val(li_ContactCount) = 0 Then
                        With Obj_DrawiContac
                            ' The same record object is reused, with a new GUID for each insert so
                            ' each row gets its own key.
                            .drawing_contact_id = System.Guid.NewGuid()
                            .contact_id = ldt_Main.Rows(i).Item("contactid")
                            .ol_client_id = 1
                            .drawing_id = System.Guid.Parse(Me.ViewState("DrawingID").ToString)
                            .Insert_drawing_contact()
                        End With
                    End If
                Next
                fp_fillAssignedContacts()
                fp_Fill_Project_Contact_Dropdownlist()
            End If
        Catch ex As Exception
        End Try
    End Sub


    'Show assigned contacts for current drawing
    Private Sub fp_fillAssignedContacts()
        Dim ls_sql As String = ""
        ' The inner join lists only links whose contact still exists in the contact table.
        If Me.ViewState("DrawingID") IsNot Nothing Then
            ls_sql = "SELECT dc.drawing_contact_id,c.contact_name,c.company_name FROM drawing_contact dc INNER JOIN contact c on dc.contact_id=c.contact_id Where dc.drawing_id='" & Me.ViewState("DrawingID").ToString & "';"
            Dim ldt_GridList As New DataTable
            ldt_GridList = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_sql)
            If ldt_GridList Is Nothing = False Or ldt_GridList.Rows.Count > 0 Then
                gridContact.DataSource = ldt_GridList
                gridContact.DataBind()
            End If
        End If

    End Sub

    ''' <summary>
    ''' The first cell of the row holds the drawing_contact_id. The dropdown is refilled afterwards
    ''' so the removed contact can be selected again.
    ''' </summary>
    Private Sub gridContact_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridContact.DeleteCommand
        Try
            Dim loRow As DataGridItem
            loRow = e.Item
            Dim drawingCont As System.Guid = System.Guid.Parse(loRow.Cells(0).Text)
            Dim MeObj_drawingCont As New drawing_contact
            Call MeObj_drawingCont.Delete_drawing_contact(drawingCont, "")
            fp_fillAssignedContacts()
            fp_Fill_Project_Contact_Dropdownlist()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds the list of project contacts and members not yet linked to the drawing. It falls back
    ''' to Session("pid") and returns without binding when no project is known.
    ''' </summary>
    Private Sub fp_Fill_Project_Contact_Dropdownlist()
        Dim ls_ProjectID As String

        If Me.ViewState("Project_ID").ToString.ToUpper <> "" Then
            ls_ProjectID = Me.ViewState("Project_ID")
        Else
            If Session("pid") = Nothing Then
                Exit Sub
            Else
                ls_ProjectID = Session("pid").ToString
            End If
        End If
        If ls_ProjectID.Trim = "" Then Exit Sub
        Dim ldt_Main As DataTable
        Dim ldr_New As DataRow
        Dim ls_sql As String = ""

        ' The first branch takes active project contacts and the second active project members
        ' matched to contacts through user_id; each name gets its role appended, e.g. "Ann Lee,
        ' Architect".
        ls_sql = "SELECT ContactID,max(Contact_Name) as Contact_Name " & _
             " from( " & _
             "SELECT c.contact_id AS ContactID," & _
             "CASE WHEN pc.contact_role IS NOT NULL THEN c.contact_name + ', ' + pc.contact_role " & _
             "ELSE c.contact_name END AS Contact_Name " & _
             "FROM project_contact pc " & _
             "LEFT JOIN contact c ON pc.contact_id = c.contact_id " & _
             "WHERE pc.ol_client_id = 1 " & _
             "AND pc.is_active = 1 " & _
             "AND pc.project_id = '" & ls_ProjectID & "' AND  pc.contact_id NOT IN (SELECT dc.contact_id FROM drawing_contact dc WHERE dc.drawing_id = '" & Me.ViewState("DrawingID").ToString & "' AND   dc.contact_id IS NOT NULL) " & _
             "UNION ALL " & _
             "SELECT c.contact_id AS ContactID," & _
             "CASE WHEN pm.member_role IS NOT NULL THEN c.contact_name + ', ' + pm.member_role ELSE c.contact_name " & _
             "END AS Contact_Name FROM project_member pm LEFT JOIN contact c ON pm.user_id = c.user_id WHERE pm.ol_client_id = 1 " & _
             "AND pm.flag_active = 1 AND pm.project_id ='" & ls_ProjectID & "' AND pm.user_id NOT IN (SELECT dc.contact_id FROM drawing_contact dc WHERE dc.drawing_id = '" & Me.ViewState("DrawingID").ToString & "' AND dc.contact_id IS NOT NULL) )AS _Table" & _
             " GROUP BY contactID "
        ' Grouping by ContactID with MAX keeps one name per person: "Ann Lee, Architect" and "Ann
        ' Lee, Lead" keep "Ann Lee, Lead". The SQL is kept for btnAddAllContact_Click.
        Me.ViewState("_SQLContacts") = ls_sql
        ldt_Main = New DataTable

        ldr_New = ldt_Main.NewRow()
        ldt_Main = gf_GetDataTable2(Session("cnGlobal"), ls_sql)

        ldr_New = ldt_Main.NewRow()
        ldr_New(1) = ""
        ' The blank first row carries Guid.Empty, so selecting nothing still gives a GUID-shaped
        ' value.
        ldr_New(0) = System.Guid.Empty
        ldt_Main.Rows.InsertAt(ldr_New, 0)
        Me.ddlprojectContact.Items.Add("")
        Me.ddlprojectContact.DataSource = ldt_Main
        Me.ddlprojectContact.DataTextField = "Contact_Name"
        Me.ddlprojectContact.DataValueField = "ContactID"
        Me.ddlprojectContact.DataBind()
        ldt_Main.Dispose()

    End Sub

    ''' <summary>
    ''' Saves the record, closes the popup, and asks the opener to refresh its Drawing list; the
    ''' try/catch in the script covers an opener that is gone or lacks refreshPage.
    ''' </summary>
    Protected Sub donBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles donBtn.Click
        fp_Update_Existing_Record()
        System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "closeme", "parent.window.close();try{parent.window.opener.window.refreshPage('Drawing');}catch(e){}", True)
    End Sub
    Protected Sub lnlkAssingProject_Click(sender As Object, e As EventArgs) Handles lnlkAssingProject.Click
        ' Assigning a project saves and closes exactly like the Done button.
        Me.donBtn_Click(Nothing, Nothing)
    End Sub
    Protected Sub lnkbtnviewproject_Click(sender As Object, e As EventArgs) Handles lnkbtnviewproject.Click
        ' Only with a known project does it close the popup and send the opener's parent to the
        ' project view, with the ID encoded for a JavaScript URL.
        If Me.ViewState("Project_ID").ToString <> "" Then
            Dim scriptText As String = "window.parent.close();  window.parent.opener.parent.location = '../Project/ProjectDetailView.aspx?"
            scriptText &= "pid=" & fp_ScriptUrlParam(Me.ViewState("Project_ID").ToString) & "&Page=Project';"
            System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "cls", scriptText, True)
        End If
    End Sub

    Protected Sub gridContact_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridContact.ItemDataBound
        ' Only data rows get a delete button script.
        If (e.Item.ItemType = ListItemType.Footer) Or (e.Item.ItemType = ListItemType.Header) Then
            'Don`t do anything
        Else
            ' Without delete-contact rights (index 5) the click shows a message and returns false,
            ' which cancels the postback; otherwise the user must confirm.
            If Session("DrawingSec")(5) = "0" Then
                CType(e.Item.FindControl("lnkDelete"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete Drawings Contacts','Drawings');return false;")
            Else

                CType(e.Item.FindControl("lnkDelete"), ImageButton).Attributes.Add("onclick", "return confirm('Are you sure you want to delete this contact?');")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Value is URL-encoded first, then escaped for a JavaScript string, so it fits in a quoted
    ''' script URL, e.g. "Project &amp; Co" becomes "Project+%26+Co".
    ''' </summary>
    Private Function fp_ScriptUrlParam(ByVal value As String) As String
        Return HttpUtility.JavaScriptStringEncode(HttpUtility.UrlEncode(value & ""))
    End Function
    ''' <summary>
    ''' Formats the date boxes for display before rendering; the postback path in Page_Load removes
    ''' the format again.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        Call gf_ApplyFormat(AOCulture.Format.Date, New Control() {txtCreatedDate, txtDateIssued})
    End Sub
    Private Sub gridDocs_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridDocs.DeleteCommand
        Try
            Dim loRow As DataGridItem
            loRow = e.Item
            ' The second cell holds the drawing_document_id returned by fp_fillAssignedDocuments;
            ' the grid is re-bound after the delete.
            Dim drawingdoc As System.Guid = System.Guid.Parse(loRow.Cells(1).Text)
            Dim MeObj_drawingCont As New drawing_document
            Call MeObj_drawingCont.Delete_drawing_document(drawingdoc)
            fp_fillAssignedDocuments()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub gridDocs_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridDocs.ItemDataBound
        If (e.Item.ItemType = ListItemType.Footer) Or (e.Item.ItemType = ListItemType.Header) Then
            'Don`t do anything
        Else
            ' Cells are read by position: 0 is the document ID, 2 the file path, 7 the file type.
            Dim doc_id As String = e.Item.Cells(0).Text
            Dim docPath As String = e.Item.Cells(2).Text
            ' Email documents open the email info page; all others open the document view, with
            ' the path URL-encoded.
            If (e.Item.Cells(7).Text.ToUpper = "EMAIL") Then
                CType(e.Item.FindControl("lnkEditDoc"), Image).Attributes.Add("onclick", "parent.window.location='../DocumentManagement/EmailInfo.aspx?Id=" & doc_id & _
                                                                              "&" & "Page=" & fp_ScriptUrlParam(Request.QueryString("LogPage")) & _
                                                                                   Session("CancelTo") & "','EmailInfo','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=640,width=920,left=80,top=109.5';")

            Else
                CType(e.Item.FindControl("lnkEditDoc"), Image).Attributes.Add("onclick", "parent.window.location='../Project/ProjectDocumentInfoView.aspx?docId=" & doc_id & _
                                                                              "&" & "Page=" & fp_ScriptUrlParam(Request.QueryString("LogPage")) & _
                                                                                   Session("CancelTo") & "&docPath=" & HttpUtility.UrlEncode(docPath) & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=600,width=1080,left=80,top=50';")
            End If

            ' Without delete-document rights (index 6) the click shows a message and returns
            ' false, so no postback happens; otherwise a confirm decides.
            If Session("DrawingSec")(6) = "0" Then
                CType(e.Item.FindControl("cmd_deleteDoc"), Image).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete Drawing Documents','Drawings');return false;")
            Else

                CType(e.Item.FindControl("cmd_deleteDoc"), Image).Attributes.Add("onclick", "javascript: return confirm('Are you sure you want to delete this document?');")
            End If

        End If
    End Sub
End Class
