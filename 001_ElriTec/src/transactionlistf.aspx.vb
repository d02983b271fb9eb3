' Lists transactions in a paged, sortable grid and lets the user switch among a full list, a quick
' text search and the rows returned by a separate search page. Page_Load checks the session and,
' on the first request, loads the user's saved sort order and permission flags before the first
' bind. Paging, sorting, Find, Find All and a "Reload" postback all call lf_BindGrid, which picks
' its query from its arguments and ViewState. ViewState keys "_findALL", "_pFind", "sortBy",
' "fs_LastSortField" and "fs_LastSortOrder" carry the mode and sort across postbacks. The
' DataBinding handler stores the bound transaction IDs in session, and the print handler reads
' them to filter its report.
#Region "Imports"

Imports System.Data
Imports System.Activator
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports System.Web.HttpContext
Imports System.Web.UI.HtmlControls
Imports System.Configuration.ConfigurationManager


#End Region
Partial Class TransactionListf

    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Select-list prefix ending in "from "; callers append " transaction_table ", gs_JoinClaus and
    ''' sometimes a where clause. Being Shared, the same string is used by every request. Distinct
    ''' collapses rows that repeat when a transaction joins to several items with identical selected
    ''' values.
    ''' </summary>
    Public Shared gs_SQL = "  select distinct " & _
                              "transaction_table.trans_id," & _
                              "transaction_table.trans_no," & _
                              "transaction_date," & _
                              "transaction_table.clc_contact_name," & _
                              "transaction_items.notes," & _
                              "clc_transaction_type," & _
                              "transaction_table.amount from "
    ''' <summary>
    ''' Left outer joins keep transactions that have no items, with null notes. The project join
    ''' contributes no selected columns.
    ''' </summary>
    Public Shared gs_JoinClaus = " left outer join transaction_items on transaction_table.trans_id=transaction_items.trans_id" &
                            " left outer join project on project.project_id=transaction_items.project_id"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        Try

            ' A mismatch between the stored ID and the current session ID means the session is no
            ' longer valid; Response.End ends the request, so nothing below runs and no grid is
            ' bound.
            If Session("ID") <> Session.SessionID Then
                Me.MaintainScrollPositionOnPostBack = False
                gp_DisplaySessionTimeOutMessage()
                Response.Write(gs_SessionExpireMessageRoot)
                Response.End()
            End If

            JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
            JS.RegisterHiddenField("hdnMode", gs_ProductMode)

            ' The saved sort order must be loaded before the first bind, because lf_BindGrid sorts
            ' by ViewState("sortBy").
            If Me.Page.IsPostBack = False Then
                'Gridview sorting
                fp_getGridSortOrder()
                lf_BindGrid()

                ' Positions 76, 78 and 80 of the security string are checked in that order, and
                ' the first that holds "0" sets the hidden field. For example, if position 76
                ' holds "1" and 78 holds "0", the value is "0&Preview and Print Transaction". If
                ' none holds "0", the field keeps its markup value.
                Session("ProjectSec") = Security.gf_getSecurity(Security.SecModules.Projects)
                If Session("ProjectSec")(76) = "0" Then
                    hdntransactionEdit.Value = "0&Edit Transaction"
                ElseIf Session("ProjectSec")(78) = "0" Then
                    hdntransactionEdit.Value = "0&Preview and Print Transaction"
                ElseIf Session("ProjectSec")(80) = "0" Then
                    hdntransactionEdit.Value = "0&View Transaction"
                End If
            Else
                ' On a postback, only an event source of "Reload" rebinds here; other postbacks
                ' leave binding to their own event handlers.
                If Not IsNothing(Request.Form(postEventSourceID)) Then
                    If Request.Form(postEventSourceID).Trim() = "Reload" Then
                        lf_BindGrid(loadtable:=True)
                    End If
                End If
            End If

            'Set the page MaintainScrollPositionOnPostBack property
            'to True to cause the web page to remember the scroll position
            'it had before the postback, and reset it to that position 
            'when the page is reloaded.
            Page.MaintainScrollPositionOnPostBack = True

        Catch Ex As Exception


        End Try

    End Sub

    ''' <summary>
    ''' Chooses one data source in priority order: Find All, the plain full list, quick search, the
    ''' results from the search page, or a call to gf_BindGrid with no query. It then re-sorts
    ''' whatever landed in DataSource by ViewState("sortBy"), rebinds, and sends the row count to
    ''' the client.
    ''' </summary>
    Private Sub lf_BindGrid(Optional ByVal _findAll As Boolean = False, Optional ByVal loadtable As Boolean = False, Optional ByVal pFind As Boolean = False)
        Dim _lastRecord As Single
        Dim dv As DataView
        Dim gs_Where() As String

        Try

            ' Once Find All has run, every later bind on this page takes the full-list branch,
            ' whatever arguments are passed, until a quick search clears the flag.
            If Not ViewState("_findALL") Is Nothing Then
                _findAll = CType(ViewState("_findALL"), Boolean)
            End If
            If _findAll Then
                gf_BindGrid(Me, projecttransactionGrd, "transaction_table", True, gs_SQL & " transaction_table " & gs_JoinClaus, 15)

                ViewState("_findALL") = True

            ElseIf Me.Page.Request.QueryString("requestFromSearch") Is Nothing And Not (pFind) Then
                ' Reached on an ordinary visit that did not come from the search page and is not a
                ' quick search.
                gf_BindGrid(Me, projecttransactionGrd, "transaction_table", True, gs_SQL & " transaction_table " & gs_JoinClaus, 15)

            ElseIf pFind Then
                ' Columns the quick search text is matched against. The text is trimmed first.
                gs_Where = New String() {"transaction_table.trans_no", "transaction_table.clc_contact_name", "transaction_items.notes", "clc_transaction_type", "transaction_table.amount"}

                projecttransactionGrd.DataSource = gf_QuickSearchTable(gs_SQL & " transaction_table " & gs_JoinClaus, " transaction_table", gs_Where, txtFind.Text.Trim())
                projecttransactionGrd.DataBind()
            ElseIf loadtable = True Then

                If Not Me.Page.Request.QueryString("requestFromSearch") Is Nothing Then
                    ' The search page's results apply only when its current table is the
                    ' transaction table; ToUpper makes the comparison case-insensitive.
                    If Search.currentTable.ToUpper = "TRANSACTION_TABLE" Then
                        ' Builds a quoted, comma-separated list of trans_id values; two rows give
                        ' "'id1','id2'". A null trans_id becomes ''.
                        Dim s As String = String.Join(",", SearchedDataTable.AsEnumerable().[Select](Function(d) "'" + Convert.ToString(d.Field(Of Guid?)("trans_id")) + "'").ToArray())
                        ' With no search results the clause becomes "in(NULL)", which matches no
                        ' rows, so the grid is empty rather than receiving "in()".
                        If s = String.Empty Then s = "NULL"

                        gf_BindGrid(Me, projecttransactionGrd, "transaction_table", True, gs_SQL & " transaction_table " & gs_JoinClaus & " where transaction_table.trans_id in(" & s & ") ", 15)

                    Else

                        gf_BindGrid(Me, projecttransactionGrd, "transaction_table", True, gs_SQL & " transaction_table " & gs_JoinClaus, 15)

                    End If
                Else
                    gf_BindGrid(Me, projecttransactionGrd, "transaction_table", True, gs_SQL & " transaction_table " & gs_JoinClaus, 15)
                End If


            Else
                ' Reached when the request came from the search page and neither Find All, quick
                ' search nor loadtable applies.
                gf_BindGrid(Me, projecttransactionGrd, "transaction_table", False, String.Empty, 15)
            End If

            ' Nothing is re-sorted or counted when no branch left a DataSource, and _lastRecord
            ' then stays 0.
            If (Not projecttransactionGrd.DataSource Is Nothing) Then

                Dim dnew As DataTable = New DataTable


                ' Assumes DataSource holds a DataTable. Every branch above is expected to leave
                ' one there.
                dnew = projecttransactionGrd.DataSource

                dv = New DataView(dnew)

                dv.Sort = CType(ViewState("sortBy"), String)

                ' ToTable copies the sorted view back into a DataTable, which keeps DataSource a
                ' DataTable for the TryCast in the Sorting handler.
                projecttransactionGrd.DataSource = dv.ToTable
                projecttransactionGrd.DataBind()


                ' The row count is taken from the unsorted table, which has the same number of
                ' rows as the sorted copy.
                _lastRecord = dnew.Rows.Count
            End If


            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Tot", "gf_SetGridTotalRecords('projecttransactionGrd', " & _lastRecord & ", 25)", True)

        Catch Ex As Exception


        End Try
    End Sub

    Private Sub projecttransactionGrd_DataBinding(ByVal sender As Object, ByVal e As System.EventArgs) Handles projecttransactionGrd.DataBinding
        ' Runs on every DataBind, including the repeated binds in one request, so session
        ' "TransactionIDs" always reflects the last bound source. The print handler places this
        ' list inside its IN (...) formula.
        gf_SetSessionListID(projecttransactionGrd.DataSource, "trans_id", "TransactionIDs", ",")
    End Sub

    Protected Sub grdtransactions_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles projecttransactionGrd.PageIndexChanging
        Try

            projecttransactionGrd.PageIndex = e.NewPageIndex
            ' Passes the quick-search flag so paging keeps showing search results. A stored Find
            ' All flag still takes precedence inside lf_BindGrid.
            lf_BindGrid(, , Not ViewState("_pFind") Is Nothing)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub lnkbtnFindAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkbtnFindAll.Click
        ' lf_BindGrid records the Find All flag in ViewState, so later binds stay on the full
        ' list.
        lf_BindGrid(True)
    End Sub

    Protected Sub projecttransactionGrd_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles projecttransactionGrd.Sorting
        Try
            Dim _iIndex As Integer
            Dim _cssClass As String
            Dim _user As String
            Dim _CSVValues As String

            ' Rebinds first so that DataSource holds current rows before they are re-sorted at the
            ' end.
            lf_BindGrid(, , Not ViewState("_pFind") Is Nothing)

            ' Clicking the same column flips its direction, and a new column starts at DESC.
            ' Clicking amount twice gives "amount DESC" and then "amount ASC".
            If Me.ViewState("fs_LastSortField") = e.SortExpression.ToString Then
                If Me.ViewState("fs_LastSortOrder") = "ASC" Then
                    Me.ViewState("sortBy") = e.SortExpression.ToString & " DESC"
                    Me.ViewState("fs_LastSortOrder") = "DESC"
                Else
                    Me.ViewState("sortBy") = e.SortExpression.ToString & " ASC"
                    Me.ViewState("fs_LastSortOrder") = "ASC"
                End If

            Else
                Me.ViewState("sortBy") = e.SortExpression.ToString & " DESC"
                Me.ViewState("fs_LastSortField") = e.SortExpression.ToString
                Me.ViewState("fs_LastSortOrder") = "DESC"
            End If

            'Add CSS style to reflect column sort order
            For _iIndex = 1 To projecttransactionGrd.Columns.Count - 1
                ' Column 0 is skipped. For the clicked column, the header class decides the final
                ' sortBy and overrides the toggle above: NoSort and ASC go to DESC, and DESC goes
                ' to ASC.
                If projecttransactionGrd.Columns(_iIndex).SortExpression = "" Then
                    'Do not set style since column sorting is disabled
                Else
                    'Remove style from all other column headers
                    If e.SortExpression = projecttransactionGrd.Columns(_iIndex).SortExpression Then
                        If projecttransactionGrd.Columns(_iIndex).HeaderStyle.CssClass.ToString.Contains("gridHeaderNoSort") Then
                            projecttransactionGrd.Columns(_iIndex).HeaderStyle.CssClass = projecttransactionGrd.Columns(_iIndex).HeaderStyle.CssClass.Replace("gridHeaderNoSort", "gridHeaderSortDESC")
                            _cssClass = _iIndex & "|" & "gridHeaderSortDESC"
                            Me.ViewState("sortBy") = e.SortExpression.ToString & " DESC"
                        ElseIf projecttransactionGrd.Columns(_iIndex).HeaderStyle.CssClass.ToString.Contains("gridHeaderSortASC") Then
                            projecttransactionGrd.Columns(_iIndex).HeaderStyle.CssClass = projecttransactionGrd.Columns(_iIndex).HeaderStyle.CssClass.Replace("gridHeaderSortASC", "gridHeaderSortDESC")
                            _cssClass = _iIndex & "|" & "gridHeaderSortDESC"
                            Me.ViewState("sortBy") = e.SortExpression.ToString & " DESC"
                        ElseIf projecttransactionGrd.Columns(_iIndex).HeaderStyle.CssClass.ToString.Contains("gridHeaderSortDESC") Then
                            projecttransactionGrd.Columns(_iIndex).HeaderStyle.CssClass = projecttransactionGrd.Columns(_iIndex).HeaderStyle.CssClass.Replace("gridHeaderSortDESC", "gridHeaderSortASC")
                            _cssClass = _iIndex & "|" & "gridHeaderSortASC"
                            Me.ViewState("sortBy") = e.SortExpression.ToString & " ASC"
                        ElseIf projecttransactionGrd.Columns(_iIndex).HeaderStyle.CssClass.ToString.Contains("AlignRH") Then
                            projecttransactionGrd.Columns(_iIndex).HeaderStyle.CssClass = "AlignRH" & " " & "gridHeaderNoSort"
                        Else
                            projecttransactionGrd.Columns(_iIndex).HeaderStyle.CssClass = "gridHeaderNoSort"
                        End If
                    Else
                        If projecttransactionGrd.Columns(_iIndex).HeaderStyle.CssClass.ToString.Contains("AlignRH") Then
                            projecttransactionGrd.Columns(_iIndex).HeaderStyle.CssClass = "AlignRH" & " " & "gridHeaderNoSort"
                        Else
                            projecttransactionGrd.Columns(_iIndex).HeaderStyle.CssClass = "gridHeaderNoSort"
                        End If
                    End If
                End If
            Next


            'Write new sort order to Settings table
            _user = "ListTransactionListSortOrder" & "|" & Session("gs_user_Id").ToString
            ' Saved as "index|class|sort", for example "3|gridHeaderSortDESC|amount DESC".
            ' fp_getGridSortOrder splits it back on "|".
            _CSVValues = _cssClass & "|" & ViewState("sortBy")
            gf_WriteSettings("", _user, _CSVValues)


            ' TryCast yields Nothing if DataSource is not a DataTable. lf_BindGrid normally leaves
            ' a DataTable there.
            Dim d1 As DataTable = TryCast(projecttransactionGrd.DataSource, DataTable)

            Dim dv As New DataView(d1)
            dv.Sort = Me.ViewState("sortBy")

            projecttransactionGrd.DataSource = dv
            projecttransactionGrd.DataBind()

        Catch Ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Query string keys are tested in priority order, and the first match wins; Contact_id beats
    ''' pid. The invoice-detail case must come before the plain PTList-and-pid case, which would
    ''' also match it. With none of these keys present, no redirect happens.
    ''' </summary>
    Private Sub lnk_return_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnk_return.Click

        If Request.QueryString("Contact_id") IsNot Nothing Then
            Response.Redirect("../Contact/ContactEdit.aspx?ContactId=" &
                              Request.QueryString("Contact_id") & "&Page=Contact&PanelToShow=Contact_Transaction.aspx")

        ElseIf Request.QueryString("PTList") IsNot Nothing AndAlso _
               Request.QueryString("pid") IsNot Nothing AndAlso _
               Request.QueryString("requestFromInvoiceDetail") IsNot Nothing Then

            Response.Redirect("../Project/ProjectDetailView.aspx?Page=Project&pid=" & Request.QueryString("pid") & "&_setTab=ProjectBilling &BillingTab=InvoiceBtn")
        ElseIf Request.QueryString("PTList") IsNot Nothing AndAlso _
               Request.QueryString("pid") IsNot Nothing Then
            Response.Redirect("../Project/ProjectDetailView.aspx?Page=Project&pid=" & Request.QueryString("pid") & "&_setTab=ProjectBilling &BillingTab=TransactionBtn")
        ElseIf Request.QueryString("requestFromSearch") IsNot Nothing Then
            Response.Redirect("../Search/TransactionSearch.aspx?Page=" & Request.QueryString("Page"))
        ElseIf Request.QueryString("pid") IsNot Nothing Then
            Response.Redirect("../Project/ProjectDetailView.aspx?pid=" & Request.QueryString("pid") & "&Page=Project&PanelToShow=ProjectBilling.aspx&InnerLink=Transactions")

        End If


    End Sub

    Protected Sub projecttransactionGrd_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles projecttransactionGrd.RowDataBound
        Dim _iColumn As Integer

        ' Tooltips start at column 1, the same range the sorting loop styles.
        If e.Row.RowType = DataControlRowType.Header Then
            For _iColumn = 1 To projecttransactionGrd.Columns.Count - 1
                e.Row.Cells(_iColumn).ToolTip = "Sort by " & projecttransactionGrd.Columns(_iColumn).HeaderText
            Next _iColumn
        End If
    End Sub

    ''' <summary>
    ''' Restores the saved sort for this user before the first bind. An empty setting falls back to
    ''' "notes ASC". Otherwise, "3|gridHeaderSortDESC|amount DESC" gives column 3 the
    ''' gridHeaderSortDESC class and sets sortBy to "amount DESC".
    ''' </summary>
    Private Sub fp_getGridSortOrder()
        Dim _Settings As String
        Dim _user As String
        Dim _CSV As String
        Dim _iSortColumn As Integer
        Dim sKeyColumn As String = ""

        Try

            'Get the latest Grid sort order from Settings table

            _user = "ListTransactionListSortOrder" + "|" + Session("gs_user_Id")

            _Settings = gf_GetSettings(sKeyColumn, _user, "", "String")

            If _Settings = "" Then

                'No Settings record exists, use the default sort order
                Me.ViewState("sortBy") = "notes ASC"
            Else
                'Settings record exists. Take value and extract the column and the 
                Me.ViewState("sortBy") = _Settings.Split("|")(2)  'this is the sort order
                _CSV = _Settings  'this is the "|"-delimited string
                ' The first field is converted implicitly to Integer to index Columns.
                _iSortColumn = _CSV.Split("|")(0)  'this is the column index as found in the Settings table entry
                projecttransactionGrd.Columns(_iSortColumn).HeaderStyle.CssClass = _Settings.Split("|")(1) 'get sort order style from the Settings table value
            End If
        Catch Ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Clearing the Find All flag lets lf_BindGrid reach the quick-search branch. Setting _pFind
    ''' keeps later paging and sorting on the search results.
    ''' </summary>
    Private Sub cmdFind_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdFind.Click
        ViewState("_findALL") = Nothing
        ViewState("_pFind") = True
        lf_BindGrid(, , True)
    End Sub

    ''' <summary>
    ''' Filters the report by the IDs that the DataBinding handler stored with a "," separator. The
    ''' viewer opens only when PrintReport returns an empty string and the session entry
    ''' "ReportDocument_Transaction List" exists. UrlEncode encodes the space in that name.
    ''' </summary>
    Private Sub lnkPrintTransactionslist_Click(sender As Object, e As EventArgs) Handles lnkPrintTransactionslist.Click
        Dim _SelectionFormula As String
        Dim _sessionname As String
        Dim _rptPath As String
        Dim _reportTitle As String
        Try

            _reportTitle = "Transaction List"
            _SelectionFormula = "TRANSID IN (" & Session("TransactionIDs") & ")"
            _sessionname = "ReportDocument" & "_" & _reportTitle

            If report.PrintReport(_reportTitle, 0, _rptPath, Nothing, Nothing, Nothing, False, _SelectionFormula, "") = String.Empty Then
                If Not Session(_sessionname) Is Nothing Then
                    Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", "<script language=Javascript>" & _
                                "window.open('../ReportCenter/ReportView.aspx?SessionName=" & Server.UrlEncode(_sessionname) & "','_Blank','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');" & _
                                "</script>")
                End If

            End If


        Catch ex As Exception


        End Try

    End Sub

End Class
