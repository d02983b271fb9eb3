' Runs the RFI search page: it checks the session, tags the lookup text boxes with their table
' names, and turns a search, extend or reduce click into a result table built through Search.
' Page_Load prepares hidden fields and, on first load, caches project security and restores saved
' control values. btnsearch_Click maps the clicked button to a search type for fp_SearchRFI. The
' previous query string and result table are kept in session between requests so that extend and
' reduce can combine a new search with the prior one. bRequestFromReport, set during Load, decides
' whether the search ends with a client script or a Server.Transfer.
#Region "Imports"
Imports System.Data
Imports System.Web.UI.WebControls
Imports BQTimeLock2014Net
#End Region
Partial Public Class RFISearch
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Page fields do not survive postbacks, so Page_Load sets this on every request before the
    ''' click handler reads it.
    ''' </summary>
    Private bRequestFromReport As Boolean
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A mismatch between the stored ID and the current session ID writes the expiry message,
        ' and Response.End stops the request so nothing below runs.
        If (Session("ID") <> Session.SessionID) Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        Dim sTableName As String = "rfi_contact"


        txtcontact_id_ft.Attributes.Add("tablename", sTableName)


        txtcontact_id_ft.Attributes.Add("tablename", sTableName)
        ' Links the contact text box to the hidden field hdncontact_id_ft.
        txtcontact_id_ft.Attributes.Add("HiddenField", "hdncontact_id_ft")


        sTableName = "project"
        txtproject_name_ft.Attributes.Add("tablename", sTableName)
        txtproject_number_ft.Attributes.Add("tablename", sTableName)

        Try
            If Not IsPostBack Then
                ' The security value is cached once per session, and fp_SearchRFI reads position
                ' 56 of it, so it must exist before any search runs.
                If Session("ProjectSec") Is Nothing Then
                    Session("ProjectSec") = Security.gf_getSecurity(Security.SecModules.Projects)
                End If
                Search.gf_InitilizeControlsValues(Me, "RFISearchFindControl")
            End If


            ' Runs on postbacks too, so the hidden field and flag are present when the click
            ' handler runs.
            If Search.gb_RequestFromReportCenter = True Then
                bRequestFromReport = True
                Dim hdnrequestFrom As New HiddenField()
                hdnrequestFrom.ID = "requestFrom"
                hdnrequestFrom.Value = "report"
                pnlmain.Controls.Add(hdnrequestFrom)
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub
    Protected Sub btnsearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnsearch.Click, btnreduce.Click, btnextend.Click

        Dim clickedButton As Button = CType(sender, Button)
        ' Matching uses the uppercased ClientID, so a button whose client ID differs from these
        ' exact strings runs no search.
        Select Case clickedButton.ClientID.ToUpper
            Case "BTNSEARCH"
                fp_SearchRFI("NEW")
            Case "BTNREDUCE"
                fp_SearchRFI("REDUCE")
            Case "BTNEXTEND"
                fp_SearchRFI("EXTEND")
        End Select

    End Sub
    Private Sub fp_SearchRFI(ByVal pSearchType As String)
        Try
            Dim sTransferUrl As String = "../ListForms/RFIList.aspx?requestFromSearch=true" & "&page=" & Request.QueryString("page")
            If (Search.gb_RequestFromReportCenter) Then
                sTransferUrl = Search.ReportCenterURL
            End If
            Dim objSearch As Search = New Search()
            objSearch.ListOfRelation.Add("rfi_project")
            objSearch.ListOfRelation.Add("project")
            Dim dtResultData As DataTable
            Dim sQueryString As String = String.Empty
            Dim sModsqlClause As String = String.Empty
            ' A "0" at index 56 limits results to RFIs created by the current user, and single
            ' quotes are doubled so the ID stays one SQL literal.
            If (Session("ProjectSec")(56) = "0") Then
                sModsqlClause = " Where Rfi.created_by_id='" & Session("gs_user_id").ToString().Replace("'", "''") & "'"
            End If


            ' With no stored query, extend and reduce fall back to a new search.
            If (Session("PreviousSearchQueryRFI") = Nothing) Then
                pSearchType = "NEW"
            End If
            If (pSearchType = "EXTEND") Then

                '(Get the previous search data)
                Dim odtTable As DataTable = Nothing

                ' If no result table is cached, the previous results are rebuilt by running the
                ' saved query string.
                If (Session("dtPreviousSearchTableRFI") Is Nothing) Then
                    odtTable = TypeHelper.gf_GetDataTable(Session("PreviousSearchQueryRFI").ToString())
                Else
                    odtTable = Session("dtPreviousSearchTableRFI")
                End If

                'Get previous search values + new serach resutls(result will not have duplicates)
                dtResultData = objSearch.SearchResultSet(Me, RFIList.gs_SQL, "rfi", RFIList.gs_JoinClaus, sModsqlClause, sQueryString, "EXTEND")

                ' If the search returns Nothing, the previous table is shown unchanged and the
                ' stored query is kept.
                If (dtResultData IsNot Nothing) Then
                    Session("PreviousSearchQueryRFI") = sQueryString

                    'Merge both tables and set the combined+resulted table in session
                    dtResultData.Merge(odtTable)
                    ' ToTable(True) keeps distinct rows, so with 5 previous rows and 4 new rows
                    ' sharing 2, the result has 7.
                    Session("dtPreviousSearchTableRFI") = dtResultData.DefaultView.ToTable(True)
                    Search.SearchedDataTable = Session("dtPreviousSearchTableRFI")
                Else
                    Search.SearchedDataTable = odtTable
                End If
            ElseIf (pSearchType = "REDUCE") Then

                '(Get the previous search data)
                Dim odtTable As DataTable = Nothing

                If (Session("dtPreviousSearchTableRFI") Is Nothing) Then
                    odtTable = TypeHelper.gf_GetDataTable(Session("PreviousSearchQueryRFI").ToString())
                Else
                    odtTable = Session("dtPreviousSearchTableRFI")
                End If

                'Get previous search result minus serach resutl
                dtResultData = objSearch.SearchResultSet(Me, RFIList.gs_SQL, "rfi", RFIList.gs_JoinClaus, sModsqlClause, sQueryString)
                If (dtResultData IsNot Nothing) Then
                    Session("PreviousSearchQueryRFI") = sQueryString
                    'get the difference of both tables
                    Dim result As IEnumerable(Of DataRow) = Nothing
                    Dim resultTable As DataTable = Nothing
                    ' DataRowComparer compares rows by field values; with 5 previous rows and 3
                    ' new rows, 2 of which were in the previous set, 3 rows remain.
                    result = odtTable.AsEnumerable().Except(dtResultData.AsEnumerable(), System.Data.DataRowComparer.Default)
                    ' CopyToDataTable throws on an empty sequence, so an empty result falls back
                    ' to a column-only clone.
                    If (result IsNot Nothing) AndAlso (result.Count > 0) Then
                        resultTable = (result.CopyToDataTable)
                    Else
                        resultTable = odtTable.Clone()
                    End If

                    ' If nothing is left, the cache is an empty table with the same columns.
                    Session("dtPreviousSearchTableRFI") = resultTable
                    If (resultTable IsNot Nothing) Then
                        Search.SearchedDataTable = resultTable
                    Else
                        Search.SearchedDataTable = odtTable
                    End If
                End If
            ElseIf (pSearchType = "NEW") Then
                ' A new search drops both the stored query and the cached table, so a later extend
                ' or reduce builds on this search alone.
                Session("PreviousSearchQueryRFI") = Nothing
                dtResultData = objSearch.SearchResultSet(Me, RFIList.gs_SQL, "rfi", RFIList.gs_JoinClaus, sModsqlClause, sQueryString)
                Session("PreviousSearchQueryRFI") = sQueryString
                Session("dtPreviousSearchTableRFI") = Nothing
                Search.SearchedDataTable = dtResultData
            End If
            ' Saved under the key that Page_Load restores from on the next first load.
            Session("RFISearchFindControl") = objSearch.PageControlsWithValues
            Session("RFISearchFindControlHidden") = objSearch.PageControlsWithHiddenFields


            If (bRequestFromReport) Then
                Dim iRecordCount As Integer = 0
                If Not IsNothing(Search.SearchedDataTable) Then
                    ' This counts the merged or reduced table, the one the report center gets.
                    iRecordCount = Search.SearchedDataTable.Rows.Count
                End If
                ' Replaces element 1 of the report center's ArrayList with the result table.
                If Session("CurrentReportCenterSession") IsNot Nothing Then CType(Session("CurrentReportCenterSession"), ArrayList)(1) = Search.SearchedDataTable
                ' Resetting the flag keeps the next search from being treated as a report request,
                ' and Exit Sub skips the transfer.
                Me.ClientScript.RegisterStartupScript(Me.Page.GetType(), "close", "<script>fp_SetRecordCount(" & iRecordCount & ");</script>")
                Search.gb_RequestFromReportCenter = False
                Exit Sub
            End If

            ' In classic ASP.NET, Server.Transfer ends the request with a ThreadAbortException,
            ' which the Catch rethrows.
            Server.Transfer(sTransferUrl)
        Catch ex As Exception
            Throw
        End Try
    End Sub

End Class
