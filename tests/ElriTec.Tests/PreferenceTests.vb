' Preferences I (company settings, pick-lists, module defaults) on a new company file (CompanyDatabase)
' with the administrator's session open, through the data classes the settings pages call: a pick-list
' value added, renamed and deleted (SystemDefaults, ContactDefaults, ProjectDefaults, ProjectRoles),
' the company's date format (SystemFormats), the billing defaults (frmbillingdefaults).
Public Class PreferenceTests
    Implements IClassFixture(Of CompanyDatabase)

    Private ReadOnly f_Db As CompanyDatabase

    Public Sub New(ByVal pDb As CompanyDatabase)
        f_Db = pDb
    End Sub

    Private Function fp_Scalar(ByVal pSQL As String) As String
        Return gf_ExecuteQueryScalar(pSQL, f_Db.Connection)
    End Function

    <Fact>
    Public Sub PickList_AddRenameDelete_ChangesTheListTheFormsOffer()
        f_Db.NewSession(CompanyDatabase.AdminID)

        ' "Add" inserts an empty row into the list chosen (Contact Types), "Save" writes its text.
        Dim lo_Value As New value_lists_values
        lo_Value.vl_values_id = Guid.NewGuid
        lo_Value.sort_order = 0
        lo_Value.description = ""
        lo_Value.ol_client_id = 1
        lo_Value.vl_id = 2
        lo_Value.Insert_value_lists_values()
        Dim lo_Edit As New value_lists_values
        lo_Edit.description = "Supplier"
        lo_Edit.Update_value_lists_values(lo_Value.vl_values_id)
        Assert.Equal("1", fp_Scalar("SELECT COUNT(*) FROM value_lists_values WHERE vl_id = 2 AND description = 'Supplier';"))
        ' Another list keeps its own values.
        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM value_lists_values WHERE vl_id = 8 AND description = 'Supplier';"))

        lo_Edit.Delete_value_lists_values(lo_Value.vl_values_id)
        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM value_lists_values WHERE vl_id = 2 AND description = 'Supplier';"))
        Assert.Equal("4", fp_Scalar("SELECT COUNT(*) FROM value_lists_values WHERE vl_id = 2;"))
    End Sub

    <Fact>
    Public Sub DateFormat_Saved_IsTheFormatPagesShowDatesIn()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim ls_LocaleID As String = pref_User_functions.gf_GetPreferenceLocaleValue("preferences_locale_id")
        AOCulture.gf_Reset()
        Assert.Equal("03/16/2026", AOCulture.gf_ApplyDateFormat("2026-03-16"))

        Dim lo_Locale As New preferences_locale
        lo_Locale.date_format = "dd/MM/yyyy"
        lo_Locale.Update_preferences_locale(Guid.Parse(ls_LocaleID))
        AOCulture.gf_Reset()
        Try
            Assert.Equal("16/03/2026", AOCulture.gf_ApplyDateFormat("2026-03-16"))
        Finally
            lo_Locale.date_format = "MM/dd/yyyy"
            lo_Locale.Update_preferences_locale(Guid.Parse(ls_LocaleID))
            AOCulture.gf_Reset()
        End Try
    End Sub

    ' "Unformatted" phone numbers saved (SystemFormats), then turned off again: the company's phone format is back.
    <Fact>
    Public Sub NoPhoneFormat_TurnedOffAgain_PagesUseThePhoneFormat()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim ls_LocaleID As String = pref_User_functions.gf_GetPreferenceLocaleValue("preferences_locale_id")
        Dim lo_Locale As New preferences_locale
        lo_Locale.flag_use_no_phone_format = 1
        lo_Locale.Update_preferences_locale(Guid.Parse(ls_LocaleID))
        AOCulture.gf_Reset()
        Assert.Equal("", AOCulture.gf_GetAoCulture().PhoneFormat)

        lo_Locale.flag_use_no_phone_format = 0
        lo_Locale.Update_preferences_locale(Guid.Parse(ls_LocaleID))
        AOCulture.gf_Reset()
        Assert.Equal("(###) ###-####", AOCulture.gf_GetAoCulture().PhoneFormat)
    End Sub

    <Fact>
    Public Sub BillingDefaults_Saved_AreTheCompanysInvoiceDefaults()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim ls_ID As String = fp_Scalar("SELECT invoice_defaults_id FROM invoice_defaults WHERE ol_client_id = '1';")

        Dim lo_Defaults As New invoice_defaults
        lo_Defaults.invoice_number = "2000"
        lo_Defaults.timer_round_to_minutes = 6
        lo_Defaults.billing_period_timespan = "Monthly"
        lo_Defaults.Update(Guid.Parse(ls_ID))

        Assert.Equal("2000|6|Monthly", fp_Scalar("SELECT invoice_number + '|' + CAST(timer_round_to_minutes AS varchar(10)) + '|' + billing_period_timespan FROM invoice_defaults WHERE invoice_defaults_id = '" & ls_ID & "';"))
    End Sub

    ' Billing > Defaults opened (fp_fillControls) shows the stored Mac invoice path, which its Save writes back.
    <Fact>
    Public Sub BillingDefaults_Opened_ShowTheStoredMacInvoicePath()
        f_Db.NewSession(CompanyDatabase.AdminID)
        gf_ExecuteQuery(f_Db.Connection, "UPDATE invoice_defaults SET invoices_path_mac = '/Volumes/Office/Invoices';")
        Dim lo_Boxes As New List(Of Web.UI.Control)
        For Each ls_ID In ("txtInvNo txtTimerRound txtExpenseMarkup txtBillingEfficiency txtInvoicePathMAC txtInvoicePathPC chkSlipRequire chkShowBillingHeaderFooter " & _
                           "optShowProjectBalance optShowInvoiceTotal optPDF optRTF optViewer ddPaymentTerms ddExpenseMarkup ddBillingPeriod ddInvoiceTemplate").Split(" "c)
            lo_Boxes.Add(If(ls_ID.StartsWith("txt"), New Web.UI.WebControls.TextBox, If(ls_ID.StartsWith("chk"), New Web.UI.WebControls.CheckBox, _
                If(ls_ID.StartsWith("opt"), New Web.UI.WebControls.RadioButton, CType(New Web.UI.WebControls.DropDownList, Web.UI.Control)))))
            lo_Boxes.Last.ID = ls_ID
        Next

        fp_Page(Of BillingDefaults)(lo_Boxes.ToArray()).fp_fillControls()

        Assert.Equal("/Volumes/Office/Invoices", CType(lo_Boxes(4), Web.UI.WebControls.TextBox).Text)
    End Sub

    ' A request for pPage (the worker request gives it the application's path) in pSession, as the current one.
    Private Function fp_Request(ByVal pPage As String, ByVal pQuery As String, ByVal pSession As Web.SessionState.IHttpSessionState) As Web.HttpContext
        Dim lo_Context As New Web.HttpContext(New Web.Hosting.SimpleWorkerRequest(pPage, pQuery, New IO.StringWriter()))
        Web.SessionState.SessionStateUtility.AddHttpSessionStateToContext(lo_Context, pSession)
        Web.HttpContext.Current = lo_Context
        Return lo_Context
    End Function

    ' A page of the current request as the server builds it, with the controls its code uses (Mono's Page constructor
    ' needs a hosted application).
    Private Function fp_Page(Of T As Web.UI.Page)(ByVal ParamArray pControls() As Web.UI.Control) As T
        Dim lo_Page As T = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(T)), T)
        GetType(Web.UI.Control).GetConstructor(Type.EmptyTypes).Invoke(lo_Page, Nothing)
        GetType(Web.UI.Page).GetField("_request", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(lo_Page, Web.HttpContext.Current.Request)
        For Each lo_Control As Web.UI.Control In pControls
            GetType(T).GetProperty(lo_Control.ID, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(lo_Page, lo_Control)
        Next
        Return lo_Page
    End Function

    ' Billing > Defaults' folder button opens the admin application's path page (in that application's own session)
    ' for the invoice path.
    <Fact>
    Public Sub InvoicePathButton_OpensTheAdminPathPageOnThisCompanysSettingsAndPath()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Main = fp_Request("Preference/frmbillingdefaults.aspx", "", Web.SessionState.SessionStateUtility.GetHttpSessionStateFromContext(Web.HttpContext.Current))
        lo_Main.Session("strAdminPage") = "http://127.0.0.1/Admin/frmStartupOptions.aspx?ReturnURL=http://127.0.0.1/Default.aspx&ReturnPath=/site"
        Dim ls_Path As String = fp_Scalar("SELECT invoices_path_pc FROM invoice_defaults;")
        gf_ExecuteQuery(f_Db.Connection, "UPDATE invoice_defaults SET invoices_path_pc = '/data/invoices';")
        Try
            Dim lo_Button As New Web.UI.WebControls.ImageButton With {.ID = "ImgPC"}
            GetType(BillingDefaults).GetMethod("Page_PreRender", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(fp_Page(Of BillingDefaults)(lo_Button), {Nothing, Nothing})
            Dim ls_Url As String = Text.RegularExpressions.Regex.Match(lo_Button.Attributes("onclick"), "OpenCustomizedPage\('([^']*)'").Groups(1).Value

            Dim lo_Admin = fp_Request("Admin/frmOtherSettings.aspx", ls_Url.Substring(ls_Url.IndexOf("?") + 1), New Web.SessionState.HttpSessionStateContainer("admin", _
                New Web.SessionState.SessionStateItemCollection(), New Web.HttpStaticObjectsCollection(), 20, True, Web.HttpCookieMode.UseCookies, Web.SessionState.SessionStateMode.InProc, False))
            lo_Admin.Session("cnGlobal") = f_Db.Connection
            Dim lo_InvoicePath As New Web.UI.WebControls.TextBox With {.ID = "txtLegacyInvoicesLoc"}
            Dim lo_Paths = fp_Page(Of ElriTecAdmin.frmOtherSettings)(New Web.UI.WebControls.Button With {.ID = "cmdCancel"}, New Web.UI.WebControls.Label With {.ID = "lblVersion"}, _
                New Web.UI.WebControls.TextBox With {.ID = "txtTemplateLocation"}, New Web.UI.WebControls.TextBox With {.ID = "txtProjContactLocation"}, lo_InvoicePath, _
                New Web.UI.WebControls.LinkButton With {.ID = "lnkHelp"}, New Web.UI.WebControls.ImageButton With {.ID = "cmdHelp"})
            GetType(ElriTecAdmin.frmOtherSettings).GetMethod("Page_Load", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lo_Paths, {Nothing, Nothing})

            Assert.Equal(Web.HttpRuntime.AppDomainAppPath.TrimEnd("/"c) & "/Setting/AO2014Setting.ini", lo_Admin.Session("gs_SettingPath"))
            Assert.Equal("/data/invoices", lo_InvoicePath.Text)
        Finally
            gf_ExecuteQuery(f_Db.Connection, "UPDATE invoice_defaults SET invoices_path_pc = '" & ls_Path & "';")
        End Try
    End Sub

    ' The sync launcher on a Mac (fp_SetOptionsMAC) hands the page the company file it syncs, without the database password.
    <Fact>
    Public Sub SyncOptions_OnAMac_ShowsTheCompanyFileWithoutItsPassword()
        f_Db.NewSession(CompanyDatabase.AdminID)
        fp_Request("Main/SyncOptions.aspx", "Action=Sync", Web.SessionState.SessionStateUtility.GetHttpSessionStateFromContext(Web.HttpContext.Current))
        Dim lo_Connection As New Web.UI.WebControls.HiddenField With {.ID = "hdnhdnElriTecConnection"}
        Dim lo_Page = fp_Page(Of SyncOptions)(lo_Connection, New Web.UI.WebControls.HiddenField With {.ID = "hdnUserId"}, New Web.UI.WebControls.HiddenField With {.ID = "hdnaction"}, _
            New Web.UI.WebControls.HiddenField With {.ID = "hdnactionID"}, New Web.UI.WebControls.HiddenField With {.ID = "hdncontext"}, New Web.UI.WebControls.HiddenField With {.ID = "hdnistwoway"})
        lo_Page.Page = lo_Page
        GetType(SyncOptions).GetMethod("fp_SetOptionsMAC", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lo_Page, Nothing)

        Assert.Contains("Initial Catalog=" & f_Db.Name, lo_Connection.Value)
        Assert.DoesNotContain("Password", lo_Connection.Value)
    End Sub

    <Fact>
    Public Sub Maintenance_RemovesOrphans_AndGivesAProjectItsBillingOptions()
        f_Db.NewSession(CompanyDatabase.AdminID)
        ' A contact check box of a contact that is gone, and a project saved without billing options.
        Dim ls_Orphan As String = Guid.NewGuid.ToString
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO contact_checkbox (contact_check_box_id, contact_id, vl_values_id) VALUES ('" & ls_Orphan & "', '" & Guid.NewGuid.ToString & "', '00001401-0000-0000-0000-000000000000');")
        Dim ls_Project As String = Guid.NewGuid.ToString
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project (project_id, project_number, project_name, project_type_id, ol_client_id) VALUES ('" & ls_Project & "', 'M-1', 'Depot', '00000001-0000-0000-0000-000000000000', 1);")

        Assert.True(DataRepaireUtility.gf_RemoveOrphanedRecords(False))
        Assert.True(DataRepaireUtility.gf_CheckProjectBill())

        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM contact_checkbox WHERE contact_check_box_id = '" & ls_Orphan & "';"))
        Assert.Equal("1", fp_Scalar("SELECT COUNT(*) FROM project_bill WHERE project_id = '" & ls_Project & "';"))
    End Sub

    ' The same removal: the phase, job code and task of a project that is gone go too, while an e-mail's attachment
    ' (a document whose parent is the e-mail) stays.
    <Fact>
    Public Sub Maintenance_RemovesThePhasesJobCodesAndTasksOfAProjectThatIsGone()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim ls_Gone As String = Guid.NewGuid.ToString, ls_Phase As String = Guid.NewGuid.ToString
        Dim ls_Email As String = Guid.NewGuid.ToString, ls_Attachment As String = Guid.NewGuid.ToString
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_phase (project_phase_id, project_id, phase_name, ol_client_id) VALUES ('" & ls_Phase & "', '" & ls_Gone & "', 'Design', 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_job_code (project_job_code_id, project_id, job_code_name, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', '" & ls_Gone & "', 'Drafter', 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_task (project_task_id, project_id, phase_id, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', '" & ls_Gone & "', '" & ls_Phase & "', 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO email (email_id, ol_client_id) VALUES ('" & ls_Email & "', 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO document (document_id, title, parent_id, is_email, is_attachment, ol_client_id) VALUES ('" & ls_Attachment & "', 'plan.pdf', '" & ls_Email & "', 1, 1, 1);")

        Assert.True(DataRepaireUtility.gf_RemoveOrphanedRecords(False))

        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM project_phase WHERE project_id = '" & ls_Gone & "';"))
        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM project_job_code WHERE project_id = '" & ls_Gone & "';"))
        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM project_task WHERE project_id = '" & ls_Gone & "';"))
        Assert.Equal("1", fp_Scalar("SELECT COUNT(*) FROM document WHERE document_id = '" & ls_Attachment & "';"))
    End Sub

    ' The same removal: the function and profile codes of a project that is gone go too, and so does a task's user row
    ' whose task and user are both gone while other tasks stay.
    <Fact>
    Public Sub Maintenance_RemovesTheFunctionAndProfileCodesOfAProjectThatIsGone()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim ls_Gone As String = Guid.NewGuid.ToString
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_function_codes (project_function_code_id, function_code_id, project_id, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', '" & Guid.NewGuid.ToString & "', '" & ls_Gone & "', 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_profile_code (project_profile_code_id, profile_code_id, project_id, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', '" & Guid.NewGuid.ToString & "', '" & ls_Gone & "', 1);")
        Dim ls_Project As String = Guid.NewGuid.ToString
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project (project_id, project_number, project_name, ol_client_id) VALUES ('" & ls_Project & "', 'M-2', 'Depot', 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_task (project_task_id, project_id, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', '" & ls_Project & "', 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_task_user (project_task_user_id, task_id, user_id, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', '" & ls_Gone & "', '" & ls_Gone & "', 1);")

        Assert.True(DataRepaireUtility.gf_RemoveOrphanedRecords(False))

        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM project_function_codes WHERE project_id = '" & ls_Gone & "';"))
        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM project_profile_code WHERE project_id = '" & ls_Gone & "';"))
        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM project_task_user WHERE task_id = '" & ls_Gone & "';"))
    End Sub

    ' Templates editor: a template registered from the path its tree node holds (this machine's full name of the
    ' file) is stored with "\", is found by that stored form, and the stored form still reaches the file on disk.
    <Fact>
    Public Sub Template_RegisteredFromTheTree_IsStoredWithBackslashesAndReachesItsFile()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_File As New IO.FileInfo(IO.Path.Combine(IO.Path.GetTempPath(), "ElriTecTpl_" & Guid.NewGuid.ToString("N"), "Letter.rtf"))
        lo_File.Directory.Create()
        IO.File.WriteAllText(lo_File.FullName, "{\rtf1 Dear <<ContactName>>\par}")

        Dim lo_Template As New pref_document_template
        lo_Template.pref_document_template_id = Guid.NewGuid
        lo_Template.ol_client_id = 1
        lo_Template.file_title = "Letter"
        lo_Template.file_name = lo_File.Name
        lo_Template.file_unc_path = lo_File.FullName
        lo_Template.file_path_pc = lo_File.FullName
        lo_Template.sort_order = 0
        lo_Template.macro_created_file = 1
        lo_Template.Insert_pref_document_template()

        Dim ls_Stored As String = fp_Scalar("SELECT file_unc_path FROM pref_document_template WHERE pref_document_template_id = '" & lo_Template.pref_document_template_id.ToString & "';")
        Assert.Equal(lo_File.FullName.Replace("/", "\"), ls_Stored)
        Assert.Equal(lo_Template.pref_document_template_id.ToString, pref_document_template.gf_GetIdFromPath(ls_Stored).ToString.ToLower)
        Assert.Equal(lo_File.Length, New IO.FileInfo(TimeLockRegLic.ff_LocalPath(ls_Stored)).Length)

        lo_Template.Delete_pref_document_template(lo_Template.pref_document_template_id)
        Assert.Equal("", fp_Scalar("SELECT pref_document_template_id FROM pref_document_template WHERE file_unc_path = '" & ls_Stored.Replace("'", "''") & "';") & "")
        lo_File.Directory.Delete(True)
    End Sub

    ' A template filter saved with its id, changed and deleted by that id (pref_document_template_filter).
    <Fact>
    Public Sub TemplateFilter_SavedWithItsId_IsChangedAndDeletedByIt()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Filter As New pref_document_template_filter
        lo_Filter.pref_doc_template_filter_id = Guid.NewGuid
        lo_Filter.user_id = Guid.Parse(CompanyDatabase.AdminID)
        lo_Filter.ol_client_id = 1
        lo_Filter.name_contains = "Letter"
        Assert.True(lo_Filter.Insert_pref_document_template_filter())

        Dim lo_Edit As New pref_document_template_filter With {.name_contains = "Memo"}
        Assert.True(lo_Edit.Update_pref_document_template_filter(lo_Filter.pref_doc_template_filter_id))
        Assert.Equal("Memo", fp_Scalar("SELECT name_contains FROM pref_document_template_filter WHERE pref_document_template_filter_id = '" & lo_Filter.pref_doc_template_filter_id.ToString & "';"))

        Assert.True(lo_Edit.Delete_pref_document_template_filter(lo_Filter.pref_doc_template_filter_id))
        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM pref_document_template_filter WHERE pref_document_template_filter_id = '" & lo_Filter.pref_doc_template_filter_id.ToString & "';"))
    End Sub

    ' A company row saved with a logo (ol_client.Insert_ol_Client) keeps the logo's bytes in its image column;
    ' the logo comes as a row's Object value does.
    <Fact>
    Public Sub CompanyRow_SavedWithALogo_KeepsTheLogo()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Logo As Object = New Byte() {&H89, &H50, &H4E, &H47, 13, 10}
        Dim lo_Client As New ol_client
        lo_Client.id = Guid.NewGuid
        lo_Client.company_name = "Logo Works"
        lo_Client.home_logo = lo_Logo
        Assert.True(lo_Client.Insert_ol_Client())
        Try
            Dim lo_Row As DataRow = gf_GetDataTable2(f_Db.Connection, "SELECT home_logo FROM ol_client WHERE id = '" & lo_Client.id.ToString & "';").Rows(0)
            Assert.Equal(CType(lo_Logo, Byte()), CType(lo_Row("home_logo"), Byte()))
        Finally
            lo_Client.Delete_ol_Client(lo_Client.id)
        End Try
    End Sub

    ' Projects > Teams, "Assign to project" and OK (ProjectTeams.btnAPOK_Click): the team's members join the
    ' project with the flags of their team rows, an empty flag as 0.
    <Fact>
    Public Sub TeamAssignedToProject_MembersJoinWithTheirFlags()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Team As New pref_project_team With {.pref_project_team_id = Guid.NewGuid, .description = "Structures", .ol_client_id = 1}
        lo_Team.Insert_pref_project_team()
        Dim lo_Member As New pref_project_team_member With {.pref_project_team_member_id = Guid.NewGuid, .pref_project_team_id = lo_Team.pref_project_team_id, _
            .user_id = New Guid(CompanyDatabase.AdminID), .billing_rate = 95, .flag_approve_slips = 1, .ol_client_id = 1}
        lo_Member.Insert_pref_project_team_member()
        Dim ls_Project As String = Guid.NewGuid.ToString
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project (project_id, project_number, project_name, ol_client_id) VALUES ('" & ls_Project & "', 'PT-1', 'Quay Wall', 1);")

        ' The page with its team grid on the team, and the project chosen in the dialog.
        Dim lo_Page = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(ProjectTeams)), ProjectTeams)
        Dim lo_Grid As New Web.UI.WebControls.DataGrid With {.DataSource = gf_GetDataTable2(f_Db.Connection, "SELECT pref_project_team_id FROM pref_project_team WHERE pref_project_team_id = '" & lo_Team.pref_project_team_id.ToString & "';")}
        lo_Grid.DataBind()
        lo_Grid.SelectedIndex = 0
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        For Each lo_Control In New Dictionary(Of String, Object) From {{"gridTeams", lo_Grid}, {"pnlAll", New Web.UI.HtmlControls.HtmlGenericControl("div")}, _
                {"hdnType", New Web.UI.WebControls.HiddenField With {.Value = "Project"}}, {"hdnprojectLst", New Web.UI.WebControls.HiddenField With {.Value = ls_Project}}}
            GetType(ProjectTeams).GetProperty(lo_Control.Key, lo_Flags).SetValue(lo_Page, lo_Control.Value)
        Next
        GetType(ProjectTeams).GetMethod("btnAPOK_Click", lo_Flags).Invoke(lo_Page, New Object() {Nothing, EventArgs.Empty})

        Assert.Equal("0|1|95", fp_Scalar("SELECT CAST(flag_active AS varchar(5)) + '|' + CAST(flag_approve_slips AS varchar(5)) + '|' + CAST(CAST(bill_rate AS int) AS varchar(9)) " & _
                                         "FROM project_member WHERE project_id = '" & ls_Project & "' AND user_id = '" & CompanyDatabase.AdminID & "';"))
    End Sub

    ' Projects > Teams, "Add" team (ProjectTeams.btnAddRecordTeam_Click) while another team's members are shown: the new
    ' team is the selected one that Save (lnkSave_Click) restores from ViewState("SelectedTeamsId"), so members added next join it.
    <Fact>
    Public Sub TeamAdded_IsTheTeamSaveKeepsSelected()
        f_Db.NewSession(CompanyDatabase.AdminID)
        For Each ls_Team In New String() {"Survey", "Drafting"}
            Dim lo_Team As New pref_project_team With {.pref_project_team_id = Guid.NewGuid, .description = ls_Team, .ol_client_id = 1}
            lo_Team.Insert_pref_project_team()
        Next
        Dim lo_Page As New ProjectTeams
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Grid As New Web.UI.WebControls.DataGrid With {.AutoGenerateColumns = False}
        lo_Grid.Columns.Add(New Web.UI.WebControls.BoundColumn With {.DataField = "pref_project_team_id"})
        lo_Grid.Columns.Add(New Web.UI.WebControls.TemplateColumn With {.ItemTemplate = New BoxesTemplate("txtname", "chkis_active", "chkAdd", "hdnRowChanged")})
        Dim lo_Members As New Web.UI.WebControls.DataGrid With {.AutoGenerateColumns = False}
        lo_Members.Columns.Add(New Web.UI.WebControls.TemplateColumn With {.FooterTemplate = New BoxesTemplate("txtFooterMember", "txtFooterRole")})
        For Each lo_Control In New Dictionary(Of String, Object) From {{"gridTeams", lo_Grid}, {"gridMembers", lo_Members}, _
                {"lnkSave", New Web.UI.WebControls.LinkButton}, {"txtTeam", New Web.UI.WebControls.Label}}
            GetType(ProjectTeams).GetProperty(lo_Control.Key, lo_Flags).SetValue(lo_Page, lo_Control.Value)
        Next
        Dim lo_Form As New Web.UI.HtmlControls.HtmlForm
        lo_Page.Controls.Add(lo_Form)
        lo_Form.Controls.Add(lo_Grid)
        GetType(Web.UI.Page).GetMethod("RegisterForm", lo_Flags).Invoke(lo_Page, New Object() {lo_Form})
        Dim lo_State = CType(GetType(Web.UI.Control).GetProperty("ViewState", lo_Flags).GetValue(lo_Page), Web.UI.StateBag)
        lo_State("SelectedTeamsId") = 1

        GetType(ProjectTeams).GetMethod("btnAddRecordTeam_Click", lo_Flags).Invoke(lo_Page, New Object() {Nothing, Nothing})

        Assert.Equal("", CType(lo_Grid.SelectedItem.FindControl("txtname"), Web.UI.WebControls.TextBox).Text)
        Assert.Equal(lo_Grid.SelectedIndex, CInt(lo_State("SelectedTeamsId")))
    End Sub

    ' Preferences > WorkGroups > Reports, a report cleared and Save (WorkGroupReports.fp_Save_security_report): the
    ' workgroup's users lose the report too, as the Report Center lists it from their user_security_report rows.
    <Fact>
    Public Sub WorkGroupReportCleared_IsClearedForTheGroupsUsers()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim ls_Group As String = fp_Scalar("SELECT security_group_id FROM user_table WHERE user_id = '" & CompanyDatabase.AdminID & "';")
        Dim ls_Report As String = fp_Scalar("SELECT report_id FROM report WHERE name = 'AR Detail Report';")
        Dim lo_Page = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(WorkGroupReports)), WorkGroupReports)
        Dim lo_Groups As New Web.UI.WebControls.DataGrid With {.AutoGenerateColumns = False, .DataSource = gf_GetDataTable2(f_Db.Connection, "SELECT security_group_id FROM security_group WHERE security_group_id = '" & ls_Group & "';")}
        lo_Groups.Columns.Add(New Web.UI.WebControls.BoundColumn With {.DataField = "security_group_id"})
        lo_Groups.Columns.Add(New Web.UI.WebControls.TemplateColumn With {.ItemTemplate = New BoxesTemplate("hdnRowChanged")})
        lo_Groups.DataBind()
        lo_Groups.SelectedIndex = 0
        Dim lo_Reports As New Web.UI.WebControls.DataGrid With {.AutoGenerateColumns = False, .DataSource = gf_GetDataTable2(f_Db.Connection, _
            "SELECT security_group_report_id, is_allowed, report_id FROM security_group_report WHERE security_group_id = '" & ls_Group & "' AND report_id = '" & ls_Report & "';")}
        For Each ls_Field In New String() {"security_group_report_id", "is_allowed", "report_id", "report_id"}
            lo_Reports.Columns.Add(New Web.UI.WebControls.BoundColumn With {.DataField = ls_Field})
        Next
        lo_Reports.Columns.Add(New Web.UI.WebControls.TemplateColumn With {.ItemTemplate = New BoxesTemplate("chkAllowed")})
        lo_Reports.DataBind()
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        GetType(WorkGroupReports).GetProperty("gridGroup", lo_Flags).SetValue(lo_Page, lo_Groups)
        GetType(WorkGroupReports).GetProperty("gridReport", lo_Flags).SetValue(lo_Page, lo_Reports)

        GetType(WorkGroupReports).GetMethod("fp_Save_security_report", lo_Flags).Invoke(lo_Page, Nothing)

        Assert.Equal("0", fp_Scalar("SELECT is_allowed FROM user_security_report WHERE user_id = '" & CompanyDatabase.AdminID & "' AND report_id = '" & ls_Report & "';"))
    End Sub

    ' A grid column's controls by their markup IDs (txt: text box, chk: check box, else hidden field); txtname shows the row's description.
    Private Class BoxesTemplate
        Implements Web.UI.ITemplate
        Private ReadOnly f_IDs() As String
        Public Sub New(ByVal ParamArray pIDs() As String)
            f_IDs = pIDs
        End Sub
        Public Sub InstantiateIn(ByVal pContainer As Web.UI.Control) Implements Web.UI.ITemplate.InstantiateIn
            For Each ls_ID In f_IDs
                Dim lo_Box As Web.UI.Control = If(ls_ID.StartsWith("txt"), New Web.UI.WebControls.TextBox, If(ls_ID.StartsWith("chk"), New Web.UI.WebControls.CheckBox, CType(New Web.UI.WebControls.HiddenField, Web.UI.Control)))
                lo_Box.ID = ls_ID
                If ls_ID = "txtname" Then AddHandler lo_Box.DataBinding, Sub(s, e) CType(lo_Box, Web.UI.WebControls.TextBox).Text = CType(lo_Box.NamingContainer, Web.UI.WebControls.DataGridItem).DataItem("description") & ""
                pContainer.Controls.Add(lo_Box)
            Next
        End Sub
    End Class

End Class
