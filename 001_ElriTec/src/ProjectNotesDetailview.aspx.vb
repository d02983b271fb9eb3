Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class ProjectNotesDetailview_aspx
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents NotesDetailFrm As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents lnkfind As Global.System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents lnkrefind As Global.System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents LnkDel As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintNote As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents Label7 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtfilterNoteFrom As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label9 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtfilterNoteTo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents clr_filter As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents Label10 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlfilterCreatedBy As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label11 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlfilterType As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents gridNotes As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents txtfilterNoteComment As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label5 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtCreatedDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label6 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtCreateTime As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lnlkAssingProject As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkbtnviewproject As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents txtclcprojectnamefull As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label8 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlNoteType As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label20 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtComments As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents gridContact As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents Label4 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents gridDocs As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents donBtn As Global.System.Web.UI.WebControls.Button
    Protected WithEvents ddlprojectContact As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnContactSearch As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnAddAllContact As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnAddContact As Global.System.Web.UI.WebControls.Button
    Protected WithEvents hdn_contact As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAssignNotesContact As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAssignNotesDocument As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnDelNotes As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnDelNotesall As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnContactName As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnStoreDocPath As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnEditSecurity As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnModule As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnAOMode As Global.System.Web.UI.WebControls.HiddenField

    ''' <summary>
    ''' Runs on every request, before any control event handler. It first checks the login and stops
    ''' the response if the check fails. On the first request it works out the permission flags,
    ''' creates or loads the note, and fills every list and grid. On postbacks it saves the note
    ''' when the client posted one of the three assign procedure names.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        'check for valid login
        If Not Session("ID") = Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' Copies Session("Mode") into a hidden field so the page can read it on the client side.
        hdnAOMode.Value = Session("Mode")
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        Dim strProcName As Object
        Try

            ' Set on every request and again after each save in fp_SaveData, so the value stays
            ' "pnlNotes" while this page is in use.
            Session("_currwindowLog") = "pnlNotes"
            If Not IsPostBack Then

                ' The project kept in the session is cleared unless the page was opened with
                ' Page=Project or LogPage=Project. Opening from any other place therefore starts
                ' without an inherited project.
                If Not Request.QueryString("Page") = "Project" And Not Request.QueryString("LogPage") = "Project" Then
                    Session("pid") = Nothing
                    Session("pnum") = Nothing
                    Session("pname") = Nothing
                End If

                ' The security array is stored in the session because later postbacks read it
                ' again: LnkDel_Click, lnkbtnviewproject_Click and both ItemDataBound handlers.
                ' Entries 0 and 1 feed the assign flags, 3 and 4 the delete flags, 5 and 6 the
                ' link-delete buttons, and 7 the edit lock. A zero entry blocks the action.
                Session("NotesSec") = Security.gf_getSecurity(Security.SecModules.Notes)

                If Session("NotesSec")(0) = 0 Then
                    hdnAssignNotesContact.Value = "false"
                Else
                    hdnAssignNotesContact.Value = "true"
                End If

                If Session("NotesSec")(1) = 0 Then
                    hdnAssignNotesDocument.Value = "false"
                Else
                    hdnAssignNotesDocument.Value = "true"
                End If

                Dim blnIsCreator As Boolean
                ' For a new note there is no row to look up yet, so the creator check compares the
                ' session user with the createUserID query value. For an existing note it asks the
                ' database through fp_isNoteCreator. For example, with noteID absent and
                ' createUserID equal to gs_user_id, the user counts as the creator.
                If Request.QueryString("noteID") & "" = "" Then
                    blnIsCreator = Session("gs_user_id") = Request.QueryString("createUserID")
                Else
                    blnIsCreator = fp_isNoteCreator(Request.QueryString("noteID"))
                End If

                ' hdnDelNotes becomes "false" only when entry 3 is zero and the user created the
                ' note. A non-creator always gets "true" here, because deleting someone else's
                ' note is governed by entry 4 below.
                If Session("NotesSec")(3) = 0 And blnIsCreator Then
                    hdnDelNotes.Value = "false"
                Else
                    hdnDelNotes.Value = "true"
                End If

                ' The mirror of the check above. hdnDelNotesall becomes "false" only when entry 4
                ' is zero and the user did not create the note.
                If Session("NotesSec")(4) = 0 And Not blnIsCreator Then
                    hdnDelNotesall.Value = "false"
                Else
                    hdnDelNotesall.Value = "true"
                End If

                ' When entry 7 is zero and the user is the creator, the date, time, type and
                ' comment inputs are disabled and the client is told through hdnEditSecurity. In
                ' every other case the fields stay editable.
                If Session("NotesSec")(7) = 0 And blnIsCreator Then
                    hdnEditSecurity.Value = "true"
                    txtComments.Enabled = False
                    txtCreatedDate.Enabled = False
                    txtCreateTime.Enabled = False
                    ddlNoteType.Enabled = False
                End If


                ' The project comes from the Project_ID query value when it is non-blank, and
                ' otherwise from Session("pid"). Keeping it in ViewState holds it across postbacks
                ' even if the session value changes later.
                If Not Request.QueryString("Project_ID") Is Nothing AndAlso Request.QueryString("Project_ID").Trim <> "" Then
                    ViewState("Project_ID") = Request.QueryString("Project_ID")
                Else
                    ViewState("Project_ID") = Session("pid")
                End If

                ' Parent_Page is set only for the contact page. fp_create_New_Record uses it to
                ' skip copying project details onto the new note.
                If Request.QueryString("page") = "contact" Then
                    ViewState("Parent_Page") = Request.QueryString("page")
                End If

                ' Opening without a noteID inserts a new note straight away, through
                ' fp_create_New_Record, which also stores its id in ViewState("noteID"). The
                ' contact and document grids can then link to a note that already exists before
                ' the user saves.
                If Request.QueryString("noteID") = Nothing Then
                    fp_create_New_Record()

                    If Not Session("ClientDate") Is Nothing Then
                        txtCreatedDate.Text = Session("ClientDate").Date
                    Else
                        txtCreatedDate.Text = Date.Now.Date
                    End If

                    If Not Session("ClientDate") Is Nothing Then
                        ' The time is shown in 12-hour form with an AM/PM marker, for example a
                        ' client time of 15:05 shows as "03:05 PM".
                        txtCreateTime.Text = String.Format("{0:hh:mm tt}", Session("ClientDate"))
                    Else
                        txtCreateTime.Text = TimeOfDay.ToString("hh:mm tt")
                    End If
                Else
                    ViewState("noteID") = Request.QueryString("noteID")
                End If

                ' Order matters here. fp_Fill_Project_Contact_Dropdownlist,
                ' fp_fillAssignedContacts and fp_fillAssignedDocuments all read
                ' ViewState("noteID"), which the branch above has just set. fpfilldata runs after
                ' fp_fillCombo so that ddlNoteType already holds the items it selects from.
                fp_fillCombo()
                fp_Fill_Project_Contact_Dropdownlist()
                fpfilldata()
                fp_FillGridNotes()
                fp_fillAssignedContacts()
                fp_fillAssignedDocuments()
                ' When oldProjectId is passed, it becomes the session project and the project box
                ' is filled from the newProjectId query value. The next block runs later and
                ' overwrites that text whenever ViewState holds a project.
                If Not Request.QueryString("oldProjectId") = Nothing Then
                    Session("pid") = Request.QueryString("oldProjectId")
                    fp_fillAssignedProject()
                End If

                If Not ViewState("Project_ID") = Nothing Then
                    fp_fillAssignedProject(CType(ViewState("Project_ID"), String))
                End If
            End If


            ' Strips the culture date format from the three date boxes before any handler reads
            ' them. Page_PreRender puts the format back on the same boxes before rendering.
            AOCulture.gf_RemoveFormat(AOCulture.Format.Date, txtCreatedDate, txtfilterNoteFrom, txtfilterNoteTo)

            If Me.Page.IsPostBack = True Then
                ' The client names a procedure in the posted form field. Only the three assign
                ' procedures are accepted: for those the note is saved first, and fp_SaveData then
                ' registers the same name as startup script, so the client function runs against
                ' the saved note.
                If Not IsNothing(Request.Form(postEventSourceID)) Then
                    strProcName = Request.Form(postEventSourceID).Trim
                    If strProcName = "fp_AssignProject()" Or strProcName = "fp_AssignContacts()" Or strProcName = "fp_AssignDocuments()" Then
                        fp_SaveData(strProcName)
                    Else
                        strProcName = ""
                    End If
                End If
            End If

        Catch ex As Exception
            ' Rethrows with the original stack trace intact, so errors from Page_Load reach the
            ' normal page error handling.
            Throw
        End Try
        AOCulture.gf_AddDateFormatInfo(Me)

    End Sub

    ''' <summary>
    ''' Fills the project box from the newProjectId query value rather than from the ViewState
    ''' project. The text is number and name joined by a colon, for example "P-100:Bridge".
    ''' </summary>
    Private Sub fp_fillAssignedProject()
        Dim strSQL As String = ""
        Dim dt_Project As New DataTable

        strSQL = "SELECT project_name,project_number FROM project WHERE project_id='" & Replace(Request.QueryString("newProjectId"), "'", "''") & "';"

        dt_Project = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)

        If dt_Project.Rows.Count > 0 Then
            txtclcprojectnamefull.Text = dt_Project.Rows(0)("project_number") & ":" & dt_Project.Rows(0)("project_name")
        End If

    End Sub
    ''' <summary>
    ''' Does the same as the overload above, but for a given project id. When no project row
    ''' matches, the box keeps its previous text.
    ''' </summary>
    Private Sub fp_fillAssignedProject(ByVal pid As String)
        Dim strSQL As String = ""
        Dim dt_Project As New DataTable

        strSQL = "SELECT project_name,project_number FROM project WHERE project_id='" & Replace(pid, "'", "''") & "';"

        dt_Project = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)

        If dt_Project.Rows.Count > 0 Then
            txtclcprojectnamefull.Text = dt_Project.Rows(0)("project_number") & ":" & dt_Project.Rows(0)("project_name")
        End If

    End Sub
    ''' <summary>
    ''' Fills the two filter lists from the notes that already exist, narrowed to the session
    ''' project when one is set. The editable note-type list is then filled from the full value
    ''' list.
    ''' </summary>
    Private Sub fp_fillCombo()
        Dim drow As DataRow
        Dim dtList As DataTable
        Dim strProjectId As String
        Dim strSQL As String

        Try

            If Session("pid") <> Nothing Then
                strProjectId = Session("pid").ToString
            End If

            'fill combo with users who created notes
            strSQL = ""
            ' DISTINCT together with the inner join to note_project lists each creator once. Only
            ' users who created at least one note linked through note_project appear.
            strSQL = "SELECT DISTINCT UT.clc_user_name,N.created_by_id FROM note N"
            strSQL += " INNER JOIN user_table UT ON N.created_by_id = UT.user_id"
            strSQL += " INNER JOIN note_project NP ON N.note_id = NP.note_id"
            strSQL += " WHERE N.ol_client_id = 1 "

            If strProjectId <> "" Then
                strSQL &= "AND NP.project_id = '" & Replace(strProjectId, "'", "''") & "' "
            End If

            strSQL += " ORDER BY UT.clc_user_name ASC"

            dtList = New DataTable
            dtList = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)

            ' A blank first row is added, with Guid.Empty as its value. fp_FillGridNotes treats an
            ' empty selection or the all-zero id as no filter.
            drow = dtList.NewRow
            drow.Item(1) = Guid.Empty
            drow.Item(0) = ""
            dtList.Rows.InsertAt(drow, 0)


            ddlfilterCreatedBy.DataSource = dtList
            ddlfilterCreatedBy.DataTextField = "clc_user_name"
            ddlfilterCreatedBy.DataValueField = "created_by_id"
            ddlfilterCreatedBy.DataBind()
            dtList.Dispose()

            strSQL = ""
            ' Offers only the note types that are actually used on notes here, so the filter never
            ' lists a type with no matches.
            strSQL = "SELECT DISTINCT VLV.description,VLV.vl_values_id FROM note N"
            strSQL += " INNER JOIN value_lists_values VLV ON N.pref_note_type_id = VLV.vl_values_id"
            strSQL += " INNER JOIN note_project NP ON N.note_id = NP.note_id"
            strSQL += " WHERE N.ol_client_id = 1 "

            If strProjectId <> "" Then
                strSQL &= "AND NP.project_id = '" & Replace(strProjectId, "'", "''") & "' "
            End If

            strSQL += " ORDER BY VLV.description ASC"

            dtList = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)

            drow = dtList.NewRow
            drow.Item(1) = Guid.Empty
            drow.Item(0) = ""
            dtList.Rows.InsertAt(drow, 0)

            ddlfilterType.DataSource = dtList
            ddlfilterType.Items.Add("")
            ddlfilterType.DataTextField = "description"
            ddlfilterType.DataValueField = "vl_values_id"
            ddlfilterType.DataBind()
            dtList.Dispose()

            'fill combo with type of notes        
            strSQL = ""
            ' Unlike the filter list, the editing list binds every entry of the value list with
            ' vl_id 7, including types not yet used on any note.
            strSQL = "SELECT description,vl_values_id FROM value_lists_values WHERE vl_id='7';"
            dtList = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)
            drow = dtList.NewRow
            drow.Item(0) = ""
            drow.Item(1) = Guid.Empty
            dtList.Rows.InsertAt(drow, 0)
            ddlNoteType.Items.Add("")
            ddlNoteType.DataSource = dtList
            ddlNoteType.DataTextField = "description"
            ddlNoteType.DataValueField = "vl_values_id"
            ddlNoteType.DataBind()

            dtList.Dispose()

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Builds the pick list of contacts that may still be linked to this note. It takes active
    ''' project contacts plus active project members (matched to contacts through user_id), leaves
    ''' out any already linked in note_contact, and narrows both parts to the project when one is
    ''' known.
    ''' </summary>
    Private Sub fp_Fill_Project_Contact_Dropdownlist()
        Dim drow As DataRow
        Dim dt As DataTable
        Dim strProjectId As String
        Dim strSQL As String

        Try

            strProjectId = ""

            If (Me.ViewState("Project_ID") & "") <> "" Then
                strProjectId = Me.ViewState("Project_ID").ToString
            End If

            strSQL = ""
            ' The outer GROUP BY with max(Contact_Name) leaves one entry per contact when it shows
            ' up in both halves or under several roles. For example, "Smith, Engineer" and "Smith,
            ' Owner" collapse to "Smith, Owner", the larger string.
            strSQL = "SELECT ContactID,max(Contact_Name) as Contact_Name  from( " _
                     & "SELECT DISTINCT c.contact_id AS ContactID,CASE " _
                     & "WHEN pc.contact_role IS NOT NULL THEN " _
                     & "c.contact_name + ', ' + pc.contact_role " & vbTab _
                     & "ELSE c.contact_name END AS Contact_Name " _
                     & "FROM project_contact pc " _
                     & "LEFT JOIN contact c ON pc.contact_id = c.contact_id " _
                     & "WHERE pc.ol_client_id = 1 " _
                     & "AND pc.is_active = 1 AND "

            If strProjectId <> "" Then
                strSQL &= " pc.project_id = '" & Replace(strProjectId, "'", "''") & "' AND "
            End If

            ' ViewState("noteID").ToString needs the note id to be set. If it is missing, the
            ' exception is caught and the dropdown stays unbound.
            strSQL &= "pc.contact_id NOT IN" _
                     & "(SELECT dc.contact_id FROM note_contact dc WHERE dc.note_id = '" & Replace(Me.ViewState("noteID").ToString, "'", "''") & "' AND dc.contact_id IS NOT NULL) " _
                     & "UNION ALL " _
                     & "SELECT DISTINCT c.contact_id AS ContactID,CASE " _
                     & "WHEN pm.member_role IS NOT NULL THEN " _
                     & "c.contact_name + ', ' + pm.member_role " _
                     & "ELSE c.contact_name END AS Contact_Name " _
                     & "FROM project_member pm " _
                     & "LEFT JOIN contact c ON pm.user_id = c.user_id " _
                     & "WHERE pm.ol_client_id = 1 " _
                     & "AND pm.flag_active = 1 AND "
            If strProjectId <> "" Then
                strSQL &= "pm.project_id = '" & Replace(strProjectId, "'", "''") & "' AND "
            End If

            strSQL &= "pm.user_id NOT IN ( SELECT dc.contact_id FROM note_contact dc WHERE dc.note_id = '" & Replace(Me.ViewState("noteID").ToString, "'", "''") & "' AND dc.contact_id IS NOT NULL) " _
                     & ")AS _Table GROUP BY contactID "
            ' The finished query is kept so that btnAddAllContact_Click can link exactly the
            ' contacts this list offered, without rebuilding the query.
            ViewState("_SQLContacts") = strSQL

            dt = New DataTable

            ' The columns come back as ContactID and then Contact_Name, so index 0 receives
            ' Guid.Empty and index 1 the blank text for the empty first choice.
            drow = dt.NewRow
            dt = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)
            drow = dt.NewRow
            drow.Item(1) = ""
            drow.Item(0) = Guid.Empty
            dt.Rows.InsertAt(drow, 0)
            ddlprojectContact.Items.Add("")
            ddlprojectContact.DataSource = dt
            ddlprojectContact.DataTextField = "Contact_Name"
            ddlprojectContact.DataValueField = "ContactID"
            ddlprojectContact.DataBind()
            dt.Dispose()

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Lists the notes of the current project, or those whose link row has no project, filtered by
    ''' the date range, the creator and the type. The result is bound to gridNotes. It runs on load,
    ''' after saves and whenever a filter changes.
    ''' </summary>
    Private Sub fp_FillGridNotes()
        Dim dt As DataTable
        Dim strProjectId As String
        Dim strSQL As String
        Dim dateTimeFrom As Date
        Dim dateTimeTo As Date
        Try
            strProjectId = ""

            strProjectId = ViewState("Project_ID")

            ' An empty GUID, Nothing or a literal "&nbsp;" taken from a grid cell all mean "no
            ' project". In that case the query selects notes whose note_project row has a NULL
            ' project_id.
            If strProjectId = Guid.Empty.ToString Or strProjectId = Nothing Or strProjectId = "&nbsp;" Then

                strProjectId = ""

            End If
            strSQL = "SELECT  n.note_id,n.create_date,"
            ' SQL Server style 100 ends with the time as hh:miAM or PM, so the right-hand seven
            ' characters give values such as "10:05AM" or " 3:05PM".
            strSQL &= "right(convert(varchar,n.create_date,100),7) as create_Time,n.created_by_id,ut.clc_user_name,"
            strSQL &= "n.clc_note_type,n.clc_contact_name,n.note_comment from note n "
            strSQL &= " INNER JOIN [user_table] ut on n.created_by_id=ut.user_id  "
            strSQL &= " INNER JOIN note_project np on n.note_id=np.note_id "

            If strProjectId = "" Or strProjectId = Nothing Then
                strSQL &= " WHERE  np.project_id IS NULL"
            Else
                strSQL &= " WHERE np.project_id='" & Replace(strProjectId, "'", "''") & "'"
            End If

            If Not String.IsNullOrEmpty(txtfilterNoteFrom.Text) Then
                dateTimeFrom = CDate(txtfilterNoteFrom.Text.Trim)
            Else
                ' With no From date, a fixed early date is used so that the BETWEEN clause always
                ' has a lower bound.
                dateTimeFrom = CDate("01/01/1990")
            End If


            If Not String.IsNullOrEmpty(txtfilterNoteTo.Text) Then
                ' One day is added to the To date so that notes created any time on that day still
                ' fall inside BETWEEN. For example, To 03/10 gives an upper bound of 03/11. With
                ' no To date, the bound becomes tomorrow.
                dateTimeTo = CDate(txtfilterNoteTo.Text.Trim)
                dateTimeTo = DateAdd(DateInterval.Day, 1, dateTimeTo)
                dateTimeTo = CDate(gf_GetMeDate(dateTimeTo.ToString))
            Else
                dateTimeTo = DateAdd(DateInterval.Day, 1, Date.Today)
                dateTimeTo = CDate(gf_GetMeDate(dateTimeTo.ToString))
            End If

            strSQL &= " AND" & vbTab & "n.create_date BETWEEN '" & dateTimeFrom & "' AND '" & dateTimeTo & "' "

            ' Both the empty text and the all-zero id of the blank first row leave the creator
            ' filter off. Otherwise the match is on created_by_id.
            If ddlfilterCreatedBy.Text <> "" Then
                If ddlfilterCreatedBy.Text <> "00000000-0000-0000-0000-000000000000" Then
                    strSQL &= " AND N.created_by_id = '" & Replace(ddlfilterCreatedBy.SelectedItem.Value, "'", "''") & "'"
                End If
            End If

            If ddlfilterType.Text <> "" Then
                If ddlfilterType.Text <> "00000000-0000-0000-0000-000000000000" Then
                    ' The type filter compares the note's stored type text with the selected
                    ' item's Text, not with its id, so it matches on the description.
                    strSQL &= " AND N.clc_note_type = '" & Replace(ddlfilterType.SelectedItem.Text, "'", "''") & "'"
                End If

            End If

            dt = New DataTable

            dt = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)

            gridNotes.DataSource = dt
            gridNotes.DataBind()

            dt.Dispose()

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Loads an existing note into the edit controls. It exits when no noteID was passed, because a
    ''' new note's date and time are already set in Page_Load.
    ''' </summary>
    Private Sub fpfilldata()
        Dim dt As DataTable
        Dim strProjectId As String
        Dim strSQL As String
        Dim strnoteID As String

        Try

            If Request.QueryString("noteID") Is Nothing Or Request.QueryString("noteID") = "" Then

                Exit Sub

            End If
            strnoteID = Request.QueryString("noteID")
            strProjectId = ""

            If Not ViewState("Project_ID") = Nothing Then

                strProjectId = ViewState("Project_ID").ToString

            End If
            strSQL = "SELECT  n.note_id,n.create_date,"
            strSQL &= "right(convert(varchar,n.create_date,100),7) as create_Time,n.created_by_id,ut.clc_user_name,"
            strSQL &= "n.clc_note_type,n.clc_contact_name,n.note_comment,p.project_number +':'+ p.project_name as project_fullname  FROM note n "
            ' Left joins keep the note visible even when its creator or project row is missing.
            ' The project name then comes back empty.
            strSQL &= " LEFT OUTER JOIN [user_table] ut on n.created_by_id=ut.user_id  "
            strSQL &= " LEFT OUTER JOIN note_project np on n.note_id=np.note_id "
            strSQL &= " LEFT OUTER JOIN project p on np.project_id=p.project_id "
            strSQL &= " WHERE n.note_id='" & Replace(strnoteID, "'", "''") & "'"
            If strProjectId <> "" Then
                strSQL &= " AND np.project_id='" & Replace(strProjectId, "'", "''") & "'"
            End If

            dt = New DataTable

            dt = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)
            ' Rows(0) needs at least one match. When nothing matches, the exception is caught and
            ' the fields keep their previous values.
            txtCreatedDate.Text = CDate(dt.Rows(0)("create_date")).ToString & ""
            txtCreateTime.Text = dt.Rows(0)("create_Time") & ""
            txtclcprojectnamefull.Text = dt.Rows(0)("project_fullname") & ""
            txtComments.Text = dt.Rows(0)("note_comment") & ""
            ' The note type is selected by its text. When no item matches, FindByText returns
            ' Nothing, IndexOf gives -1, and the selection is cleared.
            ddlNoteType.SelectedIndex = ddlNoteType.Items.IndexOf(ddlNoteType.Items.FindByText(dt.Rows(0)("clc_note_type") & ""))


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Saves the note, then closes this popup and asks the opener to refresh its Notes panel. The
    ''' try/catch in the script ignores an opener that is closed or lacks refreshPage.
    ''' </summary>
    Protected Sub donBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles donBtn.Click
        fp_SaveData()
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "closeme", "window.close();try{window.opener.window.refreshPage('Notes');}catch(e){}", True)
    End Sub
    ''' <summary>
    ''' Builds a Note from the edit controls and the ViewState project, then updates it, or inserts
    ''' it together with its contact and project links when no id is known. procName, when given, is
    ''' run on the client after the save.
    ''' </summary>
    Private Sub fp_SaveData(Optional ByVal procName As String = "")
        Dim note As Note
        Dim note_contact As note_contact
        Dim note_project As note_project
        Dim strProjectId As String
        Dim create_date
        Dim dtName As DataTable
        Dim strSQL_Prj As String

        Try

            strProjectId = ViewState("Project_ID")


            note = New Note

            If Not strProjectId & "" = "" Then
                note.clc_project_id = Guid.Parse(strProjectId)
            End If

            ' Page_Load stores a noteID for both new and existing notes, so this normally reuses
            ' that id. A new GUID is made only when none was stored.
            If Me.ViewState("noteID") <> Nothing Then
                note.note_id = System.Guid.Parse(Me.ViewState("noteID").ToString)
            Else
                note.note_id = System.Guid.NewGuid
            End If

            ' With a date but no time, Project.gf_getCompleteDate works out the full date from the
            ' note's existing row. With both, the text "date time" is parsed; if parsing fails,
            ' the client date or today's date is used. With no date, create_date is left unset.
            If Me.txtCreateTime.Text = "" And Not Me.txtCreatedDate.Text = "" Then
                note.create_date = Project.gf_getCompleteDate("create_date", "note", "note_id", note.note_id.ToString, txtCreatedDate.Text.Trim)
            ElseIf Not Me.txtCreatedDate.Text = "" Then
                If Not Session("ClientDate") Is Nothing Then
                    create_date = Session("ClientDate").Date
                Else
                    create_date = Date.Now.Date
                End If
                Dim dat = txtCreatedDate.Text.Trim & " " & txtCreateTime.Text

                Dim parsedDate As Date
                If Date.TryParse(dat, parsedDate) Then
                    create_date = parsedDate
                End If
                note.create_date = CDate(create_date)
            End If
            note.pref_note_type_id = Guid.Parse(ddlNoteType.SelectedItem.Value)
            note.note_comment = txtComments.Text.Trim()
            note.ol_client_id = 1
            note.modify_date = AOCulture.gf_ConvertToSystemDate(DateTime.Now)
            note.modified_by_id = Guid.Parse(Session("gs_user_id"))

            ' Copies the project number and name onto the note. The full name here is joined with
            ' a space, unlike the colon used by the fill routines.
            If Not (ViewState("Project_ID") & "") = "" Then
                strSQL_Prj = "SELECT project_name,project_number FROM project WHERE project_id='" & Me.ViewState("Project_ID").ToString & "' "
                dtName = New DataTable
                dtName = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), strSQL_Prj)
                If dtName.Rows.Count > 0 Then
                    note.clc_project_name = dtName.Rows(0)("project_name").ToString()
                    note.clc_project_number = dtName.Rows(0)("project_number").ToString()
                    note.clc_project_id = CType(Guid.Parse(Me.ViewState("Project_ID").ToString), Guid)
                    note.clc_project_name_full = note.clc_project_number & " " & note.clc_project_name
                End If
            End If

            note.clc_note_type = ddlNoteType.SelectedItem.Text
            note_contact = New note_contact
            note_contact.note_contact_id = Guid.NewGuid

            If Not Me.ViewState("noteID") Is Nothing Then
                note_contact.note_id = Guid.Parse(Me.ViewState("noteID").ToString)
            Else
                note_contact.note_id = note.note_id
            End If

            note_contact.ol_client_id = CType(Session("gs_ol_client"), Int16)
            note_project = New note_project
            note_project.note_project_id = Guid.NewGuid
            note_project.note_id = note.note_id

            If Not (ViewState("Project_ID") & "") = "" Then
                note_project.project_id = Guid.Parse(strProjectId)
            End If

            note_project.ol_client_id = CType(Session("gs_ol_client"), Int16)

            ' The three inserts happen only when neither ViewState nor the query string holds a
            ' note id. Every other save is an Update_note of the note row alone, leaving its
            ' contact and project links as they are.
            If ViewState("noteID") Is Nothing Then

                If Request.QueryString("noteID") Is Nothing Or Request.QueryString("noteID") = "" Then
                    note.Insert_note()
                    note_contact.Insert_note_contact()
                    note_project.Insert_note_project()
                Else
                    note.note_id = Guid.Parse(Request.QueryString("noteID"))
                    note.Update_note(note.note_id)
                End If

            Else
                note.note_id = Guid.Parse(Me.ViewState("noteID").ToString)
                note.Update_note(note.note_id)
            End If

            fp_FillGridNotes()
            Session("_currwindowLog") = "pnlNotes"
            If Not procName = "" Then
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "callProcedures", procName, True)
            End If
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Inserts a placeholder note as soon as a new-note page opens. It fills the project box,
    ''' attaches a default contact, and links the note to the project. The new id is stored in
    ''' ViewState("noteID") for all later calls.
    ''' </summary>
    Private Sub fp_create_New_Record()
        Dim note As note
        Dim note_contact As note_contact
        Dim note_project As note_project
        Dim strProjectId As String
        Dim strSQL As String
        Dim strProjectNumber As String
        Dim strProjectName As String
        Dim dtName As DataTable
        Try

            clear_ctrls()
            strProjectId = ""
            strProjectNumber = ""
            strProjectName = ""
            strProjectId = Me.ViewState("Project_ID")

            If strProjectId <> "" Then

                strSQL = "SELECT project_name,project_number FROM project WHERE project_id='" & Replace(strProjectId, "'", "''") & "' "
                dtName = New DataTable
                dtName = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), strSQL)
                If dtName.Rows.Count > 0 Then
                    strProjectName = dtName.Rows(0)("project_name").ToString()
                    strProjectNumber = dtName.Rows(0)("project_number").ToString()
                    txtclcprojectnamefull.Text = strProjectNumber & " " & strProjectName
                    ViewState("Project_Number") = strProjectNumber
                    ViewState("Project_Name") = strProjectName

                End If
            End If

            note = New Note

            ' Notes opened from the contact page carry no project fields. Otherwise the session
            ' project, when set, replaces the ViewState project id for the note and its link row.
            If Me.ViewState("Parent_Page") <> "contact" Then

                If Session("pid") <> Nothing Then
                    strProjectId = Session("pid").ToString
                End If

                If strProjectId & "" <> "" Then
                    note.clc_project_id = Guid.Parse(strProjectId)
                End If
                note.clc_project_name = strProjectName
                note.clc_project_number = strProjectNumber
                If strProjectId & "" <> "" Then
                    note.clc_project_id = Guid.Parse(strProjectId)
                End If
                note.clc_project_name_full = strProjectNumber & " " & strProjectName
            End If

            note.note_id = Guid.NewGuid
            note.create_date = Date.Now
            note.created_by_id = Guid.Parse(Session("gs_user_id"))
            note.ol_client_id = 1
            note.modify_date = AOCulture.gf_ConvertToSystemDate(DateTime.Now)
            note.modified_by_id = Guid.Parse(Session("gs_user_id"))

            note_contact = New note_contact
            With note_contact
                .note_contact_id = Guid.NewGuid
                .note_id = note.note_id
                ' The default contact is the session's ContactId when present, and otherwise the
                ' project's own contact_id. Its name is cached on the note. The contact link row
                ' is still inserted when neither source gives a contact.
                If Session("ContactId") <> Nothing Then
                    .contact_id = Guid.Parse(Session("ContactId"))
                    strSQL = "SELECT contact_name FROM contact WHERE contact_id='" & .contact_id.ToString & "'"
                    note.clc_contact_name = gf_ExecuteQueryScalar(strSQL, Session("cnGlobal"))
                ElseIf strProjectId & "" <> "" Then
                    strSQL = "SELECT contact_id FROM project WHERE project_id='" & Replace(strProjectId, "'", "''") & "'"
                    strSQL = gf_ExecuteQueryScalar(strSQL, Session("cnGlobal"))
                    If Not strSQL = "" Then
                        .contact_id = Guid.Parse(strSQL)
                        strSQL = "SELECT contact_name FROM contact WHERE contact_id='" & .contact_id.ToString & "'"
                        note.clc_contact_name = gf_ExecuteQueryScalar(strSQL, Session("cnGlobal"))
                    End If
                End If

                .ol_client_id = 1
                .Insert_note_contact()

            End With

            note_project = New note_project
            note_project.note_project_id = Guid.NewGuid
            note_project.note_id = note.note_id

            If Not strProjectId & "" = "" Then
                note_project.project_id = Guid.Parse(strProjectId)
            End If


            note_project.ol_client_id = CType(Session("gs_ol_client"), Int16)
            note.Insert_note()
            note_project.Insert_note_project()
            ' The id is stored as a Guid object, which is why later readers call ToString on it
            ' before use.
            ViewState("noteID") = note.note_id
            fp_FillGridNotes()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' A single handler serves all four filter controls. Any change simply re-runs the grid query
    ''' with the current filter values.
    ''' </summary>
    Protected Sub ddlfilterType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlfilterType.SelectedIndexChanged, txtfilterNoteTo.TextChanged, txtfilterNoteFrom.TextChanged, ddlfilterCreatedBy.SelectedIndexChanged

        Try

            fp_FillGridNotes()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Links the contact held in hdn_contact to the note, unless that link already exists. After
    ''' inserting, it refreshes the grid and the dropdown and writes hdnContactName onto the note.
    ''' </summary>
    Protected Sub btnAddContact_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddContact.Click
        Dim strCount As String
        Dim strSQL As String
        Dim note_contact As note_contact
        Dim note As note
        Try
            note_contact = New note_contact
            note = New note
            strSQL = ""
            strSQL = "SELECT " & vbTab & "COUNT(n.note_id) FROM  note_contact n WHERE n.ol_client_id = 1 AND n.note_id = '" & Replace(Me.ViewState("noteID").ToString, "'", "''") & "' AND n.contact_id = '" & Replace(Me.hdn_contact.Value, "'", "''") & "'"
            strCount = gf_ExecuteQueryScalar(strSQL, System.Web.HttpContext.Current.Session("cnGlobal"))
            If CType(strCount, Integer) = 0 Then
                note_contact.note_contact_id = Guid.NewGuid
                note_contact.contact_id = Guid.Parse(hdn_contact.Value)
                note_contact.ol_client_id = 1
                note_contact.note_id = Guid.Parse(Me.ViewState("noteID").ToString)
                note_contact.Insert_note_contact()
                fp_fillAssignedContacts()
                fp_Fill_Project_Contact_Dropdownlist()
                note.note_id = note_contact.note_id
                note.clc_contact_name = hdnContactName.Value
                note.Update_note(note_contact.note_id)

            End If

            ' After adding, the links are recounted. With more than one, the cached contact name
            ' becomes "Multiple". For example, a note linked to A that gains B has a count of 2
            ' and shows "Multiple".
            strSQL = "SELECT " & vbTab & "COUNT(n.note_id) FROM  note_contact n WHERE n.ol_client_id = 1 AND n.note_id = '" & Replace(Me.ViewState("noteID").ToString, "'", "''") & "'"
            strSQL = gf_ExecuteQueryScalar(strSQL, System.Web.HttpContext.Current.Session("cnGlobal"))
            If CType(strSQL, Integer) > 1 Then
                note.note_id = note_contact.note_id
                note.clc_contact_name = "Multiple"
                note.Update_note(note_contact.note_id)
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Links every contact the dropdown offered. It re-runs the query saved in
    ''' ViewState("_SQLContacts") and inserts a link for each row not already linked, then applies
    ''' the same "Multiple" rule as btnAddContact_Click.
    ''' </summary>
    Protected Sub btnAddAllContact_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddAllContact.Click
        Dim dt As DataTable
        Dim note As note
        Dim note_contact As note_contact
        Dim strProjectId As String
        Dim strCount As String
        Dim strSQL As String
        Try

            If Me.ViewState("Project_ID") <> Nothing Then
                strProjectId = Me.ViewState("Project_ID")
            Else
                strProjectId = Session("pid").ToString
            End If

            note_contact = New note_contact
            strSQL = ""
            strSQL = Me.ViewState("_SQLContacts")
            dt = New DataTable
            dt = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)

            If Not dt Is Nothing Or dt.Rows.Count > 0 Then

                For i = 0 To dt.Rows.Count - 1

                    strCount = ""
                    ' Each row is re-checked against note_contact just before inserting, so rows
                    ' linked meanwhile are not added twice. An empty count result counts as zero.
                    strCount = "SELECT COUNT(note_id) FROM note_contact WHERE note_id='" & Replace(Me.ViewState("noteID").ToString, "'", "''") & "' AND contact_id='" & dt.Rows(i)("contactid").ToString & "';"
                    strCount = gf_ExecuteQueryScalar(strCount, System.Web.HttpContext.Current.Session("cnGlobal"))


                    If Not dt.Rows(i)("contactid").ToString = "" AndAlso (strCount = "" OrElse CType(strCount, Integer) <= 0) Then
                        ' A single note_contact object is reused for every row; a fresh link id is
                        ' assigned each time before Insert_note_contact.
                        note_contact.note_contact_id = Guid.NewGuid

                        If Not dt.Rows(i)("contactid").ToString = "" Then
                            note_contact.contact_id = dt.Rows(i)("contactid")
                        End If
                        note_contact.note_id = Guid.Parse(Me.ViewState("noteID").ToString)
                        note_contact.ol_client_id = 1
                        note_contact.Insert_note_contact()
                    End If

                Next
                fp_fillAssignedContacts()
                fp_Fill_Project_Contact_Dropdownlist()
            End If
            note = New note
            strSQL = "SELECT " & vbTab & "COUNT(n.note_id) FROM  note_contact n WHERE n.ol_client_id = 1 AND n.note_id = '" & Replace(Me.ViewState("noteID").ToString, "'", "''") & "'"
            strSQL = gf_ExecuteQueryScalar(strSQL, System.Web.HttpContext.Current.Session("cnGlobal"))
            If CType(strSQL, Integer) > 1 Then
                note.note_id = Guid.Parse(Me.ViewState("noteID").ToString)
                note.clc_contact_name = "Multiple"
                note.Update_note(note.note_id)
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Binds the note's linked contacts. The query returns note_contact_id first, and
    ''' gridContact_DeleteCommand parses that link id from the row's first cell.
    ''' </summary>
    Private Sub fp_fillAssignedContacts()
        Dim strSQL As String
        Dim dt As DataTable

        strSQL = ""
        If Not Me.ViewState("noteID") Is Nothing Then
            strSQL = "SELECT nc.note_contact_id,c.contact_name,c.company_name FROM note_contact nc INNER JOIN contact c on nc.contact_id=c.contact_id Where nc.note_id='" & Replace(Me.ViewState("noteID").ToString, "'", "''") & "';"

            dt = New DataTable

            dt = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)
            If Not dt Is Nothing Or dt.Rows.Count > 0 Then
                gridContact.DataSource = dt
                gridContact.DataBind()
            End If
        End If

    End Sub
    Private Sub fp_fillAssignedDocuments()
        Dim dt As DataTable
        Dim strSQL As String

        strSQL = ""
        If Not Me.ViewState("noteID") Is Nothing Then

            ' Missing file-type icons fall back to the Close.gif image. The filter on nd.note_id
            ' keeps only documents actually linked to this note, and only active non-folder ones.
            strSQL = "SELECT nd.note_document_id, d.document_id , isNull(d.clc_file_type_icon,'../AO_Images/Close.gif')as clc_file_type_icon , d.title as 'Title', d.description as 'Description',file_unc_path,"
            strSQL &= "d.clc_file_type ,d.document_date as 'Date', d.created_by_id,ut.clc_user_name "
            strSQL &= "FROM document d "
            strSQL &= "LEFT JOIN document_project b ON  d.document_id = b.document_id "
            strSQL &= "LEFT JOIN user_table ut ON  d.created_by_id= ut.user_id "
            strSQL &= "LEFT JOIN note_document nd  ON  d.document_id= nd.document_id "
            strSQL += ("WHERE  nd.note_id = '" & Replace(Me.ViewState("noteID").ToString, "'", "''") & "' ")
            strSQL &= "and d.document_status = 'active' and (d.is_folder is null or d.is_folder=0);"

            dt = New DataTable

            dt = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)
            If Not dt Is Nothing Or dt.Rows.Count > 0 Then
                gridDocs.DataSource = dt
                gridDocs.DataBind()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Removes one contact link, then re-derives the note's cached contact name. More than one
    ''' remaining link keeps "Multiple". Exactly one takes that contact's name, and none leaves an
    ''' empty name because the scalar result is joined with "".
    ''' </summary>
    Private Sub gridContact_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridContact.DeleteCommand

        Dim ID As Guid
        Dim note_contact As note_contact
        Dim strSQL As String

        Try
            ' The link id is taken from cell 0, so the grid's first column must stay the
            ' note_contact_id.
            ID = Guid.Parse(e.Item.Cells(0).Text)
            note_contact = New note_contact
            note_contact.Delete_note_contact(ID)
            strSQL = "SELECT " & vbTab & "COUNT(n.note_id) FROM  note_contact n WHERE n.ol_client_id = 1 AND n.note_id = '" & Replace(Me.ViewState("noteID").ToString, "'", "''") & "'"
            strSQL = gf_ExecuteQueryScalar(strSQL, System.Web.HttpContext.Current.Session("cnGlobal"))
            If CType(strSQL, Integer) > 1 Then
                strSQL = "Update Note Set clc_contact_name='Multiple' WHERE note_id = '" & Replace(Me.ViewState("noteID").ToString, "'", "''") & "'"
                gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), strSQL)
            Else
                strSQL = "Select Contact_name  from note_contact NC INNER JOIN Contact C  ON NC.Contact_id=C.Contact_ID WHERE NC.note_id = '" & Replace(Me.ViewState("noteID").ToString, "'", "''") & "'"
                Dim strcontactNAME As String
                strcontactNAME = gf_ExecuteQueryScalar(strSQL, System.Web.HttpContext.Current.Session("cnGlobal")) & ""
                strSQL = "Update Note Set clc_contact_name='" & Replace(strcontactNAME, "'", "''") & "' WHERE note_id = '" & Replace(Me.ViewState("noteID").ToString, "'", "''") & "'"
                gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), strSQL)
            End If
            fp_fillAssignedContacts()
            fp_Fill_Project_Contact_Dropdownlist()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Deletes the note and its project and contact links, then closes the popup and reloads the
    ''' opener. Permission is checked again here, so the hidden flags alone do not decide it.
    ''' </summary>
    Protected Sub LnkDel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LnkDel.Click
        Try
            Dim Note_ID As Guid
            Dim note As New Note
            Dim note_project As New note_project
            Dim note_contact As New note_contact
            Dim e1 As New EventArgs()
            Note_ID = Guid.Parse(Me.ViewState("noteID").ToString)
            Dim blnIsCreator As Boolean = fp_isNoteCreator(Note_ID.ToString)
            ' A creator needs a non-zero entry 3 and anyone else a non-zero entry 4. Otherwise the
            ' handler returns without deleting.
            If (blnIsCreator And Session("NotesSec")(3) = 0) Or (Not blnIsCreator And Session("NotesSec")(4) = 0) Then
                Exit Sub
            End If
            'Delete the note once the user has confirmed

            note.Delete_note(Note_ID)
            note_project.Delete_note_project(Note_ID, "")
            note_contact.Delete_note_contact(Note_ID)

            ClientScript.RegisterStartupScript(Me.GetType(), "Close-n-Refresh", "window.close(); parent.window.opener.document.location.reload();", True)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when the note's created_by_id matches the session user. A non-GUID id or a
    ''' missing note yields False. The comparison ignores case because the two GUID strings may
    ''' differ in letter case.
    ''' </summary>
    Private Function fp_isNoteCreator(ByVal strNoteID As String) As Boolean
        Dim strCreator As String
        Dim lo_NoteId As Guid
        If Not Guid.TryParse(strNoteID, lo_NoteId) Then Return False
        Dim lo_SqlNative As New SQLNative
        lo_SqlNative.AddParameter("@note_id", SqlDbType.UniqueIdentifier, lo_NoteId)
        ' The note id is passed as a typed parameter, and joining with "" turns a missing row into
        ' an empty string.
        strCreator = lo_SqlNative.ExecuteScalar("SELECT created_by_id FROM note WHERE note_id=@note_id") & ""
        Return String.Equals(strCreator, Session("gs_user_id") & "", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub clear_ctrls()

    End Sub
    ''' <summary>
    ''' Assigning a project performs the same save-and-close as the Done button.
    ''' </summary>
    Protected Sub lnlkAssingProject_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnlkAssingProject.Click
        donBtn_Click(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Clears only the two date boxes; the creator and type selections stay in effect for the
    ''' re-query.
    ''' </summary>
    Protected Sub clr_filter_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles clr_filter.Click
        txtfilterNoteFrom.Text = ""
        txtfilterNoteTo.Text = ""
        fp_FillGridNotes()
    End Sub

    ''' <summary>
    ''' Sends the opener window to the project of this note and closes the popup. When ViewState has
    ''' no project, it is first looked up from the note's note_project row.
    ''' </summary>
    Protected Sub lnkbtnviewproject_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkbtnviewproject.Click
        Dim PageUrl As String
        If Session("NotesSec")(1) = 0 Then
            hdnAssignNotesDocument.Value = "false"
        End If
        If Me.ViewState("Project_ID") Is Nothing OrElse Me.ViewState("Project_ID") = "" Then
            Me.ViewState("Project_ID") = gf_ExecuteQueryScalar("SELECT Project_Id from Note_Project WHERE Note_Id='" + Replace(Request.QueryString("NoteID"), "'", "''") + "';", System.Web.HttpContext.Current.Session("cnGlobal"))

        End If
        If Me.ViewState("Project_ID") Is Nothing = False AndAlso Not Me.ViewState("Project_ID").ToString.Trim = "" Then
            PageUrl = "window.close(); window.opener.parent.location = '../Project/ProjectDetailView.aspx?"
            ' The id is URL-encoded for the query string and then JavaScript-encoded, because it
            ' is placed inside a single-quoted script string.
            PageUrl = PageUrl & "pid=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Me.ViewState("Project_ID").ToString)) & "&Page=Project';"
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "cls", PageUrl, True)
        End If

    End Sub
    ''' <summary>
    ''' Header and footer rows have no lnkDelete control, so they are skipped. With entry 5 zero,
    ''' clicking shows the security message and returns false to cancel the postback; otherwise a
    ''' confirm dialog decides.
    ''' </summary>
    Protected Sub gridContact_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridContact.ItemDataBound

        If e.Item.ItemType = ListItemType.Footer Or e.Item.ItemType = ListItemType.Header Then
            Exit Sub
        End If

        If Session("NotesSec")(5) = 0 Then
            CType(e.Item.FindControl("lnkDelete"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete Note Contacts','Notes');return false;")
        Else
            CType(e.Item.FindControl("lnkDelete"), ImageButton).Attributes.Add("onclick", "return confirm('Are you sure you want to delete this link?');")
        End If

    End Sub
    ''' <summary>
    ''' Builds the return query string for the client. For example, LogPage=Project together with
    ''' FromList gives "?page=Project&amp;requestFrom=../ListForms/NotesList.aspx". Without either
    ''' value, hdnModule keeps its previous value.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.PreRender
        If Request.QueryString("FromList") IsNot Nothing Then
            hdnModule.Value = "?page=" & Request.QueryString("LogPage") & "&requestFrom=../ListForms/NotesList.aspx"
        ElseIf Request.QueryString("LogPage") IsNot Nothing Then
            hdnModule.Value = "?page=" & Request.QueryString("LogPage")
        End If

        ' Puts back the date format that Page_Load removed, now that all handlers have read the
        ' values.
        AOCulture.gf_ApplyFormat(AOCulture.Format.Date, txtCreatedDate, txtfilterNoteFrom, txtfilterNoteTo)
    End Sub
    Private Sub gridDocs_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridDocs.DeleteCommand
        Dim ID As Guid
        Dim note_document As note_document

        Try
            ' The note_document id is read from cell 1 of the row, so the grid's column order must
            ' keep it there.
            ID = Guid.Parse(e.Item.Cells(1).Text)
            note_document = New note_document
            note_document.Delete_note_document(ID)
            fp_fillAssignedDocuments()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Wires each document row's edit image and delete button. Rows are read by position: cell 0 is
    ''' the document id, cell 2 the file path and cell 7 the file type.
    ''' </summary>
    Private Sub gridDocs_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridDocs.ItemDataBound

        If e.Item.ItemType = ListItemType.Footer Or e.Item.ItemType = ListItemType.Header Then
            Exit Sub
        End If

        Dim id As String = e.Item.Cells(0).Text
        Dim filePath As String = e.Item.Cells(2).Text
        Dim logPage As String = System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Request.QueryString("LogPage")))
        Dim cancelValue As String = System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Request.QueryString("cancel")))
        'edit
        If e.Item.Cells(7).Text.ToUpper = "EMAIL" Then
            CType(e.Item.FindControl("lnkEditDoc"), System.Web.UI.WebControls.Image).Attributes.Add("onclick", "window.location='../DocumentManagement/EmailInfo.aspx?Id=" & System.Web.HttpUtility.JavaScriptStringEncode(id) & "&Page=" & logPage & "&cancel=" & cancelValue & "','EmailInfo','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=600,width=920,left=80,top=109.5';")
        Else
            CType(e.Item.FindControl("lnkEditDoc"), System.Web.UI.WebControls.Image).Attributes.Add("onclick", "window.location='../Project/ProjectDocumentInfoView.aspx?docId=" & System.Web.HttpUtility.JavaScriptStringEncode(id) & "&Page=" & logPage & "&cancel=" & cancelValue & "&docPath=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(filePath)) & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=600,width=1080,left=80,top=50';")
        End If

        ' With entry 6 zero, the delete shows the security message and cancels; otherwise the user
        ' must confirm removing the link.
        If Session("NotesSec")(6) = 0 Then

            CType(e.Item.FindControl("cmd_deleteDoc"), ImageButton).Attributes.Add("onclick", "javascript:ShowSecurityMessage('Delete Note Documents','Notes');return false;")

        Else
            CType(e.Item.FindControl("cmd_deleteDoc"), ImageButton).Attributes.Add("onclick", "return confirm('Are you sure you want to delete this link?');")
        End If


    End Sub
    ''' <summary>
    ''' Prints the current note through the report helper and opens the viewer only when the call
    ''' returns an empty string and the report object was left in the session.
    ''' </summary>
    Private Sub lnkPrintNote_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintNote.Click
        Dim strReportName As String
        Dim strReportFilter As String
        Dim strSessionName As String
        Try
            strReportName = "Note Detail"
            ' The note id sits inside a double-quoted literal in the selection formula, so any
            ' double quote in it is doubled. For example, noteID abc gives
            ' {Report_DataTable.NOTEID} = "abc".
            strReportFilter = " {Report_DataTable.NOTEID} = """ & Replace(Request.QueryString("noteID") & "", """", """""") & """"
            strSessionName = "ReportDocument_" & strReportName
            If report.PrintReport(strReportName, 0, strReportFilter, Nothing, Nothing, Nothing, False, "", "") = String.Empty Then
                If Not Session(strSessionName) Is Nothing Then
                    ' The viewer finds the report by session key, here "ReportDocument_Note
                    ' Detail", which is URL-encoded because it contains a space.
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", "<script language=Javascript>window.open('../ReportCenter/ReportView.aspx?SessionName=" & Server.UrlEncode(strSessionName) & "','_Blank','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
                End If
            End If

        Catch ex As Exception

        End Try


    End Sub

End Class
