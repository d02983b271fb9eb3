Imports System.web.UI
Imports System.web.UI.WebControls

''' <summary>
''' Page that shows and edits one RFI together with its linked event, project, contacts and
''' documents. Keys survive postbacks in ViewState: "Project_ID", "RFI_ID" and "eventID". Per-user
''' permission flags are cached in Session("RFISec"), and the flag at each index controls a
''' different button or field.
''' </summary>
Public Class ProjectRFIDetail
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' On first load it applies permissions, works out the project id, and then either loads the
    ''' RFI named in the query string or creates a new one. On a postback it removes date formatting
    ''' and may save the record when client script asks for it.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        'Put user code to initialize the page here

        '-- if the session has expired redirect to the login page
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        ' Copies the session mode and product values into hidden fields so client script can read
        ' them.
        hdnAOMode.Value = CStr(Session("Mode"))
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        Try

            AOCulture.gf_AddDateFormatInfo(Me)
            If Not IsPostBack Then

                'get the security for this module from the session variable
                '----------------------------------------------------------
                If Session("RFISec") Is Nothing Then
                    ' Security flags are fetched once and then reused from the session. Index 0
                    ' drives the contact panel flag, index 1 the documents flag, index 5 contact
                    ' deletion, index 6 document deletion and index 7 editing.
                    Session("RFISec") = Security.gf_getSecurity(Security.SecModules.RFIs)
                End If

                'hide the panel for user without insert, edit, delete permission
                If Session("RFISec")(0) = 0 Then
                    hdnAssignRFIContact.Value = "false"
                Else
                    hdnAssignRFIContact.Value = "true"
                End If
                If Session("RFISec")(1) = 0 Then
                    hdnAssignRFIDocuments.Value = "false"
                Else
                    hdnAssignRFIDocuments.Value = "true"
                End If
                'disable the edit.insert button for non-view/edit user  
                If Session("RFISec")(7) = 0 And (Session("ActionMode") Is Nothing Or Session("ActionMode") = "") Then
                    hdnEditRFI.Value = "true"

                    Me.lnkAssignProject.Enabled = False
                    Me.lnkbtnAssignDocs.Enabled = False
                    Me.txtCreateTime.Enabled = False
                    Me.txtCreatedDate.Enabled = False
                    Me.txtDescription.Enabled = False
                    Me.txtDateReceived.Enabled = False
                    Me.txtDueDate.Enabled = False
                    Me.txtDateReturned.Enabled = False
                    Me.lnkbtnAssignDocs.Enabled = False
                End If
                '----------------------------------------------------------

                Session("_currwindowLog") = "pnlRFI"

                ' The project id is chosen in this order: the query string, then Session("pid"),
                ' then an empty string. Comparing with Nothing treats an empty query string value
                ' as absent, and appending "" turns the value into a String.
                If Request.QueryString("Project_ID") <> Nothing Then 'from view page of project
                    Me.ViewState("Project_ID") = Request.QueryString("Project_ID") & ""
                Else
                    If Not Session("pid") Is Nothing Then
                        Me.ViewState("Project_ID") = Session("pid") & ""
                    Else
                        Me.ViewState("Project_ID") = ""
                    End If
                End If
                '------- to obtain data for contact only------
                If Me.ViewState("Project_ID") & "" <> "" Then
                    Call fp_getProjectdetails()
                End If
                ' An RFI_ID in the query string opens an existing record. Without one, the dates
                ' are defaulted and a brand-new RFI is created.
                If Request.QueryString("RFI_ID") <> Nothing Then 'from view page of project
                    Me.ViewState("RFI_ID") = Request.QueryString("RFI_ID")
                    Call fpfilldata()
                    Call fp_FillddlprojectContact()
                    Call fpFillgridContact()
                    ' Appending "" and comparing with Nothing is False for an empty string, so
                    ' this runs only when new_pid holds an id. fp_fillAssignedProject then clears
                    ' new_pid, so the lookup happens once.
                    If Session("new_pid") & "" <> Nothing Then
                        Call fp_fillAssignedProject()
                    End If
                    Call fp_fillAssignedDocuments()
                Else
                    ' Session("ClientDate") is used late-bound as a DateTime (.Date). When it is
                    ' absent, the server's current date is used instead.
                    If Not Session("ClientDate") Is Nothing Then
                        Me.txtCreatedDate.Text = Session("ClientDate").Date
                    Else
                        Me.txtCreatedDate.Text = System.DateTime.Now.Date
                    End If

                    If Not Session("ClientDate") Is Nothing Then
                        Me.txtDateReceived.Text = Session("ClientDate").Date
                    Else
                        Me.txtDateReceived.Text = System.DateTime.Now.Date
                    End If
                    If Not Session("ClientDate") Is Nothing Then
                        Me.txtDueDate.Text = Session("ClientDate").Date
                    Else
                        Me.txtDueDate.Text = System.DateTime.Now.Date
                    End If

                    If Not Session("ClientDate") Is Nothing Then
                        ' "hh:mm tt" gives a 12-hour time with a leading zero, so 14:05 becomes
                        ' "02:05 PM".
                        Me.txtCreateTime.Text = String.Format("{0:hh:mm tt}", Session("ClientDate"))
                    Else
                        Me.txtCreateTime.Text = TimeOfDay.ToString("hh:mm tt")
                    End If
                    ' fp_Create_New_Record inserts the event, rfi, rfi_project and rfi_contact
                    ' rows and stores the new RFI_ID in ViewState. fpfilldata needs that id, so it
                    ' can only read the saved row back after this call.
                    Call fp_Create_New_Record()
                    Call fpFillgridContact()
                    Call fpfilldata()
                    Call fpFillgridContact()
                End If

                ' Runs for both branches above, which guarantees that RFI_ID has already been put
                ' in ViewState. The query calls ToString on that value.
                fp_FillddlprojectContact()

                Call fp_fillAssignedDocuments()

                ' Replaces the project text loaded by fpfilldata with the current name from the
                ' project table, in the form "number:name".
                If Me.ViewState("Project_ID") & "" <> "" Then
                    Call fp_fillAssignedProject(Me.ViewState("Project_ID"))
                End If
            End If

            '----- re-format text box with date
            If Me.Page.IsPostBack = True Then
                ' On postback the display formatting is removed from the date boxes so server code
                ' sees raw values. Page_PreRender applies the formatting again before the page
                ' renders.
                Call AOCulture.gf_RemoveFormat(AOCulture.Format.DATE, txtDateReceived, txtDateReturned, txtCreatedDate, txtDueDate)
            End If
            ' The form field named by postEventSourceID may hold the name of a client function.
            ' For these three names the record is saved first. fp_Update_Existing_Record then
            ' registers the same name as a startup script, so the client function runs only after
            ' the save. Any other value is ignored.
            If Me.Page.IsPostBack = True AndAlso Not IsNothing(Request.Form(postEventSourceID)) Then
                Dim eventArgument As Object = Request.Form(postEventSourceID).Trim()
                If eventArgument = "fp_AssignProject()" Or eventArgument = "fp_AssignContacts()" Or eventArgument = "fp_AssignDocuments()" Then
                    fp_Update_Existing_Record(eventArgument)

                Else
                    eventArgument = ""
                End If

            End If

        Catch ex As Exception
            ' Rethrows the exception with its original stack trace intact.
            Throw
        End Try
        AOCulture.gf_AddDateFormatInfo(Me)
    End Sub

#Region "download file"
    ''' <summary>
    ''' Passes the path that client script placed in hdnStoreDocPath to the download helper. Any
    ''' exception is discarded, so a failed download leaves the page unchanged.
    ''' </summary>
    Private Sub downLoadFile()
        Try
            Dim sFilePath As String
            sFilePath = hdnStoreDocPath.Value
            Document.gf_DownloadFile(Me, sFilePath, "")

        Catch ex As Exception
        End Try
    End Sub

#End Region
#Region "FillData"
    ''' <summary>
    ''' Looks up the project whose id is in Session("new_pid") and shows it as "number:name". It
    ''' then clears new_pid and reloads the RFI. fpfilldata overwrites this text with the stored
    ''' clc_project_name_full whenever that column is not null.
    ''' </summary>
    Private Sub fp_fillAssignedProject()
        Dim sSQL As String = "SELECT project_name,project_number FROM project WHERE project_id='" & Session("new_pid") & "';"
        Dim rsTemp As DataTable = New DataTable
        rsTemp = mdlData.gf_GetDataTable2(Session("cnGlobal"), sSQL)
        If rsTemp.Rows.Count > 0 Then
            ' The colon-separated form, for example "P-100:Tower", is what
            ' fp_Update_Existing_Record splits into number and name.
            Me.txtclcprojectnamefull.Text = rsTemp.Rows(0)("project_number") & ":" & rsTemp.Rows(0)("project_name")
        End If
        Session("new_pid") = String.Empty

        '--- reload the data----
        Call fpfilldata() '--- reload the data----
    End Sub

    ''' <summary>
    ''' Overload that takes the project id explicitly. Single quotes are doubled before the id goes
    ''' into the SQL literal.
    ''' </summary>
    Private Sub fp_fillAssignedProject(ByVal pid As String)

        Dim sSQL As String = "SELECT project_name,project_number FROM project WHERE project_id='" & Replace(pid, "'", "''") & "';"
        Dim rsTemp As DataTable = New DataTable
        rsTemp = mdlData.gf_GetDataTable2(Session("cnGlobal"), sSQL)
        If rsTemp.Rows.Count > 0 Then
            Me.txtclcprojectnamefull.Text = rsTemp.Rows(0)("project_number") & ":" & rsTemp.Rows(0)("project_name")
        End If

    End Sub
    ''' <summary>
    ''' Undoes the read-only state that Page_Load sets when flag 7 is zero. It also runs the client
    ''' routine fp_RestoreNewState once the page loads.
    ''' </summary>
    Sub fp_enableCntrls()
        Me.lnkAssignProject.Enabled = True
        Me.lnkbtnAssignDocs.Enabled = True

        Me.txtCreateTime.Enabled = True
        Me.txtCreatedDate.Enabled = True
        Me.txtDescription.Enabled = True
        Me.txtDateReceived.Enabled = True
        Me.txtDueDate.Enabled = True
        Me.txtDateReturned.Enabled = True
        Me.lnkbtnAssignDocs.Enabled = True
        ScriptManager.RegisterStartupScript(Me, Me.GetType, "RestoreNew", "javascript:fp_RestoreNewState();", True)


    End Sub

    ''' <summary>
    ''' Creates a new RFI. It saves an event row, reads back that event's event_id, and then inserts
    ''' the rfi, rfi_project and rfi_contact rows, all sharing one new rfi_id. Finally it stores the
    ''' ids in ViewState and session and sends the parent window to the RFI view page.
    ''' </summary>
    Private Sub fp_Create_New_Record()
        Try
            'disable the edit.insert button for non-view/edit user  
            If Session("RFISec")(7) = 0 Then
                Session("ActionMode") = "insert"
                Call fp_enableCntrls()
            End If
            ' Recall is read once: it is copied into ViewState and cleared. The end of this method
            ' overwrites both with the id of the record created here.
            If Session("Recall") <> Nothing Then
                Me.ViewState("RFI_ID") = Session("Recall")
                Session("Recall") = Nothing
            End If
            Dim sPid As String
            ' Appending "" and comparing with Nothing is True only for a non-empty project id.
            ' Otherwise the session pid is used, and that may itself be empty.
            If Me.ViewState("Project_ID") & "" <> Nothing Then
                sPid = Me.ViewState("Project_ID")
            Else
                sPid = Session("pid")
            End If

            Dim rfi As New rfi
            Dim tevents As New clsEvents
            Dim record_project As New rfi_project
            Dim record_contact As New rfi_contact
            ' This one GUID is the key shared by the event, rfi, rfi_project and rfi_contact rows
            ' created below.
            rfi.rfi_id = System.Guid.NewGuid

            Dim pName, pNumber As String
            pName = ""
            pNumber = ""
            Dim sqlQuery As String
            ' With no project id, both the name and the number stay "", and the rfi row is saved
            ' with empty project fields.
            If sPid <> "" Then
                Dim rsTemp As New DataTable
                sqlQuery = "SELECT project_name,project_number FROM project WHERE project_id='" & Replace(sPid, "'", "''") & "' "
                rsTemp = mdlData.gf_GetDataTable2(Session("cnGlobal"), sqlQuery)
                If rsTemp.Rows.Count > 0 Then
                    pName = rsTemp.Rows(0)("project_name").ToString
                    pNumber = rsTemp.Rows(0)("project_number").ToString
                End If
            End If

            '-----
            '----- insert recOrd into Event table
            '---------------------------------------

            With tevents

                ' The event date starts as the client date, or the server time if there is none.
                ' Date.TryParse writes its result back into the property, so a parsable created
                ' date replaces that default.
                If Not Session("ClientDate") Is Nothing Then
                    .EventDate = Session("ClientDate").date
                Else
                    .EventDate = System.DateTime.Now
                End If


                '----save time to tevents
                Date.TryParse(txtCreatedDate.Text, .EventDate)
                ' CDate throws on text that is not a date. The Catch at the end rethrows, so
                ' nothing after the failing line is saved.
                .create_date = CDate(txtCreatedDate.Text)
                ' The user id in the session must be a GUID string, or Guid.Parse throws.
                .created_by_id = System.Guid.Parse(Session("gs_user_id"))
                .modify_date = System.DateTime.Now
                ' All three events this page saves use this same fixed event type id.
                .Event_Type_ID = System.Guid.Parse("00000005-0000-0000-0000-000000000000")
                .EventDescription = "RFI:"
                .rfi_id = rfi.rfi_id
                .EventType = "RFI"
                .ol_client_id = 1
                .EventAllDay = False
                ' ProjectID is left unset when there is no project, so the event carries no
                ' project link.
                If (sPid & "") <> "" Then
                    .ProjectID = System.Guid.Parse(sPid)
                End If
                ' This fresh GUID lets the next block find the event row just saved and read its
                ' event_id column.
                .GUIDevent_id = System.Guid.NewGuid()
                .SaveRecord("", "")
            End With
            'Save new record
            With rfi
                .rfi_id = rfi.rfi_id
                ' The event_id comes from the event table by matching the GUIDevent_id generated
                ' above. The event must therefore already be saved before this line runs.
                .event_id = gf_ExecuteQueryScalar("select event_id from event where GUIDevent_id = '" & tevents.GUIDevent_id.ToString & "';", Session("cnGlobal"))
                .ol_client_id = 1
                .create_date = CDate(Me.txtCreatedDate.Text)
                .user_id = System.Guid.Parse(Session("gs_user_id"))
                .modify_date = System.DateTime.Now
                .created_by_id = System.Guid.Parse(Session("gs_user_id"))
                .created_by = System.Guid.Parse(Session("gs_user_id"))
                .modified_by_id = System.Guid.Parse(Session("gs_user_id"))
                .clc_project_name = pName
                .clc_project_number = pNumber

                .clc_project_name_full = Me.txtclcprojectnamefull.Text
                .create_time = Me.txtCreateTime.Text
                .modified_by = System.Guid.Parse(Session("gs_user_id"))
                ' Uses the event_id that was just assigned above, so both fields hold the same id.
                .clc_event_id_Selected = rfi.event_id
                .clc_due_date = CDate(Me.txtDueDate.Text)

                ' Other pages read the event id from the session. In this page,
                ' ViewState("eventID") carries it for the document grid and for later updates.
                Session("event_ID") = .event_id
                .Insert_rfi()
            End With
            'Save new record in Project table
            With record_project
                .rfi_project_id = System.Guid.NewGuid
                .rfi_id = rfi.rfi_id
                .ol_client_id = 1
                ' The project link and the "number:name" text are set only when ViewState holds a
                ' project. If the id came from Session("pid") instead, no project is linked,
                ' because this check reads ViewState.
                If Me.ViewState("Project_ID").ToString <> "" Then
                    .project_id = System.Guid.Parse(sPid)
                    Me.txtclcprojectnamefull.Text = pNumber & ":" & pName
                Else
                    Me.ViewState("Project_ID") = ""
                End If


                .Insert_rfi_project()
            End With
            'Save new record in contact table
            With record_contact
                .rfi_contact_id = System.Guid.NewGuid
                .rfi_id = rfi.rfi_id
                'fetch contact of the project            
                If Session("ContactId") <> Nothing Then
                    .contact_id = System.Guid.Parse(Session("ContactId"))
                Else
                    sqlQuery = "SELECT contact_id FROM project WHERE project_id='" & Replace(sPid, "'", "''") & "'"
                    sqlQuery = gf_ExecuteQueryScalar(sqlQuery, Session("cnGlobal"))
                    If sqlQuery <> "" Then
                        .contact_id = System.Guid.Parse(sqlQuery)
                    End If
                End If
                .ol_client_id = 1

                .Insert_rfi_contact()
            End With
            ' These ViewState keys are what fpfilldata, the contact grids and
            ' fp_fillAssignedDocuments read on this and later requests.
            Me.ViewState("RFI_ID") = rfi.rfi_id.ToString

            Me.ViewState("eventID") = rfi.event_id

            ' LogPage defaults to "Project" and is URL-encoded before it is used for both Page and
            ' LogPage in the view page address.
            Dim pageString As String = Request.QueryString("LogPage") & ""
            If (pageString = "") Then
                pageString = "Project"
            End If

            pageString = System.Web.HttpUtility.UrlEncode(pageString)
            ScriptManager.RegisterStartupScript(Me, Me.GetType, "keyp3", "parent.window.location='../Project/ProjectRFIDetailView.aspx?Page=" & pageString & "&LogPage=" & pageString & "&RFI_ID=" & rfi.rfi_id.ToString & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=705,width=1120,left=80,top=18'", True)
            Session("Recall") = Me.ViewState("RFI_ID")
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Loads the saved RFI into the form controls. Only the first row is used. Null columns leave
    ''' their control untouched. If no row is found, Rows(0) throws and the empty Catch discards the
    ''' error, so the controls keep their earlier values.
    ''' </summary>
    Private Sub fpfilldata()
        Try
            ' Without an RFI id there is nothing to load.
            If Me.ViewState("RFI_ID") Is Nothing Or Me.ViewState("RFI_ID") = "" Then
                Exit Sub
            End If

            Dim rsTemp As DataTable
            Dim sSQL As String
            If Me.ViewState("Project_ID") IsNot Nothing Then 'from view page of project
                ' SQL Server style 100 formats a time as "mon dd yyyy hh:miAM", and the last 7
                ' characters are kept. For example, 14:05 becomes "Jan  1 1900  2:05PM", and
                ' right(...,7) gives " 2:05PM".
                sSQL = "SELECT R.*, right(convert(varchar,r.create_time,100),7) as createTime FROM rfi R LEFT JOIN rfi_project RP "
                sSQL = sSQL & "ON R.rfi_id = RP.rfi_id WHERE "
                ' When the project id is empty, the project filter is left out and the RFI is
                ' matched by client and id only. The LEFT JOIN still returns an RFI that has no
                ' project row.
                If Me.ViewState("Project_ID") & "" <> "" Then
                    sSQL = sSQL & " RP.project_id='" & Replace(Me.ViewState("Project_ID").ToString, "'", "''") & "' AND"
                End If

                sSQL += " R.ol_client_id = '" & Session("gs_ol_client") & "'"

                sSQL += " AND R.rfi_id='" & Replace(Me.ViewState("RFI_ID"), "'", "''") & "';"

                rsTemp = New DataTable
                rsTemp = mdlData.gf_GetDataTable2(Session("cnGlobal"), sSQL)
                '------- fill data into controls ------
                If rsTemp.Rows(0).Item("create_date") IsNot DBNull.Value Then
                    Me.txtCreatedDate.Text = rsTemp.Rows(0).Item("create_date")
                End If
                If rsTemp.Rows(0).Item("createTime") IsNot DBNull.Value Then
                    Me.txtCreateTime.Text = rsTemp.Rows(0).Item("createTime")
                End If

                If rsTemp.Rows(0).Item("clc_project_name_full") IsNot DBNull.Value Then
                    Me.txtclcprojectnamefull.Text = rsTemp.Rows(0).Item("clc_project_name_full")
                End If

                If rsTemp.Rows(0).Item("description") IsNot DBNull.Value Then
                    Me.txtDescription.Text = rsTemp.Rows(0).Item("description")
                End If
                If rsTemp.Rows(0).Item("date_received") IsNot DBNull.Value Then
                    Me.txtDateReceived.Text = rsTemp.Rows(0).Item("date_received")
                End If
                If rsTemp.Rows(0).Item("date_returned") IsNot DBNull.Value Then
                    Me.txtDateReturned.Text = rsTemp.Rows(0).Item("date_returned").ToString
                End If

                If rsTemp.Rows(0).Item("clc_due_date") IsNot DBNull.Value Then
                    Me.txtDueDate.Text = rsTemp.Rows(0).Item("clc_due_date")
                End If
                ' The event id is kept in both the session and ViewState.
                ' fp_Update_Existing_Record and fp_fillAssignedDocuments read it from ViewState.
                Session("event_ID") = rsTemp.Rows(0).Item("event_id")
                Me.ViewState("eventID") = rsTemp.Rows(0).Item("event_id")
            Else

                ' This branch runs only when Project_ID was never put in ViewState. Only the
                ' contact grid is refreshed.
                Call fpFillgridContact()
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "save"

    ''' <summary>
    ''' Saves the form, then closes the popup and asks the opener to refresh its RFI list. The
    ''' script's try/catch ignores an opener that is missing or has no refreshPage.
    ''' </summary>
    Protected Sub donBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles donBtn.Click
        fp_Update_Existing_Record()
        Session("_currwindowLog") = "pnlRFI"
        ScriptManager.RegisterStartupScript(Me, Me.GetType, "closeme", "parent.window.close();try{parent.window.opener.window.refreshPage('RFI');}catch(e){}", True)
    End Sub

    ''' <summary>
    ''' Saves the form onto the existing event and RFI rows. The event is updated first, then the
    ''' rfi row keyed by ViewState("RFI_ID"). A non-empty procName is registered as a startup script
    ''' to run after the save.
    ''' </summary>
    Private Sub fp_Update_Existing_Record(Optional ByVal procName As String = "")
        'Updating an RFI 
        Try
            Dim rfi As New rfi
            Dim tevents As New clsEvents
            Dim record_project As New rfi_project

            With tevents
                '----save time to tevents
                If Me.txtDueDate.Text.Trim <> "" Then
                    If Not Session("ClientDate") Is Nothing Then
                        .EventDate = Session("ClientDate").date
                    Else
                        .EventDate = System.DateTime.Now
                    End If
                    Date.TryParse(txtDueDate.Text, .EventDate)
                End If

                .EventAllDay = False
                ' A blank description leaves the event description unassigned, but the rfi
                ' description below is always set from the text box.
                If txtDescription.Text <> "" Then .EventDescription = txtDescription.Text
                .Event_Type_ID = System.Guid.Parse("00000005-0000-0000-0000-000000000000")
                If Me.ViewState("Project_ID") & "" <> "" Then
                    .ProjectID = System.Guid.Parse(Me.ViewState("Project_ID"))
                End If
                ' Passes the stored event id, whereas creation passes an empty string to
                ' SaveRecord.
                .SaveRecord(Me.ViewState("eventID"), "")
            End With


            With rfi
                .ol_client_id = 1
                ' The created date is recomputed only when a time is entered. The date format is
                ' applied for gf_getCompleteDate and removed again afterwards, to match the
                ' unformatted state Page_Load leaves on postback.
                If Me.txtCreateTime.Text <> "" Then
                    AOCulture.gf_ApplyFormat(AOCulture.Format.DATE, Me.txtCreatedDate)
                    If Me.txtCreatedDate.Text <> "" Then
                        .create_date = Project.gf_getCompleteDate("create_date", "rfi", "rfi_id", Me.ViewState("RFI_ID").ToString, txtCreatedDate.Text.Trim)
                    End If

                    '------save time to rfi
                    .create_time = IsDate(txtCreateTime.Text)
                    AOCulture.gf_RemoveFormat(AOCulture.Format.DATE, Me.txtCreatedDate)
                End If
                .user_id = System.Guid.Parse(Session("gs_user_id"))
                .modify_date = System.DateTime.Now
                .modified_by_id = System.Guid.Parse(Session("gs_user_id"))

                ' The session values are used only when both pnum and pname are set. Otherwise the
                ' text "P-100:Tower" splits into number "P-100" and name "Tower". Text without a
                ' colon yields a single element, so str(1) throws and the exception propagates.
                If Session("pnum") <> Nothing AndAlso Session("pname") <> Nothing Then
                    .clc_project_name = Session("pname")
                    .clc_project_number = Session("pnum")
                Else
                    If Me.txtclcprojectnamefull.Text.Trim <> "" Then
                        Dim str As String() = txtclcprojectnamefull.Text.Split(":")
                        .clc_project_name = str(1)
                        .clc_project_number = str(0)
                    End If
                End If

                If Me.txtclcprojectnamefull.Text.Trim <> "" Then
                    .clc_project_name_full = Me.txtclcprojectnamefull.Text
                End If
                If Me.txtCreateTime.Text <> "" Then
                    .create_time = Me.txtCreateTime.Text
                End If

                ' Each date field starts from the client date, or the server time, and is then
                ' replaced by the text box value when that value parses. Blank boxes leave the
                ' field unassigned.
                If Me.txtDateReturned.Text <> "" Then
                    If Not Session("ClientDate") Is Nothing Then
                        .date_returned = Session("ClientDate").date
                    Else
                        .date_returned = System.DateTime.Now
                    End If
                    Date.TryParse(txtDateReturned.Text, .date_returned)
                End If
                If Me.txtDateReceived.Text <> "" Then
                    If Not Session("ClientDate") Is Nothing Then
                        .date_received = Session("ClientDate").date
                    Else
                        .date_received = System.DateTime.Now
                    End If
                    Date.TryParse(txtDateReceived.Text, .date_received)
                End If

                .description = Me.txtDescription.Text
                .modified_by = System.Guid.Parse(Session("gs_user_id"))
                .clc_event_id_Selected = .event_id


                If Me.txtDueDate.Text <> "" Then
                    If Not Session("ClientDate") Is Nothing Then
                        .clc_due_date = Session("ClientDate").date
                    Else
                        .clc_due_date = System.DateTime.Now
                    End If
                    DateTime.TryParse(txtDueDate.Text, .clc_due_date)
                End If

                ' The row to update is chosen by the RFI_ID in ViewState, which must hold a GUID
                ' string.
                .Update_rfi(System.Guid.Parse(Me.ViewState("RFI_ID").ToString))

            End With

            ' Clearing ActionMode means that a user with flag 7 set to zero gets a locked form
            ' again the next time the page first loads.
            Session("ActionMode") = Nothing

            If procName <> "" Then
                ScriptManager.RegisterStartupScript(Me, Me.GetType, "callProcedures", procName, True)
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

#End Region

#Region "ContactGrid"
    ''' <summary>
    ''' Fills the contact drop-down with everyone on the project, both project contacts and project
    ''' members, who is not yet linked to this RFI. A blank first entry is added. The query also
    ''' filters on the client id and on active rows.
    ''' </summary>
    Private Sub fp_FillddlprojectContact()

        Dim pid As String = Me.ViewState("Project_ID").ToString
        Dim sql As String
        sql = "SELECT ContactID,max(Contact_Name) as Contact_Name  from( " & _
              "SELECT c.contact_id AS ContactID," & _
              "CASE WHEN pc.contact_role IS NOT NULL THEN c.contact_name + ', ' + pc.contact_role " & _
              "ELSE c.contact_name END AS Contact_Name " & _
              "FROM project_contact pc " & _
              "LEFT JOIN contact c " & _
              "ON pc.contact_id = c.contact_id " & _
              "WHERE pc.ol_client_id = '" & Session("gs_ol_client") & "'" & _
              "AND pc.is_active = 1 " & _
              "AND "

        ' Appending " " makes both Nothing and "" compare equal to " ". So the project filter is
        ' added only for a real id; with an empty pid, contacts from all of the client's projects
        ' are listed.
        If pid & " " <> " " Then
            sql += "pc.project_id = '" & Replace(pid, "'", "''") & "' AND "
        End If

        sql += "pc.contact_id NOT IN ( " & _
                         "SELECT dc.contact_id " & _
                         "FROM rfi_contact dc " & _
                         "WHERE dc.rfi_id = '" & Replace(Me.ViewState("RFI_ID").ToString, "'", "''") & "' AND " & _
                         "dc.contact_id IS NOT NULL " & _
                     ") " & _
               "UNION ALL " & _
               "SELECT c.contact_id AS ContactID, " & _
               "CASE WHEN pm.member_role IS NOT NULL THEN c.contact_name + ', ' + pm.member_role " & _
               "ELSE c.contact_name END AS Contact_Name " & _
               "FROM project_member pm " & _
               "LEFT JOIN contact c " & _
               "ON pm.user_id = c.user_id " & _
               "WHERE pm.ol_client_id = '" & Session("gs_ol_client") & "'" & _
               " AND pm.flag_active = 1  " & _
               "AND "

        If pid & " " <> " " Then
            sql += "pm.project_id = '" & Replace(pid, "'", "''") & "' AND "
        End If
        sql += "pm.user_id NOT IN ( " & _
                   "SELECT dc.contact_id " & _
                   "FROM rfi_contact dc " & _
                   "WHERE dc.rfi_id = '" & Replace(Me.ViewState("RFI_ID").ToString, "'", "''") & "' AND  " & _
                   "dc.contact_id IS NOT NULL " & _
               ") )AS _Table GROUP BY contactID "

        Me.ViewState("_SQLContacts") = sql

        Dim rsTemp As New DataTable()
        rsTemp = gf_GetDataTable2(Session("cnGlobal"), sql)

        ' The blank placeholder has empty text and Guid.Empty as its value. btnAddAllContact_Click
        ' skips it because it checks for empty text.
        Dim dr_new_row_New As DataRow = rsTemp.NewRow()
        dr_new_row_New.Item(1) = ""
        dr_new_row_New.Item(0) = Guid.Empty
        rsTemp.Rows.InsertAt(dr_new_row_New, 0)

        Me.ddlprojectContact.DataSource = rsTemp
        Me.ddlprojectContact.DataTextField = "Contact_Name"
        Me.ddlprojectContact.DataValueField = "ContactID"
        Me.ddlprojectContact.DataBind()

        rsTemp.Dispose()

    End Sub

    ''' <summary>
    ''' Links the contact whose GUID client script placed in hdn_contact. The count query prevents a
    ''' duplicate link. The grid and drop-down are refilled only when a row was actually added. An
    ''' empty or non-GUID value makes Guid.Parse throw.
    ''' </summary>
    Protected Sub btnAddContact_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddContact.Click
        Dim record_contact As New rfi_contact
        Dim rsTemp As New DataTable
        Dim sSQL As String
        sSQL = "SELECT COUNT(r.rfi_id) FROM rfi_contact r WHERE r.ol_client_id = '" & Session("gs_ol_client") & "'" & _
                    "AND r.rfi_id = '" & Replace(Me.ViewState("RFI_ID").ToString, "'", "''") & "' AND r.contact_id = '" & Replace(hdn_contact.Value, "'", "''") & "';"

        sSQL = gf_ExecuteQueryScalar(sSQL, Session("cnGlobal"))
        If CInt(sSQL) = 0 Then
            With record_contact
                .rfi_contact_id = System.Guid.NewGuid
                .rfi_id = System.Guid.Parse(Me.ViewState("RFI_ID").ToString)
                .contact_id = System.Guid.Parse(hdn_contact.Value)
                .ol_client_id = 1
                .Insert_rfi_contact()
            End With
            Call fpFillgridContact()
            fp_FillddlprojectContact()
        End If
    End Sub

    ''' <summary>
    ''' The INNER JOIN shows only links whose contact row exists, sorted by name. The grid's first
    ''' column is read as the remove id on delete.
    ''' </summary>
    Private Sub fpFillgridContact()

        Dim sSql As String
        sSql = "SELECT rc.rfi_contact_id, rc.contact_id, c.contact_name, c.company_name FROM rfi_contact rc INNER JOIN contact c ON rc.contact_id = c.contact_id WHERE rc.rfi_id = '" _
            & Replace(Me.ViewState("RFI_ID").ToString, "'", "''") & "' ORDER BY Contact_Name ASC ;"

        Dim rsTemp As New DataTable
        rsTemp = mdlData.gf_GetDataTable2(Session("cnGlobal"), sSql)
        Me.gridContact.DataSource = rsTemp
        Me.gridContact.DataBind()

        rsTemp.Dispose()

    End Sub

    ''' <summary>
    ''' The first cell's text is parsed as the id to remove, together with the current RFI id. Both
    ''' lists are then refilled, so the removed person can be picked again. Errors are discarded,
    ''' leaving the grid unchanged.
    ''' </summary>
    Private Sub gridContact_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridContact.DeleteCommand
        Try
            Dim removeId As Guid = Guid.Parse(e.Item.Cells(0).Text)
            Dim record_contact As New rfi_contact
            record_contact.Delete_rfi_contact(removeId, Guid.Parse(Me.ViewState("RFI_ID").ToString))
            Call fpFillgridContact()
            fp_FillddlprojectContact()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Links every non-blank drop-down entry that is not already linked. One rfi_contact object is
    ''' reused, with a fresh rfi_contact_id for each insert. The lists are refreshed once at the
    ''' end.
    ''' </summary>
    Private Sub btnAddAllContact_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddAllContact.Click
        Dim record_contact As New rfi_contact
        Dim i As Integer
        Dim tempContactId As String
        Dim rsTemp As New DataTable
        Dim sSQL As String

        For i = 0 To Me.ddlprojectContact.Items.Count - 1
            If Me.ddlprojectContact.Items(i).Text.ToString <> "" Then
                sSQL = "SELECT COUNT(r.rfi_id) FROM rfi_contact r WHERE r.ol_client_id = '" & Session("gs_ol_client").ToString & "'" & _
                   "AND r.rfi_id = '" & Replace(Me.ViewState("RFI_ID").ToString, "'", "''") & "' AND r.contact_id = '" & Replace(Me.ddlprojectContact.Items(i).Value.ToString, "'", "''") & "';"
                tempContactId = gf_ExecuteQueryScalar(sSQL, Session("cnGlobal"))
                If CInt(tempContactId) = 0 Then
                    With record_contact
                        .rfi_contact_id = System.Guid.NewGuid
                        .rfi_id = System.Guid.Parse(Me.ViewState("RFI_ID").ToString)
                        .contact_id = System.Guid.Parse(Me.ddlprojectContact.Items(i).Value)
                        .ol_client_id = 1
                        .Insert_rfi_contact()
                    End With
                End If
            End If
        Next
        Call fpFillgridContact()
        fp_FillddlprojectContact()
    End Sub
#End Region

#Region "Project"

    ''' <summary>
    ''' Behaves exactly like the Done button: it saves, closes the popup and refreshes the opener.
    ''' </summary>
    Protected Sub lnkAssignProject_Click(sender As Object, e As System.EventArgs) Handles lnkAssignProject.Click
        donBtn_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Closes the popup and sends the opener's top-level frame to the project view. The id is
    ''' URL-encoded and then JavaScript-string-encoded because it sits inside a quoted script
    ''' literal. Nothing happens when there is no project.
    ''' </summary>
    Protected Sub lnkViewProject_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkViewProject.Click
        'change to Project detail view page
        If Me.ViewState("Project_ID").ToString <> "" Then
            Dim sCode As String = "window.parent.close(); window.parent.opener.parent.parent.location = '../Project/ProjectDetailView.aspx?"
            sCode += "pid=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Me.ViewState("Project_ID").ToString)) & "&Page=Project';"
            ScriptManager.RegisterStartupScript(Me, Me.GetType, "cls", sCode, True)
        End If
    End Sub
#End Region

#Region "gridContact Grid Rights"
    ''' <summary>
    ''' Only data rows get the handler. Header and footer rows are left alone.
    ''' </summary>
    Protected Sub gridContact_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles gridContact.ItemDataBound
        '-- disable the delete button when user does not have View permission 
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

            '-- view only 
            If Session("RFISec")(5) = 0 Then
                ' Returning false from onclick cancels the delete postback and shows the
                ' permission message instead.
                CType(e.Item.FindControl("lnkDelete"), System.Web.UI.WebControls.ImageButton).Attributes.Add("onclick", "javascript:ShowSecurityMessage('Delete RFI Contacts','RFIs');return false;")

            Else
                CType(e.Item.FindControl("lnkDelete"), System.Web.UI.WebControls.ImageButton).Attributes.Add("onclick", "return confirm('Are you sure you want to delete this link?');")
            End If
        End If
    End Sub
#End Region

#Region "Create due date rfi"
    ''' <summary>
    ''' Moves the RFI's event to the due date and titles it "RFI:". It then updates the rfi row and
    ''' sends the opener to that event in the calendar. Any failure shows an alert and performs no
    ''' navigation.
    ''' </summary>
    Private Sub fp_CreateRFIForDueDate()
        Try
            ' Finds the event through its rfi_id column, using the event class's own connection
            ' rather than Session("cnGlobal").
            Me.ViewState("sEventID") = gf_ExecuteQueryScalar("select event_id  from event where rfi_id='" & Replace(Me.ViewState("RFI_ID").ToString, "'", "''") & "' ", clsEvents.Connection)

            Dim sPid As String
            If Me.ViewState("Project_ID") & "" <> Nothing Then
                sPid = Me.ViewState("Project_ID")
            Else
                sPid = Session("pid")
            End If

            Dim rfi As New rfi
            Dim tevents As New clsEvents
            Dim record_project As New rfi_project
            Dim record_contact As New rfi_contact
            rfi.rfi_id = System.Guid.Parse(Me.ViewState("RFI_ID"))
            '-----
            '----- insert recOrd into Event table
            '---------------------------------------

            With tevents

                If Not Session("ClientDate") Is Nothing Then
                    .EventDate = Session("ClientDate").date
                Else
                    .EventDate = System.DateTime.Now
                End If


                '----save time to tevents
                Date.TryParse(txtDueDate.Text, .EventDate)
                .create_date = CDate(txtCreatedDate.Text)
                .Event_Type_ID = System.Guid.Parse("00000005-0000-0000-0000-000000000000")
                .EventDescription = "RFI:"
                .rfi_id = System.Guid.Parse(Me.ViewState("RFI_ID"))
                .Event_Title = "RFI:"
                .EventType = "RFI"
                .ol_client_id = 1
                .EventAllDay = False
                .SaveRecord(Me.ViewState("sEventID").ToString, "")

            End With
            With rfi
                .rfi_id = System.Guid.Parse(Me.ViewState("RFI_ID"))
                .event_id = Me.ViewState("sEventID").ToString
                .ol_client_id = 1
                .create_date = CDate(Me.txtCreatedDate.Text)
                .user_id = System.Guid.Parse(Session("gs_user_id"))
                .modify_date = System.DateTime.Now
                .created_by_id = System.Guid.Parse(Session("gs_user_id"))
                .created_by = System.Guid.Parse(Session("gs_user_id"))
                .modified_by_id = System.Guid.Parse(Session("gs_user_id"))

                ' Unlike fp_Update_Existing_Record, this always takes the project name and number
                ' from the session, even when those values are missing.
                .clc_project_name = Session("pname")
                .clc_project_number = Session("pnum")
                .create_time = Me.txtCreateTime.Text
                .modified_by = System.Guid.Parse(Session("gs_user_id"))
                .clc_event_id_Selected = rfi.event_id
                .clc_due_date = CDate(Me.txtDueDate.Text)
                Session("event_ID") = .event_id
                .Update_rfi(System.Guid.Parse(Me.ViewState("RFI_ID").ToString))
            End With

            ' The calendar page is opened with the event id read at the start of this method.
            ScriptManager.RegisterStartupScript(Me, Me.GetType, "Todo", "parent.window.close(); parent.opener.parent.window.location = '../cal/CalendarDetailView.aspx?ViewsName=RFI&pEventID=" + rfi.event_id.ToString + "&SelectedTab=EventDetails&Page=Calendar'", True)

        Catch ex As Exception
            ScriptManager.RegisterStartupScript(Me, Me.GetType, "DueError", "alert('The RFI to-do could not be saved.');", True)
        End Try
    End Sub

    Protected Sub lnkDueDate_Click(sender As Object, e As System.EventArgs) Handles lnkDueDate.Click
        Call fp_CreateRFIForDueDate()

    End Sub

#End Region

    ''' <summary>
    ''' Runs after all event handlers, so the dates are formatted for display whatever path the
    ''' request took.
    ''' </summary>
    Private Sub Page_PreRender(sender As System.Object, e As System.EventArgs) Handles Me.PreRender
        AOCulture.gf_ApplyFormat(AOCulture.Format.DATE, txtCreatedDate, txtDateReceived, txtDateReturned, txtDueDate)
    End Sub


#Region "get project details"
    Private Sub fp_getProjectdetails()

    End Sub

#End Region

#Region "DocsGrid"
    ''' <summary>
    ''' Lists the active, non-folder documents linked to the RFI's event through event_document. A
    ''' missing icon falls back to a default image. Nothing is bound until RFI_ID is in ViewState.
    ''' </summary>
    Private Sub fp_fillAssignedDocuments()

        Dim strSQL As String = ""

        If Me.ViewState("RFI_ID") IsNot Nothing Then

            strSQL = "SELECT   ed.event_document_id, d.document_id , isNull(d.clc_file_type_icon,'../AO_Images/Close.gif')as clc_file_type_icon , d.title as 'Title', d.description as 'Description',file_unc_path,"
            strSQL = strSQL & "d.clc_file_type ,d.document_date as 'Date', d.created_by_id,ut.clc_user_name "
            strSQL = strSQL & "FROM document d "
            strSQL = strSQL & "LEFT JOIN document_project b ON  d.document_id = b.document_id "
            strSQL = strSQL & "LEFT JOIN user_table ut ON  d.created_by_id= ut.user_id "
            strSQL = strSQL & "LEFT JOIN event_document ed  ON  d.document_id= ed.document_id "
            ' ViewState("eventID") is set by fpfilldata or fp_Create_New_Record. If it is empty,
            ' no document matches.
            strSQL += "WHERE  ed.event_id = '" & Me.ViewState("eventID") & "' "
            strSQL = strSQL & "and d.document_status = 'active' and (d.is_folder is null or d.is_folder=0);"

            Dim rsgridDocs As New DataTable
            rsgridDocs = mdlData.gf_GetDataTable2(Session("cnGlobal"), strSQL)

            ' Or evaluates both sides, and the first side is True for any returned table. An empty
            ' result therefore still binds, which clears the grid.
            If Not rsgridDocs Is Nothing Or rsgridDocs.Rows.Count > 0 Then


                Me.gridDocs.DataSource = rsgridDocs
                Me.gridDocs.DataBind()
            End If

        End If


    End Sub

    ''' <summary>
    ''' The second cell's text is parsed as the event_document id, so only the link between the
    ''' document and the event is deleted. The grid is then reloaded. Errors are discarded.
    ''' </summary>
    Private Sub gridDocs_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridDocs.DeleteCommand
        Try
            Dim removeId As Guid = Guid.Parse(e.Item.Cells(1).Text)
            Dim record_document As New event_document
            record_document.Delete_event_document(removeId)
            Call fp_fillAssignedDocuments()


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads the document id from cell 0, its path from cell 2 and its file type from cell 7. Email
    ''' items open the email page and all other items open the document view. The delete button is
    ''' gated by flag 6.
    ''' </summary>
    Private Sub gridDocs_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles gridDocs.ItemDataBound

        '--id
        If Not (e.Item.ItemType = ListItemType.Footer Or e.Item.ItemType = ListItemType.Header) Then
            Dim docId As String

            docId = CType(e.Item.Cells(0).Text, String)
            Dim docpath As String
            docpath = e.Item.Cells(2).Text

            If e.Item.Cells(7).Text.ToUpper() = "EMAIL" Then
                ' Session("CancelTo") is appended right after the encoded Page value. The parent
                ' window is sent to the email info page for this id.
                CType(e.Item.FindControl("lnkEditDoc"), System.Web.UI.WebControls.Image).Attributes.Add("onclick", "parent.window.location='../DocumentManagement/EmailInfo.aspx?Id=" & docId & "&Page=" & System.Web.HttpUtility.UrlEncode(Request.QueryString("LogPage") & "") & Session("CancelTo") & "','EmailInfo','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=640,width=920,left=80,top=109.5';")


            Else
                CType(e.Item.FindControl("lnkEditDoc"), System.Web.UI.WebControls.Image).Attributes.Add("onclick", "parent.window.location='../Project/ProjectDocumentInfoView.aspx?docId=" & docId & "&Page=" & System.Web.HttpUtility.UrlEncode(Request.QueryString("LogPage") & "") & Session("CancelTo") & "&docPath=" & System.Web.HttpUtility.UrlEncode(docpath) & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=600,width=1080,left=80,top=50';")
            End If

            '-- disable the delete button when user does not have View permission
            If Session("RFISec")(6) = 0 Then
                ' Returning false from onclick cancels the delete postback and shows the
                ' permission message instead.
                CType(e.Item.FindControl("cmd_deleteDoc"), System.Web.UI.WebControls.ImageButton).Attributes.Add("onclick", "javascript:ShowSecurityMessage('Delete RFI Documents','RFIs');return false;")
            Else
                CType(e.Item.FindControl("cmd_deleteDoc"), System.Web.UI.WebControls.ImageButton).Attributes.Add("onclick", "return confirm('Are you sure you want to delete this link?');")
            End If
        End If
    End Sub
#End Region


End Class
