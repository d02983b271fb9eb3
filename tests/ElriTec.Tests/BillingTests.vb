' Billing I (invoices), behind the licence gate: the Admin user's session is opened with the login's
' session routine (gp_OpenUserSession) on a new company file, which gets two clients' billable projects
' with their billing options (project_bill), an invoice template and time and expense slips. The
' invoices are made, finalized, listed and deleted through the Invoice classes the billing pages call.
Public Class BillingTests
    Implements IClassFixture(Of CompanyDatabase)

    Private Const fc_Harbor As String = "0000b101-0000-0000-0000-000000000000"   ' 2 time slips: 600 + 375
    Private Const fc_Lakeside As String = "0000b102-0000-0000-0000-000000000000" ' 1 time slip 960, 1 expense slip 80
    Private Const fc_Annex As String = "0000b103-0000-0000-0000-000000000000"    ' no slips
    Private ReadOnly f_Db As CompanyDatabase

    Public Sub New(ByVal pDb As CompanyDatabase)
        f_Db = pDb
        f_Db.NewSession(CompanyDatabase.AdminID)
        If fp_Scalar("SELECT COUNT(*) FROM project WHERE project_id = '" & fc_Harbor & "';") = "0" Then fp_AddProjects()
    End Sub

    Private Sub fp_AddProjects()
        fp_Execute("INSERT INTO contact (contact_id, contact_name, company_name, contact_type, ol_client_id, clc_flag_active) VALUES " & _
                   "('0000c101-0000-0000-0000-000000000000', 'Harbor Holdings', 'Harbor Holdings', 'Client', 1, 1), ('0000c102-0000-0000-0000-000000000000', 'Lakeside School Board', 'Lakeside School Board', 'Client', 1, 1);")
        fp_Execute("INSERT INTO pref_document_template (pref_document_template_id, file_title, file_name, is_invoice, is_system_folder, ol_client_id) VALUES ('0000a901-0000-0000-0000-000000000000', 'Standard Invoice', 'Invoice', 1, 0, 1);")
        Dim la_Projects = {fc_Harbor & "|2026-101|Harbor Offices|0000c101", fc_Lakeside & "|2026-102|Lakeside Gym|0000c102", fc_Annex & "|2026-103|Harbor Annex|0000c101"}
        For li_Project As Integer = 0 To la_Projects.Length - 1
            Dim la_Part = la_Projects(li_Project).Split("|"c)
            Dim ls_Suffix As String = (li_Project + 1).ToString("000")
            fp_Execute("INSERT INTO project (project_id, project_number, project_name, status, contact_id, project_leader_id, principle_id, flag_billable, ol_client_id, project_type_display) VALUES " & _
                       "('" & la_Part(0) & "', '" & la_Part(1) & "', '" & la_Part(2) & "', 'Active', '" & la_Part(3) & "-0000-0000-0000-000000000000', '" & CompanyDatabase.AdminID & "', '" & CompanyDatabase.AdminID & "', 1, 1, 'Billable');")
            fp_Execute("INSERT INTO project_phase (project_phase_id, project_id, phase_name, sort_order, flag_hourly_fee, flag_show_on_invoice, budget_fees_fixed, ol_client_id) VALUES " & _
                       "('0000e" & ls_Suffix & "-0000-0000-0000-000000000000', '" & la_Part(0) & "', 'Design', 1, 0, 1, 10000, 1);")
            fp_Execute("INSERT INTO project_job_code (project_job_code_id, project_id, job_code_name, sort_order, flag_cap, ol_client_id) VALUES " & _
                       "('0000f" & ls_Suffix & "-0000-0000-0000-000000000000', '" & la_Part(0) & "', 'Drawings', 1, 0, 1);")
            fp_Execute("INSERT INTO project_bill (project_bill_id, project_id, ol_client_id, invoice_method, flag_invoice_time, flag_invoice_exp, invoice_report, tax_method, invoice_output, expense_markup_by, expense_markup_amount) VALUES " & _
                       "(NEWID(), '" & la_Part(0) & "', 1, 'Hourly Rate', 1, 1, '0000a901-0000-0000-0000-000000000000', 'no_tax', 0, 0, 0);")
        Next
        fp_AddSlip("0000a101", fc_Harbor, "001", 1, "2026-12-01", 4, 150)
        fp_AddSlip("0000a102", fc_Harbor, "001", 1, "2026-12-02", 2.5, 150)
        fp_AddSlip("0000a103", fc_Lakeside, "002", 1, "2026-12-03", 8, 120)
        fp_AddSlip("0000a104", fc_Lakeside, "002", 2, "2026-12-04", 1, 80)
    End Sub

    ' A completed, chargeable slip of the Admin user.
    Private Sub fp_AddSlip(ByVal pID As String, ByVal pProject As String, ByVal pSuffix As String, ByVal pType As Integer, ByVal pDate As String, ByVal pHours As Double, ByVal pRate As Double)
        fp_Execute("INSERT INTO time_expense (time_expense_id, project_id, phase_id, job_code_id, user_id, slip_type_id, slip_date, hours, bill_rate, rate_type_id, total, charge_status_id, completion_image, flag_reimbursable, ol_client_id) VALUES " & _
                   "('" & pID & "-0000-0000-0000-000000000000', '" & pProject & "', '0000e" & pSuffix & "-0000-0000-0000-000000000000', '0000f" & pSuffix & "-0000-0000-0000-000000000000', '" & CompanyDatabase.AdminID & "', " & _
                   pType & ", '" & pDate & "', " & pHours & ", " & pRate & ", 1, " & pHours * pRate & ", 1, '../AO_Images/slip_complete.png', " & If(pType = 2, 1, 0) & ", 1);")
    End Sub

    Private Sub fp_Execute(ByVal pSQL As String)
        gf_ExecuteQuery(f_Db.Connection, pSQL)
    End Sub

    Private Function fp_Scalar(ByVal pSQL As String) As String
        Return Convert.ToString(gf_ExecuteQueryScalar(pSQL, f_Db.Connection))
    End Function

    ' Billing_Projects' "Generate invoices" for one project: the draft's id ("" when none was made).
    Private Function fp_Generate(ByVal pProject As String) As String
        Dim ls_Number As String = Invoice.gf_GenerateInvoice(pProject, Nothing, New Date(2026, 12, 14), New Date(2000, 1, 1), New Date(2026, 12, 14))
        If ls_Number = "" Then Return ""
        Return fp_Scalar("SELECT invoice_id FROM invoice WHERE invoice_number = '" & ls_Number & "';")
    End Function

    <Fact>
    Public Sub Draft_FromSlips_BillsTheProjectsUnbilledSlips()
        Dim ls_Invoice As String = fp_Generate(fc_Harbor)
        Try
            Assert.NotEqual("", ls_Invoice)
            Assert.Equal("1", fp_Scalar("SELECT flag_draft FROM invoice WHERE invoice_id = '" & ls_Invoice & "';"))
            Assert.Equal(975.0, CDbl(fp_Scalar("SELECT invoice_amount FROM invoice WHERE invoice_id = '" & ls_Invoice & "';")))
            Assert.Equal("2", fp_Scalar("SELECT COUNT(*) FROM time_expense WHERE invoice_id = '" & ls_Invoice & "' AND completion_image LIKE '%slip_draft%';"))
            ' Billing_Drafts' list.
            Dim lo_Drafts As DataTable = Invoice.gf_GetBillingDraftInvoices(New Guid(fc_Harbor), New Date(2000, 1, 1), New Date(2100, 1, 1), Nothing, Nothing, "")
            Assert.Equal(ls_Invoice, lo_Drafts.Rows(0)("invoice_id").ToString())
        Finally
            Invoice.deleteAnyInvoice(ls_Invoice, fc_Harbor, "1", True)
        End Try
    End Sub

    <Fact>
    Public Sub SecondDraft_ForAProjectWithADraft_IsNotMade()
        Dim ls_Invoice As String = fp_Generate(fc_Harbor)
        Try
            Assert.Equal("", fp_Generate(fc_Harbor))
            Assert.Equal("1", fp_Scalar("SELECT COUNT(*) FROM invoice WHERE project_id = '" & fc_Harbor & "';"))
        Finally
            Invoice.deleteAnyInvoice(ls_Invoice, fc_Harbor, "1", True)
        End Try
    End Sub

    <Fact>
    Public Sub Draft_WithoutAnInvoiceTemplate_IsNotMade()
        fp_Execute("UPDATE project_bill SET invoice_report = NULL WHERE project_id = '" & fc_Annex & "';")
        Try
            Assert.Equal("", fp_Generate(fc_Annex))
            Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM invoice WHERE project_id = '" & fc_Annex & "';"))
        Finally
            fp_Execute("UPDATE project_bill SET invoice_report = '0000a901-0000-0000-0000-000000000000' WHERE project_id = '" & fc_Annex & "';")
        End Try
    End Sub

    <Fact>
    Public Sub Draft_ForAProjectWithoutAContact_IsMade()
        fp_Execute("UPDATE project SET contact_id = NULL WHERE project_id = '" & fc_Harbor & "';")
        Dim ls_Invoice As String = fp_Generate(fc_Harbor)
        Try
            Assert.Equal(975.0, CDbl(fp_Scalar("SELECT invoice_amount FROM invoice WHERE invoice_id = '" & ls_Invoice & "';")))
        Finally
            Invoice.deleteAnyInvoice(ls_Invoice, fc_Harbor, "1", True)
            fp_Execute("UPDATE project SET contact_id = '0000c101-0000-0000-0000-000000000000' WHERE project_id = '" & fc_Harbor & "';")
        End Try
    End Sub

    <Fact>
    Public Sub DeletedDraft_GivesItsSlipsBackToBilling()
        Dim ls_Invoice As String = fp_Generate(fc_Lakeside)
        Invoice.deleteAnyInvoice(ls_Invoice, fc_Lakeside, "1", True)

        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM invoice WHERE invoice_id = '" & ls_Invoice & "';"))
        Assert.Equal("2", fp_Scalar("SELECT COUNT(*) FROM time_expense WHERE project_id = '" & fc_Lakeside & "' AND completion_image LIKE '%slip_complete%';"))
    End Sub

    <Fact>
    Public Sub FinalizedInvoice_TakesTheNextNumberAndIsOutstanding()
        Dim ls_Next As String = fp_Scalar("SELECT invoice_number FROM invoice_defaults;")
        Dim ls_Invoice As String = fp_Generate(fc_Lakeside)
        Invoice.finalizeInvoice(fc_Lakeside)
        Try
            Dim ls_Number As String = fp_Scalar("SELECT invoice_number FROM invoice WHERE invoice_id = '" & ls_Invoice & "';")
            ' invoice_defaults keeps the next number: this invoice has it and the next one moves on.
            Assert.Equal(ls_Next, ls_Number)
            Assert.Equal(CInt(ls_Next) + 1, CInt(fp_Scalar("SELECT invoice_number FROM invoice_defaults;")))
            Assert.Equal("2", fp_Scalar("SELECT COUNT(*) FROM time_expense WHERE invoice_id = '" & ls_Invoice & "' AND completion_image LIKE '%slip_billed%';"))
            ' Billing_Outstanding's list: the invoice, its amount and nothing paid.
            Dim lo_Row As DataRow = Invoice.gf_GetBillingOutstandings(New Guid(fc_Lakeside), New Date(2000, 1, 1), New Date(2100, 1, 1), Nothing, Nothing, "", 0).Rows(0)
            Assert.Equal(ls_Number, lo_Row("invoice_number").ToString())
            Assert.Equal(960.0, CDbl(lo_Row("REMAINING")))
        Finally
            Invoice.deleteAnyInvoice(ls_Invoice, fc_Lakeside, "1", False)
        End Try
    End Sub

    ' Billing > Invoice list from an invoice's List link (requestFromSearch) in a session with no search kept: the
    ' list can't be bound, and the user is told so instead of seeing no invoices and no total.
    <Fact>
    Public Sub InvoiceListFromASearch_WithNoSearchKept_TellsTheUserItWasNotLoaded()
        Dim lo_Context As New Web.HttpContext(New Web.HttpRequest("InvoiceList.aspx", "http://127.0.0.1/ListForms/InvoiceList.aspx", "Page=Billing&requestFromSearch=true"), New Web.HttpResponse(New IO.StringWriter()))
        Web.SessionState.SessionStateUtility.AddHttpSessionStateToContext(lo_Context, Web.SessionState.SessionStateUtility.GetHttpSessionStateFromContext(Web.HttpContext.Current))
        Web.HttpContext.Current = lo_Context
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As InvoiceList = CompanyDatabase.NewPage(Of InvoiceList)()
        GetType(Web.UI.Page).GetField("_context", lo_Flags).SetValue(lo_Page, lo_Context)
        GetType(Web.UI.Page).GetField("_request", lo_Flags).SetValue(lo_Page, lo_Context.Request)
        CompanyDatabase.AddScriptManager(lo_Page)

        GetType(InvoiceList).GetMethod("lf_BindGrid", lo_Flags).Invoke(lo_Page, {False, False, False})

        Assert.True(lo_Page.ClientScript.IsStartupScriptRegistered(GetType(InvoiceList), "BindErr"))
    End Sub

    ' Two overpayments on account, or two credits (100 and 200), both pay the finalized invoice.
    <Theory>
    <InlineData("Overpayment", 0)>
    <InlineData("Credit", 1)>
    Public Sub FinalizedInvoice_IsPaidByAllTheProjectsOverpaymentsOrCredits(ByVal pType As String, ByVal pCredit As Integer)
        fp_Execute("INSERT INTO transaction_items (transaction_item_id, project_id, trans_type, flag_credit, amount, ol_client_id) VALUES " & _
                   "('0000d101-0000-0000-0000-000000000000', '" & fc_Lakeside & "', '" & pType & "', " & pCredit & ", 100, 1), ('0000d102-0000-0000-0000-000000000000', '" & fc_Lakeside & "', '" & pType & "', " & pCredit & ", 200, 1);")
        Dim ls_Invoice As String = fp_Generate(fc_Lakeside)
        Invoice.finalizeInvoice(fc_Lakeside)
        Try
            Dim ld_Amount As Double = CDbl(fp_Scalar("SELECT invoice_amount FROM invoice WHERE invoice_id = '" & ls_Invoice & "';"))
            Assert.Equal(300.0, CDbl(fp_Scalar("SELECT invoice_paid FROM invoice WHERE invoice_id = '" & ls_Invoice & "';")))
            Assert.Equal(ld_Amount - 300, CDbl(fp_Scalar("SELECT invoice_remaining FROM invoice WHERE invoice_id = '" & ls_Invoice & "';")))
        Finally
            Invoice.deleteAnyInvoice(ls_Invoice, fc_Lakeside, "1", False)
            fp_Execute("DELETE FROM transaction_items WHERE project_id = '" & fc_Lakeside & "';")
        End Try
    End Sub

    <Fact>
    Public Sub Draft_MarksUpMarkedExpensesByTheProjectsPercent()
        ' The options page keeps a 10 % markup as expense_markup_by 0 with 0.1; the slip's expense code is marked up.
        fp_Execute("UPDATE project_bill SET expense_markup_by = 0, expense_markup_amount = 0.1 WHERE project_id = '" & fc_Lakeside & "';")
        fp_Execute("UPDATE time_expense SET flag_markup = 1, flag_reimbursable = 0 WHERE time_expense_id = '0000a104-0000-0000-0000-000000000000';")
        Dim ls_Invoice As String = fp_Generate(fc_Lakeside)
        Try
            Assert.Equal(8.0, CDbl(fp_Scalar("SELECT expense_markup_amount FROM invoice WHERE invoice_id = '" & ls_Invoice & "';")))
            Assert.Equal(1048.0, CDbl(fp_Scalar("SELECT invoice_amount FROM invoice WHERE invoice_id = '" & ls_Invoice & "';")))
        Finally
            Invoice.deleteAnyInvoice(ls_Invoice, fc_Lakeside, "1", True)
            fp_Execute("UPDATE time_expense SET flag_markup = 0, flag_reimbursable = 1 WHERE time_expense_id = '0000a104-0000-0000-0000-000000000000';")
            fp_Execute("UPDATE project_bill SET expense_markup_amount = 0 WHERE project_id = '" & fc_Lakeside & "';")
        End Try
    End Sub

    <Fact>
    Public Sub FixedFeeDraft_BillsThePhasesCurrentAmount()
        ' The options page saves the method and the phase's current percent and amount of its budget.
        fp_Execute("UPDATE project_bill SET invoice_method = 'Stipulated Sum' WHERE project_id = '" & fc_Annex & "';")
        fp_Execute("UPDATE project_phase SET invoice_bill_percent = 0.25, invoice_bill_fees = 2500 WHERE project_id = '" & fc_Annex & "';")
        Dim ls_Invoice As String = fp_Generate(fc_Annex)
        Try
            Assert.Equal(2500.0, CDbl(fp_Scalar("SELECT invoice_amount FROM invoice WHERE invoice_id = '" & ls_Invoice & "';")))
            Assert.Equal(2500.0, CDbl(fp_Scalar("SELECT amount FROM invoice_lineitems WHERE invoice_id = '" & ls_Invoice & "';")))
        Finally
            Invoice.deleteAnyInvoice(ls_Invoice, fc_Annex, "1", True)
            fp_Execute("UPDATE project_bill SET invoice_method = 'Hourly Rate' WHERE project_id = '" & fc_Annex & "';")
        End Try
    End Sub

    ' Two requests making invoices at once: the fixed fees' tax is the invoice's own project's, though another
    ' request has read another project's billing defaults in between (fp_SetBillDefaults, then getFixedFees).
    <Fact>
    Public Sub FixedFeeTax_WhileAnotherRequestReadsAnotherProject_IsTheProjectsOwn()
        fp_Execute("UPDATE project_bill SET tax_method = 'flat_rate', tax_rate1 = 0.05 WHERE project_id = '" & fc_Annex & "';")
        Try
            Invoice.fp_SetBillDefaults(fc_Annex, "1")
            Dim lo_Context As Web.HttpContext = Web.HttpContext.Current
            Dim lo_Other As New Threading.Thread(Sub()
                                                     Web.HttpContext.Current = lo_Context
                                                     Invoice.fp_SetBillDefaults(fc_Lakeside, "1")
                                                 End Sub)
            lo_Other.Start()
            lo_Other.Join()
            Dim lo_Invoice As New Invoice

            Invoice.getFixedFees(lo_Invoice, fc_Annex, "1")

            Assert.Equal("flat_rate", lo_Invoice.projectTaxModel)
        Finally
            fp_Execute("UPDATE project_bill SET tax_method = 'no_tax', tax_rate1 = NULL WHERE project_id = '" & fc_Annex & "';")
        End Try
    End Sub

    ' The budget page's Delete on a job-code row (deleteJobCode): a code no slip of the project uses goes, one in use stays.
    <Fact>
    Public Sub BudgetJobCodeDelete_KeepsACodeTheSlipsUse()
        fp_Execute("INSERT INTO project_job_code (project_job_code_id, project_id, job_code_name, ol_client_id) VALUES ('0000f901-0000-0000-0000-000000000000', '" & fc_Harbor & "', 'Renderings', 1);")
        Web.HttpContext.Current.Session("pid") = fc_Harbor
        Dim lo_Page As ProjectBugdets = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(ProjectBugdets)), ProjectBugdets)
        GetType(Web.UI.Control).GetConstructor(Type.EmptyTypes).Invoke(lo_Page, Nothing)
        Dim lo_Delete As Reflection.MethodInfo = GetType(ProjectBugdets).GetMethod("ff_DeleteJobCode", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)

        lo_Delete.Invoke(lo_Page, {"0000f901-0000-0000-0000-000000000000"})
        lo_Delete.Invoke(lo_Page, {"0000f001-0000-0000-0000-000000000000"})

        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM project_job_code WHERE project_job_code_id = '0000f901-0000-0000-0000-000000000000';"))
        Assert.Equal("1", fp_Scalar("SELECT COUNT(*) FROM project_job_code WHERE project_job_code_id = '0000f001-0000-0000-0000-000000000000';"))
    End Sub

    ' Billing > Outstanding: the page keeps the user's billing rights as it loads, so a row's payment icon opens
    ' TransactionDetail for the row's project where they include Create Transaction, and shows the message where not.
    <Fact>
    Public Sub OutstandingPaymentIcon_OpensTheTransactionOnlyWithCreateTransaction()
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Try
            For Each li_Allowed In {1, 0}
                fp_Execute("UPDATE user_security_privilege SET is_allowed = " & li_Allowed & " WHERE user_id = '" & CompanyDatabase.AdminID & "' AND security_privilege_id = '0000004A-0000-0000-0000-000000000000';")
                f_Db.NewSession(CompanyDatabase.AdminID)
                Dim lo_Page As Billing_Outstanding = CompanyDatabase.NewPage(Of Billing_Outstanding)()
                GetType(Web.UI.Page).GetField("_context", lo_Flags).SetValue(lo_Page, Web.HttpContext.Current)
                Dim lo_Form As New Web.UI.HtmlControls.HtmlForm
                lo_Page.Controls.Add(lo_Form)
                GetType(Web.UI.Page).GetField("_form", lo_Flags).SetValue(lo_Page, lo_Form)
                GetType(Billing_Outstanding).GetMethod("Page_Load", lo_Flags).Invoke(lo_Page, {Nothing, EventArgs.Empty})

                Dim lo_Row As New Web.UI.WebControls.GridViewRow(0, 0, Web.UI.WebControls.DataControlRowType.DataRow, Web.UI.WebControls.DataControlRowState.Normal)
                For li_Cell As Integer = 0 To 6
                    lo_Row.Cells.Add(New Web.UI.WebControls.TableCell With {.Text = If(li_Cell = 0, fc_Harbor, "")})
                Next
                Dim lo_Icon As New Web.UI.WebControls.Image With {.ID = "cmd_MakePayments"}
                lo_Row.Cells(1).Controls.Add(lo_Icon)
                GetType(Billing_Outstanding).GetMethod("outstandingGrd_RowDataBound", lo_Flags).Invoke(lo_Page, {Nothing, New Web.UI.WebControls.GridViewRowEventArgs(lo_Row)})
                Assert.Contains(If(li_Allowed = 1, "TransactionDetail.aspx?ProjectID=" & fc_Harbor & "&TransID=New", "ShowSecurityMessage('Create Transaction'"), lo_Icon.Attributes("onclick"))
            Next
        Finally
            fp_Execute("UPDATE user_security_privilege SET is_allowed = 1 WHERE user_id = '" & CompanyDatabase.AdminID & "' AND security_privilege_id = '0000004A-0000-0000-0000-000000000000';")
        End Try
    End Sub

    ' Billing options' Save of the tax settings (fp_SaveTaxDets): a rate left empty is stored as 0, not as the rate
    ' typed before it (two rates: PST then GST; slip specific: time then expenses).
    <Fact>
    Public Sub TaxOptionsSave_AnEmptySecondRateIsZero()
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        For Each ls_Method In {"two_rates", "slip_specific"}
            Dim lo_Page As ProjectOptions = CompanyDatabase.NewPage(Of ProjectOptions)()
            Dim lo_Type = CType(GetType(ProjectOptions).GetProperty("ddlTaxType", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.DropDownList)
            lo_Type.Items.Add(ls_Method)
            lo_Type.SelectedIndex = 0
            For Each ls_Box In {"txtapplyPST", "txtTimeTxt"}
                CType(GetType(ProjectOptions).GetProperty(ls_Box, lo_Flags).GetValue(lo_Page), Web.UI.WebControls.TextBox).Text = "5"
            Next
            Dim lo_Bill As New project_bill
            GetType(ProjectOptions).GetMethod("fp_SaveTaxDets", lo_Flags).Invoke(lo_Page, {lo_Bill})

            Assert.Equal(0.0, CDbl(If(ls_Method = "two_rates", lo_Bill.tax_rate2, lo_Bill.tax_rate_exp)))
        Next
    End Sub

    ' Billing options' "Recalculate taxes" (btntaxdone) with two rates: each slip's total with tax comes from its own total;
    ' a slip whose rate type sets no new total keeps it, and a slip whose job code the project lacks is skipped.
    <Fact>
    Public Sub RecalculateTaxes_TwoRates_EachSlipFromItsOwnTotal()
        Const lc_Project As String = "0000b104-0000-0000-0000-000000000000"
        fp_Execute("INSERT INTO project (project_id, project_number, project_name, status, contact_id, flag_billable, ol_client_id) VALUES ('" & lc_Project & "', '2026-104', 'Harbor Pier', 'Active', '0000c101-0000-0000-0000-000000000000', 1, 1);")
        fp_Execute("INSERT INTO project_bill (project_bill_id, project_id, ol_client_id, tax_method, tax_rate1, tax_rate2) VALUES (NEWID(), '" & lc_Project & "', 1, 'two_rates', 0.05, 0.1);")
        fp_Execute("INSERT INTO project_job_code (project_job_code_id, project_id, job_code_name, tax_tworates_userate1, tax_tworates_userate2, ol_client_id) VALUES ('0000f104-0000-0000-0000-000000000000', '" & lc_Project & "', 'Drawings', 1, 1, 1);")
        For Each ls_Slip In {"0000a141|0000f104|1|2|10|0", "0000a142|0000f999|1|2|10|0", "0000a143|0000f104|3|0|0|100"}
            Dim la_Part = ls_Slip.Split("|"c)
            fp_Execute("INSERT INTO time_expense (time_expense_id, project_id, job_code_id, slip_type_id, rate_type_id, hours, bill_rate, total, charge_status_id, flag_tax1, tax1, flag_tax2, tax2, completion_image, ol_client_id) VALUES " & _
                       "('" & la_Part(0) & "-0000-0000-0000-000000000000', '" & lc_Project & "', '" & la_Part(1) & "-0000-0000-0000-000000000000', 1, " & la_Part(2) & ", " & la_Part(3) & ", " & la_Part(4) & ", " & la_Part(5) & ", 1, 1, 0.05, 1, 0.1, '../AO_Images/slip_complete.png', 1);")
        Next
        Web.HttpContext.Current.Session("pid") = lc_Project
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As ProjectOptions = CompanyDatabase.NewPage(Of ProjectOptions)()

        GetType(ProjectOptions).GetMethod("btntaxdone_Click", lo_Flags).Invoke(lo_Page, {Nothing, EventArgs.Empty})

        Assert.Equal("20|23", fp_Scalar("SELECT CAST(total AS varchar) + '|' + CAST(total_with_tax AS varchar) FROM time_expense WHERE time_expense_id = '0000a141-0000-0000-0000-000000000000';"))
        Assert.Equal("100|115", fp_Scalar("SELECT CAST(total AS varchar) + '|' + CAST(total_with_tax AS varchar) FROM time_expense WHERE time_expense_id = '0000a143-0000-0000-0000-000000000000';"))
    End Sub

    ' The options page's "Create draft" (gf_CreateInvoice) with an invoice whose record can't be saved (no invoice
    ' date, so no due date either): the page is told it failed, not the success code 0.
    <Fact>
    Public Sub Draft_WhoseRecordIsNotSaved_IsNotReportedAsMade()
        Dim lo_Invoice As New Invoice With {.project_id = New Guid(fc_Annex), .ol_client_id = 1, .invoice_method = "Hourly Rate", _
                                            .cutOffStart = New Date(2000, 1, 1), .cutOffEnd = New Date(2026, 12, 14), .user_id = New Guid(CompanyDatabase.AdminID)}
        Dim li_Result As Integer = Invoice.gf_CreateInvoice(True, lo_Invoice, False, False, "0", "", False, False)
        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM invoice WHERE project_id = '" & fc_Annex & "';"))
        Assert.NotEqual(0, li_Result)
    End Sub

    ' Billing options' phase grid (lf_fillprojectPhase) on three phase levels, parents sorted before their children:
    ' a top phase's actual fee adds up its grandchildren's slips through its child phase.
    <Fact>
    Public Sub PhaseGrid_ThreeLevels_TopPhaseCountsItsGrandchildsFees()
        Const lc_Project As String = "0000b105-0000-0000-0000-000000000000"
        fp_Execute("INSERT INTO project (project_id, project_number, project_name, status, contact_id, flag_billable, ol_client_id) VALUES ('" & lc_Project & "', '2026-105', 'Harbor Dock', 'Active', '0000c101-0000-0000-0000-000000000000', 1, 1);")
        fp_Execute("INSERT INTO project_phase (project_phase_id, project_id, phase_name, parent_id, node_has_children, sort_order, flag_hourly_fee, budget_fees_fixed, ol_client_id) VALUES " & _
                   "('0000e151-0000-0000-0000-000000000000', '" & lc_Project & "', 'Design', NULL, 1, 1, 0, 1000, 1), " & _
                   "('0000e152-0000-0000-0000-000000000000', '" & lc_Project & "', 'Drawings', '0000e151-0000-0000-0000-000000000000', 1, 2, 0, 500, 1), " & _
                   "('0000e153-0000-0000-0000-000000000000', '" & lc_Project & "', 'Details', '0000e152-0000-0000-0000-000000000000', 0, 3, 0, 200, 1);")
        fp_Execute("INSERT INTO project_job_code (project_job_code_id, project_id, job_code_name, flag_cap, ol_client_id) VALUES ('0000f105-0000-0000-0000-000000000000', '" & lc_Project & "', 'Drawings', 1, 1);")
        fp_Execute("INSERT INTO time_expense (time_expense_id, project_id, phase_id, job_code_id, slip_type_id, total, ol_client_id) VALUES " & _
                   "('0000a151-0000-0000-0000-000000000000', '" & lc_Project & "', '0000e153-0000-0000-0000-000000000000', '0000f105-0000-0000-0000-000000000000', 1, 300, 1);")
        Web.HttpContext.Current.Session("pid") = lc_Project
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As New ProjectOptions
        GetType(ProjectOptions).GetField("_ProjectPhaseGrd", lo_Flags).SetValue(lo_Page, New Web.UI.WebControls.GridView)

        lo_Page.lf_fillprojectPhase()

        Dim lo_State = CType(GetType(Web.UI.Control).GetProperty("ViewState", lo_Flags).GetValue(lo_Page), Web.UI.StateBag)
        Assert.Equal(300.0, CDbl(CType(lo_State("PhaseTable"), DataTable).Select("phase_name = 'Design'")(0)("FeeExp")))
    End Sub

    ' Tax loading (fp_ApplyTax) on a project whose draft expenses are one taxed slip (80 at 5 %) and one untaxed (20):
    ' the expense totals count both, not only the first group of tax flags.
    <Fact>
    Public Sub ApplyTax_TaxedAndUntaxedExpenses_CountsBoth()
        Const lc_Project As String = "0000b106-0000-0000-0000-000000000000"
        fp_Execute("INSERT INTO time_expense (time_expense_id, project_id, slip_type_id, invoiced_amount, flag_tax1, tax1, flag_tax2, tax2, completion_image, ol_client_id) VALUES " & _
                   "('0000a161-0000-0000-0000-000000000000', '" & lc_Project & "', 2, 80, 1, 0.05, 0, 0, '../AO_Images/slip_draft.png', 1), " & _
                   "('0000a162-0000-0000-0000-000000000000', '" & lc_Project & "', 2, 20, 0, 0, 0, 0, '../AO_Images/slip_draft.png', 1);")
        Web.HttpContext.Current.Session("IMAGE_PATH") = "../AO_Images/"
        Dim lo_Invoice As New Invoice

        Invoice.fp_ApplyTax(lc_Project, lo_Invoice)

        Assert.Equal(100.0, lo_Invoice.expenseTotal)
        Assert.Equal(4.0, lo_Invoice.expenseTax1)
    End Sub

    ' Tax loading (fp_ApplyTax) on a company file that can't be opened any more: the error reaches the caller instead
    ' of an invoice going on without its taxes and expense totals.
    <Fact>
    Public Sub ApplyTax_OnACompanyFileThatCannotBeOpened_Fails()
        Web.HttpContext.Current.Session("gs_ConnectString") = CompanyDatabase.ConnectionString(f_Db.Name & "_Gone")

        Assert.Throws(Of SqlClient.SqlException)(Sub() Invoice.fp_ApplyTax(fc_Lakeside, New Invoice))
    End Sub

End Class
