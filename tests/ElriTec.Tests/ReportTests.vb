' The report center (ReportCenter/) on a new company file (CompanyDatabase) behind the licence gate:
' the report tree a user may see, a standard report run with criteria and exported (report.vb with
' the report files of 001_ElriTec/site/Reports), and ReportAjax's SAVEREPORTDESCRIPTION.
Public Class ReportTests
    Implements IClassFixture(Of CompanyDatabase)

    Private Const fc_Project1 As String = "0000e100-0000-0000-0000-000000000001"
    Private Const fc_Project2 As String = "0000e100-0000-0000-0000-000000000002"
    Private Const fc_Bea As String = "0000e200-0000-0000-0000-000000000001"
    Private Const fc_Client As String = "0000e600-0000-0000-0000-000000000001"
    Private ReadOnly f_Db As CompanyDatabase
    Private ReadOnly f_Site As String = AppDomain.CurrentDomain.BaseDirectory

    Public Sub New(ByVal pDb As CompanyDatabase)
        f_Db = pDb
        ' The test's folder is the web root (CompanyDatabase): Server.MapPath("../Reports/...") from ReportCenter/ finds the report
        ' files there, and the exports go to its ReportExport folder.
        Dim ls_Reports As String = IO.Path.GetFullPath(IO.Path.Combine(f_Site, "..", "..", "..", "001_ElriTec", "site", "Reports"))
        IO.Directory.CreateDirectory(IO.Path.Combine(f_Site, "Reports"))
        For Each ls_File As String In IO.Directory.GetFiles(ls_Reports, "*.rpt")
            IO.File.Copy(ls_File, IO.Path.Combine(f_Site, "Reports", IO.Path.GetFileName(ls_File)), True)
        Next
        fp_Session(CompanyDatabase.AdminID)
        If gf_ExecuteQueryScalar("SELECT COUNT(*) FROM project WHERE project_id = '" & fc_Project1 & "';", f_Db.Connection) = "0" Then
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project (project_id, project_number, project_name, status, department, ol_client_id) VALUES " & _
                            "('" & fc_Project1 & "', 'R-100', 'Library Renovation', 'Active', 'Design', 1), ('" & fc_Project2 & "', 'R-200', 'Harbor Bridge', 'InActive', 'Structures', 1);")
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO invoice (invoice_id, project_id, invoice_number, invoice_date, invoice_amount, invoice_paid, invoice_remaining, ol_client_id) VALUES " & _
                            "('0000e300-0000-0000-0000-000000000001', '" & fc_Project1 & "', 'INV-1001', '2026-10-05', 1500, 1500, 0, 1), " & _
                            "('0000e300-0000-0000-0000-000000000002', '" & fc_Project1 & "', 'INV-1002', '2026-11-05', 2400, 400, 2000, 1), " & _
                            "('0000e300-0000-0000-0000-000000000003', '" & fc_Project2 & "', 'INV-2001', '2026-11-20', 980.5, 0, 980.5, 1);")
            ' A finalized invoice of a client, kept as InvoiceDAL keeps it: the client's contact_id, no clc_contact_name.
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO contact (contact_id, contact_name, company_name, ol_client_id) VALUES ('" & fc_Client & "', 'Harbor Holdings', 'Harbor Holdings', 1);")
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO invoice (invoice_id, project_id, contact_id, invoice_number, invoice_date, invoice_amount, invoice_paid, invoice_remaining, flag_finalized, ol_client_id) VALUES " & _
                            "('0000e300-0000-0000-0000-000000000004', '" & fc_Project1 & "', '" & fc_Client & "', 'INV-3001', '2026-12-01', 700, 0, 700, 1, 1);")
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO time_expense (time_expense_id, project_id, slip_date, hours, total, slip_type_id, description, ol_client_id) VALUES " & _
                            "('0000e400-0000-0000-0000-000000000001', '" & fc_Project1 & "', '2026-12-01', 6.5, 650, 1, 'Site survey', 1), " & _
                            "('0000e400-0000-0000-0000-000000000002', '" & fc_Project2 & "', '2026-12-03', 3, 300, 1, 'Load calculations', 1);")
            ' Bea may run the project schedule only: the collection report is refused to her, the AR detail not granted.
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO user_table (user_id, user_logon, user_password, clc_user_name, is_active, is_deleted, status, ol_client_id, security_group_id) VALUES " & _
                            "('" & fc_Bea & "', 'Bea', 'Bea', 'Bea Stone', 1, 0, 'Active', 1, '00000002-0000-0000-0000-000000000000');")
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO user_security_report (users_security_report_id, user_id, report_id, is_allowed, is_custom, ol_client_id) VALUES " & _
                            "('0000e500-0000-0000-0000-000000000001', '" & fc_Bea & "', '000002A0-0000-0000-0000-000000000000', 1, 0, 1), " & _
                            "('0000e500-0000-0000-0000-000000000002', '" & fc_Bea & "', '00000001-0000-0000-0000-000000000000', 0, 0, 1), " & _
                            "('0000e500-0000-0000-0000-000000000003', '" & fc_Bea & "', '000002A2-0000-0000-0000-000000000000', 1, 0, 1), " & _
                            "('0000e500-0000-0000-0000-000000000004', '" & fc_Bea & "', '00000092-0000-0000-0000-000000000000', 1, 0, 1);")
        End If
    End Sub

    ' The user's session (opened as the login does), on a request of the report center page: the report
    ' paths are relative to it.
    Private Function fp_Session(ByVal pUserID As String) As Web.SessionState.HttpSessionState
        f_Db.NewSession(pUserID)
        Dim lo_Session = fp_Request(New lc_Request("ReportCenter/reports.aspx", "", Nothing, New IO.StringWriter()))
        lo_Session("Mode") = ""
        lo_Session("IR_InvNum") = ""
        Return lo_Session
    End Function

    ' A request of the web root in the session of the current request; gives the session.
    Private Function fp_Request(ByVal pRequest As Web.HttpWorkerRequest) As Web.SessionState.HttpSessionState
        Dim lo_Context As New Web.HttpContext(pRequest)
        Web.SessionState.SessionStateUtility.AddHttpSessionStateToContext(lo_Context, Web.SessionState.SessionStateUtility.GetHttpSessionStateFromContext(Web.HttpContext.Current))
        Web.HttpContext.Current = lo_Context
        Return lo_Context.Session
    End Function

    ' What Reports.btnRunReport does for a standard report: the report row's sql_query, the report file, the
    ' selection formula and parameters, in the output format asked; gives the export file's path.
    Private Function fp_RunReport(ByVal pReportID As String, ByVal pFormat As String, ByVal pSelection As String, ByVal pNames() As String, ByVal pValues() As String, Optional ByVal pFoundSet As DataTable = Nothing) As String
        Dim lo_Row As DataRow = gf_GetDataTable2(f_Db.Connection, "SELECT name, sql_query FROM report WHERE report_id = '" & pReportID & "';").Rows(0)
        Dim lo_Data As DataSet = New SQLNative().ExecuteSqlDataSet(lo_Row("sql_query"), "ReportDS")
        Dim ls_File As String = IO.Path.Combine(f_Site, "ReportExport", lo_Row("name") & "_" & CompanyDatabase.AdminID & If(pFormat = "EXPORT", ".csv", "." & pFormat.ToLower))
        If IO.File.Exists(ls_File) Then IO.File.Delete(ls_File)
        Dim lo_Report As New report With {.ReportPath = "../Reports/" & lo_Row("name") & ".rpt", .sViewOption = pFormat, .dsViewReport = New DataView(lo_Data.Tables(0))}
        If pFoundSet IsNot Nothing Then
            ' "Use the records found": the found set's ids (its first column) kept in the report data's first column.
            Dim lo_Ids As New FoundSetIds With {.sColumnName = pFoundSet.Columns(0).Caption}
            lo_Report.dsViewReport.RowFilter = lo_Data.Tables(0).Columns(0).Caption & " IN (" & String.Join(",", pFoundSet.AsEnumerable().Select(AddressOf lo_Ids.tPrimaryIDColumn)) & ")"
        End If
        lo_Report.Load_report(pSelection, If(pNames Is Nothing, 0, pNames.Length), pNames, pValues, True, "")
        Return ls_File
    End Function

    ' The report tree as Reports.aspx fills it for the session's user (node texts, headings first).
    Private Function fp_Tree() As List(Of String)
        Dim lo_Page As New Reports
        Dim lo_Tree As New Web.UI.WebControls.TreeView
        GetType(Reports).GetProperty("tvStandardReports", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(lo_Page, lo_Tree)
        GetType(Reports).GetMethod("fp_PopulateRootLevel", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lo_Page, Nothing)
        Dim lo_Names As New List(Of String)
        For Each lo_Node As Web.UI.WebControls.TreeNode In lo_Tree.Nodes
            lo_Names.Add(lo_Node.Text)
            For Each lo_Child As Web.UI.WebControls.TreeNode In lo_Node.ChildNodes
                lo_Names.Add(lo_Node.Text & "/" & lo_Child.Text)
            Next
        Next
        Return lo_Names
    End Function

    <Fact>
    Public Sub ReportTree_ShowsTheUsersReportsOnly()
        fp_Session(CompanyDatabase.AdminID)
        Assert.Contains("Billing Reports/Collection Report", fp_Tree())

        fp_Session(fc_Bea)
        Dim lo_Tree = fp_Tree()
        Assert.Contains("Project Reports/Project Schedule Summary Report", lo_Tree)
        Assert.DoesNotContain("Billing Reports/Collection Report", lo_Tree)
        Assert.DoesNotContain("Billing Reports/AR Detail Report", lo_Tree)
    End Sub

    ' The time report with a date range (the selection Reports.btnRunReport builds for it), exported for Excel.
    <Fact>
    Public Sub TimeReport_DateRange_ExportsTheSlipsInTheRange()
        fp_Session(CompanyDatabase.AdminID)

        Dim ls_File = fp_RunReport("0000001D-0000-0000-0000-000000000000", "EXPORT", _
            "({Report_DataTable.INVDATE} >= Date(2026, 12, 2) AND {Report_DataTable.INVDATE} <= Date(2026, 12, 31))", Nothing, Nothing)

        Dim ls_Csv As String = IO.File.ReadAllText(ls_File)
        Assert.Contains("R-200,Harbor Bridge", ls_Csv)
        Assert.DoesNotContain("R-100", ls_Csv)
    End Sub

    ' The time card with the records found by a time search (TimeSearch's list query, the project's slips).
    <Fact>
    Public Sub TimeCard_FoundSetOfATimeSearch_ListsTheFoundSlipsOnly()
        fp_Session(CompanyDatabase.AdminID)
        Dim lo_Found As DataTable = gf_GetDataTable2(f_Db.Connection, TEList.gs_SQL & "time_expense" & TEList.gs_JoinSQL & " WHERE time_expense.project_id = '" & fc_Project1 & "'")

        Dim ls_Text As String = IO.File.ReadAllText(fp_RunReport("00000095-0000-0000-0000-000000000000", "RTF", "", Nothing, Nothing, lo_Found))

        Assert.Contains("Site survey", ls_Text)
        Assert.DoesNotContain("Load calculations", ls_Text)
    End Sub

    ' The invoice statements and the summary with the records found by a billing search (InvoiceList's list query).
    <Fact>
    Public Sub InvoiceStatements_FoundSetOfABillingSearch_ListTheFoundInvoices()
        fp_Session(CompanyDatabase.AdminID)
        Dim lo_Found As DataTable = gf_GetDataTable2(f_Db.Connection, InvoiceList.gs_SQL & " invoice " & InvoiceList.gs_JoinClaus & " WHERE invoice.invoice_id = '0000e300-0000-0000-0000-000000000004'")

        For Each ls_Report As String In {"00000D06-0000-0000-0000-000000000000", "00000D02-0000-0000-0000-000000000000", "00000D07-0000-0000-0000-000000000000"}
            Assert.Contains("INV-3001", IO.File.ReadAllText(fp_RunReport(ls_Report, "RTF", "", Nothing, Nothing, lo_Found)))
        Next
    End Sub

    ' The event list names an event's project and its attendee, as the calendar saves them (project_id and event_attendee).
    <Fact>
    Public Sub EventList_NamesTheEventsProjectAndAttendee()
        fp_Session(CompanyDatabase.AdminID)
        If gf_ExecuteQueryScalar("SELECT COUNT(*) FROM event WHERE name = 'Roof inspection';", f_Db.Connection) = "0" Then
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO event (name, event_type, start_datetime, project_id, ol_client_id) VALUES ('Roof inspection', 'Milestone', '2026-12-16 10:00', '" & fc_Project2 & "', 1);")
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO event_attendee (event_attendee_id, event_id, user_id, clc_user_name, ol_client_id) SELECT '0000e700-0000-0000-0000-000000000001', event_id, '" & fc_Bea & "', 'Bea Stone', 1 FROM event WHERE name = 'Roof inspection';")
        End If

        Dim ls_Text As String = IO.File.ReadAllText(fp_RunReport("00000D04-0000-0000-0000-000000000000", "RTF", "", Nothing, Nothing))

        Assert.Contains("Harbor Bridge", ls_Text)
        Assert.Contains("Bea Stone", ls_Text)
    End Sub

    ' The collection report as of today with "Show Outstanding Only": the paid invoice is left out; to PDF.
    <Fact>
    Public Sub CollectionReport_OutstandingOnly_ExportsToPdfAndRtf()
        fp_Session(CompanyDatabase.AdminID)
        Dim ls_AsOf As String = "((({Report_DataTable.INVDATE} <=Date(2026, 12, 14) AND IsNUll({Report_DataTable.PAYDATE})) OR  (({Report_DataTable.PAYDATE} <=Date(2026, 12, 14)))))"

        Dim ls_Pdf = fp_RunReport("00000001-0000-0000-0000-000000000000", "PDF", ls_AsOf, {"ASOFDate", "SHOWADDITIONAL"}, {"""12/14/2026""", "True"})
        Dim ls_Rtf = fp_RunReport("00000001-0000-0000-0000-000000000000", "RTF", ls_AsOf, {"ASOFDate", "SHOWADDITIONAL"}, {"""12/14/2026""", "True"})

        Assert.StartsWith("%PDF", IO.File.ReadAllText(ls_Pdf).Substring(0, 4))
        Dim ls_Text As String = IO.File.ReadAllText(ls_Rtf)
        Assert.Contains("INV-1002", ls_Text)
        Assert.Contains("INV-2001", ls_Text)
        Assert.DoesNotContain("INV-1001", ls_Text)
    End Sub

    ' The collection report to PDF where its export file can't be written (a folder holds its name): the run fails
    ' with the reason instead of returning as if the file were there.
    <Fact>
    Public Sub CollectionReport_ExportFails_ReportsTheFailure()
        fp_Session(CompanyDatabase.AdminID)
        Dim ls_Blocked As String = IO.Path.Combine(f_Site, "ReportExport", "Collection Report_" & CompanyDatabase.AdminID & ".pdf")
        If IO.File.Exists(ls_Blocked) Then IO.File.Delete(ls_Blocked)
        IO.Directory.CreateDirectory(ls_Blocked)
        Try
            Assert.ThrowsAny(Of Exception)(Function() fp_RunReport("00000001-0000-0000-0000-000000000000", "PDF", "", Nothing, Nothing))
        Finally
            IO.Directory.Delete(ls_Blocked)
        End Try
    End Sub

    ' One ReportAjax.ashx request in the current session: the posted description of the session's report.
    Private Function fp_SaveDescription(ByVal pText As String) As String
        Dim lo_Out As New IO.StringWriter()
        fp_Request(New lc_Request("ReportCenter/ReportAjax.ashx", "operation=SAVEREPORTDESCRIPTION", "txtDescription=" & Web.HttpUtility.UrlEncode(pText), lo_Out))
        Call New ReportAjax().ProcessRequest(Web.HttpContext.Current)
        Web.HttpContext.Current.Response.Flush()
        Return lo_Out.ToString()
    End Function

    ' A request of a page of the web root (Mono's SimpleWorkerRequest takes a page's folder for the page), a
    ' form post when it has a body.
    Private Class lc_Request
        Inherits Web.Hosting.SimpleWorkerRequest
        Private ReadOnly f_Page As String, f_Body() As Byte
        Public Sub New(ByVal pPage As String, ByVal pQuery As String, ByVal pBody As String, ByVal pOut As IO.TextWriter)
            MyBase.New(pPage, pQuery, pOut)
            f_Page = "/" & pPage
            If pBody IsNot Nothing Then f_Body = Text.Encoding.UTF8.GetBytes(pBody)
        End Sub
        Public Overrides Function GetFilePath() As String
            Return f_Page
        End Function
        Public Overrides Function GetUriPath() As String
            Return f_Page
        End Function
        Public Overrides Function GetPathInfo() As String
            Return ""
        End Function
        Public Overrides Function GetHttpVerbName() As String
            Return If(f_Body Is Nothing, "GET", "POST")
        End Function
        Public Overrides Function GetKnownRequestHeader(ByVal pIndex As Integer) As String
            If f_Body IsNot Nothing AndAlso pIndex = HeaderContentType Then Return "application/x-www-form-urlencoded"
            If f_Body IsNot Nothing AndAlso pIndex = HeaderContentLength Then Return CStr(f_Body.Length)
            Return MyBase.GetKnownRequestHeader(pIndex)
        End Function
        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return f_Body
        End Function
        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return f_Body IsNot Nothing
        End Function
    End Class

    <Fact>
    Public Sub SaveReportDescription_SavesOnTheSelectedReport_AndRefusesWithoutOne()
        Dim lo_Session = fp_Session(CompanyDatabase.AdminID)
        Assert.Equal("false", fp_SaveDescription("No report chosen yet"))

        lo_Session("Reports_report_id") = "00000092-0000-0000-0000-000000000000"
        Assert.Equal("true", fp_SaveDescription("Projects with status and department"))

        Assert.Equal("Projects with status and department", gf_ExecuteQueryScalar("SELECT description FROM report WHERE report_id = '00000092-0000-0000-0000-000000000000';", f_Db.Connection))
    End Sub

    ' The text of the document a module page's print left in the session for the viewer (exported as RTF).
    Private Function fp_PrintedText(ByVal po_Session As Web.SessionState.HttpSessionState, ByVal ps_Report As String) As String
        Dim ls_File As String = IO.Path.Combine(f_Site, ps_Report & "_print.rtf")
        CType(po_Session("ReportDocument_" & ps_Report), CrystalDecisions.CrystalReports.Engine.ReportDocument).ExportToDisk(CrystalDecisions.Shared.ExportFormatType.RichText, ls_File)
        Return IO.File.ReadAllText(ls_File)
    End Function

    ' A module page's print (ProjectList's lnkPrintProject): the report found by its name, its rows kept to the list's
    ' ids, the document left in the session for the viewer.
    <Fact>
    Public Sub PrintReport_ProjectList_ListsTheListsProjectsOnly()
        Dim lo_Session = fp_Session(CompanyDatabase.AdminID)

        Assert.Equal("", report.PrintReport("Project List", 0, Nothing, Nothing, Nothing, Nothing, False, "PROJID IN ('" & fc_Project2 & "')", ""))

        Dim ls_Text As String = fp_PrintedText(lo_Session, "Project List")
        Assert.Contains("Harbor Bridge", ls_Text)
        Assert.DoesNotContain("Library Renovation", ls_Text)
    End Sub

    ' Project_Invoices' "Print client statement": each invoice's client is its contact, as the invoice keeps it.
    <Fact>
    Public Sub PrintReport_InvoiceStatementByClient_NamesTheInvoicesClient()
        Dim lo_Session = fp_Session(CompanyDatabase.AdminID)

        Assert.Equal("", report.PrintReport("Invoice Statement by Client", 0, Nothing, Nothing, Nothing, Nothing, False, "CONID  = '" & fc_Client & "'", ""))

        Dim ls_Text As String = fp_PrintedText(lo_Session, "Invoice Statement by Client")
        Assert.Contains("INV-3001", ls_Text)
        Assert.Contains("Harbor Holdings", ls_Text)
    End Sub

    ' A module page's print of a report that the report table doesn't hold: PrintReport says so.
    <Fact>
    Public Sub PrintReport_ReportNotInTheReportTable_SaysItDoesNotExist()
        fp_Session(CompanyDatabase.AdminID)

        Assert.Equal("Selected report does not exist.", report.PrintReport("Site Diary", 0, Nothing, Nothing, Nothing, Nothing, False, "", ""))
    End Sub

    ' Run Report's sort (Reports.btnRunReport: the picked labels through fp_CreateSortBy onto the report's data):
    ' "Principal" orders the project list by its principal.
    <Fact>
    Public Sub RunReport_ProjectListByPrincipal_OrdersByThePrincipal()
        Dim lo_Session = fp_Session(CompanyDatabase.AdminID)
        If gf_ExecuteQueryScalar("SELECT COUNT(*) FROM project WHERE project_number = 'R-300';", f_Db.Connection) = "0" Then
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project (project_id, project_number, project_name, clc_project_principle_name, ol_client_id) VALUES " & _
                            "('0000e100-0000-0000-0000-000000000003', 'R-300', 'Zinc Works', 'Young', 1), ('0000e100-0000-0000-0000-000000000004', 'R-400', 'Alder Hall', 'Adams', 1);")
        End If
        lo_Session("Reports_report_id") = "00000D03-0000-0000-0000-000000000000"
        Dim lo_View As New DataView(New SQLNative().ExecuteSqlDataSet(gf_ExecuteQueryScalar("SELECT sql_query FROM report WHERE report_id = '00000D03-0000-0000-0000-000000000000';", f_Db.Connection), "ReportDS").Tables(0))

        lo_View.Sort = GetType(Reports).GetMethod("fp_CreateSortBy", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(New Reports, {"Principal,"})

        Assert.Equal({"Adams", "Young"}, lo_View.Cast(Of DataRowView).Where(Function(r) Not IsDBNull(r("PRINCLAST"))).Select(Function(r) r("PRINCLAST").ToString()).ToArray())
    End Sub

    ' The report center sorts the list reports by its own keys: "Client" of the project list is CONLAST, CONFIRST,
    ' PROJNO, "Company Name" of the contact list Company, CONLAST, CONFIRST, TABNO.
    <Fact>
    Public Sub PrintReport_ListReports_SortByTheReportCentersKeys()
        fp_Session(CompanyDatabase.AdminID)

        Assert.Equal("", report.PrintReport("Project List", 0, Nothing, Nothing, Nothing, Nothing, False, "", "CONLAST, CONFIRST, PROJNO"))
        Assert.Equal("", report.PrintReport("Contact List", 0, Nothing, Nothing, Nothing, Nothing, False, "", "Company, CONLAST, CONFIRST, TABNO"))
    End Sub

    ' A custom report of Employee Performance selected again and again: the address, project status and date range
    ' options read its row and give the reader's connection back, so a pool of two connections is never used up.
    <Fact>
    Public Sub SelectReport_CustomReportAgainAndAgain_GivesItsConnectionsBack()
        Dim lo_Session = fp_Session(CompanyDatabase.AdminID)
        lo_Session("gs_ConnectString") = CompanyDatabase.ConnectionString(f_Db.Name) & "Max Pool Size=2;Connect Timeout=3;"
        lo_Session("Reports_report_id") = Guid.NewGuid.ToString
        lo_Session("Reports_Parent_report_id") = "00000028-0000-0000-0000-000000000000"
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO report (report_id, parent_id, name, IsCustom, flag_system, ol_client_id) VALUES ('" & lo_Session("Reports_report_id") & "', '00000028-0000-0000-0000-000000000000', 'My Performance', 1, 0, 1);")
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As New Reports
        For Each ls_Name As String In {"lblAddressToUse", "lblProjectStatus", "lblDateRange"}
            GetType(Reports).GetProperty(ls_Name, lo_Flags).SetValue(lo_Page, New Web.UI.WebControls.Label)
        Next
        GetType(Reports).GetProperty("chkAddressToUse", lo_Flags).SetValue(lo_Page, New Web.UI.WebControls.CheckBox)
        GetType(Reports).GetProperty("gridAddressToUse", lo_Flags).SetValue(lo_Page, New Web.UI.WebControls.GridView)
        GetType(Reports).GetProperty("ddProjectStatus", lo_Flags).SetValue(lo_Page, New Web.UI.WebControls.DropDownList)
        GetType(Reports).GetProperty("drsstart_date_ft", lo_Flags).SetValue(lo_Page, New DateTimeRangeSelector With {.Visible = False})
        Dim lo_ViewState = CType(GetType(Web.UI.Control).GetProperty("ViewState", lo_Flags).GetValue(lo_Page), Web.UI.StateBag)
        lo_ViewState("CustomReportSelected") = True
        lo_ViewState("dtSortOptionsTable") = New DataTable

        For li_Time As Integer = 1 To 3
            For Each ls_Method As String In {"fp_SelectAddressToUse", "fp_ProjectStatus", "fp_SelectGeneralDateRange"}
                GetType(Reports).GetMethod(ls_Method, lo_Flags).Invoke(lo_Page, Nothing)
            Next
        Next

        Assert.True(CType(GetType(Reports).GetProperty("drsstart_date_ft", lo_Flags).GetValue(lo_Page), DateTimeRangeSelector).Visible)
    End Sub

    ' A standard report of the general date range (Employee Performance) selected in the tree: no custom report's row
    ' is read, and the date range is shown.
    <Fact>
    Public Sub SelectReport_StandardEmployeePerformance_ShowsTheDateRange()
        Dim lo_Session = fp_Session(CompanyDatabase.AdminID)
        lo_Session("Reports_report_id") = "00000028-0000-0000-0000-000000000000"
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As New Reports
        GetType(Reports).GetProperty("lblDateRange", lo_Flags).SetValue(lo_Page, New Web.UI.WebControls.Label)
        GetType(Reports).GetProperty("drsstart_date_ft", lo_Flags).SetValue(lo_Page, New DateTimeRangeSelector With {.Visible = False})
        CType(GetType(Web.UI.Control).GetProperty("ViewState", lo_Flags).GetValue(lo_Page), Web.UI.StateBag)("CustomReportSelected") = False

        GetType(Reports).GetMethod("fp_SelectGeneralDateRange", lo_Flags).Invoke(lo_Page, Nothing)

        Assert.True(CType(GetType(Reports).GetProperty("drsstart_date_ft", lo_Flags).GetValue(lo_Page), DateTimeRangeSelector).Visible)
    End Sub

End Class
