' Shows a list of project tasks in a GridView, with a default list, a Find All list, a list driven
' by a search request and a quick find on several columns, plus paging, sorting, row deletion and
' printing. Page_Load checks the session and then binds through lf_BindGrid, which picks the data
' source from its flags, restores the saved sort header and sends the row count to the browser.
' ViewState entries "FindAll" and "QuickFind" record the mode of the last search so that paging
' and sorting rebind the same result set. Each grid DataBinding stores the bound task ids in
' Session("TaskIDs"), and the print handler builds its report filter from that key.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class TaskList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Base column list ending in "from"; each caller appends the table name and gs_JoinClaus to
    ''' make a full query.
    ''' </summary>
    Public Shared gs_SQL As String = " Select project_task.project_task_id, project_number, project_name, phase_name, phase_type, task, project_task.status from "
    ''' <summary>
    ''' LEFT JOINs keep tasks that have no phase or project; the phase and project columns are then
    ''' null for those rows.
    ''' </summary>
    Public Shared gs_JoinClaus = " LEFT JOIN project_phase ON project_task.phase_id = project_phase.project_phase_id LEFT JOIN project ON project.project_id = project_task.project_id "

#Region "Page Events"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' When the stored "ID" does not match the current session id, the page writes the expiry
        ' message and Response.End stops the request, so no binding happens.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not Page.IsPostBack Then
            lf_BindGrid()
        Else
            ' Reads the id of the control that raised the postback; only a postback from "Tasks"
            ' rebinds here, and other postbacks are left to their own event handlers.
            Dim controlName As String = Page.Request.Params.Get(postEventSourceID)
            Select Case controlName
                Case "Tasks"
                    lf_BindGrid()
            End Select
        End If

    End Sub

    ''' <summary>
    ''' With no arguments, binds the default list unless the request carries a "requestFromSearch"
    ''' query string, in which case Search.gf_BindGrid is called with False and an empty query.
    ''' </summary>
    Private Sub lf_BindGrid(Optional ByVal _findAll As Boolean = False, Optional pFind As Boolean = False)

        ' Stays 0 when the grid has no DataSource, so the browser is then told there are 0
        ' records.
        Dim iTotRecord As Single

        If _findAll Then
            Search.gf_BindGrid(Me, grddTaskList, "project_task", True, gs_SQL + " project_task " + gs_JoinClaus, 15)
        Else
            If Page.Request.QueryString("requestFromSearch") Is Nothing And Not pFind Then
                Search.gf_BindGrid(Me, grddTaskList, "project_task", True, gs_SQL + " project_task " + gs_JoinClaus, 15)
            Else
                If pFind Then
                    Dim sFields() As String = {"project_number",
                                     "project_name",
                                     "phase_name",
                                     "phase_type",
                                     "task",
                                     "project_task.status"
                                     }
                    ' Quick find sends the trimmed text of txtFind and the six column names in
                    ' sFields to gf_QuickSearchTable, then binds its result directly.
                    Me.grddTaskList.DataSource = gf_QuickSearchTable(gs_SQL + " project_task " + gs_JoinClaus, " project_task", sFields, txtFind.Text.Trim())
                    Me.grddTaskList.DataBind()
                Else
                    Search.gf_BindGrid(Me, grddTaskList, "project_task", False, String.Empty, 15)
                End If

            End If
        End If
        ' Runs after every bind so the saved sort header class is applied to the new columns.
        fp_getGridSortOrder()

        If Me.grddTaskList.DataSource IsNot Nothing Then
            Dim dt As New DataTable
            dt = Me.grddTaskList.DataSource
            iTotRecord = CType(dt.Rows.Count, Single)
        End If

        ' Sends the grid id and the row count of the bound table to the client function
        ' gf_SetGridTotalRecords.
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Tot", "gf_SetGridTotalRecords('grddTaskList', " & iTotRecord & ", 25)", True)

    End Sub

    Private Sub grddTaskList_DataBinding(ByVal sender As Object, ByVal e As System.EventArgs) Handles grddTaskList.DataBinding

        ' Runs on every DataBind, including the one after sorting; it passes the bound source, the
        ' id column, the session key "TaskIDs" and a comma separator to TypeHelper.
        TypeHelper.gf_SetSessionListID(grddTaskList.DataSource, "project_task_id", "TaskIDs", ",")

    End Sub

    Protected Sub grddTaskList_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles grddTaskList.PageIndexChanging
        grddTaskList.PageIndex = e.NewPageIndex
        ' A ViewState entry that was never set compares unequal to True, so the default list is
        ' used until Find All or quick find has run.
        lf_BindGrid(CBool(ViewState("FindAll") = True), CBool(ViewState("QuickFind") = True))
    End Sub

    Private Sub grddTaskList_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grddTaskList.RowDataBound

        Dim row As GridViewRow = e.Row
        ' Header and footer rows have no DataItem, and the copy button is only wired on data rows.
        If row.DataItem Is Nothing Then Return
        Dim attributeCollection = CType(row.FindControl("cmd_copyitem"), ImageButton).Attributes
        attributeCollection.Add("onclick", "window.open('../Project/ProjectCheckListTaskview.aspx?Task_Id=" & e.Row.DataItem("project_task_id").ToString() & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=705,width=1120,left=80,top=109.5');")

    End Sub

    Private Sub grddTaskList_RowCommand(sender As Object, e As GridViewCommandEventArgs) Handles grddTaskList.RowCommand

        If e.CommandName = "deleterow" Then
            Dim project_task_id As Guid
            ' An empty CommandArgument leaves project_task_id as Guid.Empty.
            If e.CommandArgument <> "" Then project_task_id = Guid.Parse(e.CommandArgument)

            Dim oTask As New project_task
            Dim oContacts As New project_task_contact
            Dim oUsers As New project_task_user
            ' Removes the task's contact and user links before the task row; the rebind below has
            ' no arguments, so it uses the default path and ignores the saved find mode.
            oContacts.DeletePTCUsingTask(project_task_id.ToString)
            oUsers.DeletePTUUsingTask(project_task_id.ToString)
            oTask.Delete_project_task(project_task_id)
            lf_BindGrid()
        End If

    End Sub

#End Region

#Region "Search/Find"

    Private Sub lnkbtnFindAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkbtnFindAll.Click
        lf_BindGrid(True)
        ' The flags are stored after binding so that later paging and sorting repeat Find All.
        ViewState("FindAll") = True
        ViewState("QuickFind") = False
    End Sub

    Private Sub grddTaskList_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles grddTaskList.Sorting
        ' Rebinds first so DataSource holds a freshly loaded DataTable before it is wrapped in a
        ' sorted DataView below.
        lf_BindGrid(CBool(ViewState("FindAll") = True), CBool(ViewState("QuickFind") = True))

        If ViewState("sSortDir") IsNot Nothing AndAlso ViewState("sSortDir").ToString = "Asc" Then
            ViewState("sSortDir") = "Desc"
        Else
            ViewState("sSortDir") = "Asc"
        End If

        ViewState("sortBy") = e.SortExpression
        Dim sSort_Image As String
        Dim grdSortOrder As String
        ' Starts at column 1, skipping column 0 and any column without a SortExpression. The
        ' header class of the clicked column overrides the toggle above: NoSort or ASC becomes
        ' DESC, and DESC becomes ASC. Every other column is reset to NoSort.
        For i As Int32 = 1 To grddTaskList.Columns.Count - 1
            If grddTaskList.Columns(i).SortExpression = "" Then
                Continue For
            End If
            If e.SortExpression = grddTaskList.Columns(i).SortExpression Then

                If grddTaskList.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                    grddTaskList.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    sSort_Image = i & "|" & "gridHeaderSortDESC"
                    ViewState("sSortDir") = "Desc"
                ElseIf grddTaskList.Columns(i).HeaderStyle.CssClass = ("gridHeaderSortASC") Then
                    grddTaskList.Columns(i).HeaderStyle.CssClass = ("gridHeaderSortDESC")
                    sSort_Image = i & "|" & "gridHeaderSortDESC"
                    ViewState("sSortDir") = "Desc"

                ElseIf grddTaskList.Columns(i).HeaderStyle.CssClass = ("gridHeaderSortDESC") Then
                    grddTaskList.Columns(i).HeaderStyle.CssClass = ("gridHeaderSortASC")
                    ' Example: clicking column 3 while its header is gridHeaderSortDESC gives
                    ' sSort_Image "3|gridHeaderSortASC" and a direction of "Asc".
                    sSort_Image = i & "|" & "gridHeaderSortASC"
                    ViewState("sSortDir") = "Asc"

                Else
                    grddTaskList.Columns(i).HeaderStyle.CssClass = ("gridHeaderNoSort")
                End If

            Else
                grddTaskList.Columns(i).HeaderStyle.CssClass = ("gridHeaderNoSort")
            End If
        Next
        ' The setting is kept per user, and its value has the form "column|class|sortBy", for
        ' example "3|gridHeaderSortASC|task", which fp_getGridSortOrder later splits by index.
        grdSortOrder = "ListTaskListSortOrder|" & Session("gs_user_Id").ToString()
        gf_WriteSettings("", grdSortOrder, sSort_Image & "|" & ViewState("sortBy"))
        Dim dv As New DataView(TryCast(grddTaskList.DataSource, DataTable))
        ' Sorts the current rows by the clicked expression and the chosen direction; binding again
        ' raises DataBinding, which refreshes Session("TaskIDs").
        dv.Sort = e.SortExpression & " " & ViewState("sSortDir").ToString()
        grddTaskList.DataSource = dv
        grddTaskList.DataBind()
    End Sub

    Private Sub fp_getGridSortOrder()
        Try
            Dim _Values As String
            Dim _ColNumber As Integer
            _Values = gf_GetSettings("", "ListTaskListSortOrder|" + Session("gs_user_Id"), "", "String")
            ' With no saved setting, only the default "note_comment" is stored, and the header
            ' classes are left unchanged.
            If _Values = "" Then
                ViewState("sortBy") = "note_comment"
                Exit Sub
            End If
            ViewState("sortBy") = _Values.Split("|")(2)
            _ColNumber = CType(_Values.Split("|")(0), Integer)
            ' Restores only ViewState("sortBy") and the header class of the saved column; the rows
            ' themselves are not reordered here.
            Me.grddTaskList.Columns(_ColNumber).HeaderStyle.CssClass = _Values.Split("|")(1)
        Catch ex As Exception
            'allow the page to function if the server crashes for some reason
        End Try
    End Sub

    Private Sub cmdFind_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles cmdFind.Click
        ' The omitted first argument keeps _findAll False, so the quick find branch runs.
        lf_BindGrid(, True)
        ViewState("FindAll") = False
        ViewState("QuickFind") = True
    End Sub

#End Region

    Private Sub lnkPrintTasklist_Click(sender As Object, e As EventArgs) Handles lnkPrintTasklist.Click

        Try
            Dim errorMessage As String
            Dim whereClause As String
            Dim reportName As String = "Task List"
            ' Limits the report to the task ids last bound to the grid, as stored by
            ' grddTaskList_DataBinding.
            whereClause = "TASKID IN (" & Session("TaskIDs") & ")"
            Dim sessionName As String = "ReportDocument_" & reportName

            If report.PrintReport(reportName, 0, errorMessage, Nothing, Nothing, Nothing, Nothing, whereClause, "") = String.Empty Then 'no error
                ' The viewer window opens only if PrintReport left a document in the session under
                ' "ReportDocument_Task List".
                If Session(sessionName) IsNot Nothing Then
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", "<script language=Javascript>window.open('../ReportCenter/ReportView.aspx?SessionName=" & Server.UrlEncode(sessionName) & "','_Blank','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
                End If
            End If

        Catch ex As Exception
            ' Any exception during printing shows this single generic alert instead of the error
            ' details.
            Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "PrintErr", "<script language=Javascript>alert('The report could not be printed.');</script>")
        End Try

    End Sub
End Class
