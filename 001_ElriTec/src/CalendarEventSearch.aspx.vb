' Runs calendar event searches from a criteria form and publishes the result table through
' Search.SearchedDataTable for the event list or the report center. On first load the form is
' refilled from saved control values, and PreRender tags some fields with the joined table they
' filter on. The three buttons share one search routine, which runs in NEW, EXTEND or REDUCE mode.
' The session keeps the last query text and result table, so each later search builds on the one
' before it. The request ends either with a record-count script for the report center or with a
' transfer to the event list.
#Region "Imports"

Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web.HttpContext
Imports ArchiObjects

#End Region

Partial Class CalendarEventSearch
    Inherits System.Web.UI.Page

#Region "Variables"

    ''' <summary>
    ''' Wraps the event list query as a derived table aliased E, so search criteria can be applied
    ''' to its columns.
    ''' </summary>
    Private gs_SQL = " Select * From (" & EventList.gs_SQL & " ) E "
    ''' <summary>
    ''' Set in Page_Load on every request, and read after the search to choose between the
    ''' report-center script and the transfer.
    ''' </summary>
    Dim bRequestFromReport As Boolean

#End Region

#Region "Page Subroutines"

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Try
            If Page.IsPostBack = False Then

                ' Uses the same session key that fp_SearchCalendarEvents fills after each search,
                ' so the form shows the criteria of the last search.
                Call Search.gf_InitilizeControlsValues(Me, "CalendarSearchFindControl")

            End If
            ' Runs on postbacks too, because the hidden field is added at run time and must be
            ' added again on each request.
            If Search.gb_RequestFromReportCenter Then
                bRequestFromReport = True
                Dim hdn As New HiddenField
                hdn.ID = "requestFrom"
                hdn.Value = "report"
                pnlmain.Controls.Add(hdn)
            End If

            Call JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
            Call JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

        Dim tablename As String

        ' event_attendee joined table defined here.
        tablename = "event_attendee"
        ' The "tablename" attribute marks a control whose criterion applies to a joined table
        ' rather than to the event columns.
        txtclc_user_name_ft.Attributes.Add("tablename", tablename)

        ' user_sync_event joined table defined here.
        tablename = "user_sync_event"
        chkflag_for_search_ft.Attributes.Add("tablename", tablename)

        ' project joined table defined here.
        tablename = "project"
        txtproject_name_fm.Attributes.Add("tablename", tablename)
        txtproject_number_fm.Attributes.Add("tablename", tablename)

        ' event type joined table defined here.
        tablename = "event_type"
        txtname_fm.Attributes.Add("tablename", tablename)

    End Sub

    Protected Sub btnsearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnsearch.Click, btnreduce.Click, btnextend.Click

        Dim btn As Button = CType(sender, Button)
        Dim strClientId As String = btn.ClientID.ToUpper
        ' A sender that matches none of these IDs runs no search.
        Select Case strClientId
            Case "BTNSEARCH"
                Call fp_SearchCalendarEvents("NEW")
            Case "BTNREDUCE"
                Call fp_SearchCalendarEvents("REDUCE")
            Case "BTNEXTEND"
                Call fp_SearchCalendarEvents("EXTEND")
        End Select
    End Sub

#End Region

#Region "Functions & Subroutines"

    Private Sub fp_SearchCalendarEvents(ByVal pSearchType As String)
        Try
            Dim redirectURL As String = "../cal/EventList.aspx?Page=Calendar&requestFromSearch=true"
            Dim dtSearchedTable As DataTable
            Dim prevDatatable As DataTable
            Dim tempprevtable As DataTable
            Dim SearchControl As Search
            Dim lsSQL As String
            Session("CalFilterBY") = Nothing

            If Search.gb_RequestFromReportCenter Then
                redirectURL = Search.ReportCenterURL
            End If
            SearchControl = New Search
            lsSQL = String.Empty
            dtSearchedTable = Nothing
            ' With no stored query there is nothing to extend or reduce, so any mode falls back to
            ' NEW.
            If Session("PreviousSearchQueryCal") = Nothing Then
                pSearchType = "NEW"
            End If
            If pSearchType = "EXTEND" Then
                prevDatatable = Nothing
                ' NEW clears the cached table, so the first EXTEND or REDUCE after it rebuilds the
                ' previous rows by running the stored query text again.
                If Session("dtPreviousSearchTableCal") Is Nothing Then
                    prevDatatable = TypeHelper.gf_GetDataTable(Session("PreviousSearchQueryCal").ToString())
                Else
                    prevDatatable = Session("dtPreviousSearchTableCal")
                End If
                ' The query text left in lsSQL is saved below as the base for the next search.
                dtSearchedTable = SearchControl.SearchResultSet(Me, gs_SQL, "event", String.Empty, String.Empty, lsSQL, "EXTEND", "")
                If dtSearchedTable IsNot Nothing Then
                    Session("PreviousSearchQueryCal") = lsSQL
                    'Add unique records from previous search datatable
                    dtSearchedTable.Merge(prevDatatable)
                    ' Merge appends the previous rows, and ToTable(True) drops rows that are equal
                    ' in every column. For example, 3 new rows and 5 previous rows with 2 in
                    ' common give 6 rows.
                    Session("dtPreviousSearchTableCal") = dtSearchedTable.DefaultView.ToTable(True)
                    Search.SearchedDataTable = Session("dtPreviousSearchTableCal")
                Else
                    ' If the search returns Nothing, the previous rows are shown and the session
                    ' table stays as it was.
                    Search.SearchedDataTable = prevDatatable
                End If

            ElseIf pSearchType = "REDUCE" Then
                tempprevtable = Nothing
                If Session("dtPreviousSearchTableCal") Is Nothing Then
                    tempprevtable = TypeHelper.gf_GetDataTable(Session("PreviousSearchQueryCal").ToString())
                Else
                    ' A distinct copy is taken, so duplicate previous rows are compared only once.
                    tempprevtable = DirectCast(Session("dtPreviousSearchTableCal"), DataTable).DefaultView.ToTable(True)
                End If

                dtSearchedTable = SearchControl.SearchResultSet(Me, gs_SQL, "event", String.Empty, String.Empty, lsSQL, "REDUCE", "")

                If dtSearchedTable IsNot Nothing Then
                    Session("PreviousSearchQueryCal") = lsSQL
                    Dim rowdatatable As DataTable = Nothing
                    ' REDUCE keeps the previous rows that the new criteria do not match. The
                    ' comparison is on every column value. If every previous row matches, an
                    ' empty table with the same columns is saved and shown.
                    Dim diffDatatableRowCollection = tempprevtable.AsEnumerable().Except(dtSearchedTable.AsEnumerable(), DataRowComparer.Default)
                        If diffDatatableRowCollection IsNot Nothing Then
                            If diffDatatableRowCollection.Count > 0 Then
                                rowdatatable = diffDatatableRowCollection.CopyToDataTable()
                            Else
                                rowdatatable = tempprevtable.Clone()
                            End If
                        End If


                        ' For example, 5 previous rows of which 2 match the new criteria leave 3
                        ' rows, and these become the base for the next EXTEND or REDUCE.
                        Session("dtPreviousSearchTableCal") = rowdatatable
                        If rowdatatable IsNot Nothing Then
                            Search.SearchedDataTable = rowdatatable
                        Else
                            Search.SearchedDataTable = tempprevtable
                        End If
                    End If
            ElseIf pSearchType = "NEW" Then
                Session("PreviousSearchQueryCal") = Nothing
                dtSearchedTable = SearchControl.SearchResultSet(Me, gs_SQL, "event", String.Empty, String.Empty, lsSQL, "", "")
                Session("PreviousSearchQueryCal") = lsSQL
                ' Clears the cached table so later modes rebuild from the new query text.
                Session("dtPreviousSearchTableCal") = Nothing
                Search.SearchedDataTable = dtSearchedTable

            End If
            ' Saved here so that the next first load restores these values.
            Session("CalendarSearchFindControl") = SearchControl.PageControlsWithValues

            If bRequestFromReport Then
                Dim rCount As Integer = 0
                If Not IsNothing(Search.SearchedDataTable) Then
                    rCount = Search.SearchedDataTable.Rows.Count
                End If
                ' Slot 1 of the report-center list receives the result table.
                If Session("CurrentReportCenterSession") IsNot Nothing Then CType(Session("CurrentReportCenterSession"), ArrayList)(1) = Search.SearchedDataTable

                ClientScript.RegisterStartupScript(Page.GetType(), "close", "<script>fp_SetRecordCount(" & rCount & ");</script>")
                ' Resetting the flag sends later searches to the event list unless the report
                ' center sets it again.
                Search.gb_RequestFromReportCenter = False
                Exit Sub
            End If
            ' Server.Transfer ends the request by aborting the thread. The Catch does not
            ' stop it, because the abort is re-raised.
            Server.Transfer(redirectURL)


        Catch ex As Exception
            ' The rethrow keeps the original stack trace.
            Throw
        End Try
    End Sub

#End Region

End Class
