' Serves an ASP.NET form where a project's invoice options are edited and draft invoices are
' created, viewed, finalized or deleted. On the first request it checks the session, shows the
' three draft buttons only when a draft invoice exists, fills the job code grid, and copies the
' project's single project_bill row into the controls of every invoice method panel. It stores
' project_bill_id in ViewState; the save handler reads it on a later postback to update that same
' row. The create, finalize and delete handlers all set the visibility of the same three draft
' buttons. The tax handler recomputes tax and totals on the project's time and expense slips. All
' of these use the project and client keys held in Session("pid") and Session("gs_ol_client").
Imports System.Web.UI.WebControls

Public Class OptionsFrm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Runs on every request, so the session check comes first and ends the response before any
    ''' code reads session keys such as pid.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'Don't delete this code. 
        'The OL code is more robust with the extra code to redirect in case of session expiration. 
        If Session("ID") <> Session.SessionID Then
            ' A mismatch means the ID stored at login does not belong to the current session. The
            ' page writes the expiry message, and Response.End stops the request so that no later
            ' step runs without session data.
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' The controls are filled only on the first request. On a postback the controls keep their
        ' posted values, and reloading them from the database would overwrite the user's edits
        ' before the click handlers read them.
        If Not Page.IsPostBack Then
            ' A result of zero or less means no draft exists for the project, and the view, delete
            ' and finalize buttons are hidden together. Guid.Parse throws if pid is not a GUID
            ' string.
            If Invoice.HasDraftInvoice(Guid.Parse(Session("pid")).ToString(), "1") <= 0 Then
                ViewDraftBtn.Visible = False
                DeleteDraftBtn.Visible = False
                FinalizeBtn.Visible = False
            Else
                ViewDraftBtn.Visible = True
                DeleteDraftBtn.Visible = True
                FinalizeBtn.Visible = True
            End If

            fp_FillDetailGrid()
            fp_SetCtrlVals()
        End If
    End Sub
    ''' <summary>
    ''' Reads the project's project_bill row and loads it into the panels of every invoice method,
    ''' not only the selected one. Columns shared by all methods, such as the adjustment fields, are
    ''' copied into each panel. If no row exists, only the two date boxes are set and projBillId is
    ''' never stored in ViewState.
    ''' </summary>
    Private Sub fp_SetCtrlVals()
        Dim cmd As SqlClient.SqlDataReader
        Dim l_SQLNative As SQLNative
        Dim l_sql_string As String
        Dim dt_Budget As DataTable
        l_SQLNative = New SQLNative

        ' Both dates default to today. Replace turns dash separators from the culture's short date
        ' pattern into slashes, so a dash-separated date is shown with slashes.
        cutofenddateTxt.Text = Now.ToShortDateString.Replace("-", "/")
        invoicedateTxt.Text = Now.ToShortDateString.Replace("-", "/")


        ' Doubling each single quote keeps a quote inside pid within the SQL string literal.
        l_sql_string = "SELECT pb.* FROM project_bill pb WHERE pb.project_id = '" & Replace(CStr(Session("pid")), "'", "''") & "'"
        cmd = l_SQLNative.ExecuteSqlReader(l_sql_string)
        ' Only the first row is read; one project_bill row is expected for each project.
        If cmd.HasRows Then
            cmd.Read()

            ' Kept in ViewState because this method runs only on the first request.
            ' lnkSaveInvOpts_ServerClick reads it back on a later postback to choose the row to
            ' update.
            ViewState.Add("projBillId", cmd.Item("project_bill_id"))
            ' Maps the stored display name to the list's item value. Appending "" turns a DBNull
            ' into an empty string, so a null or unknown name falls to HourlyRate. For example,
            ' "Unit Cost" selects "UnitCost".
            Select Case cmd.Item("invoice_method") & ""
                Case "Stipulated Sum"
                    InvoiceMethodLst.SelectedValue = "ss"
                Case "Multiple of DSE/DPE"
                    InvoiceMethodLst.SelectedValue = "mod/DPE"
                Case "Percent of Construction"
                    InvoiceMethodLst.SelectedValue = "poc"
                Case "Unit Cost"
                    InvoiceMethodLst.SelectedValue = "UnitCost"
                Case Else
                    InvoiceMethodLst.SelectedValue = "HourlyRate"
            End Select
            ' The hidden field mirrors the selected method so that the client page can read it.
            hdnInvMethod.Value = InvoiceMethodLst.SelectedValue
            ' Any value other than "0" checks the box. A NULL flag_cap becomes "" after the
            ' append, which differs from "0", so the box is checked.
            If (cmd.Item("flag_cap") & "") <> "0" Then
                hourlyCapChk.Checked = True
            Else
                hourlyCapChk.Checked = False
            End If

            hourlyAmountTxb.Text = cmd.Item("hourly_cap_amount") & ""
            ' Setting SelectedValue to a value that is not among the list's items throws, so each
            ' stored code must match an item value of its list.
            hourlySlpAdjLst.SelectedValue = cmd.Item("adjustment_type") & ""
            hourlyAdjbyLst.SelectedValue = cmd.Item("adjustment_by") & ""
            hourlyApplytoLst.SelectedValue = cmd.Item("adjustment_apply_to") & ""
            hourlyAdjTxb.Text = cmd.Item("adjustment_amount") & ""
            hourlyAdjDescTxb.Text = cmd.Item("adjustment_description") & ""

            dt_Budget = New DataTable()

            ' The budget table feeds the stipulated sum amount, the unit cost amount and the
            ' hidden budget fee type. Its first row is read only after the null and row-count
            ' checks.
            dt_Budget = Invoice.gf_GetProjBudDetails()


            If Not dt_Budget Is Nothing Then

                If dt_Budget.Rows.Count > 0 Then


                    ' The stipulated sum amount comes from the budget's ssTotalBudFee column, not
                    ' from project_bill.
                    ssamountTxb.Text = dt_Budget.Rows(0)("ssTotalBudFee").ToString()


                End If
            End If

            ' project_bill holds one set of adjustment columns, so the same values fill the
            ' stipulated sum, DSE/DPE, percent of construction and unit cost panels.
            ssAdjbyLst.SelectedValue = cmd.Item("adjustment_by") & ""
            ssApplytoLst.SelectedValue = cmd.Item("adjustment_apply_to") & ""
            ssAdjTxb.Text = cmd.Item("adjustment_amount") & ""
            ssAdjDescTxb.Text = cmd.Item("adjustment_description") & ""

            modAdjLst.SelectedValue = cmd.Item("adjustment_type") & ""
            modAdjbyLst.SelectedValue = cmd.Item("adjustment_by") & ""
            modApplytoLst.SelectedValue = cmd.Item("adjustment_apply_to") & ""
            modAmountTxb.Text = cmd.Item("adjustment_amount") & ""
            modAdjDescTxb.Text = cmd.Item("adjustment_description") & ""

            If (cmd.Item("flag_cap") & "") <> "0" Then
                modcapChk.Checked = True
            Else
                modcapChk.Checked = False
            End If

            modLst.SelectedValue = cmd.Item("dsedpe_type") & ""

            modrateTxb.Text = cmd.Item("dsedpe_rate") & ""

            pocAdjbyLst.SelectedValue = cmd.Item("adjustment_by") & ""
            pocApplyLst.SelectedValue = cmd.Item("adjustment_apply_to") & ""
            pocAdjTxb.Text = cmd.Item("adjustment_amount") & ""
            pocDescTxb.Text = cmd.Item("adjustment_description") & ""
            pocfeeTxb.Text = cmd.Item("poc_fees_clc") & ""
            ' poc_percent is stored as a fraction and shown as a percent. A stored 0.05 displays
            ' as 5, and the save handler divides by 100 again. The IsNumeric check skips a NULL
            ' value.
            If IsNumeric(cmd.Item("poc_percent") & "") Then
                pocPercentTxb.Text = cmd.Item("poc_percent") * 100
            End If
            pocValueTxb.Text = cmd.Item("poc_value") & ""

            If Not dt_Budget Is Nothing Then

                If dt_Budget.Rows.Count > 0 Then


                    ' The unit cost amount uses TotalBudFee, a different budget column from the
                    ' stipulated sum's ssTotalBudFee.
                    unitcostamountTxb.Text = dt_Budget.Rows(0)("TotalBudFee").ToString()


                End If
            End If

            unitcostAdjbyLst.SelectedValue = cmd.Item("adjustment_by") & ""
            unitcostApplyLst.SelectedValue = cmd.Item("adjustment_apply_to") & ""
            unitcostAdjTxt.Text = cmd.Item("adjustment_amount") & ""
            unitcostDescTxt.Text = cmd.Item("adjustment_description") & ""
            ' One stored unit_cost_units value selects the item in both the rate list and the size
            ' list.
            unitcostRateLst.SelectedValue = cmd.Item("unit_cost_units") & ""
            unitcostsizeLst.SelectedValue = cmd.Item("unit_cost_units") & ""
            unitcostrateTxb.Text = cmd.Item("unit_cost_rate") & ""
            unitcostsizeTxb.Text = cmd.Item("unit_cost_size") & ""

            pmarkupLst.SelectedValue = cmd.Item("expense_markup_by") & ""
            expmarkupTxb.Text = cmd.Item("expense_markup_amount") & ""
            cmbShow.SelectedValue = cmd.Item("show_optional_report") & ""
            If (cmd.Item("flag_include_statement") & "") <> "0" Then
                includeStatementChk.Checked = True
            Else
                includeStatementChk.Checked = False
            End If

            If (cmd.Item("flag_show_retainer") & "") <> "0" Then
                showretainerChk.Checked = True
            Else
                showretainerChk.Checked = False
            End If


            If (cmd.Item("flag_show_fee_calc") & "") <> "0" Then
                showfeeCalculationChk.Checked = True
            Else
                showfeeCalculationChk.Checked = False
            End If


            ' A nonzero value selects the invoice total radio button, and "0" selects project
            ' balance. A NULL becomes "", which is not "0", so it also selects invoice total.
            If (cmd.Item("invoice_balance_due") & "") <> "0" Then
                showinvoicetotalRdo.Checked = True
            Else
                showprojectbalanceRdo.Checked = True
            End If

            ' Only "0" selects RTF output. Every other value, including a NULL, selects PDF.
            If (cmd.Item("invoice_output") & "") = "0" Then
                rtfRdo.Checked = True
            Else
                PdfRdo.Checked = True
            End If

            If Not IsNothing(cmd.Item("invoice_report")) Then
                invoicetemplateLst.SelectedValue = cmd.Item("invoice_report").ToString
            End If
            invoicemessageTxt.Text = cmd.Item("invoice_message") & ""

            If (cmd.Item("flag_invoice_msg_top") & "") <> "0" Then
                displayattopChk.Checked = True
            Else
                displayattopChk.Checked = False
            End If

            invoicetitleTxt.Text = cmd.Item("invoice_title") & ""
            ' The budget fee type goes into a hidden field for the client page. It is set only
            ' when the budget table has a row.
            If Not dt_Budget Is Nothing AndAlso dt_Budget.Rows.Count > 0 Then
                hdnBudFeeType.Value = dt_Budget.Rows(0)("BudByPerc") & ""
            End If
        End If
        cmd.Close()
    End Sub

    ''' <summary>
    ''' Fills the job code detail grid
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Sub fp_FillDetailGrid()
        Try
            Dim l_DataTable As New DataTable
            Dim l_SQLNative As New SQLNative
            Dim l_sql_string As String

            ' Only top-level job codes (parent_id IS NULL) are listed, ordered by sort_order.
            ' ISNULL turns missing tax rates and flags into 0, so every grid row has numeric
            ' values.
            l_sql_string = "SELECT p.project_job_code_id, job_code_name, ISNULL(tax_slipspecific_rate, 0)" & _
                            " As tax_slipspecific_rate, ISNULL(tax_tworates_userate1, 0) As tax_tworates_userate1, " & _
                            "ISNULL(tax_tworates_userate2, 0) As tax_tworates_userate2, ISNULL(flag_cap,0) As flag_cap" & _
                            " FROM project_job_code p WHERE p.ol_client_id = " & Session("gs_ol_client") & "  AND p.project_id = '" & Replace(CStr(Session("pid")), "'", "''") & "' AND p.parent_id IS NULL " & _
                            "ORDER BY p.sort_order Asc"
            ' The query runs on the SqlConnection kept in Session("cnGlobal") instead of through
            ' SQLNative.
            Dim l_Connection As SqlClient.SqlConnection = CType(Session("cnGlobal"), SqlClient.SqlConnection)
            l_DataTable = gf_GetDataTable2(l_Connection, l_sql_string)
            gridDetails.DataSource = l_DataTable
            gridDetails.DataBind()
            ' Control values are loaded after the grid is bound. An exception in the query, the
            ' binding or the control fill ends the method through the Catch, with no message.
            Call fp_SetCtrlVals()

        Catch ex As Exception

        End Try
    End Sub


#Region "Finalize , Continue and Billing "
    '---------------------------------------------------------------------------------------------------------------------------------------
    Protected Sub FinalizeBtn_Click(sender As Object, e As EventArgs) Handles FinalizeBtn.Click
        ' On success, gf_BillingColor is called for the session's clientid and the draft buttons
        ' are hidden. On failure they stay visible so the user can retry or delete.
        If Invoice.finalizeInvoice(Guid.Parse(Session("pid")).ToString()) = True Then
            Contact.gf_BillingColor(Session("clientid"))
            ViewDraftBtn.Visible = False
            DeleteDraftBtn.Visible = False
            FinalizeBtn.Visible = False
        Else
            ViewDraftBtn.Visible = True
            DeleteDraftBtn.Visible = True
            FinalizeBtn.Visible = True
        End If

    End Sub
    ''' <summary>
    ''' Builds an Invoice from the selected method's panel, shared controls and hidden date fields,
    ''' then asks gf_CreateInvoice to create a draft. The buttons and message depend on the result
    ''' code.
    ''' </summary>
    Protected Sub ContinueBtn_Click(sender As Object, e As EventArgs) Handles ContinueBtn.Click
        Dim sBalLab = "Project Balance"
        Dim blValidCutoff As Boolean = False
        Dim DteCutOff As Date
        Dim iResult As Integer

        Dim objInvoice As New ElriTec.Invoice
        ' When the hidden cutoff start is not a date, a fixed early default date is used and
        ' blValidCutoff stays False. That flag is passed to gf_CreateInvoice along with the date.
        If IsDate(hdncutofstartdate.Value.Trim) Then
            blValidCutoff = True
            DteCutOff = CDate(hdncutofstartdate.Value.Trim)
        Else
            DteCutOff = CDate("01/01/2000")
        End If


        If showinvoicetotalRdo.Checked Then sBalLab = "Invoice Total"
        ' Non-numeric amounts are replaced by 0 in the controls themselves, so later reads of
        ' these boxes parse.
        If Not (IsNumeric(hourlyAmountTxb.Text)) Then
            hourlyAmountTxb.Text = 0
        End If

        If Not (IsNumeric(expmarkupTxb.Text)) Then
            expmarkupTxb.Text = 0
        End If

        If Not (IsNumeric(hourlySlpAdjLst.Text)) Then
            hourlySlpAdjLst.Text = 0
        End If

        If Not (IsNumeric(expmarkupTxb.Text.Trim)) Then
            expmarkupTxb.Text = 0
        End If

        objInvoice.project_id = System.Guid.Parse(Session("pid").ToString())
        objInvoice.ol_client_id = Session("gs_ol_client")
        objInvoice.cutOffStart = DteCutOff
        objInvoice.cutOffEnd = hdncutofenddate.Value

        objInvoice.invoice_date = gf_GetMeDate(hdninvoicedate.Value)
        ' ListItem.ToString returns the item's text, so invoice_method holds the display name such
        ' as "Unit Cost". The Select Case below matches those names, not the list values.
        objInvoice.invoice_method = InvoiceMethodLst.SelectedItem.ToString()
        objInvoice.user_id = System.Guid.Parse(Session("gs_user_id").ToString())

        objInvoice.expenseMarkup = expmarkupTxb.Text.Trim()
        objInvoice.expense_markup_by = CShort(pmarkupLst.SelectedValue)


        ' Each method copies only its own panel. Only the DSE/DPE and hourly branches set
        ' adjustmentMethod and a cap; the other methods force cap and capAmount to 0.
        Select Case objInvoice.invoice_method
            Case "Stipulated Sum"
                objInvoice.adjustmentBy = ssAdjbyLst.SelectedItem.ToString()
                objInvoice.adjustmentApplyTo = CInt(ssApplytoLst.SelectedValue)
                ' IIf evaluates both arms, but both are plain reads of the text box. A blank or
                ' non-numeric adjustment becomes 0.
                objInvoice.adjustmentValue = IIf(IsNumeric(ssAdjTxb.Text.Trim()), ssAdjTxb.Text.Trim(), 0)
                objInvoice.cap = 0
                objInvoice.capAmount = 0
            Case "Multiple of DSE/DPE"
                objInvoice.adjustmentBy = modAdjbyLst.SelectedItem.ToString()
                objInvoice.adjustmentMethod = CInt(modAdjLst.SelectedValue)
                objInvoice.adjustmentApplyTo = CInt(modApplytoLst.SelectedValue)
                objInvoice.adjustmentValue = IIf(IsNumeric(modAdjVal.Text.Trim()), modAdjVal.Text.Trim(), 0)
                ' In VB, CInt(True) is -1, so multiplying by -1 stores 1 for a checked box and 0
                ' for an unchecked one.
                objInvoice.cap = (CInt(modcapChk.Checked) * -1)
                objInvoice.capAmount = IIf(IsNumeric(modAmountTxb.Text.Trim()), modAmountTxb.Text.Trim(), 0)
                objInvoice.dpesMult = IIf(IsNumeric(modrateTxb.Text.Trim()), modrateTxb.Text.Trim(), 0)
                objInvoice.dpesType = modLst.SelectedItem.ToString()

            Case "Percent of Construction"
                objInvoice.adjustmentBy = pocAdjbyLst.SelectedItem.ToString()
                objInvoice.adjustmentApplyTo = CInt(pocApplyLst.SelectedValue)
                objInvoice.adjustmentValue = IIf(IsNumeric(pocAdjTxb.Text.Trim()), pocAdjTxb.Text.Trim(), 0)
                objInvoice.cap = 0
                objInvoice.capAmount = 0
            Case "Unit Cost"
                objInvoice.adjustmentBy = unitcostAdjbyLst.SelectedItem.ToString()
                objInvoice.adjustmentApplyTo = CInt(unitcostApplyLst.SelectedValue)
                objInvoice.adjustmentValue = IIf(IsNumeric(unitcostAdjTxt.Text.Trim()), unitcostAdjTxt.Text.Trim(), 0)
                objInvoice.cap = 0
                objInvoice.capAmount = 0
            ' Every name not matched above, including "Hourly Rate", uses the hourly panel.
            Case Else
                objInvoice.adjustmentBy = hourlyAdjbyLst.SelectedItem.ToString()
                objInvoice.adjustmentMethod = CInt(hourlySlpAdjLst.SelectedValue)
                objInvoice.adjustmentApplyTo = CInt(hourlyApplytoLst.SelectedValue)
                objInvoice.adjustmentValue = IIf(IsNumeric(hourlyAdjTxb.Text.Trim()), hourlyAdjTxb.Text.Trim(), 0)
                objInvoice.cap = (CInt(hourlyCapChk.Checked) * -1)
                objInvoice.capAmount = IIf(IsNumeric(hourlyAmountTxb.Text.Trim()), hourlyAmountTxb.Text.Trim(), 0)
        End Select

        ' A result of 0 means a new draft was created, and 1 means a draft already existed. Both
        ' show the draft buttons. Any other result shows no message and leaves the buttons as they
        ' were.
        iResult = Invoice.gf_CreateInvoice(True, objInvoice, blValidCutoff, showretainerChk.Checked, displayattopChk.Checked, "", False, True)
        If iResult = 0 Then
            Alert.Show("Invoice created successfully")
            ViewDraftBtn.Visible = True
            DeleteDraftBtn.Visible = True
            FinalizeBtn.Visible = True
        ElseIf iResult = 1 Then
            Alert.Show("Draft Invoice already there")
            ViewDraftBtn.Visible = True
            DeleteDraftBtn.Visible = True
            FinalizeBtn.Visible = True
        End If


    End Sub
    Private Sub btntaxOk_Click(sender As Object, e As EventArgs) Handles btntaxOk.Click
        Dim lcFlagtax1, lcFlagtax2 As String
        lcFlagtax1 = ""
        lcFlagtax2 = ""
        For Each row As GridViewRow In gridDetails.Rows
            Console.Write((CType(row.FindControl("txtRate"), TextBox)).Text)
        Next

    End Sub
    ''' <summary>
    ''' Recomputes tax and totals for the project's time and expense slips. It uses the tax method
    ''' and rates on project_bill and the per-job-code tax settings, then saves each slip through
    ''' CreateUpdateTimeExpense. If project_bill has no row for the project, nothing is changed.
    ''' </summary>
    Protected Sub btntaxdone_Click(sender As Object, e As EventArgs) Handles btntaxdone.Click

        Dim aTaxValues(5) As String
        Dim dt_getTaxValues, dt_getJobCodeDeatil, dt_gettimeexpensevales As New DataTable
        Dim decTax1, decTax2, decTotalTaxAmount As Decimal

        Dim SQL As New SQLNative
        Dim strSQL As String


        ' Only the first project_bill row is used. Its five columns are copied into aTaxValues by
        ' position, so the column order in the SELECT matters.
        strSQL = "SELECT tax_method, tax_rate1, tax_rate2, tax_rate_time, tax_rate_exp " & _
                    "FROM project_bill WHERE project_id = '" & Replace(CStr(Session("pid")), "'", "''") & "'" & _
                        " AND ol_client_id = " & Session("gs_ol_client") & ""
        dt_getTaxValues = SQL.ExecuteSqlDatatable(strSQL)

        If Not dt_getTaxValues Is Nothing Then
            If dt_getTaxValues.Rows.Count > 0 Then

                aTaxValues(0) = dt_getTaxValues.Rows(0)(0).ToString ' tax method
                aTaxValues(1) = dt_getTaxValues.Rows(0)(1).ToString ' tax rate 1
                aTaxValues(2) = dt_getTaxValues.Rows(0)(2).ToString ' tax rate 2
                aTaxValues(3) = dt_getTaxValues.Rows(0)(3).ToString ' specific rate for time
                aTaxValues(4) = dt_getTaxValues.Rows(0)(4).ToString ' specific rate for exp

                ' Loads all of the project's job codes, child codes included, so a slip's
                ' job_code_id can be matched by project_job_code_id.
                strSQL = "SELECT PJC.project_job_code_id, PJC.tax_tworates_userate1, PJC.tax_tworates_userate2, " & _
                    "PJC.tax_slipspecific_rate FROM project_job_code PJC " & _
                    "WHERE project_id = '" & Replace(CStr(Session("pid")), "'", "''") & "' " & _
                        " AND ol_client_id = " & Session("gs_ol_client") & " "
                dt_getJobCodeDeatil = SQL.ExecuteSqlDatatable(strSQL)

                ' Only slips whose completion_image text names a complete, approved or incomplete
                ' state are recalculated.
                strSQL = "SELECT t.time_expense_id, t.tax1, t.tax2, t.charge_status_id, t.slip_type_id, " & _
                            "t.rate_type_id, t.hours, t.bill_rate, t.flag_tax1, t.tax1, t.flag_tax2, " & _
                            "t.tax2, t.total, t.job_code_id " & _
                        "FROM time_expense t " & _
                        "WHERE project_id = '" & Replace(CStr(Session("pid")), "'", "''") & "' " & _
                            " AND ol_client_id = " & Session("gs_ol_client") & " AND " & _
                            "(completion_image LIKE '%slip_complete%' OR completion_image LIKE '%slip_approved%' OR " & _
                            "completion_image LIKE '%slip_incomplete.png%')"
                dt_gettimeexpensevales = SQL.ExecuteSqlDatatable(strSQL)

                If Not dt_gettimeexpensevales Is Nothing Then
                    If dt_gettimeexpensevales.Rows.Count > 0 Then
                        ' Each slip gets a fresh Time_Expense object, and the running tax total is
                        ' reset, so no value carries over from the previous slip.
                        For cnt As Integer = 0 To dt_gettimeexpensevales.Rows.Count - 1

                            Dim dRow As DataRow = dt_gettimeexpensevales.Rows(cnt)
                            Dim objTimeExp As New Time_Expense
                            decTotalTaxAmount = 0

                            ' A numeric firm rate on project_bill takes precedence. Otherwise the
                            ' slip's own stored tax1 is used, and 0 if that is not numeric either.
                            ' The same rule applies to tax2.
                            If IsNumeric(aTaxValues(1)) Then
                                decTax1 = aTaxValues(1)
                            Else
                                decTax1 = IIf(IsNumeric(dRow.Item("tax1").ToString()), dRow.Item("tax1"), 0)
                            End If

                            If IsNumeric(aTaxValues(2)) Then
                                decTax2 = aTaxValues(2)
                            Else
                                decTax2 = IIf(IsNumeric(dRow.Item("tax2").ToString()), dRow.Item("tax2"), 0)
                            End If

                            With objTimeExp
                                ' A tax method not listed here leaves the tax fields at the new
                                ' object's defaults, and the total is still computed and saved.
                                Select Case aTaxValues(0) 'Tax Method 
                                    Case "no_tax"
                                        .tax1 = 0
                                        .tax2 = 0
                                        .flag_tax1 = 0
                                        .flag_tax2 = 0
                                    ' Flat rate applies only the first rate, using decTax1 from
                                    ' project_bill or the slip.
                                    Case "flat_rate"
                                        .tax1 = decTax1 ' for firm tax rate 1
                                        .flag_tax1 = 1
                                        .flag_tax2 = 0
                                    Case "slip_specific"
                                        Dim aRowsFound() As DataRow

                                        ' When the slip's job_code_id matches a row in the
                                        ' project's job codes, only the first match is
                                        ' read.
                                        aRowsFound = dt_getJobCodeDeatil.Select( _
                                            "project_job_code_id = '" & dRow.Item("job_code_id").ToString() & "'")

                                        ' When the job code has no numeric slip-specific rate, the
                                        ' project's rate for time is used for time slips
                                        ' (slip_type_id 1). Every other slip type uses the rate
                                        ' for expenses.
                                        If aRowsFound.Length = 0 OrElse Not IsNumeric(aRowsFound(0).Item("tax_slipspecific_rate") & "") Then
                                            If dRow.Item("slip_type_id") & "" = 1 Then 'Time
                                                .tax1 = IIf(IsNumeric(aTaxValues(3)), aTaxValues(3), 0) 'tax rate specific for time
                                            Else 'expense
                                                .tax1 = IIf(IsNumeric(aTaxValues(4)), aTaxValues(4), 0) 'tax rate specific for expense
                                            End If
                                        Else
                                            .tax1 = IIf(IsNumeric(aRowsFound(0).Item("tax_slipspecific_rate")), aRowsFound(0).Item("tax_slipspecific_rate"), 0)
                                        End If
                                        .tax2 = 0
                                        .flag_tax1 = 1
                                        .flag_tax2 = 0
                                    Case "two_rates"
                                        ' Under two rates, a slip with no job code, or with a code
                                        ' not in the project's list, is skipped without being
                                        ' saved.
                                        If IsDBNull(dRow("job_code_id")) Then
                                            Continue For
                                        End If

                                        Dim aRowsFound() As DataRow
                                        aRowsFound = dt_getJobCodeDeatil.Select( _
                                            "project_job_code_id = '" & dRow.Item("job_code_id").ToString() & "'")
                                        If aRowsFound.Length = 0 Then
                                            Continue For
                                        End If
                                        ' Each rate applies only when its job code flag equals 1;
                                        ' otherwise that tax and its flag are set to 0.
                                        If aRowsFound(0).Item("tax_tworates_userate1") = 1 Then
                                            .tax1 = decTax1
                                            .flag_tax1 = 1
                                        Else
                                            .tax1 = 0
                                            .flag_tax1 = 0
                                        End If

                                        If aRowsFound(0).Item("tax_tworates_userate2") = 1 Then
                                            .tax2 = decTax2
                                            .flag_tax2 = 1
                                        Else
                                            .tax2 = 0
                                            .flag_tax2 = 0
                                        End If

                                End Select

                                ' A time slip with charge status 0 gets a total of 0. Setting the
                                ' Decimal to Nothing makes its tax 0.
                                If dRow.Item("charge_status_id") = 0 And dRow.Item("slip_type_id") = 1 Then



                                    .total = 0
                                    decTotalTaxAmount = Nothing
                                ElseIf dRow.Item("rate_type_id") & "" <> "" AndAlso dRow.Item("rate_type_id") = 1 _
                                    And dRow.Item("hours") & "" <> "" And dRow.Item("bill_rate") & "" <> "" Then

                                    ' For rate type 1, the total is hours times bill rate; for
                                    ' example, 2.5 hours at 100 gives 250. Rate type 2 uses the
                                    ' bill rate as a flat total. Any other rate type leaves the
                                    ' total unset.
                                    .total = dRow.Item("hours") * dRow.Item("bill_rate")
                                ElseIf dRow.Item("rate_type_id") & "" <> "" AndAlso dRow.Item("rate_type_id") = 2 _
                                     And dRow.Item("bill_rate") & "" <> "" Then
                                    .total = dRow.Item("bill_rate")
                                End If
                                ' First tax is the new tax1 rate times the new total; a rate of
                                ' 0.05 on 250 gives 12.5. The NULL checks look at the slip's
                                ' stored flag and tax columns, not the recomputed ones, and no tax
                                ' is computed under no_tax.
                                If dRow.Item("flag_tax1") & "" <> "" And dRow.Item("tax1") & "" <> "" _
                                    And (aTaxValues(0) & "" <> "" And aTaxValues(0) & "" <> "no_tax") Then

                                    decTotalTaxAmount = .tax1 * .total
                                End If
                                ' A second tax is added only under the two rates method. With a
                                ' tax2 of 0.03 on 250, the 12.5 above becomes 20.
                                If dRow.Item("flag_tax2") & "" <> "" And dRow.Item("tax2") & "" <> "" And aTaxValues(0) & "" <> "" _
                                    AndAlso aTaxValues(0) & "" = "two_rates" Then

                                    decTotalTaxAmount = decTotalTaxAmount + (.tax2 * .total)

                                End If

                                ' The tax amount is added to the recomputed .total.
                                .total_with_tax = .total + decTotalTaxAmount


                                ' Saves the recomputed tax, flags and totals for this slip before
                                ' the loop moves on.
                                .CreateUpdateTimeExpense(True, False)
                            End With
                        Next
                    End If
                End If
            End If
        End If
    End Sub
    ' Saves the option form values for the invoice
    Private Sub lnkSaveInvOpts_ServerClick(sender As Object, e As EventArgs) Handles lnkSaveInvOpts.ServerClick
        ' Only the fields of the selected method are set on project_bill, while expense markup and
        ' the display flags are always set. Any conversion error, such as CDbl on a blank amount,
        ' goes to the Catch, which shows a message, and nothing is saved.
        Dim l_project_bill As project_bill
        ' Holds the cleaned text of the percent and value boxes before each is parsed.
        Dim budgetsliptext As String
        Try
            l_project_bill = New project_bill
            l_project_bill.invoice_method = InvoiceMethodLst.SelectedItem.ToString()
            Select Case l_project_bill.invoice_method

                Case "Hourly Rate"
                    ' A checked box stores 1 and an unchecked box stores 0, because CInt(True) is
                    ' -1.
                    l_project_bill.flag_cap = (CInt(hourlyCapChk.Checked) * -1)
                    l_project_bill.hourly_cap_amount = CDbl(hourlyAmountTxb.Text)
                    l_project_bill.adjustment_type = CShort(hourlySlpAdjLst.SelectedValue)
                    l_project_bill.adjustment_by = CShort(hourlyAdjbyLst.SelectedValue)
                    l_project_bill.adjustment_apply_to = CShort(hourlyApplytoLst.SelectedValue)
                    l_project_bill.adjustment_amount = CDbl(hourlyAdjTxb.Text)
                    l_project_bill.adjustment_description = hourlyAdjDescTxb.Text


                Case "Stipulated Sum"
                    ' A "$" selection stores 0, and any other selection stores 1.
                    If ssAdjbyLst.SelectedValue.ToString = "$" Then
                        l_project_bill.adjustment_by = 0
                    Else
                        l_project_bill.adjustment_by = 1
                    End If
                    l_project_bill.adjustment_apply_to = ssApplytoLst.SelectedValue
                    If IsNumeric(ssAdjTxb.Text.Trim) Then
                        l_project_bill.adjustment_amount = CDbl(ssAdjTxb.Text.Trim)
                    Else
                        l_project_bill.adjustment_amount = 0
                    End If
                    l_project_bill.adjustment_description = ssAdjDescTxb.Text

                Case "Multiple of DSE/DPE"
                    l_project_bill.adjustment_type = CInt(modAdjLst.SelectedValue)
                    l_project_bill.adjustment_by = CInt(modAdjbyLst.SelectedValue)
                    l_project_bill.adjustment_apply_to = CInt(modApplytoLst.SelectedValue)
                    l_project_bill.adjustment_amount = CDbl(modAmountTxb.Text)
                    l_project_bill.adjustment_description = modAdjDescTxb.Text
                    l_project_bill.flag_cap = (CInt(modcapChk.Checked) * -1)


                    l_project_bill.dsedpe_type = modLst.SelectedValue
                    l_project_bill.dsedpe_rate = CDbl(modrateTxb.Text)

                Case "Percent of Construction"
                    If pocAdjbyLst.SelectedValue = "$" Then
                        l_project_bill.adjustment_by = 0
                    Else
                        l_project_bill.adjustment_by = 1

                    End If
                    ' Unlike the stipulated sum branch, a non-numeric adjustment here leaves
                    ' adjustment_amount unset instead of writing 0.
                    l_project_bill.adjustment_apply_to = CInt(pocApplyLst.SelectedValue)
                    If IsNumeric(pocAdjTxb.Text.Trim) Then
                        l_project_bill.adjustment_amount = CDbl(pocAdjTxb.Text.Trim)
                    End If
                    l_project_bill.adjustment_description = pocDescTxb.Text
                    ' The percent sign is stripped and the number divided by 100, so "5%" is saved
                    ' as 0.05. This mirrors the load, which multiplies by 100.
                    budgetsliptext = pocPercentTxb.Text.Replace("%", "").Trim()
                    If IsNumeric(budgetsliptext) Then
                        l_project_bill.poc_percent = CDbl(budgetsliptext) / 100
                    End If
                    budgetsliptext = pocValueTxb.Text.Trim()
                    If IsNumeric(budgetsliptext) Then
                        l_project_bill.poc_value = CDbl(budgetsliptext)
                    End If
                    If IsNumeric(l_project_bill.poc_percent) And IsNumeric(l_project_bill.poc_value) Then
                        ' The fee is percent times construction value; 0.05 on 200000 gives 10000.
                        ' It is also written back to the fee box.
                        l_project_bill.poc_fees_clc = l_project_bill.poc_percent * l_project_bill.poc_value
                        pocfeeTxb.Text = l_project_bill.poc_fees_clc

                    End If
                    If l_project_bill.poc_fees_clc.HasValue Then
                        ' When a fee was computed, the project budget is reset to it through
                        ' project_phase.gf_ResetBudget.
                        project_phase.gf_ResetBudget(l_project_bill.poc_fees_clc, True)
                    End If


                Case "Unit Cost"
                    If unitcostAdjbyLst.SelectedValue = "$" Then
                        l_project_bill.adjustment_by = 0
                    Else
                        l_project_bill.adjustment_by = 1

                    End If
                    l_project_bill.adjustment_apply_to = unitcostApplyLst.SelectedValue
                    If IsNumeric(unitcostAdjTxt.Text.Trim) Then
                        l_project_bill.adjustment_amount = CDbl(unitcostAdjTxt.Text.Trim)
                    Else
                        l_project_bill.adjustment_amount = 0
                    End If
                    l_project_bill.adjustment_description = unitcostDescTxt.Text

                    ' The unit label is saved from the size list's item text.
                    l_project_bill.unit_cost_units = unitcostsizeLst.SelectedItem.ToString()
                    If IsNumeric(unitcostrateTxb.Text.Trim) Then
                        l_project_bill.unit_cost_rate = CDbl(unitcostrateTxb.Text.Trim)
                    Else
                        l_project_bill.unit_cost_rate = 0
                    End If
                    If IsNumeric(unitcostsizeTxb.Text.Trim) Then
                        l_project_bill.unit_cost_size = CDbl(unitcostsizeTxb.Text.Trim)
                    Else
                        l_project_bill.unit_cost_size = 0
                    End If

            End Select
            ' These shared options are saved for every method.
            l_project_bill.expense_markup_by = CShort(pmarkupLst.SelectedValue)
            l_project_bill.expense_markup_amount = CDbl(expmarkupTxb.Text)
            l_project_bill.show_optional_report = CShort(cmbShow.SelectedValue)
            l_project_bill.flag_include_statement = (CInt(includeStatementChk.Checked) * -1)
            l_project_bill.flag_show_retainer = (CInt(showretainerChk.Checked) * -1)
            l_project_bill.flag_show_fee_calc = (CInt(showfeeCalculationChk.Checked) * -1)
            ' Invoice total stores 1 and project balance stores 0. This matches the load, where
            ' any nonzero value selects invoice total.
            l_project_bill.invoice_balance_due = (CInt(showinvoicetotalRdo.Checked) * -1)
            ' The row key comes from the ViewState value set by fp_SetCtrlVals. If no project_bill
            ' row was loaded, reading it throws and the Catch shows the failure message.
            l_project_bill.Update_project_bill(Guid.Parse(Me.ViewState("projBillId").ToString()))

        Catch ex As Exception
            Alert.Show("Invoice options could not be saved.")
        End Try
    End Sub
    '-----------------------------------------------------------------------------------------------
#End Region

    ''' <summary>
    ''' The flag starts True, so when no draft is found the buttons are hidden as well. They stay
    ''' visible only when deleteAnyInvoice returns False.
    ''' </summary>
    Private Sub DeleteDraftBtn_Click(sender As Object, e As EventArgs) Handles DeleteDraftBtn.Click
        Dim flag As Boolean = True
        Dim sql As New SQLNative
        Dim cmd As SqlClient.SqlDataReader
        Dim str As String


        ' Only the first draft invoice row for the project is read and deleted.
        str = "SELECT invoice_id from invoice WHERE project_id = '" & Replace(CStr(Session("pid")), "'", "''") & "'" & _
        " AND flag_draft = 1"
        cmd = sql.ExecuteSqlReader(str)
        If cmd.HasRows Then
            cmd.Read()
            ' The draft's invoice_id, the project id and the client id are passed as strings.
            flag = Invoice.deleteAnyInvoice(cmd.Item(0).ToString(), Session("pid").ToString(), Session("gs_ol_client").ToString(), True)
        End If
        cmd.Close()
        If flag Then
            ViewDraftBtn.Visible = False
            DeleteDraftBtn.Visible = False
            FinalizeBtn.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Session("CalledFrom") is set to the review page path before gp_OpenReport is called with the
    ''' "IR" code and the current session and page.
    ''' </summary>
    Protected Sub ViewDraftBtn_Click(sender As Object, e As EventArgs) Handles ViewDraftBtn.Click
        Session("CalledFrom") = "Billing/InvReview.aspx"
        gp_OpenReport("IR", Session, Page, True, False)
    End Sub

End Class
