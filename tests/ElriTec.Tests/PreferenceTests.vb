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

End Class
