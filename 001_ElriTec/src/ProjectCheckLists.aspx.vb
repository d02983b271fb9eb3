' A project checklist page that shows the session project's phases as nested grids with budget,
' task and actual labor hours. It lets the user save two project flags and copy preference tasks
' into one selected phase. Page_Load checks the session, then fills the checkboxes and the top
' grid on a first load or a "Refresh" postback. The phase query result is cached in ViewState
' "PhaseTable", and the grid binding, sorting and load action all filter that cached table through
' ff_GridSource. lnkLoad_Click acts on hdnSelectedPhaseId, which is set from the query string,
' from the first bound row, or on the client.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.UI.WebControls
Imports System.Threading


Public Class ProjectCheckLists
  Inherits System.Web.UI.Page

  Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    'Verify Session is still valid (not timed-out)
    '---------------'
    If Session("ID") <> Session.SessionID Then
      Me.MaintainScrollPositionOnPostBack = False
      gp_DisplaySessionTimeOutMessage()
      Response.Write(gs_SessionExpireMessageRoot)
      Response.End()
    End If
    '---------------'

    JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
    JS.RegisterHiddenField("hdnMode", gs_ProductMode)

    Try

      ' A postback whose event argument form field holds "Refresh" reloads everything exactly like
      ' a first visit. Or evaluates both sides, so the form field is read on every request.
      If Not Page.IsPostBack Or Request.Form(postEventArgumentID) = "Refresh" Then

        fp_FillControls()

        ' Runs after fp_FillControls so that in the BASIC flavor the stored tasks-for-time value
        ' is overridden with an unchecked, disabled box.
        If TimeLockRegLic.gs_ProdFlavorFullName.ToUpper = "BASIC" Then
          chkUseTFT.Checked = False
          chkUseTFT.Enabled = False
        End If

        fp_FillGridChecklistTop()

        ' Set after the grid is bound, so a PhaseId in the query string replaces the first-row
        ' default chosen in RowDataBound. The startup script then lets the client act on that
        ' selection.
        If Request.QueryString("PhaseId") <> Nothing Then
          hdnSelectedPhaseId.Value = Request.QueryString("PhaseId").ToString
          ClientScript.RegisterStartupScript(Page.GetType(), "load", "<script>fp_GridFirstLoad();</script>")
        End If

      End If
      Call AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)
      Call AOCulture.gf_AddSystemCurrencyInfo(Me)

      ' The page view is recorded only on the initial GET, not on postbacks.
      If Not IsPostBack Then
        Call AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Projects, "ProjectCheckLists", Session("pid"))
      End If
    Catch ex As Exception
      Throw ex
    End Try

  End Sub
  Private Sub fp_FillControls()
    Dim sSQL As String
    Dim oSQLNtve As New SQLNative

    ' ISNULL turns a missing flag into 0, so each column is always 0 or the stored value.
    sSQL = "SELECT ISNULL(flag_use_tasks_for_time, 0) As FUTFT, ISNULL(flag_use_estimated_progress,0) As FUEP From Project WHERE " _
          + "project_id = '" & Session("pid") & "'"

    Dim oDR As SqlDataReader = oSQLNtve.ExecuteSqlReader(sSQL)

    If oDR.HasRows Then
      oDR.Read()
      ' A stored 1 times -1 gives -1, which converts to True, and 0 stays False. If the project
      ' row is not found, both boxes keep their current state.
      chkUseTFT.Checked = oDR(0) * -1
      chkUseCompProg.Checked = oDR(1) * -1
    End If
    oDR.Close()
  End Sub
  Private Sub fp_FillGridChecklistTop()

    Dim dt As New DataTable
    Try

      ''The budget hours assigned directly to each phase,
      ''The task hour summarized from all the project task that belong to that phase
      ''The actual summarized from all time and expenses attithled to that phase,
      ''hence Impacted to the slip type Labor

      ''PROJECT BUDGET HOURS ARE THE ONES ASSIGNED ON THE PHASE SETUP AND THE TASK
      ''ACTUAL HOURS CONTAIN ALL THE HAOURS BOOKED ON THE PHASE EVEN FOR ALL THE ONES NOT SETUP INYHE PHASE

      Dim sProjectId As String = Session("pid").ToString
      ' Returns one row per phase of the session project. Actual hours are summed from
      ' time_expense rows with slip_type_id 1, grouped by phase, and the LEFT JOIN leaves them
      ' null for phases with no such time. Ordering by sort_order and then phase_name decides
      ' which row becomes index 0 and so becomes the default selection.
      Dim sSQL As String = "SELECT project_phase_id, phase_name, budget_hours, " _
            + " clc_tasks_budget_hours,te.clc_actual_hours, ISNULL(clc_budget_percent, 1) As clc_budget_percent, clc_t_bdgt_hrs_compl_tsks, " _
            + "node_has_children,parent_id, " _
            + " ROUND(ISNULL(clc_tasks_percent, 0),2) AS clc_tasks_percent, ROUND(ISNULL(clc_tasks_percent_estimated,0), 2) AS clc_tasks_percent_estimated, pref_phase_id FROM project_phase LEFT JOIN " _
            + " (select sum(hours) as clc_actual_hours,phase_id from time_expense   where slip_type_id = 1 " _
            + " AND project_id= '" + sProjectId + "'" _
            + "   Group BY Phase_id) TE ON  TE.phase_id=project_phase.project_phase_id" _
            + " WHERE project_id= '" + sProjectId + "' ORDER BY sort_order, phase_name ;"
      dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sSQL)

      If dt IsNot Nothing Then
        ' Caching the full table lets later postbacks (sorting, child grids, lnkLoad_Click) work
        ' without another query. If gf_GetDataTable2 returns Nothing, the previous cache and grid
        ' are left as they were.
        ViewState.Add("PhaseTable", dt)
        ' Only root phases (null parent_id) go into the top grid; children are bound level by
        ' level in RowDataBound.
        gridCheckListTop.DataSource = ff_GridSource("parent_id IS NULL")
        gridCheckListTop.DataBind()
      End If
    Catch er As Exception
      Throw
    End Try
  End Sub

    ''' <summary>
    ''' Defaults the selected phase to the first data row when nothing is selected yet. For a row
    ''' flagged with children, binds the nested grid gridCheckListTop1 to that phase's child rows.
    ''' </summary>
    Private Sub gridCheckListTop_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gridCheckListTop.RowDataBound

        Dim row As GridViewRow = e.Row


        If row.DataItem IsNot Nothing Then
            Dim aChildGrid As GridView
            If ((row.RowIndex = 0) And (hdnSelectedPhaseId.Value = String.Empty)) Then

                hdnSelectedPhaseId.Value = e.Row.DataItem("project_phase_id").ToString

            End If


            ' Appending "" turns a DBNull flag into an empty string, so a null counts as having no
            ' children.
            If e.Row.DataItem("node_has_children") & "" = "1" Then
                aChildGrid = DirectCast(row.FindControl("gridCheckListTop1"), GridView)
                aChildGrid.DataSource = ff_GridSource("parent_id = '" & e.Row.DataItem("project_phase_id").ToString & "'")
                aChildGrid.DataBind()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Handles rows of the nested grids. Each level finds its child grid by adding one to the last
    ''' character of its own ID.
    ''' </summary>
    Protected Sub gridCheckListTopN_RowBound(sender As Object, e As GridViewRowEventArgs)
        Dim row As GridViewRow = e.Row
        If row.DataItem IsNot Nothing Then
            Dim gv As GridView = CType(sender, GridView)
            Dim NextControlID As String = gv.ID
            Dim LastChar As String = NextControlID.Substring(NextControlID.Length - 1, 1) 'method to get the last character of a string
            ' Example: for "gridCheckListTop1" the last character "1" becomes 2, giving
            ' "gridCheckListTop2". Replace changes every occurrence of that character in the ID,
            ' not only the final one.
            NextControlID = NextControlID.Replace(LastChar, (CDbl(LastChar) + 1)) 'method to replace the last character with the curent value plus one

            If e.Row.DataItem("node_has_children") & "" = "1" Then
                Dim aChildGrid = DirectCast(row.FindControl(NextControlID), GridView)
                aChildGrid.DataSource = ff_GridSource("parent_id = '" + e.Row.DataItem("project_phase_id").ToString + "'")
                aChildGrid.DataBind()
            End If
        End If

    End Sub
  ''' <summary>
  ''' Requires PhaseTable to be in ViewState already. Clone copies only the columns and ImportRow
  ''' copies the matching rows, so callers get a separate table; a filter that matches nothing
  ''' yields an empty table with the full schema.
  ''' </summary>
  Private Function ff_GridSource(pFilter As String) As DataTable
    Dim drs() As DataRow
    Dim dt As New DataTable
    dt = CType(ViewState("PhaseTable"), DataTable).Clone()
    drs = CType(ViewState("PhaseTable"), DataTable).Select(pFilter)

    For Each dr In drs
      dt.ImportRow(dr)
    Next
    ff_GridSource = dt
  End Function

  Private Sub lnkSave_Click(sender As Object, e As EventArgs) Handles lnkSave.Click
    ' Clears the client-side buffer marker before saving.
    hdnBufferState.Value = "0"
    Dim oProject As New Project

    ' True converts to -1, and -1 times -1 stores 1; False stores 0.
    oProject.flag_use_tasks_for_time = chkUseTFT.Checked * -1
    oProject.flag_use_estimated_progress = chkUseCompProg.Checked * -1

    oProject.Update_project(Guid.Parse(Session("pid")), False)
  End Sub

  ''' <summary>
  ''' Only rebinds the grid from the database; the checkbox value itself is persisted only by
  ''' lnkSave_Click.
  ''' </summary>
  Private Sub chkUseCompProg_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseCompProg.CheckedChanged
    fp_FillGridChecklistTop()
  End Sub

  Private Sub gridCheckListTop_Sorting(sender As Object, e As GridViewSortEventArgs) Handles gridCheckListTop.Sorting

    ' One direction is shared by all columns and flips on every sort event, starting at Asc.
    ' Example: two clicks on phase_name give "phase_name Asc" and then "phase_name Desc".
    If ViewState("sSortDir") IsNot Nothing Then
      If ViewState("sSortDir").ToString = "Asc" Then
        ViewState("sSortDir") = "Desc"
      Else
        ViewState("sSortDir") = "Asc"
      End If
    Else
      ViewState("sSortDir") = "Asc"
    End If

    Dim dt As DataTable
    ' Sorts only the root rows; child grids are rebound unsorted through RowDataBound.
    dt = ff_GridSource("parent_id IS NULL") 'Get the DataTable from the stored Viewstate
    If dt IsNot Nothing Then
      Dim dv As New DataView(dt)

      ' Apply sort to DataView
      dv.Sort = e.SortExpression + " " + ViewState("sSortDir").ToString()

      ' Set that DataView as the grid's DataSource
      gridCheckListTop.DataSource = dv
      ' Bind the DataGrid to the data.
      gridCheckListTop.DataBind()
    End If
  End Sub
  ''' <summary>
  ''' Copies preference tasks that the selected phase still lacks. It copies task types first, then
  ''' the tasks and their users, and then remaps parent links. Nothing happens if the hidden value
  ''' is not a GUID, or if the cached table has rows but none of them is that phase.
  ''' </summary>
  Private Sub lnkLoad_Click(sender As Object, e As EventArgs) Handles lnkLoad.Click

    Dim sPrefTaskIDs As New List(Of String)
    Dim sPrefUserIDs As New List(Of String)
    Dim prefProjectType As String
    Dim dtPrefProjectTasks As New DataTable
    Dim dtNewProjectTasks As New DataTable
    Dim sqlCmd As New SqlCommand

    Dim selectedPhaseGuid As Guid
    If Not Guid.TryParse(hdnSelectedPhaseId.Value, selectedPhaseGuid) Then
      Return
    End If

    If CType(ViewState("PhaseTable"), DataTable).Rows.Count > 0 Then

      If CType(ViewState("PhaseTable"), DataTable).Select("project_phase_id = '" + hdnSelectedPhaseId.Value.ToString + "'").Length = 0 Then

        Return
      End If
    End If

    Dim sSQLCmd As String = "SELECT flag_billable, flag_rfp, flag_internal FROM project WHERE project_id = '" + Session("pid").ToString + "'"
    Dim dr As SqlDataReader
    With sqlCmd
      .CommandText = sSQLCmd
      .Connection = CType(System.Web.HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection)
      dr = .ExecuteReader
    End With

    ' Billable takes precedence over RFP, and any other project yields an empty type. When no row
    ' is read, prefProjectType stays Nothing, which VB treats as equal to "", so the check below
    ' returns too.
    If dr.Read Then
      If dr("flag_billable").ToString = "1" Then
        prefProjectType = Project.gfgetProjectType("Billable")
      ElseIf dr("flag_rfp").ToString = "1" Then
        prefProjectType = Project.gfgetProjectType("RFP")
      Else
        prefProjectType = ""
      End If

    End If

    dr.Close()

    If prefProjectType = "" Then
      Return
    End If

    sSQLCmd = "SELECT COUNT(PT.pref_task_id) FROM pref_task PT  LEFT JOIN  (SELECT *  FROM project_task WHERE project_id = '" _
    + Session("pid").ToString + "' AND phase_id ='" + hdnSelectedPhaseId.Value + "') PPT" _
    + " ON PT.pref_task_id = PPT.pref_task_id WHERE  PPT.project_task_id IS NULL" _
    + " AND  pref_project_type_id = '" + prefProjectType + "'"

    ' Counts the preference tasks of this project type that have no project_task yet in the
    ' selected phase. The same variable is later reused to build the quoted list of task type IDs.
    Dim numberOfRecords As String = gf_ExecuteQueryScalar(sSQLCmd, HttpContext.Current.Session("cnGlobal"))

    If numberOfRecords <> "" AndAlso CType(numberOfRecords, Integer) > 0 Then

      'the phases may include more than the phase in the check list on clc
      ' we need to import those from the prefs not listed here
      '####################################################
      'first import the task type of each phase

      numberOfRecords = ""

      sSQLCmd = "SELECT Top 1 pref_phase_id FROM project_phase WHERE project_phase_id = '" + hdnSelectedPhaseId.Value.ToString + "'"
      Dim prefPhaseID As String = gf_ExecuteQueryScalar(sSQLCmd, HttpContext.Current.Session("cnGlobal"))

      ' Only when the phase has a preference phase: each of that phase's preference task types not
      ' yet linked to the phase is inserted with a new ID, and its ID is appended to the list.
      ' Example: types A and B give "'A', 'B', ".
      If Not IsDBNull(prefPhaseID) AndAlso prefPhaseID & "" <> "" Then
        sSQLCmd = "SELECT * From pref_task_type WHERE pref_task_type_id NOT IN" _
        + " (SELECT pref_task_type_id FROM project_task_type WHERE project_phase_id = '" + hdnSelectedPhaseId.Value.ToString + "')" _
        + " and pref_phase_id ='" + prefPhaseID + "'"

        dtPrefProjectTasks = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sSQLCmd)

        For Each drpt As DataRow In dtPrefProjectTasks.Rows
          Dim projecttasktype As New project_task_type
          With projecttasktype
            .project_task_type_id = Guid.NewGuid()
            .project_phase_id = Guid.Parse(hdnSelectedPhaseId.Value.ToString)
            .pref_task_type_id = drpt("pref_task_type_id")
            .description = drpt("description")
            .ol_client_id = drpt("ol_client_id")
            .Insert_project_task_type()
          End With

          numberOfRecords = numberOfRecords + "'" + drpt("pref_task_type_id").ToString + "', "

        Next
      End If


      ' When no types were copied just now, the list is built from the types already on the phase;
      ' otherwise it holds only the newly copied ones.
      If numberOfRecords = "" Then
        sSQLCmd = "SELECT pref_task_type_id FROM project_task_type WHERE project_phase_id = '" + hdnSelectedPhaseId.Value.ToString + "'"
        With sqlCmd
          .CommandText = sSQLCmd
          .Connection = CType(System.Web.HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection)
          dr = .ExecuteReader
        End With

        While dr.Read
          numberOfRecords = numberOfRecords + "'" + dr(0).ToString + "', "
        End While

      End If

      dr.Close()

      ' An empty list becomes "Null", so IN (Null) matches no row and no tasks are copied.
      ' Otherwise the text from the last comma onward is removed, e.g. "'A', 'B', " becomes "'A',
      ' 'B'".
      If numberOfRecords = "" Then
        numberOfRecords = "Null"
      Else
        numberOfRecords = numberOfRecords.Remove(numberOfRecords.LastIndexOf(","))
      End If
      '###############################################################################################

      sSQLCmd = "SELECT * FROM pref_task PT  LEFT JOIN  (SELECT *  FROM project_task WHERE project_id = '" _
      + Session("pid").ToString + "' AND phase_id = '" + hdnSelectedPhaseId.Value.ToString + "') PPT" _
      + " ON PT.pref_task_id = PPT.pref_task_id WHERE  PPT.project_task_id IS NULL" _
      + " AND  pref_project_type_id = '" + prefProjectType + "' AND pref_task_type_id IN (" _
      + numberOfRecords + ")"

      dtPrefProjectTasks = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sSQLCmd)

      'loop through records: first build Insert SQL to build Tasks, then insert Task Users
      'put deferred last entries in an array to be used for final updating of Parent ID
      If Not dtPrefProjectTasks Is Nothing AndAlso dtPrefProjectTasks.Rows.Count > 0 Then

        ' Each copied task first gets the preference parent's ID as its parent_id. That ID is
        ' recorded in sPrefTaskIDs so it can be remapped to the matching project task once all
        ' tasks exist.
        For Each spref_task As DataRow In dtPrefProjectTasks.Rows
          Dim projecttask As New project_task

          projecttask.project_task_id = Guid.NewGuid()

          projecttask.project_id = Guid.Parse(Session("pid"))
          projecttask.phase_id = Guid.Parse(hdnSelectedPhaseId.Value)
          projecttask.created_by_id = Guid.Parse(Session("gs_user_id"))
          projecttask.create_date = Now
          projecttask.task = spref_task("description").ToString()

          projecttask.ol_client_id = 1

          projecttask.budget_hours = If(Not IsDBNull(spref_task("budget_hours")), spref_task("budget_hours"), 0)

          ' A DBNull parent converts to "", so root preference tasks and those with an empty GUID
          ' parent keep no parent.
          If spref_task("parent_id").ToString <> "" Then

            If CType(spref_task("parent_id"), Guid) <> Guid.Empty Then
              projecttask.parent_id = spref_task("parent_id")

              If Not sPrefTaskIDs.Contains(spref_task("parent_id").ToString) Then
                sPrefTaskIDs.Add(spref_task("parent_id").ToString)
              End If
            End If
          End If

          projecttask.sort_order = spref_task("sort_order")
          projecttask.task_comment = spref_task("task_comment") & ""
          projecttask.pref_task_id = spref_task("pref_task_id")

          sSQLCmd = "SELECT project_task_type_id FROM project_task_type WHERE pref_task_type_id = '" +
              spref_task("pref_task_type_id").ToString +
         "' AND project_phase_id = '" + hdnSelectedPhaseId.Value.ToString + "'"
          ' sSQLCmd now holds the type ID found for this phase, or "" when none exists, in which
          ' case the task's type is left unset.
          sSQLCmd = gf_ExecuteQueryScalar(sSQLCmd, HttpContext.Current.Session("cnGlobal"))

          If sSQLCmd <> "" Then
            projecttask.project_task_type_id = Guid.Parse(sSQLCmd)
          End If
          projecttask.status = "Pending"
          projecttask.Insert_project_task()
          ' For a task whose stored type value equals a preference type ID, replaces it with the
          ' ID of the project task type linked to that preference type.
          sSQLCmd = "UPDATE project_task  SET project_task_type_id = ptt.project_task_type_id FROM project_task_type ptt WHERE(project_task.project_task_type_id = ptt.pref_task_type_id) AND project_task_id = '" + projecttask.project_task_id.ToString + "'"
          gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQLCmd)

          ' Each preference task user is copied onto the new task with a fresh ID and the same
          ' user and client.
          sSQLCmd = "SELECT user_id, ol_client_id FROM pref_task_user WHERE pref_task_id = '" +
              spref_task("pref_task_id").ToString + "'"

          dtNewProjectTasks = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sSQLCmd)

          'Insert Task User record(s)
          For Each sprefTaskUsers As DataRow In dtNewProjectTasks.Rows
            Dim tu As New project_task_user

            With tu
              .project_task_user_id = Guid.NewGuid
              .ol_client_id = sprefTaskUsers("ol_client_id")
              .task_id = projecttask.project_task_id
              .user_id = sprefTaskUsers("user_id")
              .Insert_project_task_user()
            End With

          Next

        Next
      End If

      'now, update Parent ID from PROJECT_TASK records so they update correctly
      sSQLCmd = "SELECT project_task_id, pref_task_id, parent_id FROM project_task WHERE project_id = '" _
      + Session("pid").ToString + "' AND phase_id = '" + hdnSelectedPhaseId.Value.ToString + "'"
      dtPrefProjectTasks = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sSQLCmd)

      ' For each recorded preference parent, points the children that still hold the preference ID
      ' at the project task created from it, and flags that task as having children. When the
      ' parent has no copy in this phase, its children keep the preference ID.
      For Each sPref_Task_ID As String In sPrefTaskIDs
        ' The lookup and the update below both cover only tasks in the selected phase.
        Dim foundRows As DataRow() = dtPrefProjectTasks.Select("pref_task_id = '" _
            + sPref_Task_ID + "'")
        ' If several project tasks come from the same preference task, only the first one found
        ' becomes the parent.
        Dim row As DataRow = If(foundRows.Length > 0, foundRows(0), Nothing)

        If row Is Nothing Then
          Continue For
        Else
          sSQLCmd = "UPDATE project_task SET parent_id = '" + row("project_task_id").ToString() + "'" _
          + " WHERE parent_id = '" + sPref_Task_ID + "' AND phase_id = '" + hdnSelectedPhaseId.Value.ToString + "' AND project_id = '" & Session("pid") & "'"
          gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQLCmd)

          sSQLCmd = "UPDATE project_task SET node_has_children = 1 WHERE project_task_id = '" _
          + row("project_task_id").ToString() + "'"

          gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQLCmd)
        End If
      Next

    End If

  End Sub

End Class
