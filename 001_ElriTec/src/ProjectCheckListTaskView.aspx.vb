Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.UI

Public Class ProjectCheckListTaskView
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents Checklisttaskview As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents cmd_delete As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents lnkdelete As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents Label7 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtPhase As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label9 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtTask As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lnkToDo As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents chkbox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents Label10 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label11 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtProject As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lnkViewToDo As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents txttype As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents pnlbudget As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents Label12 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label3 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtstart As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtend As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txthrs As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtamount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents pnlactual As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents Label4 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label5 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label6 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label8 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtactstart As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtactend As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtacthrs As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtactamt As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents pnlvariance As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents Label13 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label14 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label15 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label16 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtvstrat As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblVarStDays As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtvsend As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblVarEndDays As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtvhrs As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtvamt As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblactual As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblestimated As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtactual As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtestimated As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label17 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtdescription As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btdone As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lblcontact As Global.System.Web.UI.WebControls.Label
    Protected WithEvents gridcontact As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents lblprojteam As Global.System.Web.UI.WebControls.Label
    Protected WithEvents gridprojectteam As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents hdnStatus As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnlabelChgd As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnNewDate As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnPhaseId As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnEventTODOID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnEventTOIDexits As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnActualEndDate As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnVarianceEndDate As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnDelTask As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents pnldelete As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblMessage As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnDelToDo As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button

    Dim ListofUserID As New Hashtable()
    Dim ListofContactID As New Hashtable()
    Public flag_assignedUser As Boolean = False
    Public todo_id As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Stops the request when the session's stored ID no longer matches the current SessionID.
        ' Response.End ends the response here, so nothing below runs and no controls are filled.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' These are registered on every request, postbacks included, so the client-side values are
        ' always present.
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not IsPostBack Then

            ' The security settings are fetched once per session and cached. Later loads read the
            ' cached value.
            If Session("ProjectSec") Is Nothing Then
                Session("ProjectSec") = Security.gf_getSecurity(Security.SecModules.Projects)
            End If

            ' The element at index 15 of the cached security value becomes a "0"/"1" flag in
            ' hdnDelTask for client-side use; any value other than "0" gives "1".
            If Session("ProjectSec")(15) = "0" Then
                hdnDelTask.Value = "0"
            Else
                hdnDelTask.Value = "1"
            End If

            ' Apostrophes are doubled because every query on this page embeds the task id inside a
            ' single-quoted SQL literal. The id is kept in ViewState so postbacks reuse it without
            ' re-reading the query string.
            ViewState("Task_Id") = Replace(Request.QueryString("Task_Id"), "'", "''")
            hdnPhaseId.Value = Request.QueryString("PhaseId")
            ' Runs only on first load. The grids and text boxes keep their posted values on
            ' postback, so btdone_Click reads what the user edited, not fresh database values.
            fp_FillControls()
            fp_FillGrid()
            fp_FillGridproj()
            ' When a To Do event is already linked to the task, its id is in hdnEventTODOID. CInt
            ' requires that id to be integer text.
            If fp_IsToDoExists() = True Then
                fp_MakeVisibleTODO(CInt(hdnEventTODOID.Value))
            End If
            hdnNewDate.Value = Today.ToShortDateString

        Else
            ' Called with the same controls as the ShortDate gf_ApplyFormat call in
            ' Page_PreRender. It runs on postback before any click handler parses those dates.
            gf_RemoveFormat(AOCulture.Format.ShortDate, hdnActualEndDate, txtstart, txtend, txtactstart, txtactend, txtactend)
        End If
        AOCulture.gf_AddDateFormatInfo(Me)
    End Sub
    ''' <summary>
    ''' Lists every contact of the current project (Session("pid")) with chk = 1 when the contact is
    ''' already linked to this task. The task filter sits in the LEFT OUTER JOIN's ON clause rather
    ''' than the WHERE clause, so unlinked contacts still appear with chk = 0. For example, three
    ''' project contacts with one linked gives three rows with chk 1, 0, 0.
    ''' </summary>
    Private Sub fp_FillGrid()
        Dim PTData As DataTable = New DataTable
        Dim sSql As String = "SELECT project_task_contact_id, project_contact.contact_id, " & _
                             "project_contact.contact_role, contact.contact_name, " & _
                             "CASE WHEN project_task_contact.project_task_contact_id IS NULL THEN 0 ELSE 1 END  " & _
                             "As chk FROM project_contact INNER JOIN contact ON " & _
                             "project_contact.contact_id = contact.contact_id LEFT OUTER JOIN " & _
                             "project_task_contact ON contact.contact_id = project_task_contact.contact_id" & _
                             " AND task_id = '" & ViewState("Task_Id") & "' WHERE project_id = '" & _
                             Session("pid") & "'"
        Dim cn As SqlConnection = CType(Web.HttpContext.Current.Session("cnGlobal"), SqlConnection)
        PTData = gf_GetDataTable2(cn, sSql)
        gridcontact.DataSource = PTData
        gridcontact.DataBind()
    End Sub
    ''' <summary>
    ''' Same pattern as fp_FillGrid, but for project members from user_table and project_member
    ''' against project_task_user. A member not linked to the task gets a null project_task_user_id
    ''' and chk = 0.
    ''' </summary>
    Private Sub fp_FillGridproj()
        Dim Projdata As DataTable = New DataTable
        Dim sSql As String = "SELECT project_task_user.project_task_user_id,user_table.user_id,user_table.clc_user_name,project_member.member_role, CASE WHEN project_task_user.project_task_user_id IS NULL THEN 0 ELSE 1 END " & _
                             "As chk FROM user_table INNER JOIN project_member ON " & _
                             "user_table.user_id = project_member.user_id LEFT OUTER JOIN " & _
                             "project_task_user ON user_table.user_id =" & _
                             "project_task_user.user_id" & _
                             " AND task_id = '" & ViewState("Task_Id") & "' WHERE project_id = '" & _
                             Session("pid") & "'"
        Dim cn As SqlConnection = CType(Web.HttpContext.Current.Session("cnGlobal"), SqlConnection)
        Projdata = gf_GetDataTable2(cn, sSql)
        gridprojectteam.DataSource = Projdata
        gridprojectteam.DataBind()
    End Sub
    ''' <summary>
    ''' Loads one task row and fills the form. The derived table TE sums time_expense hours and
    ''' totals per task, counting nulls as 0, and takes the earliest and latest slip_date as the
    ''' actual start and end. Day variances are DATEDIFF(dd, budget, actual): a first slip three
    ''' days after the budget start gives 3, two days early gives -2. When either date is null the
    ''' variance is empty.
    ''' </summary>
    Private Sub fp_FillControls()
        Dim sda As New SQLNative
        Dim sSql As String = "SELECT project_task.task,project.project_id,project.project_number,project.project_name," & _
                             "project_task.status,project_phase.phase_name,project_task_type.description," & _
                             "project_task.budget_start_date,project_task.budget_complete_date," & _
                             "project_task.budget_amount,project_task.budget_hours," & _
                             "LSD As clc_actual_start_date, HSD As clc_actual_complete_date, a_hrs As clc_actual_hours, " & _
                             " CASE WHEN project_task.budget_start_date IS NULL OR LSD IS NULL THEN '' ELSE " & _
                             " Datediff (dd,  project_task.budget_start_date, LSD) END" & _
                             " as clc_variance_start_date,   CASE WHEN project_task.budget_complete_date IS NULL OR HSD IS NULL THEN " & _
                             "'' ELSE  Datediff (dd,  project_task.budget_complete_date, HSD) END as clc_variance_complete_date, a_amt As clc_actual_amount, project_task.clc_variance_hours," & _
                             "project_task.clc_variance_amount,project_task.clc_percent_complete_actual," & _
                             "project_task.percent_complete_estimated,project_task.task_comment, project_task.parent_id from project_task " & _
                             " LEFT JOIN project ON project_task.project_id=project.project_id " & _
                             "LEFT JOIN project_phase ON project_task.phase_id=project_phase.project_phase_id" & _
                             " LEFT JOIN project_task_type ON project_task.project_task_type_id=project_task_type.project_task_type_id" & _
                             " LEFT JOIN " & _
                             "(SELECT task_id, SUM(ISNULL(hours, 0)) As a_hrs, SUM(ISNULL(total, 0)) As a_amt, MIN(slip_date) As LSD, " & _
                             "MAX(slip_date) As HSD FROM time_expense GROUP BY task_id) TE ON " & _
                             " project_task.project_task_id = TE.task_id " & _
                             " where project_task.project_task_id='" & ViewState("Task_Id") & "';"
        Dim odr As SqlDataReader = sda.ExecuteSqlReader(sSql)

        ' With no matching task the reader has no rows and every control stays empty. The reader
        ' is still closed below.
        If odr.HasRows Then
            odr.Read()
            ViewState("Task_Parent_Id") = odr("parent_id").ToString
            txtTask.Text = odr("task").ToString
            txtProject.Text = odr("project_number").ToString & ": " & odr("project_name").ToString
            lblStatus.Text = odr("status").ToString
            txtPhase.Text = odr("phase_name").ToString
            txttype.Text = odr("description").ToString
            txtstart.Text = If(IsDate(odr("budget_start_date").ToString), CDate(odr("budget_start_date").ToString).Date, String.Empty)
            txtend.Text = If(IsDate(odr("budget_complete_date").ToString), CDate(odr("budget_complete_date").ToString).Date, String.Empty)
            txtamount.Text = odr("budget_amount").ToString
            ' Budget hours show with two decimals; for example 7.5 becomes 7.50. Null or empty
            ' stays blank.
            txthrs.Text = If(IsDBNull(odr("budget_hours")) Or odr("budget_hours").ToString = String.Empty, String.Empty, FormatNumber(CDec(odr("budget_hours")), 2).ToString)
            txtactstart.Text = If(IsDate(odr("clc_actual_start_date").ToString), CDate(odr("clc_actual_start_date").ToString).Date, String.Empty)
            ' The actual end date is always kept in hdnActualEndDate. It appears in txtactend only
            ' when the status is "Completed"; the same rule applies to the end-date variance
            ' below.
            hdnActualEndDate.Value = If(IsDate(odr("clc_actual_complete_date").ToString), CDate(odr("clc_actual_complete_date").ToString).Date, String.Empty)
            If lblStatus.Text = "Completed" Then
                txtactend.Text = If(IsDate(odr("clc_actual_complete_date").ToString), CDate(odr("clc_actual_complete_date").ToString).Date, String.Empty)
            End If

            txtacthrs.Text = If(IsDBNull(odr("clc_actual_hours")) Or odr("clc_actual_hours").ToString = String.Empty, String.Empty, FormatNumber(CDec(odr("clc_actual_hours")), 2).ToString)
            txtactamt.Text = odr("clc_actual_amount").ToString
            txtvstrat.Text = odr("clc_variance_start_date").ToString
            hdnVarianceEndDate.Value = odr("clc_variance_complete_date").ToString
            If lblStatus.Text = "Completed" Then
                txtvsend.Text = odr("clc_variance_complete_date").ToString
            End If
            ' Variance hours = budget − actual. For example, budget 10.00 and actual 7.50 give
            ' 2.5. When either value is not numeric, the budget text is copied as-is, which may be
            ' blank.
            If IsNumeric(txtacthrs.Text) AndAlso IsNumeric(txthrs.Text) Then
                txtvhrs.Text = CStr(CDbl(txthrs.Text) - CDbl(txtacthrs.Text))
            Else
                txtvhrs.Text = txthrs.Text
            End If

            ' Same rule for amounts, except that when the budget amount is not numeric txtvamt is
            ' left untouched.
            If IsNumeric(txtactamt.Text) AndAlso IsNumeric(txtamount.Text) Then
                txtvamt.Text = CStr(CDbl(txtamount.Text) - CDbl(txtactamt.Text))
            ElseIf IsNumeric(txtamount.Text) Then
                txtvamt.Text = txtamount.Text
            End If
            ' Percentages are stored as fractions and shown times 100 with " %"; for example 0.25
            ' shows as "25 %". btdone_Click reverses this for the estimate.
            If odr("clc_percent_complete_actual").ToString <> String.Empty AndAlso IsNumeric(odr("clc_percent_complete_actual")) = True Then
                txtactual.Text = CDbl(odr("clc_percent_complete_actual")) * 100
                txtactual.Text &= " %"
            End If

            If odr("percent_complete_estimated").ToString <> String.Empty AndAlso IsNumeric(odr("percent_complete_estimated")) = True Then
                txtestimated.Text = CDbl(odr("percent_complete_estimated")) * 100
                txtestimated.Text &= " %"
            End If
            txtdescription.Text = odr("task_comment").ToString
        End If
        odr.Close()

    End Sub
    ''' <summary>
    ''' Builds a project_task from the edited form, saves it, recalculates the phase, syncs the
    ''' contact and team links with the grid check boxes, updates the task status, and then closes
    ''' the pop-up.
    ''' </summary>
    Protected Sub btdone_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btdone.Click
        Dim _project_task As New project_task
        Dim Estimated As String
        If txtTask.Text <> "" Then
            _project_task.task = txtTask.Text
        End If
        'For start date
        If Not String.IsNullOrEmpty(txtstart.Text.Trim) Then
            DateTime.TryParse(txtstart.Text, _project_task.budget_start_date)
        End If
        'For end date
        If Not String.IsNullOrEmpty(txtend.Text.Trim) Then
            DateTime.TryParse(txtend.Text.Trim, _project_task.budget_complete_date)
        End If

        ' Non-numeric budget hours or amount are saved as 0.
        If IsNumeric(txthrs.Text) Then
            _project_task.budget_hours = CDbl(txthrs.Text)
        Else
            _project_task.budget_hours = 0
        End If
        If IsNumeric(txtamount.Text) Then
            _project_task.budget_amount = CDbl(txtamount.Text)
        Else
            _project_task.budget_amount = 0
        End If

        ' Turns the displayed "25 %" back into 0.25. Text that is still not numeric after
        ' stripping leaves the estimate unset.
        Estimated = txtestimated.Text
        Estimated = Estimated.Replace("%", "")
        Estimated = Estimated.Trim
        If IsNumeric(Estimated) Then
            _project_task.percent_complete_estimated = CDbl(Estimated) / 100
        End If

        ' Status is applied only when the client marked it as changed. hdnlabelChgd must hold text
        ' CBool accepts, such as "True" or "False". Completion records the current user and
        ' today's date; any other status clears both. Any linked event is then updated through
        ' MarkProgressDone.
        If CBool(hdnlabelChgd.Value) = True Then
            Dim objEvent As New clsEvents
            _project_task.status = CStr(hdnStatus.Value)
            If _project_task.status = "Completed" Then
                _project_task.completed_by_id = Guid.Parse(CStr(Session("gs_user_id")))
                objEvent.progress_done_date = Today
            Else
                _project_task.completed_by_id = Nothing
                objEvent.progress_done_date = Nothing
            End If
            Dim EventID As String
            EventID = objEvent.GetEventIdFromTaskId(ViewState("Task_Id"))
            If EventID <> String.Empty Then
                objEvent.MarkProgressDone(EventID)
            End If
        End If
        _project_task.task_comment = txtdescription.Text
        ' The task is saved first, so the phase progress and task recalculation that follow run
        ' against the saved values. Both are skipped when no phase id came in the query string.
        _project_task.Update_project_task(Guid.Parse(ViewState("Task_Id")))
        If hdnPhaseId.Value.ToString <> "" Then project_phase.fp_CalcProgress(hdnPhaseId.Value.ToString)
        If hdnPhaseId.Value.ToString <> "" Then project_task.fp_RecalcTasks(hdnPhaseId.Value.Trim)
        ' update contact task 
        For Each row As GridViewRow In gridcontact.Rows
            Dim chkcontactassign As CheckBox = CType(row.FindControl("chkAssign"), CheckBox)
            Dim cnt As New project_task_contact
            If chkcontactassign.Checked <> cnt.CheckRecExistance(ViewState("Task_Id"), CType(row.FindControl("lblContact_id"), Label).Text) Then
                If chkcontactassign.Checked Then
                    With cnt
                        .project_task_contact_id = System.Guid.NewGuid()
                        .contact_id = Guid.Parse(CType(row.FindControl("lblContact_id"), Label).Text)
                        .task_id = Guid.Parse(ViewState("Task_Id"))
                        .ol_client_id = 1
                        .Insert_project_task_contact()
                    End With
                Else
                    cnt.Delete_project_task_contact(Guid.Parse(CType(row.FindControl("hdnPTCId"), HiddenField).Value))
                End If
            End If
        Next
        ' update user task 
        For Each row As GridViewRow In gridprojectteam.Rows
            Dim projectassign As CheckBox = CType(row.FindControl("chkprjAssign"), CheckBox)
            Dim cntus As New project_task_user
            If projectassign.Checked = True Then
                If cntus.CheckRecExistance(Guid.Parse(ViewState("Task_Id")), Guid.Parse(CType(row.FindControl("lbluser_id"), Label).Text)) = True Then
                    With cntus
                        .project_task_user_id = System.Guid.NewGuid()
                        .user_id = Guid.Parse(CType(row.FindControl("lbluser_id"), Label).Text)
                        .task_id = Guid.Parse(ViewState("Task_Id"))
                        .ol_client_id = 1
                        .Insert_project_task_user()
                    End With
                End If
            ElseIf (cntus.CheckRecExistance(Guid.Parse(ViewState("Task_Id")), Guid.Parse(CType(row.FindControl("lbluser_id"), Label).Text)) = False) Then
                cntus.Delete_project_task_user(Guid.Parse(CType(row.FindControl("lblproject_task_user_id"), Label).Text))
            End If
        Next
        ' The startup script closes this window and calls refreshPage('Tasks') on the opener, so
        ' the opening page must define that function.
        _project_task.UpdateTaskStatus(ViewState("Task_Id").ToString)
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "closeme", "window.close();window.opener.window.refreshPage('Tasks');", True)

    End Sub
    ''' <summary>
    ''' Creates a "To Do" calendar event for the task, adds the checked team members and contacts as
    ''' attendees, and shows the link to it. It relies on IsProjectTeamAssigned having filled
    ''' ListofUserID and ListofContactID earlier in the same request.
    ''' </summary>
    Sub fp_SaveToDo()
        Dim Events As clsEvents

        Try
            Events = New clsEvents
            With Events
                ' The new event id is the highest existing event_id plus one; for example, a
                ' maximum of 41 gives 42. An empty table result gives 1.
                Dim sMaxEventId As String = mdlData.gf_ExecuteQueryScalar("Select MAX(event_id) from event", clsEvents.Connection)
                If sMaxEventId <> String.Empty Then
                    .Event_id = CInt(sMaxEventId) + 1
                Else
                    .Event_id = 1
                End If
                .ProjectID = Guid.Parse(CStr(Session("pid")))
                .ProjectName = Session("pname").ToString
                .Event_Title = txtTask.Text
                .EventType = "To Do"
                ' The event type id is looked up by the name 'To Do'. If no such row exists,
                ' Guid.Parse throws and the Catch below runs.
                .Event_Type_ID = Guid.Parse(mdlData.gf_ExecuteQueryScalar("select event_type_id from event_type where name='To Do'", clsEvents.Connection))
                .task_id = Guid.Parse(ViewState("Task_Id").ToString)
                .clc_eventstatus = CType(lblStatus.Text, String)
                ' A start box that holds no valid date is overwritten with today, so the event
                ' date and the displayed start match.
                If Not IsDate(txtstart.Text) Then
                    txtstart.Text = CStr(Today)
                End If
                .EventDate = gf_ConvertToSystemDate(txtstart.Text)
                .StartDate = Nothing
                .EndDate = Nothing
                .EventStartTime = Nothing
                .EventEndTime = Nothing
                .create_date = (CDate(txtstart.Text))
                .IsEventRepeating = True
                .clc_flag_outlook = 1
                .ol_client_id = 1
                .created_by_id = Guid.Parse(Session("gs_user_id").ToString)
                .SaveRecord("", "")
            End With
            'To save Data for all assigned users/contacts from here.

            For Each key As DictionaryEntry In ListofUserID
                Dim EventAttendee As New clsEvent_Attendees
                With EventAttendee
                    .Event_id_Attendee = Events.Event_id
                    .user_id_Attendee = CType(key.Key, String)
                    .clc_user_name_Attendee = CType(key.Value, String)
                    .Insert_AssignProjectContactstoAsAttendee("Team")
                End With
            Next
            For Each key As DictionaryEntry In ListofContactID
                Dim EventAttendee As New clsEvent_Attendees
                With EventAttendee
                    .Event_id_Attendee = Events.Event_id
                    .contact_id_Attendee = CType(key.Key, String)
                    .clc_user_name_Attendee = CType(key.Value, String)
                    .Insert_AssignProjectContactstoAsAttendee("")
                End With
            Next

            hdnEventTODOID.Value = CStr(Events.Event_id)
            fp_MakeVisibleTODO(Events.Event_id)

        Catch ex As Exception
            chkbox.Checked = False
            Alert.Show("The To Do could not be saved.")
        End Try
    End Sub
    Function fp_MakeVisibleTODO(ByVal todo_id As Integer)
        hdnEventTOIDexits.Value = "true"
        chkbox.Checked = True
        lnkViewToDo.Visible = True
        lnkViewToDo.Attributes.Add("target", "_blank")
        lnkViewToDo.Attributes.Add("href", "../Cal/CalendarDetailView.aspx?SelectedTab=EventDetails&pEventID=" & todo_id & "&Page=TaskDetailView")
    End Function
    ''' <summary>
    ''' Runs the given SQL as a scalar query on the events connection and returns the result as
    ''' text.
    ''' </summary>
    Function fp_GetUserName(ByVal sSql As String) As String
        fp_GetUserName = gf_ExecuteQueryScalar(sSql, clsEvents.Connection)
    End Function
    Protected Sub cmd_delete_Click(ByVal sender As Object, ByVal e As ImageClickEventArgs) Handles cmd_delete.Click
        fp_deleteTask()
    End Sub
    ''' <summary>
    ''' Shared by the image and link delete buttons. A task referenced by any time_expense row is
    ''' refused, with the count compared as text against "0".
    ''' </summary>
    Sub fp_deleteTask()
        Dim _project_task As New project_task
        Dim sSql As String
        Dim taskcount As String
        sSql = "SELECT COUNT(*) FROM time_expense WHERE task_id = '" & ViewState("Task_Id").ToString & "'"
        taskcount = gf_ExecuteQueryScalar(sSql, CType(Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        If taskcount <> "0" Then
            Response.Write("<script language='javascript'> { alert('This Task cannot be deleted as it is already in use by slips for this project.') } </script>")
            Exit Sub
        Else
            If _project_task.Delete_project_task(Guid.Parse(ViewState("Task_Id"))) Then
                ' Appending "" turns a Nothing value into an empty string. Phase budget hours and
                ' progress are recomputed only after a successful delete.
                If hdnPhaseId.Value & "" <> "" Then
                    project_phase.gf_SetPhaseTaskBudHours(Guid.Parse(hdnPhaseId.Value.ToString))
                    project_phase.fp_CalcProgress(hdnPhaseId.Value.ToString)
                End If
                Response.Write("<script language='javascript'> { alert('Record Deleted Successfully') } </script>")
            End If
            ' Registered whether or not Delete_project_task returned True, so the window closes
            ' and the opener refreshes in both cases.
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "closeme", "window.close();window.opener.window.refreshPage('Tasks');", True)
        End If
    End Sub
    Protected Sub lnkdelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkdelete.Click
        fp_deleteTask()
    End Sub
    ''' <summary>
    ''' Runs just before rendering, after every handler, so values set in fp_FillControls or
    ''' btdone_Click are shown with culture formatting. Decimal formatting applies to the amounts
    ''' and ShortDate to the dates.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        gf_ApplyFormat(AOCulture.Format.Decimal, txtamount, txtactamt, txtvamt)
        gf_ApplyFormat(AOCulture.Format.ShortDate, hdnActualEndDate, txtstart, txtend, txtactstart, txtactend, txtactend)
    End Sub
    ''' <summary>
    ''' Creating a To Do requires at least one checked team member. Checked contacts alone do not
    ''' count, because only the team loop sets flag_assignedUser.
    ''' </summary>
    Protected Sub lnkToDo_Click(sender As Object, e As EventArgs) Handles lnkToDo.Click
        If IsProjectTeamAssigned() Then
            fp_SaveToDo()
        Else
            Alert.Show("You need to make someone responsible for this task before a To Do can be created.")
        End If
    End Sub
    ''' <summary>
    ''' Collects the checked contacts and team members into the id→name lists that fp_SaveToDo
    ''' reads. Hashtable.Add throws on a duplicate key, so this must run at most once per request;
    ''' flag_assignedUser is never reset here.
    ''' </summary>
    Function IsProjectTeamAssigned() As Boolean
        Dim chkcontactassign As CheckBox
        For Each row As GridViewRow In gridcontact.Rows
            chkcontactassign = CType(row.FindControl("chkAssign"), CheckBox)
            If chkcontactassign.Checked = True Then
                ListofContactID.Add(CType(row.FindControl("lblContact_id"), Label).Text, CType(row.FindControl("lblContact"), Label).Text)
            End If
        Next
        'User List resources
        Dim projectassign As CheckBox
        For Each row As GridViewRow In gridprojectteam.Rows
            projectassign = CType(row.FindControl("chkprjAssign"), CheckBox)
            If projectassign.Checked = True Then
                flag_assignedUser = True
                ListofUserID.Add(CType(row.FindControl("lbluser_id"), Label).Text, CType(row.FindControl("lblemployee"), Label).Text)
            End If
        Next

        Return flag_assignedUser
    End Function
    ''' <summary>
    ''' Stores the linked event id, or an empty string, in hdnEventTODOID and reports whether one
    ''' was found.
    ''' </summary>
    Function fp_IsToDoExists() As Boolean
        Dim objEvent As New clsEvents
        hdnEventTODOID.Value = CStr(objEvent.GetEventIdFromTaskId(ViewState("Task_Id")))
        If hdnEventTODOID.Value = String.Empty Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Unchecking does nothing here; a To Do is removed only through btnDelToDo. Because And
    ''' evaluates both sides, IsProjectTeamAssigned runs even on uncheck, and the ElseIf reuses that
    ''' single call instead of calling it again.
    ''' </summary>
    Protected Sub chkbox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkbox.CheckedChanged
        'To save Data for all assigned users/contacts from here.
        If chkbox.Checked = True And IsProjectTeamAssigned() = True Then
            fp_SaveToDo()
        ElseIf chkbox.Checked = True Then
            chkbox.Checked = False
            Alert.Show("You need to make someone responsible for this task before a To Do can be created.")
        End If

    End Sub
    Protected Sub btnDelToDo_Click(sender As Object, e As EventArgs) Handles btnDelToDo.Click
        fp_deleteToDO()
    End Sub
    ''' <summary>
    ''' Deletes the linked event and returns the page to the "no To Do" state. It clears the id and
    ''' sets the exists flag to "false", the reverse of fp_MakeVisibleTODO.
    ''' </summary>
    Sub fp_deleteToDO()
        Dim objDeleteEvent As New clsEvents
        objDeleteEvent.DeleteEntry(hdnEventTODOID.Value)
        chkbox.Checked = False
        lnkViewToDo.Visible = False
        hdnEventTODOID.Value = ""
        hdnEventTOIDexits.Value = "false"
    End Sub

End Class
