' The Time & Expense jobs through the slip data class (Time_Expense) and the rules the T&E pages
' share: entering time and expense slips, editing, duplicating and deleting a slip, the
' approval a project asks for, and the slip list (TEList). They run against the SQL Server
' stand-in, in a company file made as the admin pages make it (CompanyDatabase).
Public Class TimeExpenseTests
    Implements IClassFixture(Of TimeExpenseDatabase)

    Private ReadOnly f_Db As TimeExpenseDatabase

    Public Sub New(ByVal pDb As TimeExpenseDatabase)
        f_Db = pDb
        f_Db.NewSession(TimeExpenseDatabase.EmployeeA)("IMAGE_PATH") = "../AO_Images/"
    End Sub

    ' A time slip as the weekly card's save (Time1.btnNew) fills it: the fields it sets, listed in ParamList.
    Private Shared Function fp_TimeSlip(ByVal pUser As String, ByVal pJobCode As String, ByVal pHours As Double) As Time_Expense
        Dim lo_Slip As New Time_Expense
        Dim lo_List As New Collections.ArrayList
        lo_Slip.time_expense_id = Guid.NewGuid : lo_List.Add("time_expense_id")
        lo_Slip.ol_client_id = 1 : lo_List.Add("ol_client_id")
        lo_Slip.State = BoState.New
        lo_Slip.created_by_id = New Guid(TimeExpenseDatabase.EmployeeA) : lo_List.Add("created_by_id")
        lo_Slip.modified_by_id = lo_Slip.created_by_id : lo_List.Add("modified_by_id")
        lo_Slip.user_id = New Guid(pUser) : lo_List.Add("user_id")
        lo_Slip.slip_date = #12/14/2026# : lo_List.Add("slip_date")
        lo_Slip.slip_type_id = SlipType.Time : lo_List.Add("slip_type_id")
        lo_Slip.phase_id = New Guid(TimeExpenseDatabase.Phase) : lo_List.Add("phase_id")
        lo_Slip.job_code_id = New Guid(pJobCode) : lo_List.Add("job_code_id")
        lo_Slip.hours = pHours : lo_List.Add("hours")
        lo_Slip.rate_type_id = RateTypes.Standard_Rate : lo_List.Add("rate_type_id")
        lo_Slip.charge_status_id = 1 : lo_List.Add("charge_status_id")
        lo_Slip.description = "Plans" : lo_List.Add("description")
        lo_Slip.create_date = Date.Now : lo_List.Add("create_date")
        lo_Slip.modify_date = Date.Now : lo_List.Add("modify_date")
        Assert.True(TimeAndExpense.gf_setProjectInfo(TimeExpenseDatabase.Project, lo_Slip, lo_List))
        Time1.gf_SetJobCodeRate(lo_Slip, lo_List, True, False, False)
        TEDetail.SetTotals(lo_Slip)
        lo_List.Add("total") : lo_List.Add("total_with_tax")
        lo_Slip.completion_image = "../AO_Images/slip_complete.png" : lo_List.Add("completion_image")
        lo_Slip.ParamList = lo_List
        Return lo_Slip
    End Function

    Private Function fp_Row(ByVal pSlipID As Guid) As DataRow
        Dim ldt As DataTable = Time_Expense.gf_GetTimeExpenseDetail(pSlipID)
        Return If(ldt.Rows.Count = 0, Nothing, ldt.Rows(0))
    End Function

    <Fact>
    Public Sub TimeCard_NewSlip_IsSavedWithTheJobCodeRate()
        Dim lo_Slip = fp_TimeSlip(TimeExpenseDatabase.EmployeeA, TimeExpenseDatabase.JobCodeWithRate, 3.5)

        Assert.Equal(1S, lo_Slip.CreateUpdateTimeExpense(False))

        Dim lo_Row = fp_Row(lo_Slip.time_expense_id)
        Assert.Equal(3.5, CDbl(lo_Row("hours")))
        Assert.Equal(120.0, CDbl(lo_Row("bill_rate")))
        Assert.Equal(420.0, CDbl(lo_Row("total")))
    End Sub

    <Fact>
    Public Sub TimeCard_JobCodeWithoutRate_TakesTheMembersRate()
        Dim lo_Slip = fp_TimeSlip(TimeExpenseDatabase.EmployeeB, TimeExpenseDatabase.JobCodeWithoutRate, 2)

        Assert.Equal(1S, lo_Slip.CreateUpdateTimeExpense(False))

        Dim lo_Row = fp_Row(lo_Slip.time_expense_id)
        Assert.Equal(90.0, CDbl(lo_Row("bill_rate")))
        Assert.Equal(180.0, CDbl(lo_Row("total")))
        Assert.Equal("Drafter", lo_Row("employee_role").ToString)
    End Sub

    ' Neither the job code, the member nor the employee's resource record has a rate: the company's default cost rate is taken.
    <Fact>
    Public Sub TimeCard_NoRateAnywhere_TakesTheDefaultCostRate()
        Try
            gf_ExecuteQuery(f_Db.Connection, "UPDATE project_member SET bill_rate = NULL WHERE user_id = '" & TimeExpenseDatabase.EmployeeB & "'; " & _
                "UPDATE user_hr SET cost_rate = NULL WHERE user_id = '" & TimeExpenseDatabase.EmployeeB & "'; UPDATE preferences_user_defaults SET cost_rate = 55;")
            Dim lo_Slip = fp_TimeSlip(TimeExpenseDatabase.EmployeeB, TimeExpenseDatabase.JobCodeWithoutRate, 2)

            Assert.Equal(55.0, CDbl(lo_Slip.bill_rate))
            Assert.Equal(110.0, CDbl(lo_Slip.total))
        Finally
            gf_ExecuteQuery(f_Db.Connection, "UPDATE project_member SET bill_rate = 90 WHERE user_id = '" & TimeExpenseDatabase.EmployeeB & "'; " & _
                "UPDATE user_hr SET cost_rate = 30 WHERE user_id = '" & TimeExpenseDatabase.EmployeeB & "'; UPDATE preferences_user_defaults SET cost_rate = 0;")
        End Try
    End Sub

    <Fact>
    Public Sub ExpenseSlip_FlatRate_IsItsOwnTotal()
        Dim lo_Slip = fp_TimeSlip(TimeExpenseDatabase.EmployeeA, TimeExpenseDatabase.JobCodeWithRate, 1)
        lo_Slip.slip_type_id = SlipType.Expense
        lo_Slip.rate_type_id = RateTypes.Custom_Rate
        lo_Slip.bill_rate = 45.5
        lo_Slip.account_code_id = New Guid(TimeExpenseDatabase.Travel) : lo_Slip.ParamList.Add("account_code_id")
        lo_Slip.flag_markup = 1 : lo_Slip.ParamList.Add("flag_markup")
        TEDetail.SetTotals(lo_Slip)

        Assert.Equal(1S, lo_Slip.CreateUpdateTimeExpense(False))

        Dim lo_Row = fp_Row(lo_Slip.time_expense_id)
        Assert.Equal(2, CInt(lo_Row("slip_type_id")))
        Assert.Equal(45.5, CDbl(lo_Row("total")))
        Assert.Equal(1, CInt(lo_Row("flag_markup")))
    End Sub

    ' TEDetail opened on a saved expense slip (?SlipID=): Page_Load fills the slip from its row and
    ' fp_InitilizeControl puts it into the form, its type included (a save writes the type checked).
    <Fact>
    Public Sub ReopenedExpenseSlip_ShowsTheExpenseType()
        Dim lo_Slip = fp_TimeSlip(TimeExpenseDatabase.EmployeeA, TimeExpenseDatabase.JobCodeWithRate, 1)
        lo_Slip.slip_type_id = SlipType.Expense
        lo_Slip.account_code_id = New Guid(TimeExpenseDatabase.Travel) : lo_Slip.ParamList.Add("account_code_id")
        Assert.Equal(1S, lo_Slip.CreateUpdateTimeExpense(False))
        Dim lo_Loaded As New Time_Expense
        TypeHelper.gf_FillObjectProperties(lo_Loaded, fp_Row(lo_Slip.time_expense_id))
        lo_Loaded.State = BoState.Old

        Dim lo_Page = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(TEDetail)), TEDetail)
        Dim lo_Time As New Web.UI.WebControls.RadioButton With {.Checked = True}, lo_Expense As New Web.UI.WebControls.RadioButton
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        GetType(TEDetail).GetProperty("optTime", lo_Flags).SetValue(lo_Page, lo_Time)
        GetType(TEDetail).GetProperty("optExpense", lo_Flags).SetValue(lo_Page, lo_Expense)
        GetType(TEDetail).GetField("_timeexpenseObj", lo_Flags).SetValue(lo_Page, lo_Loaded)
        GetType(TEDetail).GetMethod("fp_InitilizeControl", lo_Flags).Invoke(lo_Page, Nothing)

        Assert.True(lo_Expense.Checked)
        Assert.False(lo_Time.Checked)
    End Sub

    <Fact>
    Public Sub EditSlip_UpdatesOnlyTheListedFields()
        Dim lo_Slip = fp_TimeSlip(TimeExpenseDatabase.EmployeeA, TimeExpenseDatabase.JobCodeWithRate, 1)
        lo_Slip.CreateUpdateTimeExpense(False)

        lo_Slip.hours = 6 : lo_Slip.description = "Revised plans"
        TEDetail.SetTotals(lo_Slip)
        lo_Slip.ParamList = New Collections.ArrayList From {"time_expense_id", "hours", "total", "description"}
        Assert.Equal(1S, lo_Slip.CreateUpdateTimeExpense(True))

        Dim lo_Row = fp_Row(lo_Slip.time_expense_id)
        Assert.Equal(6.0, CDbl(lo_Row("hours")))
        Assert.Equal(720.0, CDbl(lo_Row("total")))
        Assert.Equal("Revised plans", lo_Row("description").ToString)
    End Sub

    <Fact>
    Public Sub DuplicateAndDelete_CopyThenRemoveTheSlip()
        Dim lo_Slip = fp_TimeSlip(TimeExpenseDatabase.EmployeeA, TimeExpenseDatabase.JobCodeWithRate, 2)
        lo_Slip.CreateUpdateTimeExpense(False)
        Dim lg_Original As Guid = lo_Slip.time_expense_id

        lo_Slip.time_expense_id = Guid.NewGuid
        Assert.Equal(1S, lo_Slip.CreateUpdateTimeExpense(False, True))
        Assert.Equal(2.0, CDbl(fp_Row(lo_Slip.time_expense_id)("hours")))

        Time_Expense.DeleteTE(lg_Original)
        Assert.Null(fp_Row(lg_Original))
        Assert.NotNull(fp_Row(lo_Slip.time_expense_id))
    End Sub

    <Fact>
    Public Sub ProjectInfo_ApprovalProject_MarksTheSlip_NoProjectFails()
        Dim lo_Slip As New Time_Expense
        Dim lo_List As New Collections.ArrayList

        Assert.True(TimeAndExpense.gf_setProjectInfo(TimeExpenseDatabase.Project, lo_Slip, lo_List))
        Assert.Equal(1, lo_Slip.clc_project_requires_approval)
        Assert.Equal("P-001", lo_Slip.clc_project_number)

        ' A slip with no project: the pages mark it incomplete.
        Assert.False(TimeAndExpense.gf_setProjectInfo("", New Time_Expense, New Collections.ArrayList))
    End Sub

    ' Time1's week summary (fp_FillWeekSummary) of the week of 2/28/2027 for the employee chosen in ddEmployee: Hrs_Entered_Total's hours.
    Private Shared Function fp_WeekEntered(ByVal pEmployee As String) As String
        Dim lo_Page As New Time1
        For Each lo_Prop In GetType(Time1).GetProperties(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If lo_Prop.PropertyType Is GetType(Web.UI.WebControls.Label) AndAlso lo_Prop.CanWrite Then lo_Prop.SetValue(lo_Page, New Web.UI.WebControls.Label)
        Next
        Dim lo_Employees As New Web.UI.WebControls.DropDownList
        lo_Employees.Items.Add(pEmployee)
        GetType(Time1).GetProperty("ddEmployee", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(lo_Page, lo_Employees)
        CType(GetType(Web.UI.Control).GetProperty("ViewState", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(lo_Page), Web.UI.StateBag)("TEWeek") = #2/28/2027#
        GetType(Time1).GetMethod("fp_FillWeekSummary", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lo_Page, Nothing)
        Dim lo_Total = CType(GetType(Time1).GetProperty("Hrs_Entered_Total", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(lo_Page), Web.UI.WebControls.Label)
        Return Text.RegularExpressions.Regex.Replace(lo_Total.Text, "<[^>]*>", "")
    End Function

    ' The time card's week summary adds the chosen employee's hours; the blank item (all employees, as the card's grid lists them) everyone's.
    <Fact>
    Public Sub TimeCardWeekSummary_OneEmployee_OrEveryoneForTheBlankItem()
        For Each lo_Slip In {fp_TimeSlip(TimeExpenseDatabase.EmployeeA, TimeExpenseDatabase.JobCodeWithRate, 3.5), fp_TimeSlip(TimeExpenseDatabase.EmployeeB, TimeExpenseDatabase.JobCodeWithRate, 2)}
            lo_Slip.slip_date = #3/2/2027#
            Assert.Equal(1S, lo_Slip.CreateUpdateTimeExpense(False))
        Next

        Assert.Equal("3.5", fp_WeekEntered(TimeExpenseDatabase.EmployeeA))
        Assert.Equal("5.5", fp_WeekEntered(Guid.Empty.ToString))
    End Sub

    <Fact>
    Public Sub SlipList_ListsTheSlipsWithTheirProjectAndJobCode()
        Dim lo_Slip = fp_TimeSlip(TimeExpenseDatabase.EmployeeB, TimeExpenseDatabase.JobCodeWithRate, 1.25)
        lo_Slip.CreateUpdateTimeExpense(False)

        Dim lo_Sql As New SQLNative
        lo_Sql.AddParameter("@id", SqlDbType.UniqueIdentifier, lo_Slip.time_expense_id)
        Dim ldt As DataTable = lo_Sql.ExecuteSqlDatatable(TEList.gs_SQL & " time_expense " & TEList.gs_JoinSQL & " WHERE time_expense.time_expense_id = @id")

        Assert.Equal(1, ldt.Rows.Count)
        Assert.Equal("Harbor View", ldt.Rows(0)("project_name").ToString)
        Assert.Equal("Design", ldt.Rows(0)("phase_name").ToString)
        Assert.Equal("Drafting", ldt.Rows(0)("job_code_name").ToString)
        Assert.Equal("Bob Builder", ldt.Rows(0)("clc_user_name").ToString)
    End Sub

    ' TEFilter's "Phase & job code" update (btnUpdatePhJb, option 0) on the listed slips: both move to the job code, and
    ' only the time slip takes its rate, as in the job code update; the expense keeps its own.
    <Fact>
    Public Sub FilterPhaseAndJobCode_RatesTheTimeSlipOnly()
        Dim lo_Time = fp_TimeSlip(TimeExpenseDatabase.EmployeeA, TimeExpenseDatabase.JobCodeWithoutRate, 2)
        Dim lo_Expense = fp_TimeSlip(TimeExpenseDatabase.EmployeeA, TimeExpenseDatabase.JobCodeWithoutRate, 1)
        lo_Expense.slip_type_id = SlipType.Expense
        lo_Expense.bill_rate = 42.5
        lo_Expense.account_code_id = New Guid(TimeExpenseDatabase.Travel) : lo_Expense.ParamList.Add("account_code_id")
        TEDetail.SetTotals(lo_Expense)
        Assert.Equal(1S, lo_Time.CreateUpdateTimeExpense(False))
        Assert.Equal(1S, lo_Expense.CreateUpdateTimeExpense(False))
        Web.HttpContext.Current.Session("SLISPIDLIST") = "'" & lo_Time.time_expense_id.ToString & "','" & lo_Expense.time_expense_id.ToString & "'"
        Dim lo_Value As New Time_Expense.UpdateParamValue With {.NewPhaseID = New Guid(TimeExpenseDatabase.Phase), .NewPhaseName = "Design", _
            .NewJobCodeID = New Guid(TimeExpenseDatabase.JobCodeWithRate), .NewJobCodeName = "Drafting"}

        Time_Expense.gf_Update(CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(Web.UI.Page)), Web.UI.Page), _
            Time_Expense.UpdateType.BOTHPHJB, lo_Value, " (upper(completion_image) not like '%BILLED%' or upper(completion_image) not like '%DRAFT%' ) ")

        Assert.Equal(120.0, CDbl(fp_Row(lo_Time.time_expense_id)("bill_rate")))
        Dim lo_Row = fp_Row(lo_Expense.time_expense_id)
        Assert.Equal(TimeExpenseDatabase.JobCodeWithRate, lo_Row("job_code_id").ToString.ToLower)
        Assert.Equal(42.5, CDbl(lo_Row("bill_rate")))
        Assert.Equal(42.5, CDbl(lo_Row("total")))
    End Sub

    ' The Filter tab's page (TEFilter) with each of its controls made, as its markup would, and 25 slips a page.
    Private Shared Function fp_FilterPage() As TEFilter
        Dim lo_Page As TEFilter = CompanyDatabase.NewPage(Of TEFilter)()
        fp_FilterControl(lo_Page, "ddlrowsno").Items.Add("25")
        Return lo_Page
    End Function

    Private Shared Function fp_FilterControl(ByVal pPage As TEFilter, ByVal pID As String) As Object
        Return GetType(TEFilter).GetProperty(pID, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(pPage)
    End Function

    ' The Filter tab opened again with the status Billed kept from the last visit: its first display lists billed slips only.
    <Fact>
    Public Sub FilterPage_SavedStatus_FiltersTheFirstDisplay()
        For Each ls_Status In {"slip_billed", "slip_complete"}
            Dim lo_Slip = fp_TimeSlip(TimeExpenseDatabase.EmployeeA, TimeExpenseDatabase.JobCodeWithRate, 1)
            lo_Slip.completion_image = "../AO_Images/" & ls_Status & ".png"
            Assert.Equal(1S, lo_Slip.CreateUpdateTimeExpense(False))
        Next
        Dim lo_Session = Web.HttpContext.Current.Session
        lo_Session("ID") = lo_Session.SessionID
        lo_Session("TEFilter_ddlStatus") = "slip_billed"
        Dim lo_Page = fp_FilterPage(), lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        GetType(Web.UI.Page).GetField("_context", lo_Flags).SetValue(lo_Page, Web.HttpContext.Current)

        GetType(TEFilter).GetMethod("Page_Load", lo_Flags).Invoke(lo_Page, {Nothing, EventArgs.Empty})

        Dim lo_Rows = CType(fp_FilterControl(lo_Page, "gridTimeExpense").DataSource, DataTable).AsEnumerable()
        Assert.NotEmpty(lo_Rows)
        Assert.All(lo_Rows, Sub(r) Assert.Contains("billed", r("completion_image").ToString))
    End Sub

    ' The Filter tab's pager for 50 slips at 25 a page links pages 1 and 2 only.
    <Fact>
    Public Sub FilterPager_50SlipsAt25APage_LinksTwoPages()
        Dim lo_Page = fp_FilterPage()
        Dim lo_Pager = fp_FilterControl(lo_Page, "rptPager")
        lo_Pager.ItemTemplate = New Web.UI.CompiledTemplateBuilder(Sub(c) c.Controls.Add(New Web.UI.WebControls.LinkButton With {.ID = "LnkPage", .CommandArgument = "0:0"}))

        GetType(TEFilter).GetMethod("PopulatePager", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lo_Page, {50, 0})

        Dim lo_Links = CType(lo_Pager.DataSource, List(Of Web.UI.WebControls.ListItem)).Select(Function(i) i.Text)
        Assert.Equal({"1", "2"}, lo_Links.Where(Function(t) IsNumeric(t)).ToArray())
    End Sub

    <Fact>
    Public Sub ExpenseReceipt_FoundInTheProjectFolder_AsTheAdminPagesStoreIt()
        ' The admin pages keep the document root with "\"; the receipt lies in <root>\Storage\Project Docs\<folder>\Expense_Receipts.
        Dim ls_Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "ElriTecReceipts_" & Guid.NewGuid.ToString("N"))
        Dim ls_Folder As String = IO.Path.Combine(ls_Root, "Storage", "Project Docs", "R-1", "Expense_Receipts")
        IO.Directory.CreateDirectory(ls_Folder)
        IO.File.WriteAllText(IO.Path.Combine(ls_Folder, "hotel.pdf"), "receipt")
        Try
            gf_ExecuteQuery(f_Db.Connection, "UPDATE preferences SET doc_link_path_win = '" & ls_Root.Replace("/", "\") & "';")
            gf_ExecuteQuery(f_Db.Connection, "UPDATE project SET folder = 'R-1' WHERE project_id = '" & TimeExpenseDatabase.Project & "';")

            Assert.Equal(ls_Folder & "/hotel.pdf", TEDetail.gf_GetReciptPath("hotel.pdf", TimeExpenseDatabase.Project))
            Assert.True(String.IsNullOrEmpty(TEDetail.gf_GetReciptPath("missing.pdf", TimeExpenseDatabase.Project)))
        Finally
            IO.Directory.Delete(ls_Root, True)
        End Try
    End Sub

End Class

' The company file of CompanyDatabase with two employees on one project that asks for slip
' approval, a phase, a job code with a rate and one without (its slips take the member's rate),
' and an expense account code.
Public Class TimeExpenseDatabase
    Inherits CompanyDatabase

    Public Const EmployeeA As String = "0000e001-0000-0000-0000-000000000000"
    Public Const EmployeeB As String = "0000e002-0000-0000-0000-000000000000"
    Public Const Project As String = "00000f01-0000-0000-0000-000000000000"
    Public Const Phase As String = "0000b101-0000-0000-0000-000000000000"
    Public Const JobCodeWithRate As String = "0000c101-0000-0000-0000-000000000000"
    Public Const JobCodeWithoutRate As String = "0000c102-0000-0000-0000-000000000000"
    Public Const Travel As String = "0000d001-0000-0000-0000-000000000000"

    Public Sub New()
        fp_Execute("INSERT INTO user_table (user_id, user_logon, clc_user_name, initials, status, is_deleted, ol_client_id, user_hr_id) VALUES " & _
                   "('" & EmployeeA & "', 'Ann', 'Ann Architect', 'AA', 'Active', 0, 1, '" & EmployeeA & "'), " & _
                   "('" & EmployeeB & "', 'Bob', 'Bob Builder', 'BB', 'Active', 0, 1, '" & EmployeeB & "');")
        fp_Execute("INSERT INTO user_hr (user_hr_id, user_id, cost_rate, ol_client_id) VALUES ('" & EmployeeA & "', '" & EmployeeA & "', 40, 1), ('" & EmployeeB & "', '" & EmployeeB & "', 30, 1);")
        fp_Execute("INSERT INTO project (project_id, project_name, project_number, flag_slip_approval, ol_client_id) VALUES ('" & Project & "', 'Harbor View', 'P-001', 1, 1);")
        fp_Execute("INSERT INTO project_member (project_member_id, project_id, user_id, bill_rate, member_role, ol_client_id) VALUES " & _
                   "('0000a001-0000-0000-0000-000000000000', '" & Project & "', '" & EmployeeA & "', 100, 'Architect', 1), " & _
                   "('0000a002-0000-0000-0000-000000000000', '" & Project & "', '" & EmployeeB & "', 90, 'Drafter', 1);")
        fp_Execute("INSERT INTO project_phase (project_phase_id, project_id, phase_name, ol_client_id) VALUES ('" & Phase & "', '" & Project & "', 'Design', 1);")
        fp_Execute("INSERT INTO project_job_code (project_job_code_id, project_id, job_code_name, bill_rate, flag_cap, ol_client_id) VALUES " & _
                   "('" & JobCodeWithRate & "', '" & Project & "', 'Drafting', 120, 1, 1), ('" & JobCodeWithoutRate & "', '" & Project & "', 'Site visit', NULL, 0, 1);")
        fp_Execute("INSERT INTO account_code (account_code_id, account_type, code, name, mark_up, ol_client_id) VALUES ('" & Travel & "', 'Expense', 'Travel', 'Travel', 10, 1);")
    End Sub

    Private Sub fp_Execute(ByVal pSQL As String)
        Using lo_Cmd As New SqlClient.SqlCommand(pSQL, Connection)
            lo_Cmd.ExecuteNonQuery()
        End Using
    End Sub

End Class
