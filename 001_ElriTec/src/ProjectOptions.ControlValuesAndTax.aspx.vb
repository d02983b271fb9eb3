' Loads one project's billing record, joined to its project for the type label, into the
' invoicing, expense, invoice-output, tax and payment-term controls, and writes tax settings from
' those controls back into a project_bill object. fp_SetCtrlVals reads the row through a data
' reader that is closed in Finally, then fills retainer controls, looks up the draft invoice
' number and calls fp_fillDates. fp_SaveTaxDets turns the percent text back into fractions for the
' selected tax method, updates the record by its bill id from ViewState, then calls fp_SetCtrlVals
' so the controls are refilled from the stored values. Session("pid") holds the current project id
' for both.
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Web.UI
Imports CrystalDecisions.Web
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web.UI.WebControls
Imports System.Web.Services
Partial Public Class ProjectOptions
    Inherits System.Web.UI.Page

    Private Sub fp_SetCtrlVals()
        Dim dtrPro As SqlDataReader
        Dim objSql As New SQLNative
        Dim sSQL As String, dtTaxGrid As DataTable
        dtTaxGrid = New DataTable
        ' The & "" turns a missing session value into an empty string, and doubling single quotes
        ' keeps the id inside the quoted SQL literal.
        sSQL = "SELECT pb.*, project_type_display FROM project_bill pb INNER JOIN project p ON pb.project_id=p.project_id WHERE pb.project_id = '" & CStr(Session("pid") & "").Replace("'", "''") & "'"
        dtrPro = objSql.ExecuteSqlReader(sSQL)
        Try
        ' With no billing row none of these controls are touched, but the Finally block still
        ' closes the reader.
        If dtrPro.HasRows Then
            ' Only the first row is read; any further rows for the same project are ignored.
            dtrPro.Read()
            ' Keeps the bill id in ViewState so it survives postbacks.
            ViewState.Add("projBillId", dtrPro("project_bill_id"))
            'invoicing options
            If IsNumeric(dtrPro("invoice_summarize_by").ToString) Then
                invoicesummarizebyLst.SelectedValue = dtrPro("invoice_summarize_by")
            End If
            ' Maps the stored method text to the list's value codes; null becomes "" through & "",
            ' so it and any unknown text fall to HourlyRate.
            Select Case dtrPro("invoice_method") & ""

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
            ' Copies the chosen method code into a hidden field so it is posted back along with
            ' the other hidden inputs.
            hdnInvMethod.Value = InvoiceMethodLst.SelectedValue
            ' Flags are compared as text "1"; null or any other value clears the box.
            If dtrPro("flag_cap") & "" = "1" Then hourlyCapChk.Checked = True Else hourlyCapChk.Checked = False
            hourlyAmountTxb.Text = dtrPro("hourly_cap_amount") & ""
            ' The hourly, stipulated sum, multiple, percent-of-construction and unit cost groups
            ' are all filled from the same adjustment columns, so every method's panel shows one
            ' shared set of adjustment values.
            hourlySlpAdjLst.SelectedValue = dtrPro("adjustment_type") & ""
            hourlyAdjbyLst.SelectedValue = dtrPro("adjustment_by") & ""
            hourlyApplytoLst.SelectedValue = dtrPro("adjustment_apply_to") & ""
            hourlyAdjTxb.Text = dtrPro("adjustment_amount") & ""
            hourlyAdjDescTxb.Text = dtrPro("adjustment_description") & ""
            'stipulated sum invoicing options
            Dim dtTbl As DataTable
            dtTbl = New DataTable
            ' Only the first row of the budget details is used, for the stipulated sum fee
            ' formatted to two decimals.
            dtTbl = Invoice.gf_GetProjBudDetails()

            If Not dtTbl Is Nothing Then
                If dtTbl.Rows.Count > 0 Then
                    ssamountTxb.Text = AOCulture.gf_ApplyCurrencyFormat(dtTbl.Rows(0).Item("ssTotalBudFee").ToString(), 2)
                End If
            End If
            If IsNumeric(dtrPro("adjustment_type").ToString) Then
                ssAdjLst.SelectedValue = dtrPro("adjustment_type").ToString
            End If

            ssAdjbyLst.SelectedValue = dtrPro("adjustment_by") & ""
            ssApplytoLst.SelectedValue = dtrPro("adjustment_apply_to") & ""
            ssAdjTxb.Text = dtrPro("adjustment_amount") & ""
            ssAdjDescTxb.Text = dtrPro("adjustment_description") & ""
            'multiple of dse/dpe invoicing options-morphing dpe into dse...since dse/dpe changed to just dse in MAIN project_bill table
            modAdjLst.SelectedValue = dtrPro("adjustment_type") & ""
            modAdjbyLst.SelectedValue = dtrPro("adjustment_by") & ""
            modApplytoLst.SelectedValue = dtrPro("adjustment_apply_to") & ""
            modAdjVal.Text = dtrPro("adjustment_amount") & ""
            ' The multiple's amount reuses hourly_cap_amount, the same column as the hourly cap.
            modAmountTxb.Text = dtrPro("hourly_cap_amount") & ""
            modAdjDescTxb.Text = dtrPro("adjustment_description") & ""
            If dtrPro("flag_cap") & "" = "1" Then modcapChk.Checked = True Else modcapChk.Checked = False
            modLst.SelectedValue = dtrPro("dsedpe_type") & ""
            modrateTxb.Text = dtrPro("dsedpe_rate") & ""
            'percent of construction invoicing options
            If IsNumeric(dtrPro("adjustment_type").ToString) Then
                pocAdjLst.SelectedValue = dtrPro("adjustment_type").ToString
            End If

            pocAdjbyLst.SelectedValue = dtrPro("adjustment_by") & ""
            pocApplyLst.SelectedValue = dtrPro("adjustment_apply_to") & ""
            pocAdjTxb.Text = dtrPro("adjustment_amount") & ""
            pocDescTxb.Text = dtrPro("adjustment_description") & ""
            pocfeeTxb.Text = dtrPro("poc_fees_clc") & ""

            ' poc_percent is stored as a fraction and shown as a percent, e.g. 0.05 is shown as 5.
            If IsNumeric(dtrPro("poc_percent") & "") Then pocPercentTxb.Text = dtrPro("poc_percent") * 100
            pocValueTxb.Text = dtrPro("poc_value") & ""
            'Unit cost invoicing options
            If IsNumeric(dtrPro("adjustment_type").ToString) Then
                ucAdjLst.SelectedValue = dtrPro("adjustment_type").ToString
            End If

            unitcostAdjbyLst.SelectedValue = dtrPro("adjustment_by") & ""
            unitcostApplyLst.SelectedValue = dtrPro("adjustment_apply_to") & ""
            unitcostAdjTxt.Text = dtrPro("adjustment_amount") & ""
            unitcostDescTxt.Text = dtrPro("adjustment_description") & ""
            unitcostRateLst.SelectedValue = dtrPro("unit_cost_units") & ""
            unitcostsizeLst.SelectedValue = dtrPro("unit_cost_units") & ""
            unitcostrateTxb.Text = dtrPro("unit_cost_rate") & ""

            unitcostsizeTxb.Text = dtrPro("unit_cost_size") & ""
            ' Amount is rate times size, e.g. 12.5 × 40 gives 500; if either is not numeric the
            ' amount text is left as it was.
            If IsNumeric(unitcostrateTxb.Text.Trim) AndAlso IsNumeric(unitcostsizeTxb.Text.Trim) Then
                unitcostamountTxb.Text = CDbl(unitcostrateTxb.Text.Trim) * CDbl(unitcostsizeTxb.Text.Trim)
            End If
            ' Falls back to the percent-of-construction value when the amount is blank, or is "0"
            ' while that value is numeric, e.g. blank rate with poc_value 2500 shows 2500.
            If unitcostamountTxb.Text.Trim = "" Or (unitcostamountTxb.Text = "0" AndAlso IsNumeric(pocValueTxb.Text.Trim)) Then
                'if not yet update Unit cost options 
                unitcostamountTxb.Text = pocValueTxb.Text
            End If
            ' The raw number goes to hdnUCAmt before the text box is replaced by its
            ' currency-formatted form.
            If IsNumeric(unitcostamountTxb.Text) = True Then
                hdnUCAmt.Value = unitcostamountTxb.Text
                unitcostamountTxb.Text = AOCulture.gf_ApplyCurrencyFormat(unitcostamountTxb.Text, 2)
            End If
            'reimbursable expenses
            pmarkupLst.SelectedValue = If(dtrPro("expense_markup_by") & "" <> "", dtrPro("expense_markup_by") & "", 1)
            ' Markup mode defaults to 1 when empty; in mode 0 (percent) the stored fraction is
            ' scaled, e.g. 0.15 becomes 15, while amounts in mode 1 are shown as stored.
            If pmarkupLst.SelectedValue = "0" And IsNumeric(dtrPro("expense_markup_amount") & "") Then  ' if value is 0=% 1=$
                expmarkupTxb.Text = dtrPro("expense_markup_amount") * 100
            Else
                expmarkupTxb.Text = dtrPro("expense_markup_amount") & ""
            End If
            cmbShow.SelectedValue = dtrPro("show_optional_report") & ""
            If dtrPro("flag_include_statement") & "" = "1" Then includeStatementChk.Checked = True Else includeStatementChk.Checked = False
            If dtrPro("flag_show_retainer") & "" = "1" Then showretainerChk.Checked = True Else showretainerChk.Checked = False
            If dtrPro("flag_show_fee_calc") & "" = "1" Then showfeeCalculationChk.Checked = True Else showfeeCalculationChk.Checked = False
            ' "1" selects the invoice-total radio; anything else, including null, selects the
            ' project-balance radio.
            If dtrPro("invoice_balance_due") & "" = "1" Then
                showinvoicetotalRdo.Checked = True
            Else
                showprojectbalanceRdo.Checked = True
            End If

            If dtrPro("invoice_report").ToString <> "" Then
                invoicetemplateLst.SelectedValue = dtrPro("invoice_report").ToString

            End If
            invoicemessageTxt.Text = dtrPro("invoice_message") & ""
            If dtrPro("flag_invoice_msg_top") & "" = "1" Then displayattopChk.Checked = True Else displayattopChk.Checked = False
            invoicetitleTxt.Text = dtrPro("invoice_title") & ""
            ' Output "0" or empty selects PDF, "1" selects RTF, and any other value selects the
            ' viewer option.
            If dtrPro("invoice_output") & "" = "0" Then
                PdfRdo.Checked = True
            ElseIf dtrPro("invoice_output") & "" = "" Then
                PdfRdo.Checked = True
            ElseIf dtrPro("invoice_output") & "" = "1" Then
                rtfRdo.Checked = True
            Else
                VwrRdo.Checked = True
            End If

            If dtrPro("flag_invoice_time") & "" = "1" Then invoicetimeslipChk.Checked = True Else invoicetimeslipChk.Checked = False
            If dtrPro("flag_invoice_exp") & "" = "1" Then invoiceexpenceChk.Checked = True Else invoiceexpenceChk.Checked = False
            hdnInvTimeLst.Value = dtrPro("invoice_time_method") & ""
            hdnInvExpLst.Value = dtrPro("invoice_exp_method") & ""
            ' The budget-by-percentage marker comes from the same first budget row used for the
            ' stipulated sum fee.
            If Not dtTbl Is Nothing AndAlso dtTbl.Rows.Count > 0 Then hdnBudFeeType.Value = dtTbl.Rows(0).Item("BudByPerc") & ""
            If dtrPro("flag_invoice_time_showhrs") & "" = "1" Then showhoursChk.Checked = True Else showhoursChk.Checked = False
            If dtrPro("flag_invoice_time_showrate") & "" = "1" Then showrateChk.Checked = True Else showrateChk.Checked = False
            If dtrPro("flag_invoice_exp_qtyrate") & "" = "1" Then showquntyrateChk.Checked = True Else showquntyrateChk.Checked = False
            ' for custom tax rate types and rates
            dtTaxGrid = tax.Get_Tax(tax.TaxFrom.TaxTable, "")
            ' Custom tax labels come from the first tax table row; without one the fixed PST/GST
            ' and Time/Expense labels are used.
            If Not dtTaxGrid Is Nothing AndAlso dtTaxGrid.Rows.Count > 0 Then
                lblCstmTaxPST.Text = dtTaxGrid.Rows(0).Item("tax_label1").ToString
                lblCstmTaxGST.Text = dtTaxGrid.Rows(0).Item("tax_label2").ToString
                lblTimeTax.Text = dtTaxGrid.Rows(0).Item("tax_label1").ToString & "(%) :"
                lblExpTax.Text = dtTaxGrid.Rows(0).Item("tax_label2").ToString & "(%) :"
            Else
                lblCstmTaxPST.Text = "PST"
                lblCstmTaxGST.Text = "GST"
                lblTimeTax.Text = "Time (%) :"
                lblExpTax.Text = "Expense (%) :"
            End If
            'if rates are zero values returns empty from the database  

            txtapplyPST.Text = dtrPro("tax_rate1") & ""
            txtapplyGST.Text = dtrPro("tax_rate2") & ""
            txtTimeTxt.Text = dtrPro("tax_rate_time") & ""
            txtExpTxt.Text = dtrPro("tax_rate_exp") & ""
            ' Rates are stored as fractions; the P6 format multiplies by 100 and adds a
            ' culture-placed percent sign with six decimals, e.g. 0.07 shows as 7.000000 with a
            ' percent sign, which fp_SaveTaxDets strips again before parsing.
            If IsNumeric(txtapplyPST.Text) Then txtapplyPST.Text = Decimal.Parse(txtapplyPST.Text).ToString("P6")
            If IsNumeric(txtapplyGST.Text) Then txtapplyGST.Text = Decimal.Parse(txtapplyGST.Text).ToString("P6")

            If IsNumeric(txtTimeTxt.Text) Then txtTimeTxt.Text = Decimal.Parse(txtTimeTxt.Text).ToString("P6")
            If IsNumeric(txtExpTxt.Text) Then txtExpTxt.Text = Decimal.Parse(txtExpTxt.Text).ToString("P6")

            ddlTaxType.SelectedValue = dtrPro("tax_method") & ""
            ' Packs the two labels and the four raw stored rates (not the formatted text) into one
            ' string, each field followed by a Chr(254) separator.
            hdnTaxArr.Value = lblCstmTaxPST.Text & Chr(254)
            hdnTaxArr.Value &= lblCstmTaxGST.Text & Chr(254)
            hdnTaxArr.Value &= dtrPro("tax_rate1").ToString() & Chr(254)
            hdnTaxArr.Value &= dtrPro("tax_rate2").ToString() & Chr(254)
            hdnTaxArr.Value &= dtrPro("tax_rate_time").ToString() & Chr(254)
            hdnTaxArr.Value &= dtrPro("tax_rate_exp").ToString() & Chr(254)
            hdnProjType.Value = dtrPro("project_type_display").ToString

            ' Null or empty-Guid terms leave the dropdown's selection unchanged.
            If Not IsDBNull(dtrPro("payment_terms")) Then
                If CType(dtrPro("payment_terms"), Guid) <> Guid.Empty Then
                    ddlpaymentterm.SelectedValue = dtrPro("payment_terms").ToString
                End If
            End If
            If Not IsDBNull(dtrPro("interest_terms")) Then
                If CType(dtrPro("interest_terms"), Guid) <> Guid.Empty Then
                    ddlInterestTerm.SelectedValue = dtrPro("interest_terms").ToString
                End If
            End If
            If IsNumeric(dtrPro("interest_rate").ToString) Then txtannualrate.Text = dtrPro("interest_rate")
            If dtrPro("flag_compound_interest") & "" = "1" Then chkompoundintrest.Checked = True Else chkompoundintrest.Checked = False
            ' Null is checked first; null or any value other than "1" clears the box.
            If Not IsDBNull(dtrPro("Flag_Show_Task")) AndAlso dtrPro("Flag_Show_Task") & "" = "1" Then showTaskForTime.Checked = True Else showTaskForTime.Checked = False
        End If
        Finally
            ' Closing in Finally releases the reader even when an assignment above throws, such as
            ' a SelectedValue missing from its list.
            dtrPro.Close()
        End Try
        ' Retainer controls are filled only when a project id is in session.
        If Session("pid") & "" <> "" Then fp_setRetainerCtrls()

        'fetch unposted draft inv no
        sSQL = "SELECT invoice_number FROM invoice WHERE project_id = '" & CStr(Session("pid") & "").Replace("'", "''") & "'"
        ' Limits the lookup to draft invoices with ol_client_id 1 for this project.
        sSQL = sSQL & " AND ol_client_id=1 AND flag_draft=1"

        ' Runs on the connection held in Session("cnGlobal"); its result fills hdnDraftInvNo.
        hdnDraftInvNo.Value = gf_ExecuteQueryScalar(sSQL, Context.Session("cnGlobal"))
        ' Dates are filled last, after the billing row and the draft lookup.
        fp_fillDates()
    End Sub

    ''' <summary>
    ''' Saving is handed entirely to fp_SaveAll.
    ''' </summary>
    Private Sub lnkSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        fp_SaveAll()
    End Sub

    ''' <summary>
    ''' Sets the rate fields that fit the selected tax method on the passed object, saves it and
    ''' reloads the page controls.
    ''' </summary>
    Private Sub fp_SaveTaxDets(ByVal obj As project_bill)
        Dim dblTaxRate As Double
        Dim sPid As String = ViewState("pbID") & ""
        ' Removes the percent sign added by P6 formatting so the text passes IsNumeric, e.g.
        ' "7.000000%" becomes 7 and then 0.07.
        txtapplyPST.Text = txtapplyPST.Text.Replace("%", "")
        txtapplyGST.Text = txtapplyGST.Text.Replace("%", "")
        'Invoiced amount is wrong on invoicing
        If ddlTaxType.SelectedValue = "flat_rate" Then
            If IsNumeric(txtapplyPST.Text.Trim) Then
                dblTaxRate = CDbl(txtapplyPST.Text.Trim) / 100
            End If
            obj.tax_rate1 = dblTaxRate
        ElseIf ddlTaxType.SelectedValue = "no_tax" Then
        ElseIf ddlTaxType.SelectedValue = "two_rates" Then
            fp_SaveGridTax("two_rates")
            If IsNumeric(txtapplyPST.Text.Trim) Then
                dblTaxRate = CDbl(txtapplyPST.Text.Trim) / 100
            End If
            obj.tax_rate1 = dblTaxRate
            ' Resets the rate so a non-numeric GST saves 0 and does not reuse the PST value.
            dblTaxRate = 0
            If IsNumeric(txtapplyGST.Text.Trim) Then
                dblTaxRate = CDbl(txtapplyGST.Text.Trim) / 100
            End If
            obj.tax_rate2 = dblTaxRate
        ElseIf ddlTaxType.SelectedValue = "slip_specific" Then
            txtTimeTxt.Text = txtTimeTxt.Text.Replace("%", "")
            txtExpTxt.Text = txtExpTxt.Text.Replace("%", "")
            fp_SaveGridTax("slip_specific")
            If IsNumeric(txtTimeTxt.Text.Trim) Then
                ' The trimmed text is converted to Double on assignment; a non-numeric entry
                ' leaves 0, which divides to 0.
                dblTaxRate = (txtTimeTxt.Text.Trim)
            End If
            dblTaxRate = dblTaxRate / 100
            obj.tax_rate_time = dblTaxRate
            dblTaxRate = 0
            If IsNumeric(txtExpTxt.Text.Trim) Then
                dblTaxRate = (txtExpTxt.Text.Trim)
            End If

            dblTaxRate = dblTaxRate / 100
            obj.tax_rate_exp = dblTaxRate
        End If
        ' Without a bill id in ViewState nothing is written, the tax method is not set and the
        ' controls are not reloaded.
        If sPid = "" Then Exit Sub
        obj.tax_method = ddlTaxType.SelectedValue
        ' Guid.Parse throws if the stored id is not Guid text; after the update fp_SetCtrlVals
        ' refills the controls from the saved row.
        obj.Update_project_bill(Guid.Parse(sPid))
        'call custom tax types fp_SetCtrlVals() to load values in grid again

        fp_SetCtrlVals()
    End Sub

End Class
