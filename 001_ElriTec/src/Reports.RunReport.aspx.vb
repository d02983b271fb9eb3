' Builds and opens the report chosen on the Reports page when the Run Report button is clicked. A
' first query saves the report data in Session("ReportDS") and the name of its first column in
' ViewState. Grouping, sort, address and detail choices are then copied onto a report object. The
' rows can be limited to the current found set, and a run is refused above 250,000 records; when
' the SQL filter is ready, the data is reloaded in batches of 20,000 ids. Last, a DataView is
' sorted and filtered, per-report parameters and a selection formula are built, and the loaded
' document goes into the session for a new ReportView.aspx window.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.WebControls
Imports ElriTec.TypeHelper

Partial Public Class Reports
    Inherits System.Web.UI.Page


#Region " Run Report "

    Private Sub btnRunReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRunReport.Click
        ' When the edition check returns True the click does nothing, not even resetting the
        ' session values below.
        If Me.fp_EditionCheck Then Exit Sub

        Session("CalledFrom") = "Reports"
        'Some reports offer only one view option (Viewer, PDF or RTF).
        'The option radio buttons then stay hidden and no option is selected,
        'so the view option defaults to VIEWER.
        Session("ViewOption") = "VIEWER"

        ' sSort collects the names of the chosen sort and group columns, each followed by a comma
        ' (for example "Client,Employee,"), for fp_CreateSortBy.
        Dim sSort As String = ""
        ' sAddress collects the checked address labels in the same comma-terminated form, for
        ' fp_CreateAddressToUse.
        Dim sAddress As String = ""

        '----------------------------------
        'Retrieve report data from database
        '----------------------------------
        Try

            Dim oSQL As New SQLNative
            Dim dsFoundset As New Data.DataSet
            Dim sSQLStatement As String

            ' The stored query is the base statement for this report and is read again when the
            ' full data is reloaded further down.
            sSQLStatement = Context.Session("Report_sql_query")
            If Me.fp_IsSQLFliterReady = True Then
                ' Trimming and removing the first six characters drops the leading SELECT keyword,
                ' so "  SELECT a FROM t" becomes "SELECT TOP 1  a FROM t". This first pass then
                ' fetches one row, enough for the column name, and the full rows are loaded later.
                sSQLStatement = "SELECT TOP 1 " & (sSQLStatement.TrimStart()).Remove(0, 6)
            End If
            ' Date parameters are put into the query only while the date range control is shown.
            If drsstart_date_ft.Visible Then
                Dim sdate, eDate As String
                ' With no from date, the range runs from 2004-01-01 to DateTime.MaxValue, so no
                ' rows are left out by date.
                If Not IsNothing(drsstart_date_ft.FromDate) Then
                    sdate = drsstart_date_ft.FromDate.ToString()
                    eDate = drsstart_date_ft.ToDate.ToString()
                Else
                    sdate = "2004-01-01"
                    eDate = DateTime.MaxValue.ToString("yyyy-MM-dd")
                End If
                ' Five slots are passed; only slots 3 and 4 carry values, the start and end dates
                ' wrapped in double quotes, and the first three stay empty.
                Dim gsParameters(4) As String
                gsParameters(0) = ""
                gsParameters(1) = ""
                gsParameters(2) = ""
                gsParameters(3) = """" & sdate & """"
                gsParameters(4) = """" & eDate & """"
                sSQLStatement = report.fp_ReplaceSQLParameters(sSQLStatement, Session("Reports_report_id"), gsParameters)
            End If
            ' A failure here, such as an invalid statement, goes to the Catch below and stops
            ' report creation.
            dsFoundset = oSQL.ExecuteSqlDataSet(sSQLStatement, "ReportDS")
            oSQL = Nothing
            Session("ReportDS") = dsFoundset
            'Save the column name of the first column for the foundset filter.
            Me.ViewState("sColumnName") = dsFoundset.Tables(0).Columns(0).Caption
            dsFoundset.Dispose()

        Catch ex As Exception
            ' After a failure, Session("ReportDS") is cleared so the next block, which only
            ' checks that it is not Nothing, does not run.
            Session("ReportDS") = Nothing
            Alert.Show(ex.Message)

        End Try

        '---------------------------------------
        'Create instance of report 
        '---------------------------------------
        If Not Session("ReportDS") Is Nothing Then

            Try
                ' All options gathered below are set on this object before Load_report is called
                ' on it.
                Dim oReport As New report
                ' sFirstSort holds the first sort column's text and is passed to Load_report as well as
                ' heading the sort list.
                Dim sFirstSort As String
                ' sFirstSort is left Nothing when the first sort list is empty, and Load_report
                ' then receives Nothing.
                If firstSortDD.Items.Count > 0 Then
                    sFirstSort = firstSortDD.SelectedItem.ToString
                    sSort &= firstSortDD.SelectedItem.ToString & ","
                End If
                ' The grouping checkboxes are read only when chkEmployee is shown. Each checked
                ' group is added to the sort list in this order, so the rows are sorted by the
                ' groups in turn.
                If chkEmployee.Visible Then
                    If chkEmployee.Checked Then
                        sSort &= ddEmpRole.SelectedItem.ToString & ","
                        oReport.EmployeeORRoleGroup = ddEmpRole.SelectedItem.ToString
                    End If
                    If chkPageBreak.Checked Then
                        oReport.PageBreak = True
                    End If
                    If chkServiceType.Checked Then
                        sSort &= lblServiceType.Text & ","
                        oReport.ServiceTypeGroup = lblServiceType.Text
                    End If
                    If chkProject.Checked Then
                        sSort &= ddProject.SelectedItem.ToString & ","
                        oReport.ProjectNameORNumberGroup = ddProject.SelectedItem.ToString
                    End If
                    ' Phase and job code grouping count only together with project grouping;
                    ' checking them alone has no effect.
                    If chkProject.Checked AndAlso chkPhase.Checked Then
                        sSort &= lblPhase.Text & ","
                        oReport.PhaseGroup = lblPhase.Text
                    End If
                    If chkProject.Checked AndAlso chkJobCode.Checked Then
                        sSort &= lblJobCode.Text & ","
                        oReport.JobCodeGroup = lblJobCode.Text
                    End If
                    ' Expense type grouping is set on the report but, unlike the other groups, is
                    ' not added to the sort list.
                    If chkExpenseType.Checked Then
                        oReport.ExpenseTypeGroup = lblExpenseType.Text
                    End If
                End If

                Dim iCheckedCount As Integer = 0
                Dim intPatsAddresssChkd As Integer
                If chkAddressToUse.Checked Then
                    For l As Integer = 0 To gridAddressToUse.Rows.Count - 1
                        ' CInt of a checked box gives -1 and an unchecked one 0; the comparison
                        ' with True below converts True to -1, so only checked rows match.
                        intPatsAddresssChkd = CInt(CType(gridAddressToUse.Rows(l).FindControl("chked"), CheckBox).Checked)
                        If intPatsAddresssChkd = True Then
                            sAddress = sAddress & CType(gridAddressToUse.Rows(l).FindControl("lblAddressToUse"), Label).Text & ","
                            iCheckedCount = iCheckedCount + 1
                        End If
                    Next
                End If
                ' Type is True only for the "Detail" choice. With an empty list it keeps the
                ' report object's own default.
                If ddOne.Items.Count > 0 Then
                    If ddOne.SelectedItem.Text = "Detail" Then
                        oReport.Type = True
                    Else
                        oReport.Type = False
                    End If
                End If
                If ddTwo.Items.Count > 0 Then
                    ' Totals receives the chosen text in upper case, such as "SUMMARY" for
                    ' "Summary".
                    oReport.Totals = ddTwo.SelectedItem.Text.ToUpper

                End If
                If chkShowHide.Visible Then
                    If chkShowHide.Checked = True Then
                        oReport.ShowHideAdditional = True
                    Else
                        oReport.ShowHideAdditional = False
                    End If
                End If

                '--------------------------
                'Check if File Exist
                '------------------------
                Dim bFileEixst As Boolean = False
                ' A custom report in HOST mode keeps an absolute file path in ViewState; any other
                ' report keeps a virtual path, which must be mapped to disk first.
                If System.Web.HttpContext.Current.Session("Mode") = "HOST" AndAlso System.Web.HttpContext.Current.Session("isCustomReport") = True Then
                    bFileEixst = File.Exists(ViewState("ReportPath"))
                Else
                    bFileEixst = File.Exists(Server.MapPath(ViewState("ReportPath")))
                End If

                If bFileEixst = True Then

                    '--------------------
                    'Load Current Report
                    '-----------------------
                    'Check the View Option (PDF or Viewer or RTF)
                    If rdbPDF.Checked Then
                        ' If no option button is checked, sViewOption keeps whatever the report
                        ' object holds, because Session("ViewOption") is overwritten from it
                        ' later.
                        oReport.sViewOption = "PDF"
                    ElseIf rdbViewer.Checked Then
                        oReport.sViewOption = "VIEWER"
                    ElseIf rdbRTF.Checked Then
                        oReport.sViewOption = "RTF"
                    ElseIf rdbExport.Checked Then
                        oReport.sViewOption = "EXPORT"
                    End If
                    'Set report object path
                    oReport.ReportPath = ViewState("ReportPath")
                    Try
                        ' When no search table is held, the found-set keys saved on the report row
                        ' (IsCustom = 3) are used to rebuild one. Quotes in the report id are
                        ' doubled so the id stays a single SQL string literal.
                        If dt_CurrentSearchtable Is Nothing OrElse dt_CurrentSearchtable.Rows.Count < 1 Then
                            Dim sSql As String = "SELECT foundset_pks FROM report WHERE report_id = '" & Replace(CStr(Session("Reports_report_id")), "'", "''") & "' and isnull(IsCustom, 0)=3;"
                            Dim foundSetPKs As String = gf_ExecuteQueryScalar(sSql, Session("cnGlobal"))
                            If Not String.IsNullOrEmpty(foundSetPKs) Then
                                dt_CurrentSearchtable = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), foundSetPKs)
                            End If
                        End If
                    Catch ex As Exception
                        ' A failure here is only shown as an alert; the run goes on without a
                        ' found set.
                        Alert.Show(ex.Message)
                    End Try
                    '----------------------
                    ' Start Codition for Use Current Foundset
                    '-------------------
                    Dim sFoundSetPKs As String = ""
                    Dim sBaseTable As String = ""
                    ' The found set applies only when the checkbox is ticked and the search table
                    ' has rows; otherwise sFoundSetPKs stays empty.
                    If chkUseCurrentFoundSet.Checked AndAlso Not dt_CurrentSearchtable Is Nothing AndAlso dt_CurrentSearchtable.Rows.Count > 0 Then
                        Dim columnObj As New FoundSetIds
                        If Not (Session("CurrentReportCenterSession") Is Nothing) Then
                            Dim searchpageinfo As New ArrayList()
                            ' Element 2 of the report center session list is taken as the base
                            ' table name; a shorter list leaves sBaseTable empty, which selects
                            ' the first-column branch below.
                            searchpageinfo = Session("CurrentReportCenterSession")
                            If searchpageinfo.Count > 2 Then sBaseTable = searchpageinfo(2)
                        Else
                            Dim sBaseTableSQL As String = "SELECT base_table_name FROM report WHERE report_id = '" & Replace(CStr(Session("Reports_report_id")), "'", "''") & "'"
                            sBaseTable = gf_ExecuteQueryScalar(sBaseTableSQL, Session("cnGlobal"))
                        End If

                        If sBaseTable = "event" Then
                            ' If the search table lacks the expected id column, IndexOf returns
                            ' -1, indexing the columns throws, and the outer Catch shows the
                            ' message.
                            Dim event_Colindex As Integer = dt_CurrentSearchtable.Columns.IndexOf("event_id")
                            columnObj.sColumnName = dt_CurrentSearchtable.Columns(event_Colindex).Caption
                            sFoundSetPKs = String.Join(",", dt_CurrentSearchtable.AsEnumerable().Select(AddressOf columnObj.event_ID).ToArray)
                        ElseIf sBaseTable = "Document" Then
                            Dim dcmt_Colindex As Integer = dt_CurrentSearchtable.Columns.IndexOf("document_id")
                            columnObj.sColumnName = dt_CurrentSearchtable.Columns(dcmt_Colindex).Caption
                            sFoundSetPKs = String.Join(",", dt_CurrentSearchtable.AsEnumerable().Select(AddressOf columnObj.document_ID).ToArray)
                        ElseIf sBaseTable = "submittal" Then
                            Dim submittal_id = dt_CurrentSearchtable.Columns.IndexOf("submittal_id")
                            columnObj.sColumnName = dt_CurrentSearchtable.Columns(submittal_id).Caption
                            sFoundSetPKs = String.Join(",", dt_CurrentSearchtable.AsEnumerable().Select(AddressOf columnObj.submittal_id).ToArray)
                        ElseIf sBaseTable = "rfi" Then
                            Dim rfi_id = dt_CurrentSearchtable.Columns.IndexOf("rfi_id")
                            columnObj.sColumnName = dt_CurrentSearchtable.Columns(rfi_id).Caption
                            sFoundSetPKs = String.Join(",", dt_CurrentSearchtable.AsEnumerable().Select(AddressOf columnObj.nrfi_id).ToArray)
                        ElseIf sBaseTable = "note" Then
                            Dim note_Colindex As Integer = dt_CurrentSearchtable.Columns.IndexOf("note_id")
                            columnObj.sColumnName = dt_CurrentSearchtable.Columns(note_Colindex).Caption
                            sFoundSetPKs = String.Join(",", dt_CurrentSearchtable.AsEnumerable().Select(AddressOf columnObj.note_id).ToArray)
                        Else
                            ' For any other base table, the first column of the search table is
                            ' taken as the primary key.
                            columnObj.sColumnName = dt_CurrentSearchtable.Columns(0).Caption
                            sFoundSetPKs = String.Join(",", dt_CurrentSearchtable.AsEnumerable().Select(AddressOf columnObj.tPrimaryIDColumn).ToArray)
                        End If

                        If sFoundSetPKs <> "" Then
                            Dim sColumnName As String = Me.ViewState("sColumnName")
                            ' The id list is wrapped with the report's first column name from
                            ' ViewState, so ids 5 and 7 give "<column> IN (5,7)", usable both as a
                            ' RowFilter and as text to take ids from.
                            sFoundSetPKs = sColumnName & " IN (" & sFoundSetPKs & ")"
                        End If

                    End If

                    If sFoundSetPKs <> "" Then
                        ' A non-empty found set of at most 250,000 pieces jumps to label 1 and
                        ' skips the whole-table count. Splitting "col IN (5,7)" on commas gives 2
                        ' pieces, one per id.
                        If sFoundSetPKs.Split(",").Count <= 250000 Then GoTo 1
                    End If

                    ' Only an empty found set (which splits into one piece) or one above 250,000
                    ' reaches this test; the empty case goes on to the table count.
                    If sFoundSetPKs.Split(",").Count > 250000 Then
                        Alert.Show("You Search criteria contains more than 250,000 records. Report cannot be processed. Please modify your search criteria.")
                        Exit Sub
                    End If
                    sBaseTable = gf_ExecuteQueryScalar("SELECT base_table_name FROM report WHERE report_id = '" & Replace(CStr(Session("Reports_report_id")), "'", "''") & "'", Session("cnGlobal"))

                    Dim intRowCount As Integer = 0

                    ' Without a found set, the whole base table is counted, and runs over 250,000
                    ' rows are refused. sBaseTable is reused to hold the count returned as text.
                    sBaseTable = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM " & sBaseTable, Session("cnGlobal"))
                    ' An empty result counts as 0 rows, so the run is allowed.
                    intRowCount = IIf(sBaseTable <> "", sBaseTable, 0)
                    If intRowCount > 250000 Then
                        Alert.Show("Report cannot be processed as you have not applied any search criteria.Please select some search criteria to run this report.")
                        Exit Sub
                    End If

1:                  If Me.fp_IsSQLFliterReady = True Then
                        '************Multiple Data Table Load *********************
                        Try
                            Dim oSQL As New SQLNative
                            Dim dsFoundset As New Data.DataSet
                            Dim sSQLStatement As String

                            sSQLStatement = Context.Session("Report_sql_query")
                            If sFoundSetPKs <> "" Then
                                ' Removing the text TEID, the parentheses and IN leaves just the
                                ' ids; "TEID IN (5,7)" becomes "  5,7".
                                Dim strCheck As String = sFoundSetPKs.Replace("TEID", "").Replace("(", "").Replace(")", "").Replace("IN", "")
                                ' At most 20,000 ids go into each query. The stored statement is
                                ' extended with "AND te.time_expense_id IN (...)", so it must
                                ' already have a WHERE clause and a te alias.
                                Dim strFoundsetCSV2 As String = String.Join(",", strCheck.Split(",").Take(20000))
                                dsFoundset = oSQL.ExecuteSqlDataSet(sSQLStatement & " AND  te.time_expense_id IN (" & strFoundsetCSV2 & ")", "ReportDS")
                                ' Removing the batch text leaves the other ids, led by a comma.
                                ' For ids 1,2,3 in batches of two, "  1,2,3" becomes ",3", and
                                ' after the next batch "", which splits into one piece and ends
                                ' the loop.
                                strCheck = strCheck.Replace(strFoundsetCSV2, "")
                                Dim intCount = strCheck.Split(",").Count
                                While intCount > 1
                                    If strCheck.StartsWith(",") Then strCheck = strCheck.Remove(0, 1)
                                    strFoundsetCSV2 = String.Join(",", strCheck.Split(",").Take(20000))
                                    Dim ds2ndTable As Data.DataTable = gf_GetDataTable(sSQLStatement & " AND  te.time_expense_id IN (" & strFoundsetCSV2 & ")")
                                    ' Each later batch is merged into the first table, so the rows
                                    ' end up in a single table for the DataView.
                                    dsFoundset.Tables(0).Merge(ds2ndTable)
                                    strCheck = strCheck.Replace(strFoundsetCSV2, "")
                                    intCount = strCheck.Split(",").Count
                                End While


                            Else
                                ' Without a found set, the full statement, without the TOP 1
                                ' prefix, is run.
                                dsFoundset = oSQL.ExecuteSqlDataSet(sSQLStatement, "ReportDS")
                            End If
                            oSQL = Nothing
                            Session("ReportDS") = dsFoundset
                            dsFoundset.Dispose()

                        Catch ex As Exception
                            Session("ReportDS") = Nothing
                            Alert.Show(ex.Message)
                            ' Unlike the first load, a failure here ends the click at once.
                            Exit Sub

                        End Try

                    End If


                    '-------------------------------------
                    ' Sort dataview by chosen criteria
                    '-------------------------------------

                    Dim dv_ReportDS As New DataView(CType(Session("ReportDS"), DataSet).Tables(0))
                    ' fp_CreateSortBy turns the comma-terminated list into the DataView sort text.
                    If sSort <> "" Then dv_ReportDS.Sort = fp_CreateSortBy(sSort)

                    '-------------------------------------
                    ' Filter dataview by chosen criteria
                    '-------------------------------------
                    If sAddress <> "" Then
                        If sFoundSetPKs <> "" Then
                            ' Found-set and address conditions are joined with AND, so a row must
                            ' meet both.
                            dv_ReportDS.RowFilter = sFoundSetPKs & " AND (" & fp_CreateAddressToUse(sAddress) & ")" 'Combine two rowsfilter(FoundsetPK, AddressToUse)
                        ElseIf sFoundSetPKs = "" AndAlso chkUseCurrentFoundSet.Checked = True Then
                            Dim sColumnName As String = dv_ReportDS.Table.Columns(0).Caption
                            ' When the found set was asked for but yields no ids, "IN ('')" keeps
                            ' only rows whose first column is empty text, so the found set still
                            ' limits the result.
                            sFoundSetPKs = sColumnName & " IN ('')"
                            dv_ReportDS.RowFilter = sFoundSetPKs & " AND (" & fp_CreateAddressToUse(sAddress) & ")" 'Combine two rowsfilter(FoundsetPK, AddressToUse)
                        Else
                            dv_ReportDS.RowFilter = fp_CreateAddressToUse(sAddress)
                        End If
                    ElseIf sFoundSetPKs <> "" Then
                        ' With the SQL filter ready, the ids were already applied in the reload
                        ' query, so no RowFilter is set.
                        If Me.fp_IsSQLFliterReady = False Then
                            dv_ReportDS.RowFilter = sFoundSetPKs
                        End If
                    ElseIf sFoundSetPKs = "" AndAlso chkUseCurrentFoundSet.Checked = True Then
                        Dim sColumnName As String = dv_ReportDS.Table.Columns(0).Caption
                        ' For an Int32 first column the literal '0' is converted to a number, so
                        ' only rows with id 0 pass; other types compare against empty text.
                        If dv_ReportDS.Table.Columns(0).DataType Is GetType(System.Int32) Then
                            sFoundSetPKs = sColumnName & " IN ('" & 0 & "')"
                        Else
                            sFoundSetPKs = sColumnName & " IN ('')"
                        End If
                        dv_ReportDS.RowFilter = sFoundSetPKs
                    End If

                    '----------------
                    'Assign view report
                    '-------------------
                    oReport.dsViewReport = dv_ReportDS

                    Dim sProjectFoundset As String = ""
                    If chkUseCurrentFoundSet.Checked = True Then
                        If Session("CurrentReportCenterSession") IsNot Nothing Then
                            Dim searchpageinfo As New ArrayList()
                            searchpageinfo = Session("CurrentReportCenterSession")
                            ' Element 2 of the same session list used for the base table above is
                            ' passed to Load_report as the project found set.
                            If searchpageinfo.Count > 2 Then sProjectFoundset = searchpageinfo(2)
                        End If
                    End If

                    ' Both arrays have slots 0 and 1. iParamterCount tells Load_report how many
                    ' are filled, and it stays 0 when a case leaves early through Exit Select.
                    Dim gsParameters(1), gsValues(1) As String
                    Dim iParamterCount As Int16 = 0
                    Select Case tvStandardReports.SelectedNode.Value
                        Case "00000001-0000-0000-0000-000000000000", "00000113-0000-0000-0000-000000000000", "00000114-0000-0000-0000-000000000000", "00000105-0000-0000-0000-000000000000" 'Collection Report
                            Dim cvtDate As String
                            If txtASOFDate.Text <> "" Then
                                ' The parsed date is stored in a String through implicit
                                ' conversion, so its text follows the current culture before being
                                ' quoted.
                                cvtDate = Date.Parse(txtASOFDate.Text)
                            Else
                                cvtDate = Date.Parse(DateTime.Now.Date)
                            End If
                            gsParameters(0) = "ASOFDate"
                            gsValues(0) = """" & cvtDate & """"
                            gsParameters(1) = "SHOWADDITIONAL"
                            ' The Boolean is stored as its text, True or False.
                            gsValues(1) = chkShowHide.Checked
                            iParamterCount = 2
                        Case "00000008-0000-0000-0000-000000000000", "00000017-0000-0000-0000-000000000000" 'AR Detail and Expense Detail Report
                            gsParameters(0) = "SHOWADDITIONAL"
                            gsValues(0) = chkShowHide.Checked
                            iParamterCount = 1
                        Case "00000078-0000-0000-0000-000000000000", "00000116-0000-0000-0000-000000000000" 'Proforma Cashflow report
                            ' With no from date, no date parameters are passed and the arrays stay
                            ' allocated but unused.
                            If IsNothing(drsstart_date_ft.FromDate) Then Exit Select
                            Dim fromDate As Date = CType(drsstart_date_ft.FromDate, DateTime)
                            Dim toDate As Date = CType(drsstart_date_ft.ToDate, DateTime)

                            gsParameters(0) = "TranDateFrom"
                            ' Dates are written in formula form "Date(year, month, day)" from
                            ' their parts, so the text does not depend on culture.
                            gsValues(0) = "Date(" & fromDate.Year & ", " & fromDate.Month & ", " & fromDate.Day & ")"
                            gsParameters(1) = "TranDateTo"
                            gsValues(1) = "Date(" & toDate.Year & ", " & toDate.Month & ", " & toDate.Day & ")"
                            iParamterCount = 2

                        Case "00000092-0000-0000-0000-000000000000" 'Project Schedule Summary Report
                            If IsNothing(drsstart_date_ft.FromDate) Then Exit Select
                            Dim fromDate As Date = CType(drsstart_date_ft.FromDate, DateTime)
                            Dim toDate As Date = CType(drsstart_date_ft.ToDate, DateTime)

                            gsParameters(0) = "StartDate"
                            gsValues(0) = "Date(" & fromDate.Year & ", " & fromDate.Month & ", " & fromDate.Day & ")"
                            gsParameters(1) = "EndDate"
                            gsValues(1) = "Date(" & toDate.Year & ", " & toDate.Month & ", " & toDate.Day & ")"
                            iParamterCount = 2

                        Case Else
                            ' Reports not listed above receive no parameter arrays at all.
                            gsParameters = Nothing
                            gsValues = Nothing
                    End Select

                    Dim bsortOrder As Boolean = False
                    Dim sSkip As String
                    ' The value is upper-cased so ids containing letters, such as 0000001D, match
                    ' the upper-case case labels.
                    Select Case tvStandardReports.SelectedNode.Value.ToUpper
                        Case "00000001-0000-0000-0000-000000000000", "00000113-0000-0000-0000-000000000000", "00000114-0000-0000-0000-000000000000"
                            Dim dDate As Date
                            If txtASOFDate.Text <> "" Then
                                dDate = Date.Parse(txtASOFDate.Text)
                            Else
                                dDate = Date.Parse(DateTime.Now.Date)
                            End If
                            bsortOrder = True
                            ' With a project status other than Active or InActive, the formula
                            ' keeps rows invoiced by the as-of date and still unpaid, or paid by
                            ' that date. Otherwise a condition on STATUS equal to the chosen
                            ' status is added.
                            If Not (Trim(ddProjectStatus.SelectedItem.ToString()) = "Active") And Not (Trim(ddProjectStatus.SelectedItem.ToString()) = "InActive") Then
                                sSkip = "((({Report_DataTable.INVDATE} <=Date(" & dDate.Year & ", " & dDate.Month & ", " & dDate.Day & ") AND IsNUll({Report_DataTable.PAYDATE})) OR " & " (({Report_DataTable.PAYDATE} <=Date(" & dDate.Year & ", " & dDate.Month & ", " & dDate.Day & ")))))"
                            Else
                                sSkip = "((({Report_DataTable.INVDATE} <=Date(" & dDate.Year & ", " & dDate.Month & ", " & dDate.Day & ") AND IsNUll({Report_DataTable.PAYDATE})) OR " & " (({Report_DataTable.PAYDATE} <=Date(" & dDate.Year & ", " & dDate.Month & ", " & dDate.Day & "))))"
                                sSkip = sSkip & " AND ({Report_DataTable.STATUS} = """ & Trim(ddProjectStatus.SelectedItem.ToString()) & """))"
                            End If
                        Case "00000105-0000-0000-0000-000000000000" 'Aging Schedule Report 5
                            Dim dDate As Date
                            If txtASOFDate.Text <> "" Then
                                dDate = Date.Parse(txtASOFDate.Text)
                            Else
                                dDate = Date.Parse(DateTime.Now.Date)
                            End If
                            bsortOrder = True
                            ' The aging schedule keeps only slips dated on or before the as-of
                            ' date.
                            sSkip = "({Report_DataTable.SLIPDATE} <=Date(" & dDate.Year & ", " & dDate.Month & ", " & dDate.Day & "))"
                        Case "00000002-0000-0000-0000-000000000000", "00000003-0000-0000-0000-000000000000", "00000004-0000-0000-0000-000000000000", "00000005-0000-0000-0000-000000000000", "00000006-0000-0000-0000-000000000000", "00000088-0000-0000-0000-000000000000", "00000007-0000-0000-0000-000000000000",
                             "00000089-0000-0000-0000-000000000000", "00000090-0000-0000-0000-000000000000", "00000091-0000-0000-0000-000000000000", "00000092-0000-0000-0000-000000000000", "00000009-0000-0000-0000-000000000000", "00000008-0000-0000-0000-000000000000", "00000118-0000-0000-0000-000000000000"
                            ' These reports are filtered only by an Active or InActive status; for
                            ' any other status, sSkip stays Nothing and bsortOrder stays False.
                            If (Trim(ddProjectStatus.SelectedItem.ToString()) = "Active") Or (Trim(ddProjectStatus.SelectedItem.ToString()) = "InActive") Then
                                sSkip = "({Report_DataTable.STATUS}=""" & Trim(ddProjectStatus.SelectedItem.ToString()) & """)"
                                bsortOrder = True
                                Exit Select
                            End If
                        Case "0000001D-0000-0000-0000-000000000000", "00000115-0000-0000-0000-000000000000"  'Time Period Expense Report Time Period Expense Report by Cost Code
                            ' The invoice date range applies only when a from date is given;
                            ' otherwise no selection formula is passed.
                            If IsNothing(drsstart_date_ft.FromDate) Then
                                sSkip = Nothing
                            Else
                                Dim fromDate As Date = CType(drsstart_date_ft.FromDate, DateTime)
                                Dim toDate As Date = CType(drsstart_date_ft.ToDate, DateTime)

                                sSkip = "({Report_DataTable.INVDATE} >= Date(" & fromDate.Year & ", " & fromDate.Month & ", " & fromDate.Day & ")"
                                sSkip &= " AND {Report_DataTable.INVDATE} <= Date(" & toDate.Year & ", " & toDate.Month & ", " & toDate.Day & "))"
                            End If
                        Case Else
                            sSkip = Nothing

                    End Select

                    'Load Report with dataview
                    oReport.Load_report(sSkip, iParamterCount, gsParameters, gsValues, bsortOrder, sFirstSort, False, sProjectFoundset, "")


                    ' Create session object of crystal report control
                    Dim sReportSessionName As String = "ReportDocument_"
                    ' The session key carries the custom report's sixth grid cell or the tree node
                    ' text, so different reports use different keys.
                    If ViewState("CustomReportSelected") = True Then
                        sReportSessionName &= gridCustomReports.SelectedItem.Cells(5).Text
                    Else
                        sReportSessionName &= tvStandardReports.SelectedNode.Text
                    End If


                    ' The loaded report document is kept under that key so ReportView.aspx can
                    ' read it, with the key passed URL-encoded in the query string.
                    Session(sReportSessionName) = oReport.RptDoc_view_report
                    Session("ViewOption") = oReport.sViewOption
                    'Register javascript code to open new window

                    If Not Session(sReportSessionName) Is Nothing Then
                        ' The script opens the viewer in a new 900 by 800 window once the page
                        ' renders; nothing opens when the document is Nothing.
                        Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", "<script language=Javascript>" & _
                                         "window.open('ReportView.aspx?SessionName=" & Server.UrlEncode(sReportSessionName) & "','_blank'," & _
                                         "'status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');" & _
                                  "</script>")


                    End If

                Else

                    ' A missing report file stops here, but the view option below is still saved.
                    Alert.Show("Could not locate the report file ")
                End If
                ' The view option is stored per standard report id and user, under a key such as
                ' "<node value>_<user id>".
                gf_WriteSettings(tvStandardReports.SelectedNode.Value & "_" & Session("gs_user_id"), "REPORTVIEWOPTION", oReport.sViewOption)

            Catch ex As Exception
                ' Any failure while building the report is shown as an alert, and no viewer window
                ' is opened.
                Alert.Show(ex.Message)

            End Try

        End If

    End Sub


#End Region

    End Class
