' The page collects task search criteria, runs a search over project tasks joined to phases and
' projects, and sends the result either to the task list page or back to a report center caller.
' Page_Load stops expired sessions, restores saved control values on the first load and marks
' report center requests. Page_PreRender tags the filter controls with table name and hidden field
' attributes. The three search buttons share one handler that chooses a new, extended or reduced
' search. The previous query and result table are kept in session so that a later extend or reduce
' can combine with them.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Data

Partial Public Class ChecklistTaskSearch
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set in Page_Load, which runs before the button click handler. It decides whether
    ''' fp_SearchTask returns a record count to the page or transfers to the task list. Page fields
    ''' are not kept across requests, so it is set again on each request.
    ''' </summary>
    Private bRequestFromReport As Boolean

#Region "Page Load"
    '9/26/12
    'Search results goes to datagrid
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'Check Session expiration 
        If (Session("ID") <> Session.SessionID) Then
            Page.MaintainScrollPositionOnPostBack = False
            ' Shows a message box if a session has expired and take a user to default page.
            gp_DisplaySessionTimeOutMessage()

            'to tell the Session Expire Message Box is displayed, so that no further processing take place
            Response.Write(gs_SessionExpireMessageRoot)
            ' Ending the response here keeps the click handlers and later events from running for
            ' an expired session.
            Response.End()
        End If

        ' These hidden fields expose the product flavor and mode to client script.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        Try
            If Not IsPostBack Then
                ' The key is the one under which fp_SearchTask stores the controls and their
                ' values after each search.
                Search.gf_InitilizeControlsValues(Me, "TaskSearchFindControl")
            End If

            ' The hidden field is created on every request, postbacks included, because a control
            ' added in code exists only for the request that adds it.
            If Search.gb_RequestFromReportCenter Then
                bRequestFromReport = True
                Dim hdnRequestFrom As New HiddenField
                hdnRequestFrom.ID = "requestFrom"
                hdnRequestFrom.Value = "report"
                pnlmain.Controls.Add(hdnRequestFrom)

            End If
        Catch exp As Exception

        End Try
        AOCulture.gf_AddDateFormatInfo(Me)
    End Sub
#End Region

#Region "Page Prerender"
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

        Dim tableName As String = "project"

        'Set the Table name and Session variable in which you want to store user selection
        txtproject_type_id_ft.Attributes.Add("tablename", tableName)
        txtproject_type_id_ft.Attributes.Add("HiddenField", "hdnproject_type_id")

        chkflag_billable_ft.Attributes.Add("tablename", tableName)
        chkflag_rfp_ft.Attributes.Add("tablename", tableName)
        chkflag_internal_ft.Attributes.Add("tablename", tableName)

        'project_number_ft
        'project_Name_ft
        txtproject_number_ft.Attributes.Add("tablename", tableName)
        txtproject_Name_ft.Attributes.Add("tablename", tableName)
        ' The attribute value is used as it stands.
        txtproject_number_ft.Attributes.Add("MatchType", "exect")
        txtproject_Name_ft.Attributes.Add("MatchType", "exect")

        ' The same variable is reused to tag the controls that belong to each further table.
        tableName = "project_phase"

        'phase_name_ft
        txtphase_name_ft.Attributes.Add("tablename", tableName)
        tableName = "project_task_type"
        txtdescription_ft.Attributes.Add("tablename", tableName)

        tableName = "project_task_user"
        txtuser_id_ft.Attributes.Add("tablename", tableName)
        txtuser_id_ft.Attributes.Add("HiddenField", "hdnuser_id_ft")

        tableName = "project_task_contact"
        txtcontact_id_ft.Attributes.Add("tablename", tableName)
        txtcontact_id_ft.Attributes.Add("HiddenField", "hdncontact_id_ft")

        'completed_by_id
        txtcompleted_by_id.Attributes.Add("HiddenField", "hdncompleted_by_id")


    End Sub
#End Region

#Region "Search"
    Protected Sub btnsearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnreduce.Click, btnextend.Click, btnsearch.Click
        Dim btnSender As Button = DirectCast(sender, Button)
        ' Dispatch is by upper-cased client id, so a button whose id does not match one of these
        ' cases starts no search.
        Select Case btnSender.ClientID.ToUpper()
            Case "BTNSEARCH"
                fp_SearchTask("NEW")
            Case "BTNREDUCE"
                fp_SearchTask("REDUCE")
            Case "BTNEXTEND"
                fp_SearchTask("EXTEND")

        End Select


    End Sub

    ''' <summary>
    ''' ''Method displays the Search Results in GridNav
    ''' </summary>
    Private Sub fp_SearchTask(ByVal pSearchType As String)
        Try
            Dim sURLToRedirect As String = ""
            Dim dtSearch As DataTable
            Dim objSearch As Search = Nothing

            sURLToRedirect = "../ListForms/TaskList.aspx?requestFromSearch=true"
            ' The report center URL replaces the task list target, which is used only on the
            ' non-report path.
            If Search.gb_RequestFromReportCenter Then sURLToRedirect = Search.ReportCenterURL

            objSearch = New Search
            objSearch.ListOfRelation.Add("project_phase")
            objSearch.ListOfRelation.Add("project")

            Dim strSearchQuery As String = String.Empty
            dtSearch = Nothing

            ' With no stored query there is nothing to extend or reduce, so the request becomes a
            ' new search.
            If Session("PreviousSearchQueryTask") = Nothing Then
                pSearchType = "NEW"
            End If

            If pSearchType = "EXTEND" Then
                Dim dtPrev As DataTable = Nothing
                ' A new search clears the cached table, so here the previous rows are fetched
                ' again from the stored query text.
                If Session("dtPreviousSearchTableTask") Is Nothing Then
                    dtPrev = TypeHelper.gf_GetDataTable(Session("PreviousSearchQueryTask").ToString)
                Else
                    dtPrev = Session("dtPreviousSearchTableTask")
                End If
                dtSearch = objSearch.SearchResultSet(Me, TaskList.gs_SQL, "project_task", CStr(TaskList.gs_JoinClaus), String.Empty, strSearchQuery, "EXTEND", "")
                If dtSearch IsNot Nothing Then
                    ' strSearchQuery becomes the stored query for the next extend or reduce.
                    Session("PreviousSearchQueryTask") = strSearchQuery
                    'Union both table of two search
                    dtSearch.Merge(dtPrev)
                    ' ToTable(True) keeps distinct rows. With 5 previous rows and 4 new ones, 2 of
                    ' them identical, the merge holds 9 and 7 remain.
                    Session("dtPreviousSearchTableTask") = dtSearch.DefaultView.ToTable(True)
                    Search.SearchedDataTable = DirectCast(Session("dtPreviousSearchTableTask"), DataTable)
                Else
                    ' If the extend search returns nothing, the previous rows stay as the result
                    ' and the session is left as it was.
                    Search.SearchedDataTable = dtPrev
                End If
            ElseIf pSearchType = "REDUCE" Then
                Dim dtPrev As DataTable = Nothing
                If Session("dtPreviousSearchTableTask") Is Nothing Then
                    dtPrev = TypeHelper.gf_GetDataTable(Session("PreviousSearchQueryTask").ToString)
                Else
                    dtPrev = Session("dtPreviousSearchTableTask")
                End If
                dtSearch = objSearch.SearchResultSet(Me, TaskList.gs_SQL, "project_task", CStr(TaskList.gs_JoinClaus), String.Empty, strSearchQuery, "", "")
                If dtSearch IsNot Nothing Then
                    Session("PreviousSearchQueryTask") = strSearchQuery
                    Dim dt As DataTable = Nothing
                    ' Keeps the previous rows that do not appear in the new result, comparing rows
                    ' by column values. With 10 previous rows and a search matching 3 of them, 7
                    ' remain. If nothing remains, an empty table with the same columns is kept and
                    ' shown.
                    Dim rowcollection = dtPrev.AsEnumerable().Except(dtSearch.AsEnumerable(), DataRowComparer.Default)
                    If rowcollection IsNot Nothing AndAlso rowcollection.Count > 0 Then
                        dt = System.Data.DataTableExtensions.CopyToDataTable(rowcollection)
                    Else
                        dt = dtPrev.Clone()
                    End If
                    Session("dtPreviousSearchTableTask") = dt
                    If dt IsNot Nothing Then
                        Search.SearchedDataTable = dt
                    Else
                        Search.SearchedDataTable = dtPrev
                    End If
                End If
            ElseIf pSearchType = "NEW" Then
                ' The stored query is cleared before searching so that no earlier query lingers.
                Session("PreviousSearchQueryTask") = Nothing
                dtSearch = objSearch.SearchResultSet(Me, TaskList.gs_SQL, "project_task", CStr(TaskList.gs_JoinClaus), String.Empty, strSearchQuery, "", "")
                Session("PreviousSearchQueryTask") = strSearchQuery
                ' Clearing the cached table makes the next extend or reduce rebuild the previous
                ' rows from this query.
                Session("dtPreviousSearchTableTask") = Nothing
                Search.SearchedDataTable = dtSearch

            End If

            ' Page_Load passes this session key when it restores the controls on a later first
            ' load.
            Session("TaskSearchFindControl") = objSearch.PageControlsWithValues

            '9/26/12
            If bRequestFromReport Then
                ' The count comes from the table stored as the result, which is the merged or
                ' reduced table for extend and reduce.
                Dim totalRecords As Integer = 0
                If Not IsNothing(Search.SearchedDataTable) Then
                    totalRecords = Search.SearchedDataTable.Rows.Count
                End If
                ' The second element of the report center's session list is replaced with the
                ' result table.
                If Session("CurrentReportCenterSession") IsNot Nothing Then CType(Session("CurrentReportCenterSession"), ArrayList)(1) = Search.SearchedDataTable

                ' The count reaches the page through the client function fp_SetRecordCount, which
                ' runs when the page loads.
                ClientScript.RegisterStartupScript(Page.GetType(), "close", "<script>fp_SetRecordCount(" & CStr(totalRecords) & ");</script>")
                ' Resetting the flag sends later searches down the normal task list path.
                Search.gb_RequestFromReportCenter = False
            Else
                ' Server.Transfer runs the target page within the same request, so the browser
                ' address does not change.
                Server.Transfer(sURLToRedirect)

            End If

        Catch ex As Exception
            ' A bare Throw rethrows the exception and keeps its original stack trace.
            Throw
        End Try
    End Sub
#End Region

End Class
