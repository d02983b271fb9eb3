' Saves a project's billing options and per-phase invoice figures, and previews a draft invoice.
' fp_SaveAll drives the save. It first writes the phase grid rows through fp_SaveGridDetails,
' which recurses into nested child grids. It then builds one project_bill from the controls of the
' chosen invoicing method, checks the adjustment, and stores date settings. Finally it updates the
' bill and its tax details and refills the phase grid. fp_SaveGridTax separately stores per-task
' tax settings from up to four task grids, and lnkViewDraft_Click prepares a draft through Invoice
' and opens the report viewer.
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Configuration

Imports System.Data.SqlClient
Imports ArchiFinance
Imports Microsoft.VisualBasic
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Public Class ProjectOptions
    Inherits System.Web.UI.Page


#Region "Invoice Save - Grid details"

    'To save tax
    Private Sub fp_SaveGridTax(ByVal pTaxType As String)
        'Start: To Save Grid - Project Task Rates
        Dim lv_slpspec_tax_rate As Double
        lv_slpspec_tax_rate = 0
        Dim lp_projctjobcode As project_job_code
        Dim lv_JCID As String = ""
        Dim lv_Rate As String = ""
        Dim gdProjTaskDetails As GridView
        Dim sGridViewName As String = "gridDetails"
        ' The task grids are looked up by ID as gridDetails, gridDetails2, gridDetails3 and
        ' gridDetails4, so a deeper grid with another ID is never saved here.
        For iCounter = 1 To 4 'Only 4 level
            If iCounter > 1 Then
                sGridViewName = "gridDetails" & iCounter
            End If
            ' FindControl is called on the page itself, so the grids must sit directly in the
            ' page's naming container; a grid that is not found is skipped without error.
            If FindControl(sGridViewName) IsNot Nothing Then
                gdProjTaskDetails = FindControl(sGridViewName)
                If gdProjTaskDetails IsNot Nothing Then
                    ' Get the enumerator which can pull out each item,
                    ' one by one, from the collection.
                    Dim rowList As System.Collections.IEnumerator = gdProjTaskDetails.Rows.GetEnumerator
                    Dim rowItem As GridViewRow

                    'For each item, perform an update.
                    Do While (rowList.MoveNext())
                        rowItem = CType(rowList.Current, GridViewRow)
                        lp_projctjobcode = New project_job_code
                        lv_JCID = CType(rowItem.FindControl("jcid"), HiddenField).Value
                        ' Only "slip_specific" saves a single rate; any other pTaxType saves the
                        ' two checkbox flags instead, and each branch leaves the other fields of
                        ' the new project_job_code unset.
                        If pTaxType = "slip_specific" Then
                            lv_Rate = CType(rowItem.FindControl("txtRate"), TextBox).Text.Trim
                            lv_Rate = lv_Rate.Replace("%", "")
                            ' A blank or non-numeric rate skips the row entirely, so that job code
                            ' is not updated. A valid entry is stored as a fraction, e.g. "7.5%"
                            ' becomes "7.5", then 0.075.
                            If Not IsNumeric(lv_Rate) Then Continue Do
                            lv_slpspec_tax_rate = lv_Rate
                            lv_slpspec_tax_rate = lv_slpspec_tax_rate / 100
                            lp_projctjobcode.tax_slipspecific_rate = lv_slpspec_tax_rate
                        Else
                            ' A checked box gives True, which is -1 in VB, and multiplying by -1
                            ' stores 1; unchecked stores 0.
                            lp_projctjobcode.tax_tworates_userate1 = CShort(IIf(CType(rowItem.FindControl("chkPST"), CheckBox).Checked = True, True, False) * -1)
                            lp_projctjobcode.tax_tworates_userate2 = CShort(IIf(CType(rowItem.FindControl("chkGST"), CheckBox).Checked = True, True, False) * -1)
                        End If
                        ' Each row is written back immediately under its hidden jcid, which must
                        ' parse as a Guid or Guid.Parse throws.
                        lp_projctjobcode.Update_project_job_code(Guid.Parse(lv_JCID))
                    Loop
                End If
            End If
        Next
        'End: To Save Grid - Project Task Rates
    End Sub

    'This private method is being used to save grid values on save and next click.
    Private Sub fp_SaveGridDetails(ByVal gv As GridView)
        ' Writes each row of the given phase grid to its project_phase record, then descends into
        ' the row's child grid, so one call on the top grid saves the whole tree.
        Dim lp_projphase As project_phase
        Dim gdProjTaskDetails As GridView
        Dim sPhid As String
        ' Gridname stays empty, so each control ID below is looked up exactly as written.
        Dim Gridname As String = ""
        Dim NextChildId As String
        Dim NoOfRow As String
        ' Get the enumerator which can pull out each item,
        ' one by one, from the collection.
        Dim rowList As System.Collections.IEnumerator = gv.Rows.GetEnumerator
        Dim rowItem As GridViewRow

        'For each item, perform an update.
        Do While (rowList.MoveNext())
            rowItem = CType(rowList.Current, GridViewRow)

            lp_projphase = New project_phase

            sPhid = CType(rowItem.FindControl(Gridname & "hdnphaseid"), HiddenField).Value
            ' Fields read this way fall back to 0 when the hidden value is not numeric, so a blank
            ' field clears the stored amount.
            If IsNumeric(CType(rowItem.FindControl(Gridname & "hdncurramt"), HiddenField).Value) Then
                lp_projphase.invoice_bill_fees = CDbl(CType(rowItem.FindControl(Gridname & "hdncurramt" & Gridname), HiddenField).Value)
            Else
                lp_projphase.invoice_bill_fees = 0
            End If

            ' Remaining amount, current percent and the expanded flag are set only when numeric;
            ' otherwise the property is left unset on the new object.
            If IsNumeric(CType(rowItem.FindControl(Gridname & "hdnremamt"), HiddenField).Value) Then
                lp_projphase.clc_invoiced_fees_remaining = CDbl(CType(rowItem.FindControl(Gridname & "hdnremamt"), HiddenField).Value)
            End If

            If IsNumeric(CType(rowItem.FindControl(Gridname & "hdncurrinvpct"), HiddenField).Value) Then
                lp_projphase.invoice_bill_percent = CDbl(CType(rowItem.FindControl(Gridname & "hdncurrinvpct"), HiddenField).Value)
            End If
            ' Same checkbox-to-short conversion as in fp_SaveGridTax: checked gives 1, unchecked
            ' gives 0.
            lp_projphase.flag_show_on_invoice = CShort(IIf(CType(rowItem.FindControl(Gridname & "showchkbox"), CheckBox).Checked = True, True, False) * -1)

            If IsNumeric(CType(rowItem.FindControl(Gridname & "hdnPastPercent"), HiddenField).Value) Then
                lp_projphase.clc_invoiced_percent = CType(rowItem.FindControl(Gridname & "hdnPastPercent"), HiddenField).Value
            Else
                lp_projphase.clc_invoiced_percent = 0
            End If

            If IsNumeric(CType(rowItem.FindControl(Gridname & "hdnlastinvoiced"), HiddenField).Value) Then
                lp_projphase.clc_invoiced_fees_fixed = CType(rowItem.FindControl(Gridname & "hdnlastinvoiced"), HiddenField).Value
            Else
                lp_projphase.clc_invoiced_fees_fixed = 0
            End If

            If IsNumeric(CType(rowItem.FindControl(Gridname & "hdnActPerc"), HiddenField).Value) Then
                lp_projphase.clc_actual_percent = CType(rowItem.FindControl(Gridname & "hdnActPerc"), HiddenField).Value
            Else
                lp_projphase.clc_actual_percent = 0
            End If
            If IsNumeric(CType(rowItem.FindControl(Gridname & "hdnActHrs"), HiddenField).Value) Then
                lp_projphase.clc_actual_fees_total = CType(rowItem.FindControl(Gridname & "hdnActHrs"), HiddenField).Value
            Else
                lp_projphase.clc_actual_fees_total = 0
            End If
            If IsNumeric(CType(rowItem.FindControl(Gridname & "hdnExpanded"), HiddenField).Value) Then
                lp_projphase.node_expanded_for_billing = CType(rowItem.FindControl(Gridname & "hdnExpanded"), HiddenField).Value
            End If

            ' The phase is updated before its children are visited, so parents are written first.
            lp_projphase.Update_project_phase(Guid.Parse(sPhid))

            'Recursively, it will save records of its all child node (2,3,4) passing its child grid-id 
            NextChildId = gv.ID
            ' The child grid ID is derived from the current ID. "ProjectPhaseGrd" ends in a letter
            ' and becomes "ProjectPhaseGrd1", while "ProjectPhaseGrd1" becomes "ProjectPhaseGrd2".
            ' Replace swaps every occurrence of that digit in the ID.
            If IsNumeric(NextChildId.Substring(NextChildId.Length - 1, 1)) Then
                NoOfRow = NextChildId.Substring(NextChildId.Length - 1, 1)
                NextChildId = NextChildId.Replace(NoOfRow, CDbl(NoOfRow) + 1)
            Else
                NextChildId = NextChildId & "1"
            End If
            ' The child grid is searched inside the current row, so each row carries its own
            ' nested grid.
            gdProjTaskDetails = rowItem.FindControl(NextChildId)
            If gdProjTaskDetails IsNot Nothing Then
                ' Recursion stops when a row has no child grid or the child grid is empty.
                If gdProjTaskDetails.Rows.Count > 0 Then
                    fp_SaveGridDetails(gdProjTaskDetails)
                End If
            End If
        Loop
    End Sub

#End Region

#Region "Save Projectoptions"
    'Sub to Save all information of projectbill
    Private Sub fp_SaveAll()
        ' The phase grid is saved before the pbID check below, so grid rows are written even when
        ' the method later exits early.
        If InvoiceMethodLst.SelectedValue <> "mod/DPE" And InvoiceMethodLst.SelectedValue <> "HourlyRate" Then
            'Save grid first:
            fp_SaveGridDetails(ProjectPhaseGrd)
        End If
        Dim lp_projbill As New project_bill
        Dim lvInvoiceingMethod As String
        Dim lvBudgetFees As Decimal
        Dim lvSql As String
        Dim strpmarkup As String
        Dim lvpbId As String = ViewState("pbID") & ""

        ' Without a project_bill ID in ViewState nothing further is saved.
        If ViewState("pbID") & "" = "" Then Exit Sub

        ' The Select Case matches the item's display text, whereas the check above compared
        ' SelectedValue, so the two must stay consistent with the list's items.
        lp_projbill.invoice_method = InvoiceMethodLst.SelectedItem.ToString
        lvInvoiceingMethod = lp_projbill.invoice_method
        Select Case lvInvoiceingMethod
            Case "Hourly Rate"
                ' Checked times -1 stores 1 for checked and 0 for unchecked, the same flag pattern
                ' used throughout the With block below.
                lp_projbill.flag_cap = hourlyCapChk.Checked * -1
                ' The cap is converted from the culture's currency format to a system decimal
                ' first; anything non-numeric becomes zero.
                strpmarkup = AOCulture.gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(hourlyAmountTxb.Text.Trim)
                lp_projbill.hourly_cap_amount = If(IsNumeric(strpmarkup), Decimal.Parse(strpmarkup), Decimal.Zero)
                lp_projbill.adjustment_type = CShort(hourlySlpAdjLst.SelectedValue)
                lp_projbill.adjustment_by = CShort(hourlyAdjbyLst.SelectedValue)
                lp_projbill.adjustment_apply_to = CShort(hourlyApplytoLst.SelectedValue)
                lp_projbill.adjustment_amount = CDbl(IIf(IsNumeric(hourlyAdjTxb.Text.Trim), hourlyAdjTxb.Text.Trim, 0))
                lp_projbill.adjustment_description = hourlyAdjDescTxb.Text
            Case "Stipulated Sum"
                lp_projbill.adjustment_by = CShort(ssAdjbyLst.SelectedValue)
                lp_projbill.adjustment_apply_to = CShort(ssApplytoLst.SelectedValue)
                If IsNumeric(ssAdjTxb.Text.Trim) Then
                    lp_projbill.adjustment_amount = CDbl(IIf(IsNumeric(ssAdjTxb.Text.Trim), ssAdjTxb.Text.Trim, 0))
                Else
                    lp_projbill.adjustment_amount = 0
                End If

                lp_projbill.adjustment_type = CShort(ssAdjLst.SelectedValue)
                lp_projbill.adjustment_description = ssAdjDescTxb.Text
            Case "Multiple of DSE/DPE"
                lp_projbill.adjustment_by = CShort(modAdjbyLst.SelectedValue)
                lp_projbill.adjustment_type = CShort(modAdjLst.SelectedValue)
                lp_projbill.adjustment_apply_to = CShort(modApplytoLst.SelectedValue)
                lp_projbill.hourly_cap_amount = CDbl(IIf(IsNumeric(modAmountTxb.Text.Trim), modAmountTxb.Text.Trim, 0))
                lp_projbill.adjustment_description = modAdjDescTxb.Text
                lp_projbill.flag_cap = modcapChk.Checked * -1
                lp_projbill.dsedpe_type = modLst.SelectedValue
                lp_projbill.dsedpe_rate = CDbl(IIf(IsNumeric(modrateTxb.Text.Trim), modrateTxb.Text.Trim, 0))

                If IsNumeric(modAdjVal.Text.Trim) Then
                    lp_projbill.adjustment_amount = modAdjVal.Text.Trim
                Else
                    lp_projbill.adjustment_amount = 0
                End If
            Case "Percent of Construction"
                lp_projbill.adjustment_by = CShort(pocAdjbyLst.SelectedValue)
                lp_projbill.adjustment_type = CShort(pocAdjLst.SelectedValue)
                lp_projbill.adjustment_apply_to = CShort(pocApplyLst.SelectedValue)
                lp_projbill.adjustment_amount = CDbl(IIf(IsNumeric(pocAdjTxb.Text.Trim), pocAdjTxb.Text.Trim, 0))
                lp_projbill.adjustment_description = pocDescTxb.Text
                strpmarkup = pocPercentTxb.Text.Replace("%", "").Trim
                ' The percent is entered with an optional "%" and stored as a fraction. For
                ' example, "10%" gives 0.10, and with a value of 500000 the fee is 0.10 × 500000 =
                ' 50000. That fee is shown back in pocfeeTxb.
                lp_projbill.poc_percent = If(IsNumeric(strpmarkup), CDbl(strpmarkup) / 100, 0)
                strpmarkup = pocValueTxb.Text.Trim
                lp_projbill.poc_value = If(IsNumeric(strpmarkup), Decimal.Parse(strpmarkup), Decimal.Zero)
                lp_projbill.poc_fees_clc = lp_projbill.poc_percent * lp_projbill.poc_value
                pocfeeTxb.Text = lp_projbill.poc_fees_clc
                If lp_projbill.poc_fees_clc.HasValue Then
                    ' A calculated fee resets the phase budget using that amount.
                    project_phase.gf_ResetBudget(lp_projbill.poc_fees_clc, True)
                End If
            Case "Unit Cost"
                lp_projbill.adjustment_by = CShort(unitcostAdjbyLst.SelectedValue)
                lp_projbill.adjustment_type = CShort(ucAdjLst.SelectedValue)
                lp_projbill.adjustment_apply_to = CShort(unitcostApplyLst.SelectedValue)
                lp_projbill.adjustment_amount = CDbl(IIf(IsNumeric(unitcostAdjTxt.Text.Trim), unitcostAdjTxt.Text.Trim, 0))
                lp_projbill.adjustment_description = unitcostDescTxt.Text
                lp_projbill.unit_cost_units = unitcostsizeLst.SelectedItem.ToString
                lp_projbill.unit_cost_rate = CDbl(IIf(IsNumeric(unitcostrateTxb.Text.Trim), unitcostrateTxb.Text.Trim, 0))
                lp_projbill.unit_cost_size = CDbl(IIf(IsNumeric(unitcostsizeTxb.Text.Trim), unitcostsizeTxb.Text.Trim, 0))
                ' The unit-cost total comes from the hidden hdnUCAmt field; if it is not numeric,
                ' lvBudgetFees stays 0.
                If IsNumeric(AOCulture.gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(hdnUCAmt.Value)) Then
                    lvBudgetFees = AOCulture.gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(hdnUCAmt.Value)
                End If
                ' Single quotes in the ID are doubled so the ID stays inside the SQL string
                ' literal.
                lvSql = "SELECT poc_value FROM project_bill WHERE project_bill_id = '" & lvpbId.Replace("'", "''") & "'"
                lvSql = gf_ExecuteQueryScalar(lvSql, Session("cnGlobal"))
                If Not (IsNumeric(lvSql)) Then lvSql = 0
                ' The stored poc_value is compared with the new unit-cost total, and the budget is
                ' reset only when they differ; a missing or non-numeric stored value counts as 0.
                If CDbl(lvSql) <> lvBudgetFees Then
                    project_phase.gf_ResetBudget(lvBudgetFees, False)
                End If
        End Select


        ' Any non-zero adjustment type requires a non-zero amount. Returning here skips the
        ' settings and the project_bill update, although the grid save and any budget reset above
        ' have already run.
        If lp_projbill.adjustment_type.GetValueOrDefault() <> 0 Then
            If lp_projbill.adjustment_amount = 0 Then
                Me.Page.ClientScript.RegisterStartupScript(Page.GetType(), "Alert Message", "<script language=Javascript> ShowMessage('Adjustment of 0 cannot be applied.') </script>")
                Exit Sub
            End If
        End If

        gf_WriteSettings("", "INVOICEDATE", AOCulture.gf_ConvertToSystemDate(hdninvoicedate.Value))
        gf_WriteSettings("", "CUTOFENDDATE", AOCulture.gf_ConvertToSystemDate(hdncutofenddate.Value))

        ' The cutoff start date is optional; an empty value is written as is instead of being
        ' converted.
        If hdncutofstartdate.Value <> "" Then
            gf_WriteSettings("", "CUTOFSTARTDATE", AOCulture.gf_ConvertToSystemDate(hdncutofstartdate.Value))
        Else
            gf_WriteSettings("", "CUTOFSTARTDATE", hdncutofstartdate.Value)
        End If

        With lp_projbill
            .invoice_message = invoicemessageTxt.Text
            .invoice_title = invoicetitleTxt.Text


            ' Invoice sumarize
            .invoice_summarize_by = CInt(invoicesummarizebyLst.SelectedValue)
            ' Invoice time slip options 
            .flag_invoice_time = invoicetimeslipChk.Checked * -1
            .invoice_time_method = CInt(invoicetimeslipLst.SelectedValue)
            hdnInvTimeLst.Value = invoicetimeslipLst.SelectedValue
            .flag_invoice_time_showhrs = showhoursChk.Checked * -1
            .flag_invoice_time_showrate = showrateChk.Checked * -1
            ' Invoice expence setting 
            .flag_invoice_exp = invoiceexpenceChk.Checked * -1
            .invoice_exp_method = CInt(invoiceexpenceLst.SelectedValue)
            hdnInvExpLst.Value = invoiceexpenceLst.SelectedValue
            .flag_invoice_exp_qtyrate = showquntyrateChk.Checked * -1
            .flag_invoice_msg_top = displayattopChk.Checked * -1

            ' Output format codes: PDF is 0, RTF is 1, and anything else is 2.
            If PdfRdo.Checked Then
                .invoice_output = 0
            ElseIf rtfRdo.Checked Then
                .invoice_output = 1
            Else
                .invoice_output = 2
            End If

            .flag_include_statement = includeStatementChk.Checked * -1
            .flag_show_retainer = showretainerChk.Checked * -1

            .flag_show_fee_calc = showfeeCalculationChk.Checked * -1
            .show_optional_report = CInt(cmbShow.SelectedValue)
            .expense_markup_by = CInt(pmarkupLst.SelectedValue)
            If IsNumeric(expmarkupTxb.Text) Then
                ' Markup mode 0 treats the entry as a percent, so 15 is stored as 0.15; any other
                ' mode stores the entry unchanged as an amount.
                If CDbl(pmarkupLst.SelectedValue) = 0 Then
                    .expense_markup_amount = CDbl(expmarkupTxb.Text) / 100
                Else
                    .expense_markup_amount = CDbl(expmarkupTxb.Text)
                End If
            Else
                .expense_markup_amount = 0
            End If

            .show_optional_report = CInt(cmbShow.SelectedValue)
            .flag_include_statement = includeStatementChk.Checked * -1
            .flag_show_retainer = showretainerChk.Checked * -1
            .flag_show_fee_calc = showfeeCalculationChk.Checked * -1
            .invoice_balance_due = showinvoicetotalRdo.Checked * -1
            .invoice_report = Guid.Parse(invoicetemplateLst.SelectedValue)
            ' An empty dropdown text clears the terms to Nothing; otherwise the selected value
            ' must be a valid Guid.
            If Not (ddlpaymentterm.Text = "") Then
                .payment_terms = Guid.Parse(ddlpaymentterm.SelectedValue)
            Else
                lp_projbill.payment_terms = Nothing
            End If

            If Not (ddlInterestTerm.Text = "") Then
                .interest_terms = Guid.Parse(ddlInterestTerm.SelectedValue)
            Else
                lp_projbill.interest_terms = Nothing
            End If

            ' The annual rate is stored as entered after stripping "%", e.g. "5%" is stored as 5,
            ' unlike the fractions used for the POC percent and tax rates.
            If IsNumeric(txtannualrate.Text.Trim.Replace("%", "")) Then
                lp_projbill.interest_rate = CDbl(txtannualrate.Text.Trim.Replace("%", ""))
            Else
                lp_projbill.interest_rate = 0
            End If

            lp_projbill.flag_compound_interest = chkompoundintrest.Checked * -1
            lp_projbill.Flag_Show_Task = showTaskForTime.Checked * -1
            ' The bill is updated first, then its tax details are saved with the same object, and
            ' the phase grid is refilled so it shows the saved values.
            .Update_project_bill(Guid.Parse(ViewState("pbID").ToString))
            Call fp_SaveTaxDets(lp_projbill)
            lf_fillprojectPhase()

        End With
        lp_projbill = Nothing
    End Sub
#End Region

#Region "View draft"
    Private Sub lnkViewDraft_Click(sender As Object, e As EventArgs) Handles lnkViewDraft.Click
        ' this procedure is to displayReportview Window after saving necesary information  
        ' in Session state to use in Reportview page for printing draft 
        'additional opction passed to forecast to display report in draft mode 

        '---- Rendering report for Draft

        Invoice.gf_PreviewInvoice(hdnDraftInvNo.Value)
        ' The abort flag is cleared once it has been seen, so the next click tries the preview
        ' again; when set, no report window is opened.
        If Session("AbortTemplateLoad") = True Then
            Session("AbortTemplateLoad") = False
            Exit Sub
        End If

        ' The script opens Reportview.aspx in a separate 900 by 800 browser window.
        Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ProjectOptions), "MyWin", "<script language=Javascript>window.open('../ReportCenter/Reportview.aspx?SessionName=""','Test','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
    End Sub
#End Region

End Class
