Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Web.UI
Imports BQTimeLock2014Net.clsLicensing
Imports BQTimeLock2014Net

Public Class ProjectCheckListsFilters
    Inherits System.Web.UI.Page

#Region " Page Load "
    ''' <summary>
    ''' Rejects the request when the session ID stored at sign-in does not match the current
    ''' session: it writes the root time-out message and Response.End stops the page, so nothing
    ''' below runs.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        If Session("ID") <> Session.SessionID Then
            'Detect whether a valid session exists
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot) 'Write the error message from Root
            Response.End()
        End If

        ' Exposes the product flavor and mode to client script as hidden fields on every request,
        ' postbacks included.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        Dim sName As String

        sName = ""

        Try
            ' On first load the phase comes from the query string: phase_name is HTML-encoded for
            ' both labels, and pid becomes hdnPhaseId, which the grid query, task inserts and
            ' budget roll-ups all read later.
            If Not Page.IsPostBack Then
                lblPhase.Text = HttpUtility.HtmlEncode(Request.QueryString("phase_name") & "")
                lnkPhaseName.Text = "Phase: " & HttpUtility.HtmlEncode(Request.QueryString("phase_name") & "")
                hdnPhaseId.Value = Request.QueryString("pid") & ""
                ' The dropdowns must be filled before the saved filter texts are matched against
                ' their items, and both must be done before the grid is bound, because
                ' fp_bindGridCheckListsBottom reads the dropdowns' SelectedValue as its filters.
                fp_MarkParent()
                fp_FloodDD()
                ff_LoadTaskTypes()

                ' '''''''For Indicators Back to persist''''''''''''''''''
                Dim SdfFrom As String = Session("dtfrom")
                ' Filter choices are kept in Session as item text, not index, so they still match
                ' after a refill changes the order of the items. A text not found among the items
                ' leaves the default blank entry selected.
                If Not (Session("TypeIdx") = Nothing) Then
                    If cmbType.Items.FindByText(Session("TypeIdx")) IsNot Nothing Then
                        ' The selection is cleared first because a DropDownList throws when more
                        ' than one item is marked Selected.
                        cmbType.SelectedIndex = -1
                        cmbType.Items.FindByText(Session("TypeIdx")).Selected = True
                    End If
                End If

                If Not (Session("StsIdx") = Nothing) Then
                    If cmbStatus.Items.FindByText(Session("StsIdx")) IsNot Nothing Then
                        cmbStatus.SelectedIndex = -1
                        cmbStatus.Items.FindByText(Session("StsIdx")).Selected = True
                    End If
                End If

                If Not (Session("RespIdx") = Nothing) Then
                    If cmbResp.Items.FindByText(Session("RespIdx")) IsNot Nothing Then
                        cmbResp.SelectedIndex = -1
                        cmbResp.Items.FindByText(Session("RespIdx")).Selected = True
                    End If
                End If
                ' '''''''' end code''''''''''''''''''''''''''''''

                fp_bindGridCheckListsBottom()
            Else
                ' The postback source name selects the refresh. "Tasks" recomputes the parent
                ' roll-ups, refills all three filters, restores them from Session and rebinds.
                ' "UI" refills only the type list. Any other source relies on its own event
                ' handler to rebind.
                sName = Me.Page.Request.Params.Get(postEventSourceID)
                If sName = "Tasks" Then

                    ' Roll-ups are recomputed before the rebind so that parent rows show the
                    ' summed hours and amounts of their children.
                    fp_UpdateParentTaskBudgetHoursAndAmounts(Guid.Parse(hdnPhaseId.Value.Trim()), True)

                    fp_FloodDD()
                    ' '''''''For Indicators Back to persist''''''''''''''''''
                    If Not (Session("TypeIdx") = Nothing) Then
                        If cmbType.Items.FindByText(Session("TypeIdx")) IsNot Nothing Then
                            cmbType.SelectedIndex = -1
                            cmbType.Items.FindByText(Session("TypeIdx")).Selected = True
                        End If
                    End If
                    If Not (Session("StsIdx") = Nothing) Then
                        If cmbStatus.Items.FindByText(Session("StsIdx")) IsNot Nothing Then
                            cmbStatus.SelectedIndex = -1
                            cmbStatus.Items.FindByText(Session("StsIdx")).Selected = True
                        End If
                    End If
                    If Not (Session("RespIdx") = Nothing) Then
                        If cmbResp.Items.FindByText(Session("RespIdx")) IsNot Nothing Then
                            cmbResp.SelectedIndex = -1
                            cmbResp.Items.FindByText(Session("RespIdx")).Selected = True
                        End If
                    End If
                    ' '''''''' end code''''''''''''''''''''''''''''''
                    fp_bindGridCheckListsBottom()
                End If

                If sName = "UI" Then
                    fp_FloodDD(True)
                End If

                ' The task-type grid is reloaded on every postback, not just on first load.
                ff_LoadTaskTypes()
            End If
        Catch ex As Exception

        End Try
        ' Adds date-format and currency details for the current culture to the page on every
        ' request.
        AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)
        AOCulture.gf_AddSystemCurrencyInfo(Me)
    End Sub

    ''' <summary>
    ''' Sets hdnPhaseHasChild to "True" when at least one project_phase row names the query-string
    ''' pid as its parent. A blank or "0" count gives "False".
    ''' </summary>
    Private Sub fp_MarkParent()
        Dim sSQL As String
        sSQL = "SELECT count(project_phase_id) FROM project_phase WHERE parent_id = '" & ff_SqlText(Request.QueryString("pid")) & "'"
        sSQL = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal")).ToString()

        If sSQL = "" Or sSQL = "0" Then
            hdnPhaseHasChild.Value = "False"
        Else
            hdnPhaseHasChild.Value = "True"
        End If

    End Sub

    ''' <summary>
    ''' Builds the task list for the phase and keeps it in ViewState("TaskTable"). The top grid
    ''' shows only root rows (parent_id IS NULL). Nested grids take their rows from the same table
    ''' through ff_GridSource, so a single query serves every level of the tree.
    ''' </summary>
    Protected Sub fp_bindGridCheckListsBottom()
        Try
            Dim DT3 As New DataTable
            Dim sFilter As String = String.Empty
            Dim sSQL As String
            ' A blank phase id is replaced with Guid.Empty so the WHERE clause still holds a
            ' well-formed GUID literal.
            If hdnPhaseId.Value = String.Empty Then
                hdnPhaseId.Value = Guid.Empty.ToString
            End If

            sSQL = ""
            sSQL = "SELECT *  FROM ("
            ' The joins below can return several rows per task, one per contact or user, so every
            ' column is wrapped in MAX and grouped by project_task_id to return a single row per
            ' task. GUID columns are converted to text so the DataTable filters can compare them
            ' as strings.
            sSQL += "SELECT MAX(CONVERT(CHAR(40), phase_id)) As phase_id, MAX(CONVERT(CHAR(40), project_task_id)) As project_task_id, MAX(sort_order) As sort_order, MAX(CONVERT(CHAR(40),parent_id)) As parent_id, MAX(node_has_children) As node_has_children, MAX(task) As task, MAX(budget_start_date) As budget_start_date, MAX(budget_hours) As budget_hours, MAX(hours) As clc_actual_hours, MAX(clc_actual_complete_date) As clc_actual_complete_date, MAX(CONVERT(CHAR(40),project_task_type_id)) As project_task_type_id, MAX(status) As status, MAX(id) As responsible_id, MAX(CONVERT(CHAR(40), pref_task_id)) AS pref_task_id, ISNULL(MAX(node_expanded), 0) AS node_expanded, MAX(modify_date) As modify_date from project_task PT "
            sSQL = sSQL & "LEFT JOIN (SELECT CONVERT(CHAR(40),task_id) As task_id, CONVERT(CHAR(40),contact_id) as ID from project_task_contact "
            ' TE adds up hours from time_expense rows with slip_type_id = 1 for each task, and
            ' these appear as clc_actual_hours.
            sSQL = sSQL & "UNION SELECT MAX(CONVERT(CHAR(40),ptu.task_id)) As task_id,  MAX(CONVERT(CHAR(40), USER_ID)) As ID from project_task_user PTU LEFT JOIN project_task_contact PTC ON ptu.task_id<>ptc.task_id GROUP BY PTU.task_id) tbl ON PT.project_task_id = tbl.task_id LEFT JOIN (SELECT task_id, SUM(ISNULL(hours,0)) AS hours FROM time_expense WHERE slip_type_id=1 group by task_id) TE ON te.task_id=PT.project_task_id "
            sSQL = sSQL & "Where phase_id= '" & ff_SqlText(hdnPhaseId.Value) & "'"

            ' A blank value, which comes from the empty first item fp_FloodDD inserts, means the
            ' filter is not applied. Type and status filters sit inside the grouped subquery.
            If cmbType.SelectedValue <> "" Then
                sSQL = sSQL & " AND project_task_type_id = '" & ff_SqlText(cmbType.SelectedValue) & "'"
            End If
            If cmbStatus.SelectedValue <> "" Then
                sSQL = sSQL & " AND status = '" & ff_SqlText(cmbStatus.SelectedValue) & "' "
            End If

            sSQL = sSQL & " GROUP BY project_task_id  ) ProjectTask"

            ' The responsible filter is applied after grouping, as an inner join on
            ' project_task_user, so only tasks assigned to that user remain. In both branches the
            ' rows are ordered by sort_order, then type, then modify_date.
            If cmbResp.SelectedValue <> "" Then
                sSQL = sSQL & " INNER JOIN (SELECT task_id  FROM Project_task_user   WHERE user_id= '" & ff_SqlText(cmbResp.SelectedValue) & "') TU "
                sSQL = sSQL & "ON TU.task_id=ProjectTask.Project_Task_id  ORDER BY sort_order, project_task_type_id, modify_date;"
            Else
                sSQL = sSQL & " ORDER BY sort_order, project_task_type_id, modify_date;"
            End If

            DT3 = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), sSQL)
            If Not DT3 Is Nothing Then
                ' The grid is rebound only when a table came back. On a null result the earlier
                ' ViewState table and binding stay in place.
                Me.ViewState.Add("TaskTable", DT3)
                gridCheckListBottom.DataSource = ff_GridSource("parent_id IS NULL")
                gridCheckListBottom.DataBind()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Paging changes the index and then queries the database again rather than reusing the
    ''' ViewState table.
    ''' </summary>
    Protected Sub gridCheckListBottom_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles gridCheckListBottom.PageIndexChanging
        gridCheckListBottom.PageIndex = e.NewPageIndex
        fp_bindGridCheckListsBottom()
    End Sub

    Private Sub gridCheckListBottom_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles gridCheckListBottom.RowCommand

        ' Deletion is refused when the task or any task up to three levels below it has
        ' time_expense rows. The nested subqueries first collect the task and its children, then
        ' the grandchildren, then the great-grandchildren, and count time entries for all of them.
        If e.CommandName = "deleterow" And e.CommandArgument <> "" Then

            Dim lsId As Guid

            lsId = Guid.Parse(e.CommandArgument)
            Dim dtTasking As String

            dtTasking = "select count(task_id) from time_expense where task_id in(SELECT project_task_id FROM project_task " &
                                                                           "WHERE project_task_id IN( SELECT project_task_id " &
                                                                           "FROM project_task WHERE project_task_id IN ( select project_task_id from project_task WHERE project_task_id = '" & lsId.ToString & "' " &
                                                                                                                    "OR parent_id = '" & lsId.ToString & "') " &
                                                                                                                    "OR parent_id IN (select project_task_id from project_task WHERE project_task_id = '" & lsId.ToString & "' " &
                                                                                                                                                                                "OR parent_id = '" & lsId.ToString & "') " &
                                                                                                                    "OR parent_id IN (SELECT project_task_id FROM project_task WHERE project_task_id IN ( select project_task_id from project_task WHERE project_task_id = '" & lsId.ToString & "' " &
                                                                                                                                                                                                                    " OR parent_id = '" & lsId.ToString & "') " &
                                                                                                                                                                                                                    "OR parent_id IN (select project_task_id from project_task WHERE project_task_id = '" & lsId.ToString & "' " &
                                                                                                                                                                                                                                                                                    " OR parent_id = '" & lsId.ToString & "'))))"

            dtTasking = gf_ExecuteQueryScalar(dtTasking, HttpContext.Current.Session("cnGlobal"))
            ' Any count other than "0" sets hdnUsedinTE to "1" and leaves the task and its links
            ' untouched.
            If dtTasking <> "0" Then
                hdnUsedinTE.Value = "1"

                Exit Sub
            End If

            Dim loProjectTask As New project_task
            Dim loProjectTaskContact As New project_task_contact
            Dim loProjectTaskUser As New project_task_user


            ' The contact and user links are deleted before the task row itself.
            loProjectTaskContact.DeletePTCUsingTask(lsId.ToString)
            loProjectTaskUser.DeletePTUUsingTask(lsId.ToString)

            loProjectTask.Delete_project_task(lsId)

            ' After deletion the phase's budget hours and progress are recalculated. The startup
            ' script then sends the parent window to ProjectCheckLists.aspx for the same phase,
            ' and the pid value is URL-encoded and then JavaScript-string-encoded.
            project_phase.gf_SetPhaseTaskBudHours(Guid.Parse(hdnPhaseId.Value))
            project_phase.fp_CalcProgress(hdnPhaseId.Value.ToString)

            Dim url As String = "../Project/ProjectCheckLists.aspx?PhaseId=" & HttpUtility.UrlEncode(Request.QueryString("pid") & "") & "&Page=Project"
            ClientScript.RegisterStartupScript(Page.GetType(), "closeme", "<script>parent.window.document.location='" & HttpUtility.JavaScriptStringEncode(url) & "';</script>")

            project_task.fp_RecalcTasks(hdnPhaseId.Value.Trim())

            fp_bindGridCheckListsBottom()
        End If


    End Sub


    ''' <summary>
    ''' Sets up each row of the top-level grid. It applies the default selection, locks the editors
    ''' of parent rows and binds their nested grid, and connects the delete and edit buttons to the
    ''' user's permissions.
    ''' </summary>
    Private Sub gridCheckListBottom_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gridCheckListBottom.RowDataBound

        Dim _dtr_GRow As GridViewRow = e.Row

        If _dtr_GRow.DataItem Is Nothing Then Return

        ' When no task is selected yet, the first row's task becomes the selection, so the toolbar
        ' actions always have a target.
        If _dtr_GRow.RowIndex = 0 And hdnSelectedTaskId.Value = String.Empty Then
            hdnSelectedTaskId.Value = DirectCast(_dtr_GRow.FindControl("hdntaskid"), HiddenField).Value
        End If

        ' A parent row's start date, budget hours and status come from its children, so these
        ' editors are disabled. Its nested grid "gridCheckListBottom1" is bound to the rows whose
        ' parent_id is this task, filtered from the ViewState table.
        If (e.Row.DataItem("node_has_children") & "") = "1" Then
            DirectCast(_dtr_GRow.FindControl("txtStartDate"), TextBox).Enabled = False
            DirectCast(_dtr_GRow.FindControl("txtBudHours"), TextBox).Enabled = False
            DirectCast(_dtr_GRow.FindControl("txtStatus"), Label).Enabled = False

            Dim gridCheckListBottom1 As GridView
            gridCheckListBottom1 = CType(_dtr_GRow.FindControl("gridCheckListBottom1"), GridView)
            gridCheckListBottom1.DataSource = ff_GridSource("parent_id = '" & e.Row.DataItem("project_task_id").ToString() & "'")
            gridCheckListBottom1.DataBind()
        End If

        ' When permission flag 15 is "0", the delete button shows a security message and cancels
        ' the postback. Otherwise it asks the user to confirm first.
        If Session("ProjectSec")(15) = "0" Then ' DELETE
            CType(_dtr_GRow.FindControl("cmd_delete"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Tasks - Delete','Project');return false;")
        Else ' DELETE
            CType(_dtr_GRow.FindControl("cmd_delete"), ImageButton).Attributes.Add("onclick", "javascript: return confirm('Are you sure you want to delete the current record?');")
        End If

        ' When permission flag 22 is "0", the edit button shows a security message and the date
        ' and hours editors are disabled. Otherwise leaf rows open ProjectCheckListTaskview.aspx
        ' in a popup for that task and phase. Parent rows get no popup handler.
        If Session("ProjectSec")(22) = "0" Then ' EDIT
            CType(_dtr_GRow.FindControl("cmd_copyitem"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Tasks - Edit','Project');return false;")
            DirectCast(_dtr_GRow.FindControl("txtStartDate"), TextBox).Enabled = False
            DirectCast(_dtr_GRow.FindControl("txtBudHours"), TextBox).Enabled = False
        Else ' EDIT
            If e.Row.DataItem("node_has_children") & "" <> "1" Then
                CType(_dtr_GRow.FindControl("cmd_copyitem"), ImageButton).Attributes.Add("onclick", "window.open('ProjectCheckListTaskview.aspx?Task_Id=" & e.Row.DataItem("project_task_id").ToString() & "&PhaseId=" & hdnPhaseId.Value & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=705,width=1120,left=80,top=109.5');")
            End If

        End If

    End Sub

#End Region

#Region " Functions "

    ''' <summary>
    ''' Returns a new table with the same schema as ViewState("TaskTable"), holding only the rows
    ''' that match pFilter, a DataTable filter expression. Binding a grid to this copy leaves the
    ''' stored table unchanged.
    ''' </summary>
    Private Function ff_GridSource(ByVal pFilter As String) As DataTable
        Dim dt As New DataTable
        Dim dr2() As DataRow
        dt = CType(Me.ViewState.Item("TaskTable"), DataTable).Clone
        dr2 = CType(Me.ViewState.Item("TaskTable"), DataTable).Select(pFilter)

        Dim dr As DataRow
        For Each dr In dr2
            dt.ImportRow(dr)
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Doubles each apostrophe so the value can sit inside a quoted SQL literal. A Nothing value is
    ''' joined with "" and becomes an empty string.
    ''' </summary>
    Private Shared Function ff_SqlText(ByVal pValue As Object) As String
        Return CStr(pValue & "").Replace("'", "''")
    End Function


    ''' <summary>
    ''' Fills the type, responsible and status filters for the phase in the query string. Each list
    ''' gets a blank row at index 0, so its first item has the empty value that
    ''' fp_bindGridCheckListsBottom treats as "no filter". With pTypeCombo set, only the type list
    ''' is refilled.
    ''' </summary>
    Private Sub fp_FloodDD(Optional pTypeCombo As Boolean = False)
        Dim DT3 As New DataTable
        Dim sPhaseId As String = Request.QueryString("Pid").ToString()
        Dim sSQL As String
        Dim DR As DataRow

        sSQL = "SELECT DISTINCT PTT.description, PTT.project_task_type_id FROM project_task_type PTT WHERE PTT.project_phase_id = '" & ff_SqlText(sPhaseId) & "' ORDER BY PTT.description Asc;"

        DT3 = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), sSQL)

        If Not DT3 Is Nothing Then
            DR = DT3.NewRow()
            DT3.Rows.InsertAt(DR, 0)

            cmbType.DataSource = DT3
            cmbType.DataTextField = "description"
            cmbType.DataValueField = "project_task_type_id"
            cmbType.DataBind()
        End If

        If pTypeCombo Then Exit Sub

        sSQL = "SELECT DISTINCT clc_user_name as responsible, user_table.user_id as responsible_id FROM user_table INNER JOIN project_task_user ON user_table.user_id = project_task_user.user_id INNER JOIN project_task ON project_task_user.task_id = project_task.project_task_id  WHERE phase_id = '" & ff_SqlText(sPhaseId) & "'"

        DT3 = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), sSQL)

        If Not DT3 Is Nothing Then
            DR = DT3.NewRow()
            DT3.Rows.InsertAt(DR, 0)

            cmbResp.DataSource = DT3
            cmbResp.DataTextField = "responsible"
            cmbResp.DataValueField = "responsible_id"
            cmbResp.DataBind()
        End If

        sSQL = "SELECT DISTINCT PT.status FROM project_task PT WHERE PT.phase_id = '" & ff_SqlText(sPhaseId) & "'"

        DT3 = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), sSQL)

        If Not DT3 Is Nothing Then
            DR = DT3.NewRow()
            DT3.Rows.InsertAt(DR, 0)

            ' No value field is set, so each status item's value is the same as its text, and that
            ' value is what the grid query compares.
            cmbStatus.DataSource = DT3
            cmbStatus.DataTextField = "status"
            cmbStatus.DataBind()
        End If
    End Sub

    Private Sub fp_CalcProgress()
        Dim dtTasks As New DataTable
        Dim dblNotCompl As Decimal, dblComplete As Decimal, sSQL As String

        dtTasks = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), sSQL)
        dblComplete = dtTasks.Compute("budget_hours", "status='Completed'")
        dblNotCompl = dtTasks.Compute("budget_hours", "1=2")
    End Sub

#End Region

#Region " Click Events"

    ''' <summary>
    ''' Saving writes the grid editors back in three steps. First hdnBufferState is reset. Then
    ''' every row at every nesting level is saved, parent totals are recomputed from the saved
    ''' leaves, and finally the grid is rebound.
    ''' </summary>
    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkSave.Click
        hdnBufferState.Value = "0"

        fp_UpdateGridVals(gridCheckListBottom)

        fp_UpdateParentTaskBudgetHoursAndAmounts(Guid.Parse(hdnPhaseId.Value.Trim()), True)
        fp_bindGridCheckListsBottom()
    End Sub 'lnkSave_Click

    ''' <summary>
    ''' Row-bound handler for the nested grids. It applies the same permission wiring and parent
    ''' locking as the top grid, and it finds the next nesting level's grid by adding one to the
    ''' last character of the sender's ID.
    ''' </summary>
    Public Sub gridCheckListBottomN_RowBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs)

        Dim GVDR_Row As GridViewRow = e.Row

        If GVDR_Row.DataItem Is Nothing Then Return

        If Session("ProjectSec")(15) = "0" Then ' DELETE
            CType(GVDR_Row.FindControl("cmd_delete"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Tasks - Delete','Project');return false;")
        Else ' DELETE
            CType(GVDR_Row.FindControl("cmd_delete"), ImageButton).Attributes.Add("onclick", "javascript: return confirm('Are you sure you want to delete the current record?');")
        End If

        If Session("ProjectSec")(22) = "0" Then ' EDIT
            CType(GVDR_Row.FindControl("cmd_copyitem"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Tasks - Edit','Project');return false;")
        Else ' EDIT
            If e.Row.DataItem("node_has_children") & "" <> "1" Then
                CType(GVDR_Row.FindControl("cmd_copyitem"), ImageButton).Attributes.Add("onclick", "window.open('ProjectCheckListTaskview.aspx?Task_Id=" & e.Row.DataItem("project_task_id").ToString() & "&PhaseId=" & hdnPhaseId.Value & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=705,width=1120,left=80,top=109.5');")
            End If

        End If

        Dim _gvs As GridView = DirectCast(sender, GridView)
        Dim _gidv As String = _gvs.ID
        ' Example: for sender "gridCheckListBottom1" the last character is "1". Adding 1 to that
        ' string gives the number 2, and the replace produces "gridCheckListBottom2", which is the
        ' grid looked up inside a parent row.
        Dim _gidvn As String = _gidv.Substring(_gidv.Length - 1, 1)
        _gidv = _gidv.Replace(_gidvn, _gidvn + 1)

        If (e.Row.DataItem("node_has_children") & "") = "1" Then
            DirectCast(GVDR_Row.FindControl("txtStartDate"), TextBox).Enabled = False
            DirectCast(GVDR_Row.FindControl("txtBudHours"), TextBox).Enabled = False
            DirectCast(GVDR_Row.FindControl("txtStatus"), Label).Enabled = False

            Dim gvsChild As GridView
            gvsChild = CType(GVDR_Row.FindControl(_gidv), GridView)
            gvsChild.DataSource = ff_GridSource("parent_id = '" & e.Row.DataItem("project_task_id").ToString() & "'")
            gvsChild.DataBind()
        End If


    End Sub

    ''' <summary>
    ''' Each filter change rebinds first, then stores the chosen item's text in Session so Page_Load
    ''' can restore it. It also clears the selected task, so the first bound row becomes the new
    ''' default selection.
    ''' </summary>
    Private Sub cmbStatus_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbStatus.SelectedIndexChanged
        fp_bindGridCheckListsBottom()
        Session("StsIdx") = cmbStatus.SelectedItem.Text
        hdnSelectedTaskId.Value = ""


    End Sub

    Private Sub cmbType_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbType.SelectedIndexChanged
        fp_bindGridCheckListsBottom()
        Session("TypeIdx") = cmbType.SelectedItem.Text
        hdnSelectedTaskId.Value = ""
    End Sub

    Private Sub cmbResp_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbResp.SelectedIndexChanged
        fp_bindGridCheckListsBottom()
        Session("RespIdx") = cmbResp.SelectedItem.Text
        hdnSelectedTaskId.Value = ""
    End Sub

    ''' <summary>
    ''' Each click switches between Asc and Desc, and the first click gives Asc. Only the root rows
    ''' of the ViewState table are sorted. The database is not queried again.
    ''' </summary>
    Private Sub gridCheckListBottom_Sorting(ByVal sender As Object, ByVal e As GridViewSortEventArgs) Handles gridCheckListBottom.Sorting
        If (Not Me.ViewState("sSortDir") Is Nothing) AndAlso (Me.ViewState("sSortDir").ToString = "Asc") Then Me.ViewState("sSortDir") = "Desc" Else Me.ViewState("sSortDir") = "Asc"
        Dim dtg As DataTable = ff_GridSource("parent_id IS NULL")
        If Not dtg Is Nothing Then
            Dim dvg As New DataView(dtg)
            dvg.Sort = e.SortExpression & " " & Me.ViewState("sSortDir").ToString
            gridCheckListBottom.DataSource = dvg
            gridCheckListBottom.DataBind()
        End If
    End Sub

    Private Function ff_CreateTask(Optional ByVal isMain As Boolean = True, Optional ByVal pParentId As String = "") As Boolean

        Try
            Dim loProject_task As New project_task
            loProject_task.project_task_id = Guid.NewGuid
            loProject_task.project_id = Guid.Parse(Session("pid"))
            loProject_task.status = "Pending"
            loProject_task.phase_id = Me.ViewState("pid")
            loProject_task.node_has_children = -isMain
            If Not isMain Then loProject_task.parent_id = Guid.Parse(pParentId)
            loProject_task.ol_client_id = 1
            loProject_task.create_date = Now.Date
            loProject_task.created_by_id = Guid.Parse(Session("gs_user_id"))
            loProject_task.Insert_project_task()

            Return True

        Catch ex As Exception
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Binds grdTaskType to every task type of the query-string phase. The function always returns
    ''' True.
    ''' </summary>
    Private Function ff_LoadTaskTypes()
        Dim dtTaskTypes As New DataTable
        Dim sSQL As String
        sSQL = "SELECT * FROM project_task_type WHERE project_phase_id = '" & ff_SqlText(Request.QueryString("Pid").ToString()) & "'"
        dtTaskTypes = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), sSQL)
        grdTaskType.DataSource = dtTaskTypes
        grdTaskType.DataBind()

        Return True
    End Function

    Private Sub lnkMain_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkMain.Click
        fp_AddTask()
    End Sub

    ''' <summary>
    ''' Adds a subtask under the selected task, but only in two cases. The selected task must have
    ''' fewer than three ancestors, and it must have no time entries. The outcome is reported
    ''' through hdnSubLimit and hdnUsedinTE.
    ''' </summary>
    Private Sub lnkSub_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkSub.Click
        Dim sSQL As String

        '3rd level subtask limit
        sSQL = "SELECT parent_id FROM project_task WHERE project_task_id = (SELECT parent_id FROM project_task WHERE project_task_id = (SELECT parent_id FROM project_task WHERE project_task_id = '" & ff_SqlText(hdnSelectedTaskId.Value) & "'))"
        ' The query walks three parent links up from the selected task. Example: in A > B > C > D,
        ' selecting D yields A, which is non-empty, so no child is added. Selecting C yields the
        ' parent of A, which is empty, so the insert is allowed.
        sSQL = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))

        If sSQL <> "" Then
            hdnSubLimit.Value = "1"
            Exit Sub
        Else

            '4th level subtask check time expense
            sSQL = "SELECT COUNT(*) FROM time_expense WHERE task_id = '" & ff_SqlText(hdnSelectedTaskId.Value) & "'"
            sSQL = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))

            ' A task that already has time entries cannot be given a child, since it would then
            ' become a parent whose own hours are rolled up.
            If sSQL <> "0" Then
                hdnUsedinTE.Value = "1"
                Exit Sub
            End If

            hdnSubLimit.Value = "0"
            hdnUsedinTE.Value = "0"
            fp_AddTask(True)
        End If

    End Sub

    ''' <summary>
    ''' Inserts a new task with the placeholder text "Edit Description" and status "Pending". A
    ''' top-level task uses the type selected in cmbType, so a type must be chosen, because
    ''' Guid.Parse needs a GUID there. A child task also takes the selected task as its parent.
    ''' </summary>
    Private Sub fp_AddTask(Optional ByVal pIsChild As Boolean = False)
        Dim loProjTask As New project_task
        Dim sSort As String

        ' sort_order is one more than the value gf_GetSortOrder returns for the sibling scope. For
        ' a root task that scope is the same project, phase and type. For a child it is the other
        ' children of the selected task.
        sSort = " WHERE project_id = '" & ff_SqlText(Session("pid")) & "' AND phase_id = '" & ff_SqlText(hdnPhaseId.Value) & "' AND project_task_type_id = '" & ff_SqlText(cmbType.SelectedValue) & "'"

        loProjTask.project_task_id = Guid.NewGuid
        loProjTask.project_id = Guid.Parse(Session("pid"))
        loProjTask.project_task_type_id = Guid.Parse(cmbType.SelectedValue)
        loProjTask.task = "Edit Description"
        loProjTask.ol_client_id = 1
        loProjTask.phase_id = Guid.Parse(hdnPhaseId.Value)
        loProjTask.status = "Pending"
        loProjTask.create_date = Now
        loProjTask.created_by_id = Guid.Parse(Session("gs_user_id"))

        If pIsChild Then
            sSort = " WHERE parent_id = '" & ff_SqlText(hdnSelectedTaskId.Value) & "'"
            loProjTask.sort_order = gf_GetSortOrder("project_task", sSort, "", "sort_order")
            loProjTask.sort_order = loProjTask.sort_order + 1

            loProjTask.parent_id = Guid.Parse(hdnSelectedTaskId.Value)
        Else
            loProjTask.sort_order = gf_GetSortOrder("project_task", sSort, "", "sort_order")
            loProjTask.sort_order = loProjTask.sort_order + 1

        End If

        loProjTask.Insert_project_task()
        hdnNewTaskID.Value = loProjTask.project_task_id.ToString()

        ' After a child insert, the parent is marked as having children and as expanded, and the
        ' parent stays the highlighted row. After a root insert, the new task becomes the
        ' selection.
        If pIsChild Then
            fp_UpdateParent(hdnSelectedTaskId.Value.ToString())
            hdnNewTaskID.Value = hdnSelectedTaskId.Value.ToString()
        Else
            hdnSelectedTaskId.Value = hdnNewTaskID.Value
        End If

        fp_UpdateParentTaskBudgetHoursAndAmounts(Guid.Parse(hdnPhaseId.Value.Trim()), True)
        fp_bindGridCheckListsBottom()
    End Sub

    ''' <summary>
    ''' Sets node_has_children and node_expanded to 1 on the given task and stamps the current user
    ''' and time as the modifier.
    ''' </summary>
    Private Sub fp_UpdateParent(ByVal pParent As String)
        Dim loProjTask As New project_task

        loProjTask.node_has_children = 1
        loProjTask.node_expanded = 1
        loProjTask.modified_by_id = Guid.Parse(Session("gs_user_id"))
        loProjTask.modify_date = Now
        loProjTask.Update_project_task(Guid.Parse(pParent))
    End Sub

    ''' <summary>
    ''' Swaps sort_order with the nearest sibling above, meaning the task with the highest smaller
    ''' sort_order that has the same parent, type and phase. Example: with the selected task at 5
    ''' and the sibling at 3, the selected task gets 3 and the sibling gets 5.
    ''' </summary>
    Private Sub lnkMoveUp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkMoveUp.Click
        '1. Get the sort_order, parent of the one directly above the current one
        '2. Assign current parent to selected row
        '3. Assign selected parent to row above

        Dim sSQL As String
        Dim sUpParent As String

        ' The client can post the literal text "undefined". In that case the most recently added
        ' or moved task id is used instead.
        If hdnSelectedTaskId.Value = "undefined" Then
            hdnSelectedTaskId.Value = hdnNewTaskID.Value
        End If

        sSQL = "SELECT TOP 1 project_task_id FROM project_task WHERE sort_order < " & Val(hdnSortOrder.Value)

        If hdnParentId.Value <> "" AndAlso hdnParentId.Value <> "undefined" Then
            sSQL = sSQL & " AND parent_id = '" & ff_SqlText(hdnParentId.Value) & "'"
        Else
            sSQL = sSQL & " AND parent_id IS NULL"
        End If

        sSQL = sSQL & " AND project_task_type_id = (SELECT project_task_type_id FROM project_task WHERE project_task_id = '" & ff_SqlText(hdnSelectedTaskId.Value) & "')"
        sSQL = sSQL & " AND phase_id = '" & ff_SqlText(hdnPhaseId.Value) & "' ORDER BY sort_order DESC"

        sUpParent = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))

        ' ISNULL keeps the current order when the subquery finds no task row, so the top row keeps
        ' its position.
        sSQL = "UPDATE project_task SET sort_order = ISNULL((SELECT sort_order FROM project_task WHERE project_task_id = '" & ff_SqlText(sUpParent) & "'), sort_order) WHERE project_task_id = '" & ff_SqlText(hdnSelectedTaskId.Value) & "'"
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQL)

        sSQL = "UPDATE project_task SET modify_date = '" & gf_GetMeDate(Now) & "', sort_order = " & Val(hdnSortOrder.Value) & " WHERE project_task_id = '" & ff_SqlText(sUpParent) & "'"
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQL)

        fp_bindGridCheckListsBottom()
        ' The moved task is kept in hdnNewTaskID so it stays selected after the rebind.
        hdnNewTaskID.Value = hdnSelectedTaskId.Value
    End Sub

    ''' <summary>
    ''' Mirror of lnkMoveUp_Click. It swaps sort_order with the nearest following sibling, meaning
    ''' the lowest larger sort_order among tasks with the same parent, type and phase.
    ''' </summary>
    Private Sub lnkMoveDown_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkMoveDown.Click
        '1. Get the sort_order, parent of the one directly below the current one
        '2. Assign current parent to selected row
        '3. Assign selected parent to row below

        Dim sSQL As String
        Dim sDownParent As String

        If hdnSelectedTaskId.Value = "undefined" Then
            hdnSelectedTaskId.Value = hdnNewTaskID.Value
        End If

        sSQL = "SELECT TOP 1 project_task_id FROM project_task WHERE sort_order > " & Val(hdnSortOrder.Value)

        If hdnParentId.Value <> "" AndAlso hdnParentId.Value <> "undefined" Then
            sSQL = sSQL & " AND parent_id = '" & ff_SqlText(hdnParentId.Value) & "'"
        Else
            sSQL = sSQL & " AND parent_id IS NULL"
        End If

        sSQL = sSQL & " AND project_task_type_id = (SELECT project_task_type_id FROM project_task WHERE project_task_id = '" & ff_SqlText(hdnSelectedTaskId.Value) & "')"
        sSQL = sSQL & " AND phase_id = '" & ff_SqlText(hdnPhaseId.Value) & "' ORDER BY sort_order"

        sDownParent = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))

        ' ISNULL keeps the selected task's order when the subquery finds no task row.
        sSQL = "UPDATE project_task SET modify_date = '" & gf_GetMeDate(Now) & "', sort_order = ISNULL((SELECT sort_order FROM project_task WHERE project_task_id = '" & ff_SqlText(sDownParent) & "'), sort_order) WHERE project_task_id = '" & ff_SqlText(hdnSelectedTaskId.Value) & "'"
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQL)

        sSQL = "UPDATE project_task SET sort_order = " & Val(hdnSortOrder.Value) & " WHERE project_task_id = '" & ff_SqlText(sDownParent) & "'"
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQL)

        fp_bindGridCheckListsBottom()
        hdnNewTaskID.Value = hdnSelectedTaskId.Value
    End Sub

#End Region

#Region "Pagerender"
    ''' <summary>
    ''' Runs on every request before render. When permission flag 11 is "0", both create links show
    ''' a security message and cancel the postback. Otherwise they call fp_ValidateNewTask with '0'
    ''' for a main task or '1' for a subtask.
    ''' </summary>
    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        If Session("ProjectSec")(11) = "0" Then
            lnkMain.Attributes.Add("OnClick", "javascript: ShowSecurityMessage('Tasks - Create','Project');return false;")
            lnkSub.Attributes.Add("OnClick", "javascript: ShowSecurityMessage('Tasks - Create','Project');return false;")
        Else
            lnkMain.Attributes.Add("OnClick", "javascript: return fp_ValidateNewTask('0');")
            lnkSub.Attributes.Add("OnClick", "javascript: return fp_ValidateNewTask('1');")
        End If
    End Sub
#End Region

#Region " Table Updaters "

    ''' <summary>
    ''' Writes each row's editors back to project_task. It then looks for that row's nested grid
    ''' and, when the grid has rows, calls itself on it, so the whole tree is saved depth-first.
    ''' </summary>
    Private Sub fp_UpdateGridVals(ByVal pGrid As GridView)
        Dim _GMGVR As System.Web.UI.WebControls.GridViewRow
        Dim gvChild As GridView
        Dim loProjectTask As project_task
        Dim sID As String
        Dim sIndx As String

        Try

            For Each _GMGVR In pGrid.Rows
                'Update Task Items
                loProjectTask = New project_task



                ' A blank start date is passed on unchanged and fails IsDate. A non-blank one is
                ' converted from the user's culture format to a system date. Any text that is not
                ' a date is stored as Date.MinValue.
                sID = IIf(DirectCast(_GMGVR.FindControl("txtStartDate"), TextBox).Text.Trim = String.Empty, DirectCast(_GMGVR.FindControl("txtStartDate"), TextBox).Text, AOCulture.gf_ConvertToSystemDate(DirectCast(_GMGVR.FindControl("txtStartDate"), TextBox).Text))
                If IsDate(sID) Then
                    loProjectTask.budget_start_date = sID
                Else
                    loProjectTask.budget_start_date = Date.MinValue
                End If

                sID = DirectCast(_GMGVR.FindControl("txtBudHours"), TextBox).Text
                If IsNumeric(sID) Then
                    loProjectTask.budget_hours = CDbl(sID)
                Else
                    ' Text that is not numeric gives Nothing, which for a numeric property is
                    ' zero.
                    loProjectTask.budget_hours = Nothing
                End If

                sID = DirectCast(_GMGVR.FindControl("hdnStatus"), HiddenField).Value
                ' Status is only written when the hidden field holds a value. "Completed" stamps
                ' the current user and today's date for progress. Any other status clears both.
                ' The linked event, if one exists for the task, is then marked with that progress
                ' date.
                If sID <> String.Empty Then
                    loProjectTask.status = sID
                    'Update Progress Events
                    Dim oClsEvientsM As New clsEvents
                    If loProjectTask.status = "Completed" Then
                        loProjectTask.completed_by_id = Guid.Parse(Session("gs_user_id"))
                        oClsEvientsM.progress_done_date = Date.Today.Date
                    Else
                        loProjectTask.completed_by_id = Nothing
                        oClsEvientsM.progress_done_date = Date.MinValue
                    End If

                    Dim sTskId As String
                    Dim vEventId As String
                    sTskId = DirectCast(_GMGVR.FindControl("hdnTaskId"), HiddenField).Value
                    vEventId = oClsEvientsM.GetEventIdFromTaskId(sTskId)
                    If vEventId <> String.Empty Then
                        oClsEvientsM.MarkProgressDone(vEventId)
                    End If
                End If
                sID = DirectCast(_GMGVR.FindControl("hdnExpanded"), HiddenField).Value
                If IsNumeric(sID) Then
                    loProjectTask.node_expanded = CType(sID, Int16)
                End If


                sID = DirectCast(_GMGVR.FindControl("hdntaskid"), HiddenField).Value
                'Then Update
                loProjectTask.Update_project_task(Guid.Parse(sID))

                'Find the grid and call recursively
                ID = pGrid.ID
                ' Derives the child grid's ID from this grid's ID. A trailing digit is
                ' incremented, so "gridCheckListBottom1" becomes "gridCheckListBottom2". An ID
                ' with no trailing digit gets a "1" appended, so "gridCheckListBottom" becomes
                ' "gridCheckListBottom1".
                If IsNumeric(ID.Substring(ID.Length - 1, 1)) Then
                    sIndx = ID.Substring(ID.Length - 1, 1)
                    ID = ID.Replace(sIndx, CDbl(sIndx) + 1)
                Else
                    ID = ID & "1"
                End If


                gvChild = CType(_GMGVR.FindControl(ID), GridView)
                If Not gvChild Is Nothing Then
                    If gvChild.Rows.Count > 0 Then
                        fp_UpdateGridVals(gvChild)
                    End If
                End If

            Next _GMGVR

            ' This runs at the end of every call, the nested ones included. Phase hours and
            ' progress are recalculated, and the parent window is redirected to the check-list
            ' page for the phase.
            project_phase.gf_SetPhaseTaskBudHours(Guid.Parse(hdnPhaseId.Value))
            project_phase.fp_CalcProgress(hdnPhaseId.Value.ToString)

            Dim url As String = "../Project/ProjectCheckLists.aspx?PhaseId=" & HttpUtility.UrlEncode(Request.QueryString("pid") & "") & "&Page=Project"
            ClientScript.RegisterStartupScript(Page.GetType(), "closeme", "<script>parent.window.document.location='" & HttpUtility.JavaScriptStringEncode(url) & "';</script>")

        Catch ex As Exception
            ClientScript.RegisterStartupScript(Page.GetType(), "saveerror", "<script>alert('The tasks could not be saved.');</script>")
        End Try

    End Sub

    ''' <summary>
    ''' Recomputes the budget_hours and budget_amount of parent tasks in phase id from their leaves,
    ''' then saves only the rows flagged node_has_children. Example: root R has child A at 2 hours,
    ''' and child B with children C at 3 and D at 4. B becomes 7, and R becomes 2 + 7 = 9.
    ''' </summary>
    Private Sub fp_UpdateParentTaskBudgetHoursAndAmounts(ByVal id As Guid, Optional isRoot As Boolean = False)

        Dim DT_Task As New DataTable

        Try
            Dim query As String

            query = "SELECT * from project_task where project_task.phase_id='" & id.ToString & "'"
            DT_Task = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), query)

            Dim DR_RootCollection As DataRow()
            DR_RootCollection = DT_Task.Select("parent_id IS NULL")

            If DR_RootCollection.Length > 0 Then
                For Each DR As DataRow In DR_RootCollection
                    Dim _DRc_SubTask As DataRow()
                    _DRc_SubTask = DT_Task.Select("parent_id = '" & DR("project_task_id").ToString & "'")
                    If _DRc_SubTask.Length > 0 Then
                        For Each DRc As DataRow In _DRc_SubTask
                            fp_SetChildSum(DRc("project_task_id").ToString, DT_Task)

                        Next
                    End If

                    ' Runs after the children are processed, so each child subtree already holds
                    ' its rolled-up totals when the root is summed. Null values are excluded from
                    ' the sum.
                    DT_Task.Select("project_task_id = '" & DR("project_task_id").ToString & "'")(0)("budget_hours") = DT_Task.Compute("SUM(budget_hours)", "budget_hours IS NOT NULL AND parent_id = '" & DR("project_task_id").ToString & "'")
                    DT_Task.Select("project_task_id = '" & DR("project_task_id").ToString & "'")(0)("budget_amount") = DT_Task.Compute("SUM(budget_amount)", "budget_amount IS NOT NULL AND parent_id = '" & DR("project_task_id").ToString & "'")
                Next
            Else
                ' A phase with no root tasks returns here, before the phase budget hours are
                ' updated.
                Exit Sub
            End If

            Dim oProjTask As project_task
            For Each dr As DataRow In DT_Task.Rows
                ' Leaf rows, where the flag is "0" or blank, are skipped. Their values are inputs
                ' to the sums and are never written back here.
                If dr("node_has_children").ToString() = "0" Or dr("node_has_children").ToString() = "" Then Continue For
                oProjTask = New project_task
                If IsNumeric(dr("budget_hours").ToString()) Then
                    oProjTask.budget_hours = dr("budget_hours")
                End If
                If IsNumeric(dr("budget_amount").ToString()) Then
                    oProjTask.budget_amount = dr("budget_amount")
                End If
                If dr("node_expanded") Then
                    oProjTask.node_expanded = dr("node_expanded")
                End If

                If dr("node_has_children") Then
                    oProjTask.node_has_children = dr("node_has_children")
                End If
                If Not IsDBNull(dr("budget_start_date")) Then oProjTask.budget_start_date = dr("budget_start_date")
                oProjTask.Update_project_task(dr("project_task_id"))

            Next
            project_phase.gf_SetPhaseTaskBudHours(id)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Post-order recursion over one subtree. Each node that has children first sums its own
    ''' children and is then set to the total of its direct children. Leaves keep their values.
    ''' Changes are made to the shared in-memory table that the caller then saves.
    ''' </summary>
    Private Function fp_SetChildSum(ByVal pPTId As String, ByRef _dtTask As DataTable)
        Try

            Dim _DRc_SubTask As DataRow()
            _DRc_SubTask = _dtTask.Select("parent_id = '" & pPTId & "'")
            If _DRc_SubTask.Length > 0 Then
                For Each DRc As DataRow In _DRc_SubTask
                    'Recursive
                    fp_SetChildSum(DRc("project_task_id").ToString, _dtTask)
                Next
                _dtTask.Select("project_task_id = '" & pPTId & "'")(0)("budget_hours") = _dtTask.Compute("SUM(budget_hours)", "budget_hours IS NOT NULL AND parent_id = '" & pPTId & "'")
                _dtTask.Select("project_task_id = '" & pPTId & "'")(0)("budget_amount") = _dtTask.Compute("SUM(budget_amount)", "budget_amount IS NOT NULL AND parent_id = '" & pPTId & "'")
            End If

        Catch ex As Exception

        End Try

    End Function

#End Region


End Class
