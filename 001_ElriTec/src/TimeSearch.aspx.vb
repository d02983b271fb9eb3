' The page gathers time-entry search criteria, runs them through a Search object, and then either
' opens the time list page or reports a row count back to the report center. Page_Load checks the
' session and restores saved control values, PreRender tags inputs for the search builder, and the
' button handler picks a search mode. fp_SearchTime keeps the last query text and the last result
' table in session, so that later Extend and Reduce clicks can add to or subtract from them; New
' clears that state.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ElriTec.Search

Partial Public Class TimeSearch
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set in Page_Load, which runs before any click handler, so fp_SearchTime can rely on it to
    ''' choose between sending a count script and redirecting.
    ''' </summary>
    Private bRequestFromReport As Boolean

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A session whose stored ID differs from the current SessionID counts as expired, and
        ' Response.End stops the rest of the page from running.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        Try

            ' Restores criteria only on first load, from the same session key that fp_SearchTime
            ' writes after each search.
            If Not IsPostBack Then
                'Set the initial values for the Controls
                gf_InitilizeControlsValues(Me, "TimeSearchFindControl")
            End If

            ' The hidden field is added again on every request, because dynamically added controls
            ' are not recreated on postback.
            If Search.gb_RequestFromReportCenter = True Then
                bRequestFromReport = True
                Dim HiddenField As HiddenField = New HiddenField()
                HiddenField.ID = "requestFrom"
                HiddenField.Value = "report"
                Me.pnlmain.Controls.Add(HiddenField)
            End If
        Catch ex As Exception
            Throw
        End Try

    End Sub

    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' Each tagged input gets a tablename attribute that tells the search builder which table
        ' its column belongs to.
        Dim tableName As String = "project"

        txtstatus_fm.Attributes.Add("tablename", tableName)
        rdoproject_type_display_ft.Attributes.Add("tablename", tableName)
        txtproject_name_fm.Attributes.Add("tablename", tableName)
        txtproject_number_fm.Attributes.Add("tablename", tableName)
        txtclc_project_type_name_fm.Attributes.Add("tablename", tableName)

        tableName = "value_lists_values"

        tableName = "Project"
        txtprinciple_id_fm.Attributes.Add("tablename", tableName)

        tableName = "project_job_code"
        rdoflag_cap_ft.Attributes.Add("tablename", tableName)

        tableName = "user_table"
        txtclc_user_name_ft.Attributes.Add("tablename", tableName)

        ' These three inputs are marked with the MatchType value "exect"; the other inputs carry
        ' no MatchType attribute.
        txthours.Attributes.Add("MatchType", "exect")
        txtproject_number_fm.Attributes.Add("MatchType", "exect")
        txtstatus_fm.Attributes.Add("MatchType", "exect")
    End Sub

    ''' <summary>
    ''' One handler serves all three buttons and chooses the mode from the upper-cased ClientID, so
    ''' it relies on each ClientID equalling the bare control ID.
    ''' </summary>
    Protected Sub btnsearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnsearch.Click, btnextend.Click, btnreduce.Click
        Dim Button As Button = CType(sender, Button)
        Dim buttonID As String = Button.ClientID.ToUpper
        Select Case buttonID
            Case "BTNSEARCH"
                fp_SearchTime("NEW")
            Case "BTNREDUCE"
                fp_SearchTime("REDUCE")
            Case "BTNEXTEND"
                fp_SearchTime("EXTEND")
        End Select
    End Sub

    Private Sub fp_SearchTime(ByVal pSearchType As String)
        Try
            Dim strListPageUrl As String = "../TimeExpense/TEList.aspx?Page=Time&requestFromSearch=true"
            Dim SearchOBJ As New Search()
            SearchOBJ.ListOfRelation.Add("user_table")
            SearchOBJ.ListOfRelation.Add("project_job_code")
            SearchOBJ.ListOfRelation.Add("project")
            Dim CurrentSql As String = String.Empty
            Dim drt As DataTable = Nothing
            ' With no stored query, an Extend or Reduce click falls back to a New search.
            If Session("PreviousSearchQueryTime") = Nothing Then 'No Previous Query Exists
                pSearchType = "NEW"
            End If

            'Search Tab Extend
            If pSearchType = "EXTEND" Then
                Dim PreviousdrtTime As DataTable = Nothing
                ' If no result table is cached, the stored query text is run again to rebuild the
                ' earlier result.
                If Session("dtPreviousSearchTableTime") Is Nothing Then
                    PreviousdrtTime = gf_GetDataTable(Session("PreviousSearchQueryTime").ToString())
                Else
                    PreviousdrtTime = CType(Session("dtPreviousSearchTableTime"), DataTable)
                End If
                drt = SearchOBJ.SearchResultSet(Me, TEList.gs_SQL, "time_expense", TEList.gs_JoinSQL, "WHERE time_expense.ol_client_id = 1 ", CurrentSql, "EXTEND", "")
                If drt IsNot Nothing Then
                    Session("PreviousSearchQueryTime") = CurrentSql
                    ' Merge adds the earlier rows to the new ones, and ToTable(True) then drops
                    ' rows that repeat every column, so new rows A,B and earlier rows B,C end as
                    ' A,B,C.
                    drt.Merge(PreviousdrtTime)
                    Session("dtPreviousSearchTableTime") = drt.DefaultView.ToTable(True)
                    Search.SearchedDataTable = CType(Session("dtPreviousSearchTableTime"), DataTable)
                Else
                    ' An empty search leaves the session untouched and shows the earlier result
                    ' again.
                    Search.SearchedDataTable = PreviousdrtTime
                End If

                'Search Tab Reduce
            ElseIf pSearchType = "REDUCE" Then
                Dim PreviousdrtTime As DataTable = Nothing
                If Session("dtPreviousSearchTableTime") Is Nothing Then
                    PreviousdrtTime = gf_GetDataTable(Session("PreviousSearchQueryTime").ToString())
                Else
                    PreviousdrtTime = CType(Session("dtPreviousSearchTableTime"), DataTable)
                End If
                drt = SearchOBJ.SearchResultSet(Me, TEList.gs_SQL, "time_expense", TEList.gs_JoinSQL, "WHERE time_expense.ol_client_id = 1 ", CurrentSql, "", "")
                If drt IsNot Nothing Then
                    Session("PreviousSearchQueryTime") = CurrentSql
                    Dim result As DataTable = Nothing
                    ' DataRowComparer compares rows by their column values, so earlier rows A,B,C
                    ' and new matches B leave A,C; Reduce removes whatever the new criteria match.
                    Dim except As IEnumerable(Of DataRow) = PreviousdrtTime.AsEnumerable().Except(drt.AsEnumerable(), DataRowComparer.Default)
                    ' CopyToDataTable throws on an empty sequence, so the empty case is built with
                    ' Clone instead.
                    If except IsNot Nothing AndAlso except.Count() > 0 Then
                        result = except.CopyToDataTable()
                    Else
                        result = PreviousdrtTime.Clone()
                    End If
                    ' When every earlier row matched, the cached table is an empty table with the
                    ' same columns.
                    Session("dtPreviousSearchTableTime") = result
                    If result IsNot Nothing Then
                        Search.SearchedDataTable = result
                    Else
                        Search.SearchedDataTable = PreviousdrtTime
                    End If
                End If

                'Search tab New or Modify
            ElseIf pSearchType = "NEW" Then
                ' New discards both cached entries, so a later Extend or Reduce rebuilds the
                ' earlier result from the stored query text.
                Session("PreviousSearchQueryTime") = Nothing
                drt = SearchOBJ.SearchResultSet(Me, TEList.gs_SQL, "time_expense", TEList.gs_JoinSQL, "WHERE time_expense.ol_client_id = 1 ", CurrentSql, "", "")
                Session("PreviousSearchQueryTime") = CurrentSql
                Session("dtPreviousSearchTableTime") = Nothing
                Search.SearchedDataTable = drt
            End If
            'Save this Controls Dictionary in SESSION Object
            Session("TimeSearchFindControl") = SearchOBJ.PageControlsWithValues
            If bRequestFromReport Then
                Dim RecordCount As Integer = 0
                If Not IsNothing(Search.SearchedDataTable) Then
                    RecordCount = Search.SearchedDataTable.Rows.Count
                End If
                ' Slot 1 of the report center's ArrayList receives the result table.
                If Session("CurrentReportCenterSession") IsNot Nothing Then CType(Session("CurrentReportCenterSession"), ArrayList)(1) = Search.SearchedDataTable
                ' The startup script hands the row count to the client function, and resetting the
                ' shared flag makes later searches redirect as usual.
                ClientScript.RegisterStartupScript(Page.GetType(), "close", "<script>fp_SetRecordCount(" & RecordCount & ");</script>")
                gb_RequestFromReportCenter = False
                Return
            Else
                ' This checks the shared flag rather than the page field, so a flag that is still
                ' set suppresses the redirect.
                If gb_RequestFromReportCenter = False Then
                    Response.Redirect(strListPageUrl)
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub
End Class
