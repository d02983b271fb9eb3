' The Projects module's data work (Project.vb, project_address, project_contact, Project_member, the
' new-project defaults of ProjectAddNewProject) on a new company file (CompanyDatabase) with the
' administrator's session open: a project made from a client, its details edited, a team member with
' rate and role, the lists, duplicate and delete.
Public Class ProjectTests
    Implements IClassFixture(Of CompanyDatabase)

    Private ReadOnly f_Db As CompanyDatabase

    Public Sub New(ByVal pDb As CompanyDatabase)
        f_Db = pDb
    End Sub

    Private Function fp_Scalar(ByVal pSQL As String) As String
        Return gf_ExecuteQueryScalar(pSQL, f_Db.Connection)
    End Function

    ' A client, and a project made from it as the new-project page makes it (Add_New_Project,
    ' Add_Project_Contacts, Add_Project_Address, Add_Project_InvoiceDefaults).
    Private Function fp_NewProject(ByVal pNumber As String, ByVal pName As String) As Project
        Dim lo_Client As New Contact
        lo_Client.contact_id = Guid.NewGuid()
        lo_Client.contact_name = pName & " Client"
        lo_Client.clc_contact_name_display = lo_Client.contact_name
        lo_Client.ol_client_id = 1
        lo_Client.create_date = Date.UtcNow
        lo_Client.modify_date = Date.UtcNow
        lo_Client.created_by_id = New Guid(CompanyDatabase.AdminID)
        lo_Client.Create()

        Dim lo_Project As New Project
        lo_Project.project_id = Guid.NewGuid
        lo_Project.project_number = pNumber
        lo_Project.project_name = pName
        lo_Project.contact_id = lo_Client.contact_id
        lo_Project.status = "Active"
        lo_Project.created_by_id = New Guid(CompanyDatabase.AdminID)
        lo_Project.ol_client_id = 1
        lo_Project.project_type_display = "Billable"
        lo_Project.project_type_id = New Guid("00000001-0000-0000-0000-000000000000")
        lo_Project.flag_billable = 1
        lo_Project.Insert_project()

        Dim lo_Contact As New project_contact
        lo_Contact.project_contact_id = Guid.NewGuid
        lo_Contact.contact_id = lo_Client.contact_id
        lo_Contact.project_id = lo_Project.project_id
        lo_Contact.is_active = 1
        lo_Contact.is_default = 1
        lo_Contact.ol_client_id = 1
        lo_Contact.sort_order = 1
        lo_Contact.Insert_project_contact()

        Dim lo_Address As New project_address
        lo_Address.project_address_id = Guid.NewGuid
        lo_Address.project_id = lo_Project.project_id
        lo_Address.project_address1 = "1 Main Street"
        lo_Address.project_city = "Springfield"
        lo_Address.Insert_project_address()

        ProjectAddNewProject.Add_Project_InvoiceDefaults(lo_Project.project_id, lo_Project.project_type_id.ToString, 1)
        Return lo_Project
    End Function

    Private Sub fp_AddMember(ByVal pProjectId As Guid, ByVal pUserId As String, ByVal pRate As Double, ByVal pRole As String)
        Dim lo_Member As New Project_member
        lo_Member.project_member_id = Guid.NewGuid
        lo_Member.project_id = pProjectId
        lo_Member.user_id = New Guid(pUserId)
        lo_Member.flag_active = 1
        lo_Member.bill_rate = pRate
        lo_Member.member_role = pRole
        lo_Member.ol_client_id = 1
        lo_Member.sort_order = 1
        lo_Member.Insert_project_member()
    End Sub

    ' The Slips tab's grid page (ProjectSlipsFilters) on a request with pQuery, for the project pProjectId, its controls made.
    Private Function fp_SlipsPage(ByVal pProjectId As String, ByVal pQuery As String) As ProjectSlipsFilters
        Dim lo_Context As New Web.HttpContext(New Web.HttpRequest("ProjectSlipsFilters.aspx", "http://127.0.0.1/Project/ProjectSlipsFilters.aspx", pQuery), New Web.HttpResponse(New IO.StringWriter()))
        Web.SessionState.SessionStateUtility.AddHttpSessionStateToContext(lo_Context, Web.SessionState.SessionStateUtility.GetHttpSessionStateFromContext(Web.HttpContext.Current))
        Web.HttpContext.Current = lo_Context
        lo_Context.Session("pid") = pProjectId
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As ProjectSlipsFilters = CompanyDatabase.NewPage(Of ProjectSlipsFilters)()
        GetType(Web.UI.Page).GetField("_context", lo_Flags).SetValue(lo_Page, lo_Context)
        GetType(Web.UI.Page).GetField("_request", lo_Flags).SetValue(lo_Page, lo_Context.Request)
        fp_SlipsControl(Of Web.UI.WebControls.DropDownList)(lo_Page, "ddlrowsno").Items.Add("20")
        Return lo_Page
    End Function

    Private Shared Function fp_SlipsControl(Of T)(ByVal pPage As ProjectSlipsFilters, ByVal pID As String) As T
        Return CType(GetType(ProjectSlipsFilters).GetProperty(pID, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(pPage), T)
    End Function

    <Fact>
    Public Sub NewProject_FromClient_HasClientAddressAndBillingDefaults()
        f_Db.NewSession(CompanyDatabase.AdminID)

        Dim lo_Project = fp_NewProject("P-100", "Harbor Annex")

        Dim ldt_Info As DataTable = Project.gf_getProjectInfo(lo_Project.project_id)
        Assert.Equal("Harbor Annex", ldt_Info.Rows(0)("project_name").ToString)
        Assert.Equal(lo_Project.contact_id.ToString, fp_Scalar("SELECT contact_id FROM project_contact WHERE project_id = '" & lo_Project.project_id.ToString & "' AND is_default = 1;"))
        Assert.Equal("Springfield", fp_Scalar("SELECT project_city FROM project_address WHERE project_id = '" & lo_Project.project_id.ToString & "';"))
        ' The company's invoice defaults give the project its billing options (the interest terms are a
        ' value list choice the company file leaves empty).
        Assert.Equal("Hourly Rate", fp_Scalar("SELECT invoice_method FROM project_bill WHERE project_id = '" & lo_Project.project_id.ToString & "';"))
        ' and the company's invoice template, without which Generate invoices makes no draft.
        Assert.Equal("00000001-0000-0000-0000-000000000000", fp_Scalar("SELECT invoice_report FROM project_bill WHERE project_id = '" & lo_Project.project_id.ToString & "';"))
    End Sub

    ' The new-project page's Add_New_Project stores the chosen type (here Billable) as the project's category.
    <Fact>
    Public Sub NewProject_Billable_IsStoredInTheBillableCategory()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Client = fp_NewProject("P-160", "Pier Lofts")
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As Object = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(ProjectAddNewProject))
        GetType(Web.UI.Control).GetConstructor(Type.EmptyTypes).Invoke(lo_Page, Nothing)
        GetType(ProjectAddNewProject).GetField("obj", lo_Flags).SetValue(lo_Page, New Project)
        For Each lo_Control As Web.UI.Control In New Web.UI.Control() {New Web.UI.WebControls.TextBox With {.ID = "txtprjNo", .Text = "P-161"}, _
                New Web.UI.WebControls.TextBox With {.ID = "txtprjName", .Text = "Pier Lofts Annex"}, _
                New Web.UI.HtmlControls.HtmlInputHidden With {.ID = "Hidden_Contact_Id", .Value = lo_Client.contact_id.ToString}, _
                New Web.UI.WebControls.RadioButton With {.ID = "radBillable", .Checked = True}, _
                New Web.UI.WebControls.RadioButton With {.ID = "radRFP"}, New Web.UI.WebControls.RadioButton With {.ID = "radInternal"}}
            GetType(ProjectAddNewProject).GetProperty(lo_Control.ID, lo_Flags).SetValue(lo_Page, lo_Control)
        Next

        GetType(ProjectAddNewProject).GetMethod("Add_New_Project", lo_Flags).Invoke(lo_Page, Nothing)

        Assert.Equal("Billable", fp_Scalar("SELECT clc_category FROM project WHERE project_number = 'P-161';"))
    End Sub

    ' The new-project page's misc row carries the company's area unit (preferences), which the General tab shows.
    <Fact>
    Public Sub NewProject_MiscRow_HasTheCompanysAreaUnits()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Project = fp_NewProject("P-150", "Quay Offices")
        Dim lo_Page As Object = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(ProjectAddNewProject))
        GetType(Web.UI.Control).GetConstructor(Type.EmptyTypes).Invoke(lo_Page, Nothing)
        GetType(ProjectAddNewProject).GetMethod("Add_Project_Misc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lo_Page, New Object() {lo_Project.project_id})

        Assert.Equal("SF|SF", fp_Scalar("SELECT construction_unit + '|' + sitework_unit FROM project_misc WHERE project_id = '" & lo_Project.project_id.ToString & "';"))
    End Sub

    <Fact>
    Public Sub EditDetails_NewNameNumberAndAddress_AreStored()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Project = fp_NewProject("P-200", "Library")

        Dim lo_Edit As New Project
        lo_Edit.project_id = lo_Project.project_id
        lo_Edit.project_number = "P-201"
        lo_Edit.project_name = "Library West"
        lo_Edit.ol_client_id = 1
        lo_Edit.Update_project(lo_Project.project_id, True)
        Dim lo_Address As New project_address
        lo_Address.project_city = "Shelbyville"
        lo_Address.Update_project_address(New Guid(fp_Scalar("SELECT project_address_id FROM project_address WHERE project_id = '" & lo_Project.project_id.ToString & "';")))

        Assert.Equal("P-201", fp_Scalar("SELECT project_number FROM project WHERE project_id = '" & lo_Project.project_id.ToString & "';"))
        Assert.Equal("Library West", fp_Scalar("SELECT project_name FROM project WHERE project_id = '" & lo_Project.project_id.ToString & "';"))
        ' Only the fields set are written: the street stays.
        Assert.Equal("1 Main Street|Shelbyville", fp_Scalar("SELECT project_address1 + '|' + project_city FROM project_address WHERE project_id = '" & lo_Project.project_id.ToString & "';"))
    End Sub

    ' Project > Details opens with the project's type chosen in the type list, which a Save writes back.
    <Fact>
    Public Sub DetailsTab_OpensWithTheProjectsTypeChosen()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Project = fp_NewProject("P-250", "Pier")
        gf_ExecuteQuery(f_Db.Connection, "UPDATE project SET clc_project_type_name = 'RFP' WHERE project_id = '" & lo_Project.project_id.ToString & "';")
        Web.HttpContext.Current.Session("pid") = lo_Project.project_id.ToString
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As ProjectAddress = CompanyDatabase.NewPage(Of ProjectAddress)()
        GetType(ProjectAddress).GetMethod("fp_fillDropDown", lo_Flags).Invoke(lo_Page, Nothing)
        GetType(ProjectAddress).GetMethod("BindData", lo_Flags).Invoke(lo_Page, Nothing)

        Dim lo_Types = CType(GetType(ProjectAddress).GetProperty("ddPrjType", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.DropDownList)
        Assert.Equal(fp_Scalar("SELECT vl_values_id FROM value_lists_values WHERE vl_id = 3 AND description = 'RFP';"), lo_Types.SelectedValue)
        Assert.Equal("RFP", lo_Types.SelectedItem.Text)
    End Sub

    ' Project > Details, Add job codes: each template job code comes with its own bill rate; one without a rate does
    ' not take the rate of the code added before it.
    <Fact>
    Public Sub AddJobCodes_FromTheTemplate_KeepEachCodesOwnRate()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Project = fp_NewProject("P-255", "Wharf")
        Const lc_Type As String = "00000009-0000-0000-0000-000000000000"
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO pref_job_codes (pref_job_code_id, pref_project_types_id, description, bill_rate, cap_flag, active_flag, sort_order, ol_client_id) VALUES " & _
            "('00000901-0000-0000-0000-000000000000', '" & lc_Type & "', 'Surveyor', 80, 0, 1, 1, 1), ('00000902-0000-0000-0000-000000000000', '" & lc_Type & "', 'Drafter', NULL, 0, 1, 2, 1);")
        Web.HttpContext.Current.Session("pid") = lo_Project.project_id.ToString
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As ProjectAddress = CompanyDatabase.NewPage(Of ProjectAddress)()
        CType(GetType(ProjectAddress).GetProperty("hdnProjectTypeId", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.HiddenField).Value = lc_Type
        CType(GetType(ProjectAddress).GetProperty("hdn_jobcode", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.HiddenField).Value = Guid.Empty.ToString

        GetType(ProjectAddress).GetMethod("btnjobcodeOk_Click", lo_Flags).Invoke(lo_Page, {Nothing, EventArgs.Empty})

        Dim ls_Codes As String = "SELECT bill_rate FROM project_job_code WHERE project_id = '" & lo_Project.project_id.ToString & "' AND job_code_name = "
        Assert.Equal(80.0, CDbl(fp_Scalar(ls_Codes & "'Surveyor';")))
        Assert.Equal("", fp_Scalar(ls_Codes & "'Drafter';"))
    End Sub

    ' A new project number renames the project's document folder and rewrites the stored paths of its documents;
    ' another project's documents, whose folder name holds the old number, keep theirs.
    <Fact>
    Public Sub NewProjectNumber_RewritesOnlyThatProjectsDocumentPaths()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Renamed = fp_NewProject("P-260", "Mill")
        Dim lo_Other = fp_NewProject("P-2601", "Kiln")
        For Each lo_Doc In {(lo_Renamed, "D:\Docs\P-260\plan.pdf"), (lo_Other, "D:\Docs\P-2601\plan.pdf")}
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO document (document_id, clc_project_id, file_unc_path, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', '" & lo_Doc.Item1.project_id.ToString & "', '" & lo_Doc.Item2 & "', 1);")
        Next
        Web.HttpContext.Current.Session("pid") = lo_Renamed.project_id.ToString

        GetType(ProjectAddress).GetMethod("UpdateFileUncPath", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(New ProjectAddress, {"P-260", "P-270"})

        Assert.Equal("D:\Docs\P-270\plan.pdf", fp_Scalar("SELECT file_unc_path FROM document WHERE clc_project_id = '" & lo_Renamed.project_id.ToString & "';"))
        Assert.Equal("D:\Docs\P-2601\plan.pdf", fp_Scalar("SELECT file_unc_path FROM document WHERE clc_project_id = '" & lo_Other.project_id.ToString & "';"))
    End Sub

    <Fact>
    Public Sub TeamMember_RateAndRole_AreWhatSlipsRead_AndListHisProjects()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Mine = fp_NewProject("P-300", "Museum")
        Dim lo_Other = fp_NewProject("P-301", "School")
        fp_AddMember(lo_Mine.project_id, CompanyDatabase.AdminID, 125, "Project Architect")

        Dim ldt_Member As DataTable = Project_member.gf_GetMemberDetail(New Guid(CompanyDatabase.AdminID), lo_Mine.project_id)
        Assert.Equal(125.0, CDbl(ldt_Member.Rows(0)("bill_rate")))
        Assert.Equal("Project Architect", ldt_Member.Rows(0)("member_role").ToString)
        Assert.Equal(0, Project_member.gf_GetMemberDetail(New Guid(CompanyDatabase.AdminID), lo_Other.project_id).Rows.Count)

        ' "My projects": the active projects the user is a member of.
        Dim la_Mine = Project.gf_getUserProjects(New Guid(CompanyDatabase.AdminID)).AsEnumerable.Select(Function(r) r("project_number").ToString).ToList
        Assert.Contains("P-300", la_Mine)
        Assert.DoesNotContain("P-301", la_Mine)
    End Sub

    <Fact>
    Public Sub DuplicateProject_CopiesTeamAndClient_UnderTheNewNumber()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Project = fp_NewProject("P-400", "Clinic")
        fp_AddMember(lo_Project.project_id, CompanyDatabase.AdminID, 90, "Designer")

        Project.gf_DuplicateProject(lo_Project.project_id.ToString, "P-401", False)

        Dim ls_Copy As String = fp_Scalar("SELECT project_id FROM project WHERE project_number = 'P-401';")
        Assert.NotEqual("", ls_Copy)
        Assert.Equal("1", fp_Scalar("SELECT COUNT(*) FROM project_member WHERE project_id = '" & ls_Copy & "';"))
        Assert.Equal(lo_Project.contact_id.ToString, fp_Scalar("SELECT contact_id FROM project WHERE project_id = '" & ls_Copy & "';"))
    End Sub

    ' A copy under the company's next number advances that number; letters then digits count on too.
    <Fact>
    Public Sub DuplicateProject_UnderTheNextLettersAndDigitsNumber_AdvancesIt()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Project = fp_NewProject("P-410", "Kiosk")
        Dim ls_Next As String = fp_Scalar("SELECT project_number FROM preferences WHERE ol_client_id = '1';")
        gf_ExecuteQuery(f_Db.Connection, "UPDATE preferences SET project_number = 'PRJ0411';")
        Try
            Project.gf_DuplicateProject(lo_Project.project_id.ToString, "PRJ0411", False)

            Assert.Equal("PRJ0412", fp_Scalar("SELECT project_number FROM preferences WHERE ol_client_id = '1';"))
        Finally
            gf_ExecuteQuery(f_Db.Connection, "UPDATE preferences SET project_number = '" & ls_Next & "';")
        End Try
    End Sub

    <Fact>
    Public Sub DeleteProject_WithSlips_IsRefused_WithoutIsRemoved()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Used = fp_NewProject("P-500", "Depot")
        Dim lo_Unused = fp_NewProject("P-501", "Shed")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO time_expense (time_expense_id, project_id, user_id, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', '" & lo_Used.project_id.ToString & "', '" & CompanyDatabase.AdminID & "', 1);")

        Assert.False(Project.gf_DeleteAllProjectDetails(lo_Used.project_id))
        Assert.True(Project.gf_DeleteAllProjectDetails(lo_Unused.project_id))
        Project.gf_DeleteAllProject(lo_Unused.project_id)

        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM project WHERE project_id = '" & lo_Unused.project_id.ToString & "';"))
        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM project_address WHERE project_id = '" & lo_Unused.project_id.ToString & "';"))
        Assert.Equal("1", fp_Scalar("SELECT COUNT(*) FROM project WHERE project_id = '" & lo_Used.project_id.ToString & "';"))
    End Sub

    ' Project > General, accrual figures: a project that cost twice its net billing shows -100% profitability.
    <Fact>
    Public Sub GeneralTab_CostTwiceTheNetBilling_ShowsMinus100Profitability()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Project = fp_NewProject("P-600", "Kiln")
        Dim ls_Id As String = lo_Project.project_id.ToString
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO invoice (invoice_id, project_id, invoice_amount, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', '" & ls_Id & "', 1000, 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO time_expense (time_expense_id, project_id, hours, cost_rate, completion_image, slip_type_id, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', '" & ls_Id & "', 20, 100, 'Complete', 1, 1);")
        Web.HttpContext.Current.Session("pid") = ls_Id
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(ProjectGeneral)), ProjectGeneral)
        For Each ls_Box In {"txtTotalCostToDate", "txtNetBillPlusMarkup", "txtTotalAccuredProfit", "txtProfitability"}
            GetType(ProjectGeneral).GetProperty(ls_Box, lo_Flags).SetValue(lo_Page, New Web.UI.WebControls.TextBox)
        Next
        GetType(ProjectGeneral).GetMethod("fp_AccruedCalculations", lo_Flags).Invoke(lo_Page, Nothing)

        Assert.Equal("-100%", CType(GetType(ProjectGeneral).GetProperty("txtProfitability", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.TextBox).Text)
    End Sub

    ' Project > General, Save Data with words in the site area box: nothing can be stored, and the user is told so.
    <Fact>
    Public Sub GeneralTab_SaveWithWordsForTheSiteArea_TellsTheUserItWasNotSaved()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Web.HttpContext.Current.Session("pid") = fp_NewProject("P-605", "Kennel").project_id.ToString
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As ProjectGeneral = CompanyDatabase.NewPage(Of ProjectGeneral)()
        CType(GetType(ProjectGeneral).GetProperty("txtSiteArea", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.TextBox).Text = "about 500"
        CompanyDatabase.AddScriptManager(lo_Page)

        GetType(ProjectGeneral).GetMethod("imgbtnSaveData_Click", lo_Flags).Invoke(lo_Page, {Nothing, Nothing})

        Assert.True(lo_Page.ClientScript.IsStartupScriptRegistered(GetType(ProjectGeneral), "saveError"))
    End Sub

    ' The project summary's phase grid rolls child phases up into their parent: the parent's hours are its
    ' children's, and its rate is their fees over those hours (two children at 100 an hour give 100).
    <Fact>
    Public Sub ProjectSummary_ParentPhase_RateIsItsChildrensFeesOverTheirHours()
        Dim lo_Tbl As New DataTable
        For Each ls_Col In {"project_phase_id", "parent_id"}
            lo_Tbl.Columns.Add(ls_Col, GetType(String))
        Next
        For Each ls_Col In {"node_has_children", "flag_hourly_fee"}
            lo_Tbl.Columns.Add(ls_Col, GetType(Integer))
        Next
        For Each ls_Col In {"BasicHours", "ActRate", "ActFeeExp", "InvFeeExp", "InvHRFee", "InvPerc", "ActPerc", "InvRem", "BudFeeExp", "BudHourlyFee"}
            lo_Tbl.Columns.Add(ls_Col, GetType(Double))
        Next
        lo_Tbl.Rows.Add("P", DBNull.Value, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 4000, 0)
        lo_Tbl.Rows.Add("C1", "P", 0, 0, 10, 100, 1000, 0, 0, 0, 0.5, 2000, 2000, 0)
        lo_Tbl.Rows.Add("C2", "P", 0, 0, 20, 100, 2000, 0, 0, 0, 1, 0, 2000, 0)

        GetType(ProjectSummary).GetMethod("fp_VerifyColSums", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(New ProjectSummary, New Object() {lo_Tbl})

        Assert.Equal(30.0, lo_Tbl.Rows(0)("BasicHours"))
        Assert.Equal(100.0, lo_Tbl.Rows(0)("ActRate"))
    End Sub

    ' ProjectAwardDetailView's save: the award's edited fields are stored and its creation date stays.
    <Fact>
    Public Sub EditAward_KeepsItsCreationDate()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Project = fp_NewProject("P-510", "Pavilion")
        Dim lo_Award As New project_award
        lo_Award.project_award_id = Guid.NewGuid
        lo_Award.project_id = lo_Project.project_id
        lo_Award.name = "Design Prize"
        lo_Award.ol_client_id = 1
        lo_Award.create_date = #5/4/2020#
        lo_Award.Insert_project_award()

        Dim lo_Edit As New project_award
        lo_Edit.name = "Design Prize 2020"
        lo_Edit.flag_use = 1
        lo_Edit.sort_order = 1
        lo_Edit.Update_project_award(lo_Award.project_award_id)

        Assert.Equal("Design Prize 2020", fp_Scalar("SELECT name FROM project_award WHERE project_award_id = '" & lo_Award.project_award_id.ToString & "';"))
        Assert.Equal(#5/4/2020#, CDate(fp_Scalar("SELECT create_date FROM project_award WHERE project_award_id = '" & lo_Award.project_award_id.ToString & "';")))
    End Sub

    ' Project > Checklists: a Save (or a new task) totals each parent task from its children, from the
    ' bottom up: a root over a parent of two tasks (5 and 7 hours) and a task of 3 hours gets 15, its child 12,
    ' and the phase the total of its root tasks.
    <Fact>
    Public Sub Checklist_NestedTasks_ParentsTotalTheirChildrenFromTheBottomUp()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Project = fp_NewProject("P-520", "Granary")
        Dim ls_Phase As String = Guid.NewGuid.ToString
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_phase (project_phase_id, project_id, phase_name, ol_client_id) VALUES ('" & ls_Phase & "', '" & lo_Project.project_id.ToString & "', 'Design', 1);")
        Dim la_Ids = Enumerable.Range(0, 5).Select(Function(i) Guid.NewGuid.ToString).ToArray
        For Each lo_Task In {(la_Ids(0), "NULL", "NULL", 1), (la_Ids(1), "'" & la_Ids(0) & "'", "NULL", 1), (la_Ids(2), "'" & la_Ids(1) & "'", "5", 0), (la_Ids(3), "'" & la_Ids(1) & "'", "7", 0), (la_Ids(4), "'" & la_Ids(0) & "'", "3", 0)}
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_task (project_task_id, project_id, phase_id, parent_id, budget_hours, node_has_children, node_expanded, ol_client_id) VALUES ('" & lo_Task.Item1 & "', '" & lo_Project.project_id.ToString & "', '" & ls_Phase & "', " & lo_Task.Item2 & ", " & lo_Task.Item3 & ", " & lo_Task.Item4 & ", 1, 1);")
        Next
        Dim lo_Page As Object = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(ProjectCheckListsFilters))

        GetType(ProjectCheckListsFilters).GetMethod("fp_UpdateParentTaskBudgetHoursAndAmounts", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lo_Page, New Object() {New Guid(ls_Phase), True})

        Assert.Equal(12.0, CDbl(fp_Scalar("SELECT budget_hours FROM project_task WHERE project_task_id = '" & la_Ids(1) & "';")))
        Assert.Equal(15.0, CDbl(fp_Scalar("SELECT budget_hours FROM project_task WHERE project_task_id = '" & la_Ids(0) & "';")))
        Assert.Equal(15.0, CDbl(fp_Scalar("SELECT clc_tasks_budget_hours FROM project_phase WHERE project_phase_id = '" & ls_Phase & "';")))
    End Sub

    ' Project > Checklists, Move down on a root task: it changes places with the next root task, not with a subtask;
    ' on the last root task it keeps its place.
    <Fact>
    Public Sub Checklist_MovingARootTaskDown_SwapsItWithTheNextRootTask()
        Dim ls_Project As String = Guid.NewGuid.ToString, ls_Phase As String = Guid.NewGuid.ToString, ls_Type As String = Guid.NewGuid.ToString
        f_Db.NewSession(CompanyDatabase.AdminID)("pid") = ls_Project
        Dim la_Ids = Enumerable.Range(0, 3).Select(Function(i) Guid.NewGuid.ToString).ToArray
        For Each lo_Task In {(la_Ids(0), "NULL", 1), (la_Ids(1), "'" & la_Ids(0) & "'", 2), (la_Ids(2), "NULL", 3)}
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_task (project_task_id, project_id, phase_id, project_task_type_id, parent_id, sort_order, ol_client_id) VALUES ('" & lo_Task.Item1 & "', '" & ls_Project & "', '" & ls_Phase & "', '" & ls_Type & "', " & lo_Task.Item2 & ", " & lo_Task.Item3 & ", 1);")
        Next
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As ProjectCheckListsFilters = CompanyDatabase.NewPage(Of ProjectCheckListsFilters)()
        For Each lo_Value In {("hdnSelectedTaskId", la_Ids(0)), ("hdnSortOrder", "1"), ("hdnPhaseId", ls_Phase)}
            CType(GetType(ProjectCheckListsFilters).GetProperty(lo_Value.Item1, lo_Flags).GetValue(lo_Page), Web.UI.WebControls.HiddenField).Value = lo_Value.Item2
        Next

        GetType(ProjectCheckListsFilters).GetMethod("lnkMoveDown_Click", lo_Flags).Invoke(lo_Page, New Object() {Nothing, EventArgs.Empty})

        Assert.Equal("3", fp_Scalar("SELECT sort_order FROM project_task WHERE project_task_id = '" & la_Ids(0) & "';"))
        Assert.Equal("1", fp_Scalar("SELECT sort_order FROM project_task WHERE project_task_id = '" & la_Ids(2) & "';"))

        ' Now the last root task: moving it down again keeps its place.
        CType(GetType(ProjectCheckListsFilters).GetProperty("hdnSortOrder", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.HiddenField).Value = "3"
        GetType(ProjectCheckListsFilters).GetMethod("lnkMoveDown_Click", lo_Flags).Invoke(lo_Page, New Object() {Nothing, EventArgs.Empty})
        Assert.Equal("3", fp_Scalar("SELECT sort_order FROM project_task WHERE project_task_id = '" & la_Ids(0) & "';"))
    End Sub

    ' Project > Slips, expense slips with Basic chosen: the expenses on the project's basic (capped) job codes.
    <Fact>
    Public Sub SlipsTab_ExpensesWithBasicChosen_ListTheBasicJobCodesExpenses()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim ls_Id As String = fp_NewProject("P-530", "Boathouse").project_id.ToString
        For Each lo_Code In {("Basic", 1, "Prints"), ("Extra", 0, "Travel")}
            Dim ls_Code As String = Guid.NewGuid.ToString
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_job_code (project_job_code_id, project_id, job_code_name, flag_cap, ol_client_id) VALUES ('" & ls_Code & "', '" & ls_Id & "', '" & lo_Code.Item1 & "', " & lo_Code.Item2 & ", 1);")
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO time_expense (time_expense_id, project_id, job_code_id, slip_type_id, description, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', '" & ls_Id & "', '" & ls_Code & "', 2, '" & lo_Code.Item3 & "', 1);")
        Next
        Dim lo_Page = fp_SlipsPage(ls_Id, "stype=E")
        fp_SlipsControl(Of Web.UI.WebControls.RadioButton)(lo_Page, "radBasic").Checked = True

        GetType(ProjectSlipsFilters).GetMethod("bindBottomGrid", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lo_Page, New Object() {""})

        Dim lo_Expenses = CType(fp_SlipsControl(Of Web.UI.WebControls.DataGrid)(lo_Page, "gridExpense").DataSource, DataTable)
        Assert.Equal({"Prints"}, lo_Expenses.AsEnumerable.Select(Function(r) r("description").ToString).ToArray)
    End Sub

    ' Project > Slips, time slips with the status UnApproved chosen: the complete slips.
    <Fact>
    Public Sub SlipsTab_TimeWithUnApprovedChosen_ListTheCompleteSlips()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim ls_Id As String = fp_NewProject("P-535", "Ferry Hall").project_id.ToString
        For Each lo_Slip In {("Drawings", "../AO_Images/slip_complete.png"), ("Survey", "../AO_Images/slip_incomplete.png")}
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO time_expense (time_expense_id, project_id, slip_type_id, description, completion_image, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', '" & ls_Id & "', 1, '" & lo_Slip.Item1 & "', '" & lo_Slip.Item2 & "', 1);")
        Next
        Dim lo_Page = fp_SlipsPage(ls_Id, "stype=T")
        fp_SlipsControl(Of Web.UI.WebControls.DropDownList)(lo_Page, "ddlStatus").Items.Add("UnApproved")

        GetType(ProjectSlipsFilters).GetMethod("bindBottomGrid", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lo_Page, New Object() {""})

        Dim lo_Slips = CType(fp_SlipsControl(Of Web.UI.WebControls.DataGrid)(lo_Page, "gridDetails").DataSource, DataTable)
        Assert.Equal({"Drawings"}, lo_Slips.AsEnumerable.Select(Function(r) r("description").ToString).ToArray)
    End Sub

    ' Project > Slips, time slips with the status UnApproved and the invoice status Billed chosen: the complete slips
    ' and the billed ones.
    <Fact>
    Public Sub SlipsTab_TimeWithUnApprovedAndBilledChosen_ListTheCompleteAndBilledSlips()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim ls_Id As String = fp_NewProject("P-536", "Ferry Pier").project_id.ToString
        For Each lo_Slip In {("Drawings", "../AO_Images/slip_complete.png"), ("Survey", "../AO_Images/slip_incomplete.png"), ("Model", "../AO_Images/slip_billed.png")}
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO time_expense (time_expense_id, project_id, slip_type_id, description, completion_image, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', '" & ls_Id & "', 1, '" & lo_Slip.Item1 & "', '" & lo_Slip.Item2 & "', 1);")
        Next
        Dim lo_Page = fp_SlipsPage(ls_Id, "stype=T")
        fp_SlipsControl(Of Web.UI.WebControls.DropDownList)(lo_Page, "ddlStatus").Items.Add("UnApproved")
        fp_SlipsControl(Of Web.UI.WebControls.DropDownList)(lo_Page, "ddInvStatus").Items.Add("Billed")

        GetType(ProjectSlipsFilters).GetMethod("bindBottomGrid", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lo_Page, New Object() {""})

        Dim lo_Slips = CType(fp_SlipsControl(Of Web.UI.WebControls.DataGrid)(lo_Page, "gridDetails").DataSource, DataTable)
        Assert.Equal({"Drawings", "Model"}, lo_Slips.AsEnumerable.Select(Function(r) r("description").ToString).OrderBy(Function(d) d).ToArray)
    End Sub

    ' Project > Slips, hours by phase: a parent phase shows its children's budget, actual and remaining hours
    ' (10 budget hours, 4 spent: 6 remaining).
    <Fact>
    Public Sub SlipsTab_ParentPhase_RemainingHoursAreItsChildrensBudgetLessActual()
        Dim ls_Project As String = Guid.NewGuid.ToString, ls_Parent As String = Guid.NewGuid.ToString, ls_Child As String = Guid.NewGuid.ToString, ls_Code As String = Guid.NewGuid.ToString
        f_Db.NewSession(CompanyDatabase.AdminID)("pid") = ls_Project
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_phase (project_phase_id, project_id, phase_name, parent_id, node_has_children, budget_hours, ol_client_id) VALUES ('" & ls_Parent & "', '" & ls_Project & "', 'Design', NULL, 1, 0, 1), ('" & ls_Child & "', '" & ls_Project & "', 'Sketches', '" & ls_Parent & "', 0, 10, 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_job_code (project_job_code_id, project_id, job_code_name, flag_cap, ol_client_id) VALUES ('" & ls_Code & "', '" & ls_Project & "', 'Principal', 1, 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO time_expense (time_expense_id, project_id, phase_id, job_code_id, slip_type_id, hours, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', '" & ls_Project & "', '" & ls_Child & "', '" & ls_Code & "', 1, 4, 1);")
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As ProjectSlips = CompanyDatabase.NewPage(Of ProjectSlips)()

        GetType(ProjectSlips).GetMethod("bindGridHours", lo_Flags).Invoke(lo_Page, Nothing)

        Dim lo_Row = CType(CType(GetType(ProjectSlips).GetProperty("gridHours", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.GridView).DataSource, DataTable).Rows(0)
        Assert.Equal({10.0, 4.0, 6.0}, {CDbl(lo_Row("clc_budget_hours")), CDbl(lo_Row("clc_actual_hours")), CDbl(lo_Row("clc_variance_hours"))})
    End Sub

    ' Project > Details job-code tree: checking a job code over one the phase has already leaves that one assigned
    ' once (a second row would show it unchecked).
    <Fact>
    Public Sub DetailsJobCodes_CheckingAParentOfAnAssignedCode_AssignsTheChildOnce()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim ls_Id As String = fp_NewProject("P-540", "Lighthouse").project_id.ToString
        Dim ls_Phase As String = Guid.NewGuid.ToString, ls_Parent As String = Guid.NewGuid.ToString, ls_Child As String = Guid.NewGuid.ToString
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_job_code (project_job_code_id, project_id, job_code_name, parent_id, ol_client_id) VALUES ('" & ls_Parent & "', '" & ls_Id & "', 'Design', NULL, 1), ('" & ls_Child & "', '" & ls_Id & "', 'Design Review', '" & ls_Parent & "', 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_phase_job_code (project_phase_job_code_id, project_phase_id, project_job_code_id, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', '" & ls_Phase & "', '" & ls_Child & "', 1);")
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As ProjectAddress = CompanyDatabase.NewPage(Of ProjectAddress)()
        Dim lo_Phases = CType(GetType(ProjectAddress).GetProperty("treeviewPhases", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.TreeView)
        lo_Phases.Nodes.Add(New Web.UI.WebControls.TreeNode("Design", ls_Phase))
        lo_Phases.Nodes(0).Selected = True
        Dim lo_Codes = CType(GetType(ProjectAddress).GetProperty("treeviewJobCodes", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.TreeView)
        lo_Codes.Nodes.Add(New Web.UI.WebControls.TreeNode("Design", ls_Parent))
        lo_Codes.Nodes(0).ChildNodes.Add(New Web.UI.WebControls.TreeNode("Design Review", ls_Child) With {.Checked = True})
        lo_Codes.Nodes(0).Checked = True

        GetType(ProjectAddress).GetMethod("CheckUncheckNodes", lo_Flags).Invoke(lo_Page, New Object() {True, ls_Parent, lo_Codes.Nodes(0)})

        Assert.Equal("1", fp_Scalar("SELECT COUNT(*) FROM project_phase_job_code WHERE project_phase_id = '" & ls_Phase & "' AND project_job_code_id = '" & ls_Child & "';"))
    End Sub

    ' Preferences > Phases and job codes: checking a job code under one the phase has already leaves that one
    ' assigned once (a second row would show it unchecked).
    <Fact>
    Public Sub PhaseJobCodes_CheckingAChildOfAnAssignedCode_AssignsTheParentOnce()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim ls_Phase As String = Guid.NewGuid.ToString, ls_Parent As String = Guid.NewGuid.ToString, ls_Child As String = Guid.NewGuid.ToString
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO pref_job_codes (pref_job_code_id, description, parent_id, ol_client_id) VALUES ('" & ls_Parent & "', 'Principal', NULL, 1), ('" & ls_Child & "', 'Principal Review', '" & ls_Parent & "', 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO pref_phases_job_codes (pref_phase_job_code_id, pref_phase_id, pref_job_code_id, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', '" & ls_Phase & "', '" & ls_Parent & "', 1);")
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As ProjectPhasesJobCodes = CompanyDatabase.NewPage(Of ProjectPhasesJobCodes)()
        Dim lo_Phases = CType(GetType(ProjectPhasesJobCodes).GetProperty("treeviewPhases", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.TreeView)
        lo_Phases.Nodes.Add(New Web.UI.WebControls.TreeNode("Design", ls_Phase))
        lo_Phases.Nodes(0).Selected = True
        Dim lo_Codes = CType(GetType(ProjectPhasesJobCodes).GetProperty("treeviewJobCodes", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.TreeView)
        lo_Codes.Nodes.Add(New Web.UI.WebControls.TreeNode("Principal", ls_Parent) With {.Checked = True})
        Dim lo_Child As New Web.UI.WebControls.TreeNode("Principal Review", ls_Child)
        lo_Codes.Nodes(0).ChildNodes.Add(lo_Child)
        lo_Child.Checked = True

        GetType(ProjectPhasesJobCodes).GetMethod("treeviewJobCodes_TreeNodeCheckChanged", lo_Flags).Invoke(lo_Page, {lo_Codes, New Web.UI.WebControls.TreeNodeEventArgs(lo_Child)})

        Assert.Equal("1", fp_Scalar("SELECT COUNT(*) FROM pref_phases_job_codes WHERE pref_phase_id = '" & ls_Phase & "' AND pref_job_code_id = '" & ls_Parent & "';"))
    End Sub

    ' Preferences > Phases and job codes, Move up on a phase: it changes places with the phase above it of the same
    ' project type, whatever the gap between their sort orders.
    <Fact>
    Public Sub PhaseJobCodes_MovingAPhaseUp_SwapsItWithThePhaseAboveOfItsType()
        Dim ls_Type As String = Guid.NewGuid.ToString
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim la_Ids = Enumerable.Range(0, 3).Select(Function(i) Guid.NewGuid.ToString).ToArray
        For Each lo_Phase In {(la_Ids(0), ls_Type, 901), (la_Ids(1), Guid.NewGuid.ToString, 902), (la_Ids(2), ls_Type, 903)}
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO pref_phases (pref_phase_id, pref_project_types_id, description, sort_order, ol_client_id) VALUES ('" & lo_Phase.Item1 & "', '" & lo_Phase.Item2 & "', 'Design', " & lo_Phase.Item3 & ", 1);")
        Next
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As ProjectPhasesJobCodes = CompanyDatabase.NewPage(Of ProjectPhasesJobCodes)()
        CType(GetType(Web.UI.Control).GetProperty("ViewState", lo_Flags).GetValue(lo_Page), Web.UI.StateBag)("ID") = ls_Type

        GetType(ProjectPhasesJobCodes).GetMethod("SetPhaseSortOrder", lo_Flags).Invoke(lo_Page, {la_Ids(2), New Web.UI.WebControls.TreeNode("Design", la_Ids(2)), "MoveUp", "pref_phases"})

        Assert.Equal("901", fp_Scalar("SELECT sort_order FROM pref_phases WHERE pref_phase_id = '" & la_Ids(2) & "';"))
        Assert.Equal("903", fp_Scalar("SELECT sort_order FROM pref_phases WHERE pref_phase_id = '" & la_Ids(0) & "';"))
    End Sub

    ' Project > Details, Move up on a phase: it changes places with the phase above it, in the tree and on the invoice,
    ' whatever the gap between their orders (a project's phases keep the sort orders of the preference phases).
    <Fact>
    Public Sub DetailsPhases_MovingAPhaseUp_SwapsItWithThePhaseAbove()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim ls_Project As String = Guid.NewGuid.ToString, la_Ids = {Guid.NewGuid.ToString, Guid.NewGuid.ToString}
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_phase (project_phase_id, project_id, phase_name, sort_order, invoice_sort_order, ol_client_id) VALUES ('" & la_Ids(0) & "', '" & ls_Project & "', 'Design', 1, 1, 1), ('" & la_Ids(1) & "', '" & ls_Project & "', 'Bidding', 3, 3, 1);")
        Dim lo_Page As ProjectAddress = CompanyDatabase.NewPage(Of ProjectAddress)()

        GetType(ProjectAddress).GetMethod("SetPhaseSortOrder", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lo_Page, {la_Ids(1), New Web.UI.WebControls.TreeNode("Bidding", la_Ids(1)), "MoveUp", ls_Project})

        Assert.Equal("1", fp_Scalar("SELECT sort_order FROM project_phase WHERE project_phase_id = '" & la_Ids(1) & "';"))
        Assert.Equal("1", fp_Scalar("SELECT invoice_sort_order FROM project_phase WHERE project_phase_id = '" & la_Ids(1) & "';"))
        Assert.Equal("3", fp_Scalar("SELECT sort_order FROM project_phase WHERE project_phase_id = '" & la_Ids(0) & "';"))
    End Sub

    ' Preferences > Phases and job codes, deleting a job code: the job code's Active box is cleared, the phase's stays
    ' as it was (a phase save writes it).
    <Fact>
    Public Sub PhaseJobCodes_DeletingAJobCode_LeavesThePhasesActiveBox()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim ls_Code As String = Guid.NewGuid.ToString
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO pref_job_codes (pref_job_code_id, description, active_flag, ol_client_id) VALUES ('" & ls_Code & "', 'Drafting', 1, 1);")
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As ProjectPhasesJobCodes = CompanyDatabase.NewPage(Of ProjectPhasesJobCodes)()
        Dim lo_Codes = CType(GetType(ProjectPhasesJobCodes).GetProperty("treeviewJobCodes", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.TreeView)
        lo_Codes.Nodes.Add(New Web.UI.WebControls.TreeNode("Drafting", ls_Code))
        lo_Codes.Nodes(0).Selected = True
        Dim lo_PhaseActive = CType(GetType(ProjectPhasesJobCodes).GetProperty("chkActive", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.CheckBox)
        Dim lo_CodeActive = CType(GetType(ProjectPhasesJobCodes).GetProperty("chkJovcodeActive", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.CheckBox)
        lo_PhaseActive.Checked = True
        lo_CodeActive.Checked = True

        GetType(ProjectPhasesJobCodes).GetMethod("delete_JobCodes", lo_Flags).Invoke(lo_Page, Nothing)

        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM pref_job_codes WHERE pref_job_code_id = '" & ls_Code & "';"))
        Assert.True(lo_PhaseActive.Checked)
        Assert.False(lo_CodeActive.Checked)
    End Sub

    ' Preferences > Phases and job codes, deleting a phase under a root phase: its sub-phase goes with it, and so do
    ' the sub-phase's tasks and job-code links.
    <Fact>
    Public Sub PhaseJobCodes_DeletingASubPhase_DeletesItsSubPhasesWithTheirTasksAndJobCodes()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim ls_Root As String = Guid.NewGuid.ToString, ls_Phase As String = Guid.NewGuid.ToString, ls_Sub As String = Guid.NewGuid.ToString
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO pref_phases (pref_phase_id, description, parent_id, ol_client_id) VALUES ('" & ls_Root & "', 'Design', NULL, 1), ('" & ls_Phase & "', 'Sketches', '" & ls_Root & "', 1), ('" & ls_Sub & "', 'Site sketches', '" & ls_Phase & "', 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO pref_task_type (pref_task_type_id, description, pref_phase_id, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', 'Survey', '" & ls_Sub & "', 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO pref_phases_job_codes (pref_phase_job_code_id, pref_phase_id, pref_job_code_id, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', '" & ls_Sub & "', '" & Guid.NewGuid.ToString & "', 1);")
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As ProjectPhasesJobCodes = CompanyDatabase.NewPage(Of ProjectPhasesJobCodes)()
        Dim lo_Phases = CType(GetType(ProjectPhasesJobCodes).GetProperty("treeviewPhases", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.TreeView)
        lo_Phases.Nodes.Add(New Web.UI.WebControls.TreeNode("Design", ls_Root))
        lo_Phases.Nodes(0).ChildNodes.Add(New Web.UI.WebControls.TreeNode("Sketches", ls_Phase))
        lo_Phases.Nodes(0).ChildNodes(0).ChildNodes.Add(New Web.UI.WebControls.TreeNode("Site sketches", ls_Sub))
        lo_Phases.Nodes(0).ChildNodes(0).Selected = True

        GetType(ProjectPhasesJobCodes).GetMethod("delete_Phases", lo_Flags).Invoke(lo_Page, Nothing)

        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM pref_phases WHERE pref_phase_id IN ('" & ls_Phase & "', '" & ls_Sub & "');"))
        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM pref_task_type WHERE pref_phase_id = '" & ls_Sub & "';"))
        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM pref_phases_job_codes WHERE pref_phase_id = '" & ls_Sub & "';"))
    End Sub

    ' Preferences > Phases and job codes, deleting a root phase as the page loads it, its sub-phases not yet loaded
    ' into the tree: the sub-phase goes with it.
    <Fact>
    Public Sub PhaseJobCodes_DeletingARootPhaseBeforeItsSubPhasesAreLoaded_DeletesThem()
        Dim ls_Type As String = Guid.NewGuid.ToString
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim ls_Root As String = Guid.NewGuid.ToString, ls_Sub As String = Guid.NewGuid.ToString
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO pref_phases (pref_phase_id, pref_project_types_id, description, parent_id, sort_order, ol_client_id) VALUES ('" & ls_Root & "', '" & ls_Type & "', 'Design', NULL, 1, 1), ('" & ls_Sub & "', NULL, 'Sketches', '" & ls_Root & "', 2, 1);")
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As ProjectPhasesJobCodes = CompanyDatabase.NewPage(Of ProjectPhasesJobCodes)()
        Dim lo_Phases = CType(GetType(ProjectPhasesJobCodes).GetProperty("treeviewPhases", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.TreeView)
        AddHandler lo_Phases.TreeNodePopulate, CType(GetType(ProjectPhasesJobCodes).GetMethod("TreeView1_TreeNodePopulate", lo_Flags).CreateDelegate(GetType(Web.UI.WebControls.TreeNodeEventHandler), lo_Page), Web.UI.WebControls.TreeNodeEventHandler)
        CType(GetType(Web.UI.Control).GetProperty("ViewState", lo_Flags).GetValue(lo_Page), Web.UI.StateBag)("ID") = ls_Type
        GetType(ProjectPhasesJobCodes).GetMethod("fp_PopulateRootLevel", lo_Flags).Invoke(lo_Page, Nothing)
        lo_Phases.Nodes(0).Selected = True

        GetType(ProjectPhasesJobCodes).GetMethod("delete_Phases", lo_Flags).Invoke(lo_Page, Nothing)

        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM pref_phases WHERE pref_phase_id IN ('" & ls_Root & "', '" & ls_Sub & "');"))
    End Sub

    ' Project > Details, deleting a phase as the page loads it, its sub-phase not yet loaded into the tree: the
    ' sub-phase goes with it, and so do the sub-phase's tasks and job-code links.
    <Fact>
    Public Sub DetailsPhases_DeletingAPhase_DeletesItsSubPhasesWithTheirTasksAndJobCodes()
        Dim ls_Project As String = Guid.NewGuid.ToString, ls_Phase As String = Guid.NewGuid.ToString, ls_Sub As String = Guid.NewGuid.ToString
        f_Db.NewSession(CompanyDatabase.AdminID)("pid") = ls_Project
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_phase (project_phase_id, project_id, phase_name, parent_id, node_has_children, sort_order, ol_client_id) VALUES ('" & ls_Phase & "', '" & ls_Project & "', 'Design', NULL, 1, 1, 1), ('" & ls_Sub & "', '" & ls_Project & "', 'Sketches', '" & ls_Phase & "', 0, 2, 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_task (project_task_id, project_id, phase_id, task, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', '" & ls_Project & "', '" & ls_Sub & "', 'Survey', 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_phase_job_code (project_phase_job_code_id, project_phase_id, project_job_code_id, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', '" & ls_Sub & "', '" & Guid.NewGuid.ToString & "', 1);")
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As ProjectAddress = CompanyDatabase.NewPage(Of ProjectAddress)()
        Dim lo_Phases = CType(GetType(ProjectAddress).GetProperty("treeviewPhases", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.TreeView)
        AddHandler lo_Phases.TreeNodePopulate, CType(GetType(ProjectAddress).GetMethod("TreeView1_TreeNodePopulate", lo_Flags).CreateDelegate(GetType(Web.UI.WebControls.TreeNodeEventHandler), lo_Page), Web.UI.WebControls.TreeNodeEventHandler)
        GetType(ProjectAddress).GetMethod("fp_PopulateRootLevel", lo_Flags).Invoke(lo_Page, Nothing)
        lo_Phases.Nodes(0).Selected = True

        GetType(ProjectAddress).GetMethod("delete_Phases", lo_Flags).Invoke(lo_Page, Nothing)

        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM project_phase WHERE project_phase_id IN ('" & ls_Phase & "', '" & ls_Sub & "');"))
        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM project_task WHERE phase_id = '" & ls_Sub & "';"))
        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM project_phase_job_code WHERE project_phase_id = '" & ls_Sub & "';"))
    End Sub

    ' Project > General, Add milestone: each of the project's contacts is attached to it as a contact.
    <Fact>
    Public Sub AddMilestone_AttachesEachProjectContactAsAContact()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Project = fp_NewProject("P-540", "Lighthouse")
        Dim ls_Second As String = Guid.NewGuid.ToString
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO contact (contact_id, contact_name, ol_client_id) VALUES ('" & ls_Second & "', 'Lighthouse Engineer', 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_contact (project_contact_id, contact_id, project_id, is_active, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', '" & ls_Second & "', '" & lo_Project.project_id.ToString & "', 1, 1);")
        Web.HttpContext.Current.Session("pid") = lo_Project.project_id.ToString
        Web.HttpContext.Current.Session("pnum") = "P-540"
        Web.HttpContext.Current.Session("pname") = "Lighthouse"
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As ProjectGeneral = CompanyDatabase.NewPage(Of ProjectGeneral)()
        CType(GetType(ProjectGeneral).GetProperty("hdntxtMilestoneName", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.HiddenField).Value = "Lighthouse permit"

        GetType(ProjectGeneral).GetMethod("btnAddMilestones_Click", lo_Flags).Invoke(lo_Page, {Nothing, EventArgs.Empty})

        Assert.Equal({lo_Project.contact_id.ToString, ls_Second}.OrderBy(Function(c) c), _
            gf_GetDataTable2(f_Db.Connection, "SELECT a.contact_id FROM event_attendee a INNER JOIN event e ON e.event_id = a.event_id WHERE e.name = 'Lighthouse permit' AND a.user_id IS NULL;").AsEnumerable.Select(Function(r) r("contact_id").ToString).OrderBy(Function(c) c))
    End Sub

End Class
