Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class TransactionSearch
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Runs the transaction search form: it restores saved field values, then runs a new search or
    ''' extends or reduces the previous result. The result goes to Search.SearchedDataTable, and two
    ''' session keys keep the last where clause and the last result table between requests. The
    ''' result then goes either to the transaction list through Server.Transfer or, for
    ''' report-center requests, back to the caller as a record count. This field records a
    ''' report-center request during Page_Load, and fp_SearchTransactions reads it later in the same
    ''' request.
    ''' </summary>
    Private bRequestFromReport As Boolean

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' An expired session writes the timeout message and ends the response before any search
        ' setup happens.
        If (Session("ID") <> Session.SessionID) Then
            Me.MaintainScrollPositionOnPostBack = False
            mdlGlobalProcs.gp_DisplaySessionTimeOutMessage()
            Response.Write(mdlGlobalDeclarations.gs_SessionExpireMessageRoot)
            Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", mdlGlobalDeclarations.gs_ProductMode)

        txtproject_name_ft.Attributes.Add("tablename", "project")
        txtproject_number_ft.Attributes.Add("tablename", "project")
        txtproject_number_ft.Attributes.Add("autocomplete", "off")
        txtcontact_name_fm.Attributes.Add("tablename", "contact")

        Try
            If Not IsPostBack Then
                ' Restores field values saved under "TransactionSearchFindControl" by
                ' fp_SearchTransactions, so a return visit shows the last criteria.
                Search.gf_InitilizeControlsValues(Me, "TransactionSearchFindControl")
            End If
            If (Search.gb_RequestFromReportCenter) Then
                bRequestFromReport = True
                ' A dynamically added control is not kept across postbacks, so this hidden
                ' "requestFrom" field is recreated on every load while the flag is set.
                Dim hdnReport As New HiddenField()
                hdnReport.ID = "requestFrom"
                hdnReport.Value = "report"
                pnlmain.Controls.Add(hdnReport)

            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
    Protected Sub btnsearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnsearch.Click, btnreduce.Click, btnextend.Click
        Dim btn As Button = sender
        ' One handler serves all three buttons, and the uppercase ClientID picks the mode.
        Select Case btn.ClientID.ToUpper
            Case "BTNSEARCH"
                Call fp_SearchTransactions("NEW")
            Case "BTNREDUCE"
                Call fp_SearchTransactions("REDUCE")
            Case "BTNEXTEND"
                Call fp_SearchTransactions("EXTEND")
        End Select
    End Sub
    Private Sub fp_SearchTransactions(ByVal pSearchType As String)
        Try
            Dim gs_URL2 As String = "../ListForms/TransactionList.aspx?requestFromSearch=true"
            If (Search.gb_RequestFromReportCenter = True) Then
                gs_URL2 = Search.ReportCenterURL
            End If
            ' Appending "&Page=" assumes the target URL already has a query string, as the default
            ' list URL does with "?requestFromSearch=true".
            If (Request.QueryString("Page") IsNot Nothing AndAlso Request.QueryString("Page") <> "") Then
                gs_URL2 = gs_URL2 + "&Page=" + Request.QueryString("Page")
            End If
            Dim mySearch As New Search
            mySearch.ListOfRelation.Add("project")
            Dim gs_WhereClause As String = String.Empty
            Dim dtSearchedTable As DataTable = Nothing
            ' With no stored where clause there is nothing to extend or reduce, so any mode falls
            ' back to NEW.
            If Session("PreviousSearchQueryTransaction") = Nothing Then
                pSearchType = "NEW"
            End If
            If pSearchType = "EXTEND" Then
                'Extend To Previous Result
                Dim dtPreviousResultTable As DataTable = Nothing
                ' The cached table is preferred. When it is absent, for example right after a NEW
                ' search, the previous result is rebuilt from the stored where clause.
                If (Session("dtPreviousSearchTableTransaction") Is Nothing) Then
                    dtPreviousResultTable = TypeHelper.gf_GetDataTable(Session("PreviousSearchQueryTransaction").ToString())
                Else
                    dtPreviousResultTable = Session("dtPreviousSearchTableTransaction")
                End If

                dtSearchedTable = mySearch.SearchResultSet(Me, TransactionListf.gs_SQL, "transaction_table", TransactionListf.gs_JoinClaus, String.Empty, gs_WhereClause, "EXTEND", "")
                If dtSearchedTable IsNot Nothing Then
                    Session("PreviousSearchQueryTransaction") = gs_WhereClause
                    dtSearchedTable.Merge(dtPreviousResultTable)
                    ' Merge appends rows without a key, so ToTable(True) removes duplicates:
                    ' previous {A,B} plus new {B,C} gives {A,B,C}.
                    Session("dtPreviousSearchTableTransaction") = dtSearchedTable.DefaultView.ToTable(True)
                    Search.SearchedDataTable = CType(Session("dtPreviousSearchTableTransaction"), DataTable)
                Else
                    ' An empty (Nothing) search result leaves the previous result as the current
                    ' one and keeps the stored where clause.
                    Search.SearchedDataTable = dtPreviousResultTable
                End If

            ElseIf pSearchType = "REDUCE" Then
                'Reduce From Previous Result
                Dim dtPreviousResultTable As DataTable = Nothing
                If (Session("dtPreviousSearchTableTransaction") Is Nothing) Then
                    dtPreviousResultTable = TypeHelper.gf_GetDataTable(Session("PreviousSearchQueryTransaction").ToString())
                Else
                    dtPreviousResultTable = Session("dtPreviousSearchTableTransaction")
                End If
                dtSearchedTable = mySearch.SearchResultSet(Me, TransactionListf.gs_SQL, "transaction_table", TransactionListf.gs_JoinClaus, String.Empty, gs_WhereClause, "", "")
                If dtSearchedTable IsNot Nothing Then
                    Session("PreviousSearchQueryTransaction") = gs_WhereClause
                    Dim DttReduce As DataTable = Nothing
                    ' Except compares rows by field values: previous {A,B,C} minus new {B} gives
                    ' {A,C}.
                    Dim query = dtPreviousResultTable.AsEnumerable().Except(dtSearchedTable.AsEnumerable(), DataRowComparer.Default)
                    If query IsNot Nothing AndAlso query.Count > 0 Then
                        DttReduce = query.CopyToDataTable
                    Else
                        ' CopyToDataTable throws on an empty sequence, so an empty reduction uses
                        ' a row-less clone that keeps the schema.
                        DttReduce = dtPreviousResultTable.Clone()
                    End If
                    Session("dtPreviousSearchTableTransaction") = DttReduce
                    If DttReduce IsNot Nothing Then
                        Search.SearchedDataTable = DttReduce
                    Else
                        Search.SearchedDataTable = dtPreviousResultTable
                    End If

                End If
            ElseIf pSearchType = "NEW" Then
                '    ----------------------------------------------------------
                '    Previous Search Will Be Clear And New Search Perform Here
                '    ----------------------------------------------------------
                Session("PreviousSearchQueryTransaction") = Nothing
                dtSearchedTable = mySearch.SearchResultSet(Me, TransactionListf.gs_SQL, "transaction_table", TransactionListf.gs_JoinClaus, String.Empty, gs_WhereClause, "", "")
                Session("PreviousSearchQueryTransaction") = gs_WhereClause
                ' Clearing the cached table makes the next EXTEND or REDUCE rebuild the previous
                ' result from the where clause just stored.
                Session("dtPreviousSearchTableTransaction") = Nothing
                Search.SearchedDataTable = dtSearchedTable
            End If

            Session("TransactionSearchFindControl") = mySearch.PageControlsWithValues

            If bRequestFromReport Then

                Dim iCount As Integer = 0
                If Not IsNothing(Search.SearchedDataTable) Then
                    iCount = Search.SearchedDataTable.Rows.Count
                End If
                ' Slot 1 of the report-center ArrayList receives the result table.
                If Session("CurrentReportCenterSession") IsNot Nothing Then CType(Session("CurrentReportCenterSession"), ArrayList)(1) = Search.SearchedDataTable

                ClientScript.RegisterStartupScript(Me.Page.GetType(), "close", "<script>fp_SetRecordCount(" & iCount & ");</script>")
                ' The shared flag is reset so later searches use the normal list redirect.
                Search.gb_RequestFromReportCenter = False
            Else
                Server.Transfer(gs_URL2)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
End Class
