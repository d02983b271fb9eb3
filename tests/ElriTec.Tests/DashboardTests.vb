' The home screen (Main/Dashboard.aspx) and its AOAjax calls, behind the licence gate: each test opens
' the Admin user's session with the login's session routine (gp_OpenUserSession) on a new company file
' (its home and chart rows come with the schema script), with a settings file of its own.
Public Class DashboardTests
    Implements IClassFixture(Of CompanyDatabase), IDisposable

    Private Const fc_ProjectID As String = "0000a100-0000-0000-0000-000000000001"
    Private ReadOnly f_Db As CompanyDatabase

    Public Sub New(ByVal pDb As CompanyDatabase)
        f_Db = pDb
        Dim lo_Session = f_Db.NewSession()
        lo_Session("gs_SettingPath") = IO.Path.Combine(IO.Path.GetTempPath(), f_Db.Name & ".ini")
        gp_OpenUserSession(CompanyDatabase.AdminID)
        If fp_Scalar("SELECT COUNT(*) FROM project WHERE project_id = '" & fc_ProjectID & "';") = "0" Then
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project (project_id, project_number, project_name, status, ol_client_id, flag_billable) VALUES " & _
                            "('" & fc_ProjectID & "', 'S-100', 'Beta Bridge', 'Active', 1, 1), ('0000a100-0000-0000-0000-000000000002', 'S-200', 'Alpha Tower', 'Active', 1, 1);")
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(Web.HttpContext.Current.Session("gs_SettingPath"))
    End Sub

    ' An open to-do of the Admin user on the first project; gives its event id.
    Private Function fp_AddToDo(ByVal pName As String) As String
        Dim lo_Guid As Guid = Guid.NewGuid
        Using lo_Cmd As New SqlClient.SqlCommand("INSERT INTO event (GUIDevent_id, name, event_type_id, project_id, event_date, flag_progress_done, ol_client_id) VALUES (@guid, @name, '00000002-0000-0000-0000-000000000000', @project, @date, 0, 1);", f_Db.Connection)
            lo_Cmd.Parameters.AddWithValue("@guid", lo_Guid)
            lo_Cmd.Parameters.AddWithValue("@name", pName)
            lo_Cmd.Parameters.AddWithValue("@project", New Guid(fc_ProjectID))
            lo_Cmd.Parameters.AddWithValue("@date", Date.Today)
            lo_Cmd.ExecuteNonQuery()
        End Using
        Return fp_Scalar("SELECT event_id FROM event WHERE GUIDevent_id = '" & lo_Guid.ToString() & "';")
    End Function

    ' One AOAjax.ashx request in the current session; gives what the handler wrote.
    Private Function fp_Ajax(ByVal pQuery As String) As String
        Dim lo_Out As New IO.StringWriter()
        Dim lo_Context As New Web.HttpContext(New Web.HttpRequest("AOAjax.ashx", "http://127.0.0.1/Main/AOAjax.ashx", pQuery), New Web.HttpResponse(lo_Out))
        Dim lo_Previous = Web.HttpContext.Current
        Web.SessionState.SessionStateUtility.AddHttpSessionStateToContext(lo_Context, Web.SessionState.SessionStateUtility.GetHttpSessionStateFromContext(lo_Previous))
        Web.HttpContext.Current = lo_Context
        Try
            Call New AOAjax().ProcessRequest(lo_Context)
        Finally
            Web.HttpContext.Current = lo_Previous
        End Try
        Return lo_Out.ToString()
    End Function

    Private Function fp_Scalar(ByVal pSQL As String) As String
        Return gf_ExecuteQueryScalar(pSQL, f_Db.Connection)
    End Function

    <Fact>
    Public Sub WidgetSwitch_IsKeptInTheUsersHomeRow()
        fp_Ajax("CustomCall=SAVEDASHBOARDSETTINGS&widget_id=chkAR&flag_checked=1")
        Assert.Equal("1", fp_Scalar("SELECT flag_system FROM home WHERE user_id = '" & CompanyDatabase.AdminID & "' AND home_name = 'AccountsRecievable';"))

        fp_Ajax("CustomCall=SAVEDASHBOARDSETTINGS&widget_id=chkAR&flag_checked=0")
        Assert.Equal("0", fp_Scalar("SELECT flag_system FROM home WHERE user_id = '" & CompanyDatabase.AdminID & "' AND home_name = 'AccountsRecievable';"))
    End Sub

    <Fact>
    Public Sub WidgetSwitch_UnknownWidgetChangesNoRow()
        Dim ls_Before As String = fp_Scalar("SELECT SUM(flag_system) FROM home;")
        fp_Ajax("CustomCall=SAVEDASHBOARDSETTINGS&widget_id=chkNoSuchWidget&flag_checked=1")
        Assert.Equal(ls_Before, fp_Scalar("SELECT SUM(flag_system) FROM home;"))
    End Sub

    <Fact>
    Public Sub CompleteTask_MarksTheToDoDone()
        Dim ls_Id As String = fp_AddToDo("Send drawings")

        Dashboard.fp_CompleteTask(ls_Id & ",P-100,Alpha Tower," & fc_ProjectID)

        Assert.Equal("1", fp_Scalar("SELECT flag_progress_done FROM event WHERE event_id = " & ls_Id & ";"))
        Assert.Equal("Done", fp_Scalar("SELECT clc_eventstatus FROM event WHERE event_id = " & ls_Id & ";"))
    End Sub

    <Fact>
    Public Sub CompleteTask_WithoutTheProjectPartsFailsAndLeavesTheToDoOpen()
        Dim ls_Id As String = fp_AddToDo("Check permit fees")

        Assert.Throws(Of IndexOutOfRangeException)(Sub() Dashboard.fp_CompleteTask(ls_Id & ",P-100"))
        Assert.Equal("0", fp_Scalar("SELECT flag_progress_done FROM event WHERE event_id = " & ls_Id & ";"))
    End Sub

    <Fact>
    Public Sub ChartFilters_SavedTwiceKeepOneRowAndLoadAsPrincipalsForTheARChart()
        Const lc_AR As String = "3B3B98B5-875A-40C0-8699-CFB5E29BA0A7"
        For Each ls_Departments As String In {"Design", "Civil,Design"}
            Dim lo_Filter As New ChartFilters With {.chart_filter_id = Guid.NewGuid, .user_id = New Guid(CompanyDatabase.AdminID), .chart_id = New Guid(lc_AR),
                .datefrom = New Date(2026, 1, 1), .dateto = New Date(2026, 6, 30), .filterRange = "Custom", .formName = "Dashboard",
                .employee = CompanyDatabase.AdminID & ",0000a002-0000-0000-0000-000000000000", .departments = ls_Departments, .ol_client_id = 1}
            Assert.True(lo_Filter.saveChartFilters(CompanyDatabase.AdminID, lc_AR))
        Next
        Assert.Equal("1", fp_Scalar("SELECT COUNT(*) FROM chartfilters WHERE chart_id = '" & lc_AR & "';"))

        Dim lo_Loaded As chartRTFilters = New ChartFilters().LoadFilterData(lc_AR)

        Assert.True(lo_Loaded.hasFilters)
        Assert.Equal(New Date(2026, 1, 1), CDate(lo_Loaded.fromDate))
        Assert.Equal(2, lo_Loaded.listPrincipal.Count)
        Assert.Equal("2 Principal(s) Selected", lo_Loaded.principal)
        Assert.Null(lo_Loaded.listUsers)
        Assert.Equal(New String() {"Civil", "Design"}, lo_Loaded.listDepartment.ToArray())
    End Sub

    <Fact>
    Public Sub ChartFilters_HoursChartLoadsUsersAndChargeStatusButNoReimbursableStatus()
        ' The id as HumanResources.aspx passes it (upper case).
        Const lc_Hours As String = "8F517A2F-664D-493F-8126-39B14DEEB9BE"
        Dim lo_Filter As New ChartFilters With {.chart_filter_id = Guid.NewGuid, .user_id = New Guid(CompanyDatabase.AdminID), .chart_id = New Guid(lc_Hours),
            .formName = "Dashboard", .employee = CompanyDatabase.AdminID, .chargeStatus = chartRTFilters.ChargeCats.NoCharge,
            .reimbStatus = chartRTFilters.ReimbCats.NonReimbursable, .ol_client_id = 1}
        lo_Filter.saveChartFilters(CompanyDatabase.AdminID, lc_Hours)

        Dim lo_Loaded As chartRTFilters = New ChartFilters().LoadFilterData(lc_Hours)

        Assert.Equal(New String() {CompanyDatabase.AdminID}, lo_Loaded.listUsers.ToArray())
        Assert.Null(lo_Loaded.listPrincipal)
        Assert.Equal(CInt(chartRTFilters.ChargeCats.NoCharge), lo_Loaded.chargeStatus)
        Assert.Equal(CInt(chartRTFilters.ReimbCats.All), lo_Loaded.reimbStatus)
    End Sub

    <Fact>
    Public Sub GetFilterSettings_AnswersZeroForAChartWithoutSavedFilters()
        ' (The answer for saved filters is JSON from JavaScriptSerializer, which needs the web host.)
        Assert.Equal("0", fp_Ajax("CustomCall=GETFILTERSETTINGS&chart_id=1987C174-A270-481B-851C-950A984BC779&form_name=Dashboard"))
    End Sub

    <Fact>
    Public Sub DashboardState_IsKeptInTheUsersSettings()
        fp_Ajax("CustomCall=SaveDashboardState&paramValue=w_chkNews,w_chkTE")
        Assert.Equal("w_chkNews,w_chkTE", gf_GetSettings(CompanyDatabase.AdminID, "DashboardState", "", "String"))
    End Sub

    <Fact>
    Public Sub WidgetSort_TogglesTheDirectionAndIgnoresAnExpressionThatIsNoColumn()
        ' The rows go out through JavaScriptSerializer (web host only); the sort kept for the grid shows the rule.
        Dim lo_Session = Web.HttpContext.Current.Session
        lo_Session("grid_Projects_SQL") = "SELECT P.project_id as ID, P.project_name FROM project P"
        fp_Ajax("CustomCall=DashBoardWidgetsSort&ID=grid_Projects&SortExpression=P.project_name")
        Assert.Equal(New String() {"grid_Projects:P.project_name:ASC"}, CType(lo_Session("GridCollecton"), List(Of String)).ToArray())

        fp_Ajax("CustomCall=DashBoardWidgetsSort&ID=grid_Projects&SortExpression=P.project_name")
        Assert.Equal(New String() {"grid_Projects:P.project_name:DESC"}, CType(lo_Session("GridCollecton"), List(Of String)).ToArray())

        fp_Ajax("CustomCall=DashBoardWidgetsSort&ID=grid_Projects&SortExpression=" & Web.HttpUtility.UrlEncode("1; DELETE FROM project"))
        Assert.Equal(New String() {"grid_Projects:P.project_name:DESC"}, CType(lo_Session("GridCollecton"), List(Of String)).ToArray())
        Assert.Equal("2", fp_Scalar("SELECT COUNT(*) FROM project;"))
    End Sub

    ' The project's chart of that flag and id as Main/ChartDetail.aspx draws it with a saved range of December 2026.
    Private Function fp_ChartDetail(ByVal pFlag As Char, ByVal pChartID As String) As Object
        Web.HttpContext.Current.Session("pid") = fc_ProjectID
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As New ChartDetail
        GetType(Web.UI.Page).GetField("_request", lo_Flags).SetValue(lo_Page, Web.HttpContext.Current.Request)
        Dim lo_Control = Function(pOwner As Object, pName As String)
                             Dim lo_Prop = pOwner.GetType().GetProperty(pName, lo_Flags)
                             If lo_Prop.GetValue(pOwner) Is Nothing Then lo_Prop.SetValue(pOwner, Activator.CreateInstance(lo_Prop.PropertyType))
                             Return lo_Prop.GetValue(pOwner)
                         End Function
        lo_Control(lo_Page, "ddCategory").Items.Add("Chart")
        lo_Control(lo_Page, "chkPrincipal")
        lo_Control(lo_Page, "chkExcludeThisMonth")
        lo_Control(lo_Page, "preview_chart")
        For Each ls_List As String In {"rdlCharge", "rdlReimbursable"}
            lo_Control(lo_Page, ls_List).Items.Add("All")
            lo_Control(lo_Page, ls_List).SelectedIndex = 0
        Next
        lo_Control(lo_Control(lo_Page, "dateRange"), "txtfromdate").Text = "12/01/2026"
        lo_Control(lo_Control(lo_Page, "dateRange"), "txttodate").Text = "12/31/2026"
        CType(GetType(Web.UI.Control).GetProperty("ViewState", lo_Flags).GetValue(lo_Page), Web.UI.StateBag)("fb_HasSavedFilters") = True
        GetType(ChartDetail).GetMethod("fp_CreateCharts", lo_Flags).Invoke(lo_Page, New Object() {pFlag, pChartID})
        Return lo_Control(lo_Page, "preview_chart")
    End Function

    ' Time & Expense: an expense of October lies outside the range, so only December's expense is charted.
    <Fact>
    Public Sub ChartDetail_TimeAndExpenseWithASavedRange_ChartsTheExpensesInTheRangeOnly()
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO time_expense (time_expense_id, project_id, slip_date, hours, total, slip_type_id, flag_reimbursable, user_id, ol_client_id) VALUES " & _
                        "('0000a300-0000-0000-0000-000000000001', '" & fc_ProjectID & "', '2026-12-02', 4, 400, 1, 0, '" & CompanyDatabase.AdminID & "', 1), " & _
                        "('0000a300-0000-0000-0000-000000000002', '" & fc_ProjectID & "', '2026-10-05', 0, 120, 2, 1, '" & CompanyDatabase.AdminID & "', 1), " & _
                        "('0000a300-0000-0000-0000-000000000003', '" & fc_ProjectID & "', '2026-12-03', 0, 80, 2, 1, '" & CompanyDatabase.AdminID & "', 1);")

        Dim lo_Reimbursable = fp_ChartDetail("T"c, "281CD783-2A42-4F31-ADAB-7F29CC6C61CA").Series(2)

        Assert.Equal(1, lo_Reimbursable.Points.Count)
        Assert.Equal(80.0, lo_Reimbursable.Points(0).YValues(0))
    End Sub

    ' Profitability: October's time lies outside the range, so only December is charted.
    <Fact>
    Public Sub ChartDetail_ProfitabilityWithASavedRange_ChartsTheMonthsInTheRangeOnly()
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO time_expense (time_expense_id, project_id, slip_date, hours, cost_rate, slip_type_id, ol_client_id) VALUES " & _
                        "('0000a300-0000-0000-0000-000000000004', '" & fc_ProjectID & "', '2026-10-06', 5, 50, 1, 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO invoice (invoice_id, project_id, invoice_date, invoice_amount, flag_finalized, ol_client_id) VALUES " & _
                        "('0000a400-0000-0000-0000-000000000001', '" & fc_ProjectID & "', '2026-12-10', 900, 1, 1);")

        Dim lo_Gross = fp_ChartDetail("P"c, "969EA518-5D3C-4FC1-AAF7-629D435A1206").Series(0)

        Assert.Equal(1, lo_Gross.Points.Count)
        Assert.Equal(900.0, lo_Gross.Points(0).YValues(0))
    End Sub

End Class
