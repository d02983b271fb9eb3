' Fills the report options panel when a report is chosen, and opens the matching search window on
' request. fp_fillControls loads the report row, stores its id in Session("Reports_report_id")
' and, for custom selections, the parent id in Session("Reports_Parent_report_id"). It then calls
' helpers that each resolve the report name again and show, hide or fill controls by that name.
' The helpers read those session keys, so fp_fillControls must store them first. btnSearch_Click
' also depends on an earlier fp_fillControls call having stored the report id.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient

Partial Public Class Reports
    Inherits Page

    ''' <summary>
    ''' Looks up the base table of the current report and maps it to a search page, compared
    ''' case-insensitively, then opens that page in a popup. For example, a base table of "Invoice"
    ''' becomes "INVOICE" and opens BillingSearch.aspx.
    ''' </summary>
    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click

        Dim i As Integer = 0

        Dim lsMainTable As String
        Dim lsSql As String

        ' Single quotes in the id are doubled so it stays inside the SQL string literal; the id
        ' comes from Session("Reports_report_id"), which fp_fillControls sets.
        lsSql = "SELECT base_table_name from report where report_id = '" & Replace(CStr(Session("Reports_report_id")), "'", "''") & "'"
        lsMainTable = gf_ExecuteQueryScalar(lsSql, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

        Dim lsPage As String = ""
        Select Case lsMainTable.ToUpper
            Case "CONTACT"
                lsPage = "../Search/contactsearch.aspx"
            Case "DOCUMENT"
                lsPage = "../Search/DocumentsSearch.aspx"
            Case "DRAWING"
                lsPage = "../Search/DrawingSearch.aspx"
            Case "EVENT"
                lsPage = "../Search/CalendarEventSearch.aspx"
            Case "INVOICE"
                lsPage = "../Search/BillingSearch.aspx"
            Case "NOTE"
                lsPage = "../Search/NotesSearch.aspx"
            Case "PROJECT"
                lsPage = "../Search/ProjectSearch.aspx"
            Case "SUBMITTAL"
                lsPage = "../Search/SubmittalsSearch.aspx"
            Case "TIME_EXPENSE"
                lsPage = "../Search/TimeSearch.aspx"
            Case "TRANSACTION"
                lsPage = "../Search/TransactionSearch.aspx"
            Case "TASK"
                lsPage = "../Search/ChecklistTaskSearch.aspx"
            Case "RFI"
                lsPage = "../Search/RFISearch.aspx"
            ' A table with no search page shows an alert and returns before the flag below is set,
            ' so no window opens and gb_RequestFromReportCenter keeps its previous value.
            Case Else
                Alert.Show("Search not available")
                Exit Sub
        End Select

        ' Set only once a search page has been found, and before the popup script is registered.
        Search.gb_RequestFromReportCenter = True
        ' The block is registered under the Reports type with the key "MyWin", so one copy is
        ' emitted per response. The window name 'Search' makes repeated clicks reuse the same
        ' browser window.
        Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", "<script language=Javascript> window.open('" & lsPage & "','Search','status=0,top=20,left=70,toolbar=0,height=850,scrollbars=1,resizable=1, width=1050');</script>")
    End Sub
    ''' <summary>
    ''' Resets the found-set state, then loads the report row for pReportID. It fills the
    ''' description, and calls the visibility helpers in a fixed order. Last, it picks the .rpt path
    ''' and the default output format from the saved per-user setting.
    ''' </summary>
    Protected Sub fp_fillControls(ByVal pReportID As String)
        Dim lsSql As String
        Dim ldr As DataRow
        Dim ldt As DataTable
        Dim lscnGlobal As SqlConnection

        'reset datatable
        Session("CurrentReportCenterSession") = Nothing
        ' Clears the previous report's search table, its name and the record count, so a new
        ' selection never shows an old found set.
        dt_CurrentSearchtable = Nothing
        fstrSearchTableName = String.Empty
        lblRecordCount.Text = "0 Records found"

        ' Category nodes hide the bottom options panel; real reports show it.
        If report.fp_IsCategory(pReportID) = True Then
            divBottom.Style.Add("display", "none")
        Else
            divBottom.Style.Add("display", "block")
        End If

        ' Stored before any helper runs, because every helper below reads this key.
        Session.Item("Reports_report_id") = pReportID

        lsSql = "SELECT * " & _
           "FROM report " & _
           "WHERE report_id = '" & Replace(pReportID, "'", "''") & "';"

        lscnGlobal = CType(HttpContext.Current.Session("cnGlobal"), SqlConnection)

        ' If no table or no row comes back, the controls keep the reset values set above.
        ldt = gf_GetDataTable2(lscnGlobal, lsSql)

        If Not ldt Is Nothing Then
            If ldt.Rows.Count > 0 Then
                'REPORT
                ldr = ldt.Rows(0)
                ' Appending "" turns a DBNull description into an empty string.
                txtDescription.Text = ldr("description") & ""
                ' The same replacement is applied to the shown text and the hidden old value. That
                ' keeps the two equal until the user edits the description.
                txtDescription.Text = txtDescription.Text.Replace("ElriTec", Session("ProductMode"))
                hiddenDescriptionOldValue.Value = ldr("description") & ""
                hiddenDescriptionOldValue.Value = hiddenDescriptionOldValue.Value.Replace("ElriTec", Session("ProductMode"))

                ' For a custom report, the parent id is stored here, before the helpers run,
                ' because they resolve the report name from the parent.
                If Me.ViewState("CustomReportSelected") = True Then
                    Session("Reports_Parent_report_id") = ldr("parent_id")
                End If

                ' Unchecked by default; only custom selections restore the saved value further
                ' down.
                chkUseCurrentFoundSet.Checked = False

                lblReportName.Text = report.GetReportName(Session("Reports_report_id").ToString)

                'visibility depends on report
                fp_AsOfDate()

                ' Each helper resolves the report name itself, so the call order only matters
                ' where one helper's output is used by another.
                fp_SelectSort()
                fp_SelectAddressToUse()
                fp_SelectddOne()
                fp_SelectddTwo()
                ' The parent id is passed so the checkbox label can depend on the report this one
                ' derives from.
                fp_ChangeCheckBoxlbl(ldr("parent_id").ToString)
                fp_ProjectStatus()
                fp_SelectGeneralDateRange()

                ' Custom selections restore the saved found-set flag and size. For example, a
                ' foundset_size of 25 shows "25 Records found".
                If Me.ViewState("CustomReportSelected") = True Then
                    chkUseCurrentFoundSet.Checked = ldr("foundset_use")
                    lblRecordCount.Text = ldr("foundset_size") & " Records found"
                End If

                If Not ldr("sql_query") Is Nothing Then

                    ' The report path is only computed for standard selections; a custom selection
                    ' keeps the ReportPath already in ViewState.
                    If Me.ViewState("CustomReportSelected") = False Then
                        ' IsCustom = 1 chooses a custom layout. In HOST mode the file is read from
                        ' the upload path, the DBID folder and "Custom Reports\". Otherwise it is
                        ' read from ../Reports/Custom/.
                        If Not IsDBNull(ldr("IsCustom")) AndAlso ldr("IsCustom") = 1 Then
                            If HttpContext.Current.Session("Mode") = "HOST" Then
                                Session("isCustomReport") = True
                                Me.ViewState("ReportPath") = HttpContext.Current.Session("UPLOADPATH") + Session("DBID") + "\" + "Custom Reports\" & ldr("name") & ".rpt"
                            Else
                                Session("isCustomReport") = False
                                Me.ViewState("ReportPath") = "../Reports/Custom/" & ldr("name") & ".rpt"
                            End If
                        Else
                            Session("isCustomReport") = False
                            ' Standard reports resolve to ../Reports/<name>.rpt. For example, a
                            ' name of "Payroll" gives "../Reports/Payroll.rpt".
                            Me.ViewState("ReportPath") = "../Reports/" & ldr("name") & ".rpt"
                        End If
                    End If

                    ' Keeps the report's stored query in session for the code that runs the report
                    ' later.
                    Session.Item("Report_sql_query") = ldr("sql_query")

                    ' For these five report node values only the viewer option stays enabled. PDF,
                    ' RTF and Export are turned off.
                    If tvStandardReports.SelectedNode.Value = "00000092-0000-0000-0000-000000000000" Or tvStandardReports.SelectedNode.Value = "00000093-0000-0000-0000-000000000000" Or tvStandardReports.SelectedNode.Value = "00000099-0000-0000-0000-000000000000" Or tvStandardReports.SelectedNode.Value = "00000100-0000-0000-0000-000000000000" Or tvStandardReports.SelectedNode.Value = "00000101-0000-0000-0000-000000000000" Then
                        rdbPDF.Enabled = False
                        rdbRTF.Enabled = False
                        rdbExport.Enabled = False
                    Else
                        rdbPDF.Enabled = True
                        rdbRTF.Enabled = True
                        rdbExport.Enabled = True
                    End If

                    Dim lsReportOption As String
                    ' The setting key joins the node value, "_" and the user id, so the saved view
                    ' option is per report and per user, with "" as the default.
                    lsReportOption = gf_GetSettings(tvStandardReports.SelectedNode.Value.ToString + "_" & Session("gs_user_id"), "REPORTVIEWOPTION", "", "String")
                    Select Case lsReportOption.ToUpper
                        Case "PDF"
                            rdbPDF.Checked = True
                            rdbViewer.Checked = False
                            rdbRTF.Checked = False
                            rdbExport.Checked = False
                        Case "VIEWER"
                            rdbPDF.Checked = False
                            rdbViewer.Checked = True
                            rdbRTF.Checked = False
                            rdbExport.Checked = False
                        Case "RTF"
                            rdbPDF.Checked = False
                            rdbViewer.Checked = False
                            rdbRTF.Checked = True
                            rdbExport.Checked = False
                        Case "EXPORT"
                            rdbPDF.Checked = False
                            rdbViewer.Checked = False
                            rdbRTF.Checked = False
                            rdbExport.Checked = True
                        ' Any unrecognised value, including the empty default, falls back to the
                        ' viewer.
                        Case Else
                            rdbPDF.Checked = False
                            rdbViewer.Checked = True
                            rdbRTF.Checked = False
                            rdbExport.Checked = False
                    End Select

                End If

            End If
        End If

        ' Disposed after all fields have been copied into controls and session.
        If Not ldt Is Nothing Then ldt.Dispose()
        ldr = Nothing
    End Sub

    ''' <summary>
    ''' Shows the As-Of date box only for four named reports. For a custom selection it fills the
    ''' box from the saved embedded_eval value; for a standard report it clears it.
    ''' </summary>
    Private Sub fp_AsOfDate()
        Dim ldrSQL As SqlDataReader
        Dim rstrReportName As String = ""
        Dim lsSql As String

        lsSql = "SELECT embedded_eval " & _
                "FROM report " & _
                "WHERE report_id = '" & Session("Reports_report_id").ToString.Replace("'", "''") & "'"

        ' The reader is only opened for custom selections. The same condition guards its use and
        ' its Close at the end.
        If Me.ViewState("CustomReportSelected") = True Then
            Dim lSQL As New SQLNative
            ldrSQL = lSQL.ExecuteSqlReader(lsSql)
            ' Read moves to the first row; the HasRows check below guards reading embedded_eval
            ' when the query returned nothing.
            ldrSQL.Read()
        End If

        If Me.ViewState("CustomReportSelected") = True Then
            ' Custom reports take the name of their parent, so they get the same controls as the
            ' report they are based on.
            rstrReportName = report.GetReportName(Session("Reports_Parent_report_id").ToString)
        Else
            rstrReportName = report.GetReportName(Session("Reports_report_id").ToString)
        End If

        Select Case rstrReportName
            Case "Accounts Receivable Report", "Accounts Receivable 8 Steps", "Accounts Receivable Detail", "Time Card Bi-Weekly"
                If Me.ViewState("CustomReportSelected") = True Then
                    If ldrSQL.HasRows Then
                        txtASOFDate.Text = ldrSQL("embedded_eval").ToString
                    End If
                Else
                    ' Standard reports start with an empty As-Of date on every selection.
                    txtASOFDate.Text = ""
                End If
                txtASOFDate.Visible = True
                lblAsOf.Visible = True
            Case Else
                txtASOFDate.Visible = False
                lblAsOf.Visible = False
        End Select

        If Me.ViewState("CustomReportSelected") = True Then
            ldrSQL.Close()
        End If
    End Sub

    ''' <summary>
    ''' Offers a Detail/Summary choice for the listed reports. Every other report calls fp_FillddOne
    ''' with False and an array that was never assigned.
    ''' </summary>
    Private Function fp_SelectddOne()
        Dim rstrReportName As String
        Dim lstrarrOptions() As String

        If Me.ViewState("CustomReportSelected") = True Then
            rstrReportName = report.GetReportName(Session("Reports_Parent_report_id").ToString)
        Else
            rstrReportName = report.GetReportName(Session("Reports_report_id").ToString)
        End If

        Select Case rstrReportName
            Case "Expense Card Report", "Payroll", "Periodic Totals", "Project Slip Report", "Slip Report", "Slip Report with Cost", "Time Card Profitability Report", "Time Card Report", "Budget Hours", "Budget vs Actual", "Budgeted vs Invoiced", "Profitability - Accrued", "Billing Summary", "Project Billing Summary", "Retainer Report", "Events and To Do Items", "Profitability - Accrued With Expenses", "Profitability - Cash With Expenses"
                'both
                ReDim lstrarrOptions(1)
                lstrarrOptions(0) = "Detail"
                lstrarrOptions(1) = "Summary"

                fp_FillddOne(lstrarrOptions, True)
            Case Else
                fp_FillddOne(lstrarrOptions, False)
        End Select
    End Function

    ''' <summary>
    ''' Builds the period grouping list for the second dropdown by report name. Time and expense
    ''' reports get four periods, Payroll gets two, and billing-type reports get None or Monthly.
    ''' All other reports pass False with an unassigned array.
    ''' </summary>
    Private Function fp_SelectddTwo()
        Dim rstrReportName As String
        Dim lstrarrOptions() As String

        If Me.ViewState("CustomReportSelected") = True Then
            rstrReportName = report.GetReportName(Session("Reports_Parent_report_id").ToString)
        Else
            rstrReportName = report.GetReportName(Session("Reports_report_id").ToString)
        End If

        Select Case rstrReportName
            Case "Expense Card Report", "Periodic Totals", "Project Slip Report", "Slip Report", "Slip Report with Cost", "Time Card Profitability Report", "Time Card Report", "Slip Report with Notes"
                ' An upper bound of 3 gives four elements, indices 0 to 3.
                ReDim lstrarrOptions(3)
                lstrarrOptions(0) = "Daily"
                lstrarrOptions(1) = "Weekly"
                lstrarrOptions(2) = "Monthly"
                lstrarrOptions(3) = "Only Summary Totals"

                fp_FillddTwo(lstrarrOptions, True)
            ' Payroll has no Daily or Monthly grouping, only Weekly or summary totals.
            Case "Payroll"
                ReDim lstrarrOptions(1)
                lstrarrOptions(0) = "Weekly"
                lstrarrOptions(1) = "Only Summary Totals"

                fp_FillddTwo(lstrarrOptions, True)
            ' These three reports use the same None/Monthly list that fp_SelectSort offers as
            ' None/Date sorting.
            Case "Detail Bill Report", "Payments", "Transactions"
                ReDim lstrarrOptions(1)
                lstrarrOptions(0) = "None"
                lstrarrOptions(1) = "Monthly"

                fp_FillddTwo(lstrarrOptions, True)
            Case Else
                fp_FillddTwo(lstrarrOptions, False)
        End Select
    End Function

    ''' <summary>
    ''' Chooses the sort fields per report. Most reports fill the sort dropdown with True and pass
    ''' the same list to the multi-select with nothing preselected and False. The time and expense
    ''' group instead enables the multi-select, with Project Name and Project No preselected, and
    ''' passes False to the dropdown.
    ''' </summary>
    Private Function fp_SelectSort()

        Dim lstrarrOptions() As String
        Dim lstrarrSelectedOptions() As String
        Dim li() As Integer
        Dim rstrReportName As String

        ' Set to Nothing so cases that never build a preselected list pass Nothing explicitly.
        li = Nothing
        lstrarrSelectedOptions = Nothing
        rstrReportName = ""

        If Me.ViewState("CustomReportSelected") = True Then
            rstrReportName = report.GetReportName(Session("Reports_Parent_report_id").ToString)
        Else
            rstrReportName = report.GetReportName(Session("Reports_report_id").ToString)
        End If

        Select Case rstrReportName
            ' Billing and receivables reports share the six project-based sort fields.
            Case "Billing Summary", "Project Billing Summary", "Accounts Receivable Report", "Accounts Receivable Detail", "Accounts Receivable 8 Steps"
                ReDim lstrarrOptions(5)
                lstrarrOptions(0) = "Project No"
                lstrarrOptions(1) = "Project Name"
                lstrarrOptions(2) = "Project Type"
                lstrarrOptions(3) = "Principal"
                lstrarrOptions(4) = "Client"
                lstrarrOptions(5) = "Project Leader"
                fp_FillddSort(lstrarrOptions, True)
                fp_FillMultiSelectOptions(lstrarrOptions, lstrarrSelectedOptions, False)


            Case "Detail Bill Report", "Payments", "Transactions"
                ReDim lstrarrOptions(1)
                lstrarrOptions(0) = "None"
                lstrarrOptions(1) = "Date"
                fp_FillddSort(lstrarrOptions, True)
                fp_FillMultiSelectOptions(lstrarrOptions, lstrarrSelectedOptions, False)

            Case "Retainer Report"
                ReDim lstrarrOptions(1)
                lstrarrOptions(0) = "Principal"
                lstrarrOptions(1) = "Project Leader"
                fp_FillddSort(lstrarrOptions, True)
                fp_FillMultiSelectOptions(lstrarrOptions, lstrarrSelectedOptions, False)

            Case "Note List"
                ReDim lstrarrOptions(3)
                lstrarrOptions(0) = "Client"
                lstrarrOptions(1) = "Project No"
                lstrarrOptions(2) = "Project Name"
                lstrarrOptions(3) = "Note Type"
                fp_FillddSort(lstrarrOptions, True)
                fp_FillMultiSelectOptions(lstrarrOptions, lstrarrSelectedOptions, False)

            Case "Budget Hours", "Budget vs Actual", "Budgeted vs Invoiced", "Profitability - Accrued", "Profitability - Cash", "Profitability - Accrued With Expenses", "Profitability - Cash With Expenses"
                ReDim lstrarrOptions(2)
                lstrarrOptions(0) = "Principal"
                lstrarrOptions(1) = "Project Type"
                lstrarrOptions(2) = "Project Leader"
                fp_FillddSort(lstrarrOptions, True)
                fp_FillMultiSelectOptions(lstrarrOptions, lstrarrSelectedOptions, False)

            Case "Email List"
                ReDim lstrarrOptions(4)
                lstrarrOptions(0) = "Project No"
                lstrarrOptions(1) = "Project Name"
                lstrarrOptions(2) = "From"
                lstrarrOptions(3) = "Date Received"
                lstrarrOptions(4) = "Client"
                fp_FillddSort(lstrarrOptions, True)
                fp_FillMultiSelectOptions(lstrarrOptions, lstrarrSelectedOptions, False)

            Case "Project List", "Project List with Phases & Codes"
                ReDim lstrarrOptions(5)
                lstrarrOptions(0) = "Project No"
                lstrarrOptions(1) = "Project Name"
                lstrarrOptions(2) = "Project Type"
                lstrarrOptions(3) = "Principal"
                lstrarrOptions(4) = "Project Leader"
                lstrarrOptions(5) = "Client"
                fp_FillddSort(lstrarrOptions, True)
                fp_FillMultiSelectOptions(lstrarrOptions, lstrarrSelectedOptions, False)

            Case "Submittal List"
                ReDim lstrarrOptions(4)
                lstrarrOptions(0) = "Project No"
                lstrarrOptions(1) = "Project Name"
                lstrarrOptions(2) = "Project Leader"
                lstrarrOptions(3) = "Responsible"
                lstrarrOptions(4) = "Client"
                fp_FillddSort(lstrarrOptions, True)
                fp_FillMultiSelectOptions(lstrarrOptions, lstrarrSelectedOptions, False)

            ' Time and expense reports are the only case that fills the multi-select with True.
            ' The multi-select is filled before the dropdown here.
            Case "Expense Card Report", "Project Slip Report", "Periodic Totals", "Slip Report", "Slip Report with Cost", "Time Card Profitability Report", "Time Card Report", "Slip Report with Notes"
                ReDim lstrarrOptions(1)
                lstrarrOptions(0) = "Employee"
                lstrarrOptions(1) = "Role"

                ' These two fields are passed as the preselected entries, separate from the
                ' Employee/Role options offered.
                ReDim lstrarrSelectedOptions(1)
                lstrarrSelectedOptions(0) = "Project Name"
                lstrarrSelectedOptions(1) = "Project No"
                fp_FillMultiSelectOptions(lstrarrOptions, lstrarrSelectedOptions, True)
                fp_FillddSort(lstrarrOptions, False)

            ' Label and contact list reports sort by company, contact or address fields.
            Case "Avery 5160", "Avery 5161", "Avery 5162", "Avery 5164", "Avery 5660", "Contact List"
                ReDim lstrarrOptions(4)
                lstrarrOptions(0) = "Company Name"
                lstrarrOptions(1) = "Contact Name"
                lstrarrOptions(2) = "City"
                lstrarrOptions(3) = "State"
                lstrarrOptions(4) = "Zip"
                fp_FillddSort(lstrarrOptions, True)
                fp_FillMultiSelectOptions(lstrarrOptions, lstrarrSelectedOptions, False)

            Case "Address Book"
                ReDim lstrarrOptions(2)
                lstrarrOptions(0) = "Last Name"
                lstrarrOptions(1) = "First Name"
                lstrarrOptions(2) = "Company Name"
                fp_FillddSort(lstrarrOptions, True)
                fp_FillMultiSelectOptions(lstrarrOptions, lstrarrSelectedOptions, False)

            ' Document and contact list reports share three sort fields: project name, project
            ' number and contact.
            Case "Contact Bills List", "Contact Transactions List", "Document Thumbnails (3 column)", "Document Thumbnails (2 column)", "Document Thumbnails (1 column)", "Document List", "Document List"
                ReDim lstrarrOptions(2)
                lstrarrOptions(0) = "Project Name"
                lstrarrOptions(1) = "Project No"
                lstrarrOptions(2) = "Contact"
                fp_FillddSort(lstrarrOptions, True)
                fp_FillMultiSelectOptions(lstrarrOptions, lstrarrSelectedOptions, False)

            Case "Task Report"
                ReDim lstrarrOptions(1)
                lstrarrOptions(0) = "Project Name"
                lstrarrOptions(1) = "Employee"
                fp_FillddSort(lstrarrOptions, True)
                fp_FillMultiSelectOptions(lstrarrOptions, lstrarrSelectedOptions, False)

            ' Unlisted reports pass an unassigned options array and False to both fill calls, with
            ' the multi-select filled first.
            Case Else
                fp_FillMultiSelectOptions(lstrarrOptions, lstrarrSelectedOptions, False)
                fp_FillddSort(lstrarrOptions, False)
        End Select

    End Function

End Class
