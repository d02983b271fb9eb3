' Runs an invoice search page that can start a new search, widen the last result or narrow it,
' keeping the last query and result table in session between postbacks. Page_Load checks the
' session, restores saved control values on first load and marks report-center requests. PreRender
' tags lookup boxes for client script, and the button handler picks the mode that fp_SearchBilling
' runs. The result goes to Search.SearchedDataTable, and then the page either sends a row count to
' the report center or transfers to the invoice list.
Imports System.Web.UI
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Management

Partial Class BillingSearch
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set during Page_Load when the report-center flag is on and read by fp_SearchBilling to
    ''' choose between reporting a count and transferring; as an instance field it starts False on
    ''' every request.
    ''' </summary>
    Private bRequestFromReport As Boolean

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim objhdnTxt As HiddenField

        ' The value stored under "ID" must equal the current session ID; otherwise the response
        ' ends here, so nothing below runs.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        Try
            ' Saved values are restored only on first load, so posted-back values are not
            ' overwritten.
            If Not Page.IsPostBack Then
                Search.gf_InitilizeControlsValues(Me, "BillingSearchControl")
            End If
            'added this code to  run invoice reports from report center
            If Search.gb_RequestFromReportCenter Then
                ' A hidden "requestFrom" field with value "report" is added on every load while
                ' the flag stays on; fp_SearchBilling clears the flag after a search.
                bRequestFromReport = True
                objhdnTxt = New HiddenField
                objhdnTxt.ID = "requestFrom"
                objhdnTxt.Value = "report"
                pnlmain.Controls.Add(objhdnTxt)
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Dim strTempTable As String

        ' The rendered attributes name the table each lookup field belongs to and, for the id
        ' fields, the hidden field paired with it.
        strTempTable = "project"
        txtproject_name_ft.Attributes.Add("tablename", strTempTable)
        txtproject_number_ft.Attributes.Add("tablename", strTempTable)
        txtproject_leader_id_fm.Attributes.Add("tablename", strTempTable)
        txtproject_leader_id_fm.Attributes.Add("HiddenField", "hdnproject_leader_id_fm")
        txtoriginator_id_fm.Attributes.Add("tablename", strTempTable)
        txtoriginator_id_fm.Attributes.Add("HiddenField", "hdnoriginator_id_fm")
        txtprinciple_id_fm.Attributes.Add("tablename", strTempTable)
        txtprinciple_id_fm.Attributes.Add("HiddenField", "hdnprinciple_id_fm")
        strTempTable = "contact"
        txtcontact_name_fm.Attributes.Add("tablename", strTempTable)

    End Sub

    Protected Sub btnsearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnsearch.Click, btnextend.Click, btnreduce.Click
        Dim btn As Button = DirectCast(sender, Button)
        ' Buttons whose client ID matches none of these names fall through, and no search runs.
        Select Case btn.ClientID.ToUpper
            Case "BTNSEARCH"
                fp_SearchBilling("NEW")
            Case "BTNREDUCE"
                fp_SearchBilling("REDUCE")
            Case "BTNEXTEND"
                fp_SearchBilling("EXTEND")
        End Select
    End Sub

    Private Sub fp_SearchBilling(ByVal pSearchType As String)
        Try
            Dim sSQLClause As String
            Dim oSearch As Search
            Dim sLastSearch As String = String.Empty
            Dim dt_SearchedDataTable As DataTable = Nothing
            Dim dt_PreviousSearchedDataTable As DataTable
            Dim dt_CommonData As DataTable
            Dim liQuery As IEnumerable(Of DataRow)
            Dim total As Integer
            ' Despite its name, this holds the invoice list URL, carrying the contact id from the
            ' query string and a return page that defaults to "Search".
            sSQLClause = "../ListForms/InvoiceList.aspx?requestFromSearch=true&ContactId=" & Request.QueryString("_id")
            If Not Request.QueryString("ReturnPage") Is Nothing And Request.QueryString("ReturnPage") <> String.Empty Then
                sSQLClause &= "&ReturnPage=" & Request.QueryString("ReturnPage")
            Else
                sSQLClause &= "&ReturnPage=Search"
            End If


            oSearch = New Search
            oSearch.ListOfRelation.Add("invoice")
            oSearch.ListOfRelation.Add("project")

            ' With no stored query there is nothing to extend or reduce, so any mode becomes a new
            ' search.
            If Session("PreviousSearchQueryBill") = Nothing Then
                pSearchType = "NEW"
            End If

            Select Case pSearchType
                Case "EXTEND"
                    'call function to run sql string, bind cold to grid & remove duplicates
                    Dim dtPreviousdatatable As DataTable = Nothing
                    ' The cached table is used when present; otherwise the stored query is run
                    ' again, as on the first extend after a new search, which clears the cache.
                    If Session("dtPreviousSearchTableBill") Is Nothing Then
                        dtPreviousdatatable = TypeHelper.gf_GetDataTable(Session("PreviousSearchQueryBill").ToString)
                    Else
                        dtPreviousdatatable = Session("dtPreviousSearchTableBill")
                    End If

                    dt_SearchedDataTable = oSearch.SearchResultSet(Me, InvoiceList.gs_SQL, "Invoice", InvoiceList.gs_JoinClaus, String.Empty, sLastSearch, "EXTEND", "")
                    ' If this search returns no table, the previous rows are shown and the session
                    ' is left unchanged.
                    If Not dt_SearchedDataTable Is Nothing Then
                        'SetGrid with new dt
                        Session("PreviousSearchQueryBill") = sLastSearch
                        dt_SearchedDataTable.Merge(dtPreviousdatatable)
                        ' ToTable(True) keeps only distinct rows across all columns; for example,
                        ' 3 new rows and 5 previous rows sharing 2 give 6 rows.
                        Session("dtPreviousSearchTableBill") = dt_SearchedDataTable.DefaultView.ToTable(True)
                        Search.SearchedDataTable = Session("dtPreviousSearchTableBill")
                    Else
                        Search.SearchedDataTable = dtPreviousdatatable
                    End If

                Case "REDUCE"
                    'call function to run sql string, bind cold to grid & remove duplicates
                    dt_PreviousSearchedDataTable = Nothing
                    If Session("dtPreviousSearchTableBill") Is Nothing Then
                        dt_PreviousSearchedDataTable = TypeHelper.gf_GetDataTable(Session("PreviousSearchQueryBill").ToString)
                    Else
                        dt_PreviousSearchedDataTable = Session("dtPreviousSearchTableBill")
                    End If

                    dt_SearchedDataTable = oSearch.SearchResultSet(Me, InvoiceList.gs_SQL, "Invoice", InvoiceList.gs_JoinClaus, String.Empty, sLastSearch, "", "")
                    ' The query is stored even when the search returns no table, so the next
                    ' extend or reduce starts from it.
                    Session("PreviousSearchQueryBill") = sLastSearch
                    If Not dt_SearchedDataTable Is Nothing Then
                        Session("PreviousSearchQueryBill") = sLastSearch
                        dt_CommonData = Nothing
                        ' DataRowComparer compares column values, so this keeps previous rows
                        ' absent from the new search; previous A, B, C, D, E against new B, D, F
                        ' leaves A, C, E.
                        liQuery = dt_PreviousSearchedDataTable.AsEnumerable().Except(dt_SearchedDataTable.AsEnumerable(), DataRowComparer.Default)
                        If Not liQuery Is Nothing Then
                            If liQuery.Count > 0 Then
                                dt_CommonData = liQuery.CopyToDataTable
                            Else
                                ' CopyToDataTable throws on an empty sequence, so a column-only
                                ' clone stands in.
                                dt_CommonData = dt_PreviousSearchedDataTable.Clone()
                            End If
                        End If

                        ' When every row is removed, an empty table with the same columns is kept
                        ' and shown.
                        Session("dtPreviousSearchTableBill") = dt_CommonData
                        If Not dt_CommonData Is Nothing Then
                            Search.SearchedDataTable = dt_CommonData
                        Else
                            Search.SearchedDataTable = dt_PreviousSearchedDataTable
                        End If
                    End If

                Case "NEW"
                    'call function to run sql string & bind cold to grid
                    Session("PreviousSearchQueryBill") = Nothing
                    ' A new search is limited to finalized invoices by the extra where clause.
                    dt_SearchedDataTable = oSearch.SearchResultSet(Me, InvoiceList.gs_SQL, "Invoice", InvoiceList.gs_JoinClaus, " where invoice.flag_finalized=1", sLastSearch, "", "")
                    Session("PreviousSearchQueryBill") = sLastSearch
                    Session("dtPreviousSearchTableBill") = Nothing
                    Search.SearchedDataTable = dt_SearchedDataTable
            End Select
            ' Saved under the same key that Page_Load restores from on the next first load.
            Session("BillingSearchControl") = oSearch.PageControlsWithValues
            If bRequestFromReport Then
                total = 0
                ' The count stays 0 when no table was produced.
                If Not IsNothing(Search.SearchedDataTable) Then
                    ' The count is taken from the stored result, which is the merged or
                    ' reduced set for extend and reduce.
                    total = Search.SearchedDataTable.Rows.Count
                End If
                ' Slot 1 of the report-center session list receives the result table.
                If Session("CurrentReportCenterSession") IsNot Nothing Then CType(Session("CurrentReportCenterSession"), ArrayList)(1) = Search.SearchedDataTable
                ClientScript.RegisterStartupScript(Me.Page.GetType(), "close", "<script>fp_SetRecordCount(" & total & ");</script>")
                ' Cleared so that later searches on this page transfer to the invoice list.
                Search.gb_RequestFromReportCenter = False
            Else
                ' Server.Transfer ends this request by raising ThreadAbortException, which the
                ' Catch below rethrows unchanged.
                Server.Transfer(sSQLClause)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

End Class
