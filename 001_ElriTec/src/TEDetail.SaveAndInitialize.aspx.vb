' Code-behind for a time and expense slip detail page. It moves the slip grid between days, saves
' the current slip, and copies a slip object's values into the form. The slip being edited lives
' both in Session("_timeExpObj") and in the page field _timeexpenseObj. Save_Click reads the
' session copy and either does a field-limited update for slips already in draft, billed or
' approved state, or hands off to fp_CreateUpdate_TimeExpense. It then starts a blank slip or
' refills the form through fp_InitilizeControl. fp_InitilizeControl needs _timeexpenseObj assigned
' first, and fp_ClearControls resets the form to an incomplete, empty slip.
Imports System.Data.SqlClient
Imports System.Web

Partial Public Class TEDetail
    Inherits System.Web.UI.Page


#Region "***Main_Form_Events***"


    ''' <summary>
    ''' Steps Session("gridDate") back one day and reloads the grid with every slip ("ALL"). The
    ''' form is refilled only for a slip that is already saved, so values typed into an unsaved new
    ''' slip are kept.
    ''' </summary>
    Private Sub cmdPrevDayGrid_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdPrevDayGrid.Click
        Try
            Session("gridDate") = DateAdd(DateInterval.Day, -1, Session("gridDate"))
            fp_FillTEGrid("ALL")
            ' The header is built from the three-letter English weekday enum name, the day without
            ' a leading zero, the culture's abbreviated month and a four-digit year. It is not a
            ' single culture format string.
            txtGridDate.Text = CType(Session("gridDate"), Date).DayOfWeek.ToString.Substring(0, 3) & ", " & CType(Session("gridDate"), Date).Day & " " & CType(Session("gridDate"), Date).ToString("MMM") & ", " & CType(Session("gridDate"), Date).Year

            If Not _timeexpenseObj Is Nothing Then
                If _timeexpenseObj.State <> BoState.New Then
                    fp_InitilizeControl()
                End If
            End If


        Catch ex As Exception
        End Try
    End Sub

    Private Sub cmdTodaytDayGrid_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdTodaytDayGrid.Click
        Try
            ' Takes only the date part of Session("ClientDate") (late-bound .Date), so the grid
            ' date is held at midnight like the dates the previous-day button produces.
            Session("gridDate") = Session("ClientDate").Date
            fp_FillTEGrid("ALL")
            txtGridDate.Text = CType(Session("gridDate"), Date).DayOfWeek.ToString.Substring(0, 3) & ", " & CType(Session("gridDate"), Date).Day & " " & CType(Session("gridDate"), Date).ToString("MMM") & ", " & CType(Session("gridDate"), Date).Year

            If Not _timeexpenseObj Is Nothing Then
                If _timeexpenseObj.State <> BoState.New Then
                    fp_InitilizeControl()
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' The optional flag separates plain Save from Save-and-New. Both paths finish by either
    ''' loading a fresh Time_Expense into session or re-binding the saved one. The Finally block
    ''' runs on either outcome.
    ''' </summary>
    Protected Sub Save_Click(ByVal sender As Object, ByVal e As EventArgs, Optional ByVal isBtnSaveNewClicked As Boolean = False)
        Try
            Dim teObj As Time_Expense = CType(Session("_timeExpObj"), Time_Expense)
            If Not teObj Is Nothing AndAlso Not (teObj.completion_image Is Nothing) Then
                ' The status image path decides the path taken. Slips showing draft, billed or
                ' approved status get a limited update of only the named fields. Every other slip
                ' falls through to the full create/update below.
                If teObj.completion_image.Contains("slip_draft") OrElse teObj.completion_image.Contains("slip_billed") OrElse teObj.completion_image.Contains("slip_approved") Then
                    ' Collects the names of the fields this save touches. It is rebuilt on each
                    ' save, so names from an earlier save on the same session object do not carry
                    ' over.
                    teObj.ParamList = New ArrayList


                    If teObj.slip_type_id = SlipType.Expense Then 'Only Expense Slips

                        ' Each paid-out or reimbursable checkbox is honoured only when the user
                        ' holds the matching permission. Without it, the flag is neither changed
                        ' nor listed.
                        If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "mark_paid_out_after_AB") Then
                            If chkEPO.Checked = True Then
                                teObj.flag_employee_paid_out = 1
                            Else
                                teObj.flag_employee_paid_out = 0
                            End If

                            teObj.ParamList.Add("flag_employee_paid_out")
                        End If

                        If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "mark_reimbursable_after_AB") Then
                            If chkER.Checked = True Then
                                teObj.flag_employee_reimbursable = 1
                            Else
                                teObj.flag_employee_reimbursable = 0
                            End If

                            teObj.ParamList.Add("flag_employee_reimbursable")
                        End If

                        ' upload reciept
                        Try

                            ' A new receipt file is stored only when an employee is set in
                            ' HiddenEmpName. Otherwise the existing receipt state is checked
                            ' instead.
                            If floadreceipt.HasFile = True AndAlso (Not String.IsNullOrEmpty(HiddenEmpName.Value)) Then
                                gf_CreateRecipt(teObj, lnkrcpt, floadreceipt, filenamechanged, teObj.ParamList, True)

                            ElseIf teObj.flag_receipt = 1 Then
                                ' An attached receipt whose hidden name was cleared on the client
                                ' is deleted from the project's storage. Its flag and display name
                                ' are then reset and listed for update.
                                If String.IsNullOrEmpty(hdnreceiptName.Value) Then
                                    lf_DeleteRecipt(teObj.project_id.ToString, lnkrcpt.Text, True)
                                    teObj.flag_receipt = 0
                                    teObj.ParamList.Add("flag_receipt")
                                    teObj.clc_display_receipt_attached = Nothing
                                    teObj.ParamList.Add("clc_display_receipt_attached")
                                End If

                            End If
                        Catch ex As Exception
                        End Try

                    End If

                    'Save  notes & Cost Rate
                    If Not String.IsNullOrEmpty(hiddeniscostratechanged.Value) Then
                        ' CDbl lets values such as "1.0" pass as well as "1". fp_InitilizeControl
                        ' sets this hidden field to 1 on every load, so the cost rate is normally
                        ' considered on each restricted save.
                        If CDbl(hiddeniscostratechanged.Value) = 1 Then

                            If Not String.IsNullOrEmpty(hiddeniscostrate.Value) Then
                                ' Double.Parse throws on text that is not numeric. The outer Catch
                                ' then ends the save before anything is written.
                                teObj.cost_rate = Double.Parse(hiddeniscostrate.Value)

                                ' The new cost rate is always set on the object, but it is listed
                                ' for update only if the user may edit time costs (for time slips)
                                ' or expense costs (for all other slip types).
                                If (teObj.slip_type_id = SlipType.Time) Then
                                    If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "edit_time_cost") Then
                                        teObj.ParamList.Add("cost_rate")
                                    End If
                                Else
                                    If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "edit_expense_cost") Then
                                        teObj.ParamList.Add("cost_rate")
                                    End If
                                End If

                            End If

                        End If
                    End If


                    ' Notes and the slip id are listed on every restricted save, whatever else
                    ' changed.
                    teObj.notes = txtNotes.Text
                    teObj.ParamList.Add("notes")

                    teObj.ParamList.Add("time_expense_id")

                    teObj.CreateUpdateTimeExpense(True, False)

                    ' The message is registered under the ContactEdit type and the key "Save
                    ' Alert". A second registration with the same type and key in one request is
                    ' ignored.
                    Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), "Save Alert", "<script language=Javascript> gf_DisplayUpdateAddMessage('Slip Updated Successfully.','MID'); </script>")

                    If isBtnSaveNewClicked = True Then
                        _timeexpenseObj = New Time_Expense
                        Session("_timeExpObj") = _timeexpenseObj
                        lf_fillControl(True)
                    Else
                        _timeexpenseObj = teObj
                        fp_InitilizeControl()
                    End If

                    ' Leaving here keeps a restricted save from also running the full
                    ' create/update path below.
                    Exit Sub
                End If
            End If

            ' Reached for slips with no status image, an image outside the three listed states, or
            ' no session object. The form values are saved through the page's general
            ' create/update routine.
            _timeexpenseObj = teObj
            fp_CreateUpdate_TimeExpense(False)

            If isBtnSaveNewClicked = True Then
                _timeexpenseObj = New Time_Expense
                ' Only this path preloads charge status 1 on the new slip. The restricted path
                ' above leaves the fresh object's default.
                _timeexpenseObj.charge_status_id = 1
                Session("_timeExpObj") = _timeexpenseObj
                lf_fillControl(True)
            Else
                fp_InitilizeControl()
            End If
        Catch ex As Exception

        Finally
            ' Resetting the buffer flag to "0" here means the client sees it cleared whether the
            ' save succeeded or threw.
            hdnBufferState.Value = "0"
        End Try
    End Sub

    ''' <summary>
    ''' Resets visible and hidden fields to a blank slip. lblStatus is set twice and ends as
    ''' "Incomplete", matching the incomplete status image.
    ''' </summary>
    Private Sub fp_ClearControls()
        txtEmpName.Text = ""
        txtProjectName.Text = ""
        pname.Value = ""
        txtPhaseName.Text = ""
        txtJobCodeName.Text = ""
        txtDate.Text = ""
        optTime.Checked = True
        chkER.Checked = False
        chkEPO.Checked = False
        ddRole.SelectedItem.Text = ""
        lblHrsRemaining.Text = 0.0
        lblHrsUsed.Text = 0.0
        chkClientNR.Checked = False
        chkApplymarkup.Checked = False
        txtStartTime.Text = ""
        txtEndTime.Text = ""
        txtHours.Text = ""
        txtRate.Text = ""
        lblAmount.Text = "0.000"
        ddRateType.SelectedItem.Text = ""
        lblTotalWithTax.Text = ""
        ddChargeStatus.SelectedIndex = -1
        lblStatus.Text = "Current"
        txtDescription.Text = ""
        txtNotes.Text = ""
        Hidden_TEID.Value = ""
        HiddenEmpName.Value = ""
        HiddenEndTime.Value = ""
        imgSlipstatus.ImageUrl = "../AO_Images/slip_incomplete.png"
        lblStatus.Text = "Incomplete"
        hdninvoicid.Value = ""
        hdninvoiceno.Value = ""
    End Sub

    ''' <summary>
    ''' With On Error Resume Next, any statement that throws is skipped and the routine carries on.
    ''' One missing dropdown item or a null string therefore leaves only that control unchanged.
    ''' </summary>
    Private Sub fp_InitilizeControl()

        On Error Resume Next
        If _timeexpenseObj Is Nothing Then Exit Sub
        Dim isTimeSlip As Boolean
        ' This value from the radio button is replaced further down by the slip type read from the
        ' object.
        If optTime.Checked = True Then
            isTimeSlip = True

        End If

        If _timeexpenseObj.State = BoState.New Then
            ' #12:00:00 AM# is the default Date (year 1, midnight), meaning no date is set. A new
            ' slip then gets today's server date.
            If _timeexpenseObj.slip_date = #12:00:00 AM# Then
                _timeexpenseObj.slip_date = Date.Now.Date
            End If

        End If
        txtEmpName.Text = _timeexpenseObj.clc_display_user_name
        ' The pattern puts no space after the comma before the year.
        txtDate.Text = String.Format("{0:ddd, MMM dd,yyyy}", _timeexpenseObj.slip_date)
        txtHours.Text = String.Format("{0:f}", _timeexpenseObj.hours)
        txtDescription.Text = _timeexpenseObj.description
        txtNotes.Text = _timeexpenseObj.notes
        txtRate.Text = AOCulture.gf_ApplyCurrencyFormat(_timeexpenseObj.bill_rate, 3)
        ' IIf returns 1 or 0, which VB converts to True or False for the checkbox.
        chkrequireApproval.Checked = IIf(_timeexpenseObj.flag_approved = 1, 1, 0)
        chkApplymarkup.Checked = IIf(_timeexpenseObj.flag_markup = 1, 1, 0)
        chkEPO.Checked = IIf(_timeexpenseObj.flag_employee_paid_out = 1, 1, 0)
        chkClientNR.Checked = IIf(_timeexpenseObj.flag_reimbursable = 1, 1, 0)
        chkER.Checked = IIf(_timeexpenseObj.flag_employee_reimbursable = 1, 1, 0)
        setapproveby()
        pname.Value = _timeexpenseObj.clc_project_name
        pnumber.Value = _timeexpenseObj.clc_project_number
        txtPhaseName.Text = _timeexpenseObj.clc_display_phasename
        txtJobCodeName.Text = _timeexpenseObj.clc_display_jobcodename
        imgSlipstatus.ImageUrl = IIf(_timeexpenseObj.completion_image.Trim <> "", _timeexpenseObj.completion_image, "../AO_Images/slip_incomplete.png")
        txttask.Text = _timeexpenseObj.clc_display_taskname

        lblAmount.Text = AOCulture.gf_ApplyCurrencyFormat(_timeexpenseObj.total, 3)
        lblTotalWithTax.Text = String.Format("{0:f}", _timeexpenseObj.total_with_tax)

        ' Any slip type other than Expense is treated as a time slip here.
        isTimeSlip = (_timeexpenseObj.slip_type_id <> SlipType.Expense)
        optTime.Checked = isTimeSlip
        optExpense.Checked = Not isTimeSlip

        HiddenEmpName.Value = _timeexpenseObj.user_id.ToString
        HiddenPhaseName.Value = _timeexpenseObj.phase_id.ToString
        hdnOldPhaseID.Value = _timeexpenseObj.phase_id.ToString
        HiddenJobCodeName.Value = _timeexpenseObj.job_code_id.ToString
        Hidden_TEID.Value = _timeexpenseObj.time_expense_id.ToString

        ' A project picked on the client overrides the object's project. A value containing "|."
        ' is cut at the first "|" to keep only the leading Guid text.
        If Not String.IsNullOrEmpty(HiddenProjectName.Value) Then
            If HiddenProjectName.Value <> System.Guid.Empty.ToString Then
                If HiddenProjectName.Value.Contains("|.") Then
                    HiddenProjectName.Value = HiddenProjectName.Value.Split("|")(0)
                End If

                ' Passing the property ByRef copies the result back even when parsing fails.
                ' Unparseable text therefore sets project_id to Guid.Empty.
                Guid.TryParse(HiddenProjectName.Value, _timeexpenseObj.project_id)
            End If
        End If

        ' The hidden field is rewritten from the object, so the next postback sees the plain Guid
        ' form.
        HiddenProjectName.Value = _timeexpenseObj.project_id.ToString
        ' Replaces the slip id written a few lines earlier with the page's _slipID.
        Hidden_TEID.Value = _slipID
        ddChargeStatus.SelectedIndex = -1
        ddChargeStatus.Items.FindByValue(_timeexpenseObj.charge_status_id).Selected = True

        ' Val("1") is 1.0, so _istime is true only for slip type 1. This is narrower than the
        ' non-Expense test above.
        _istime = (_timeexpenseObj.slip_type_id = Val("1"))
        imgSlipstatus.ImageUrl = IIf(_timeexpenseObj.completion_image.Trim <> "", _timeexpenseObj.completion_image, "../AO_Images/slip_incomplete.png")

        If _timeexpenseObj.rate_type_id <> 0 Then
            ddRateType.SelectedIndex = -1
            ddRateType.Items.FindByValue(_timeexpenseObj.rate_type_id).Selected = True
        End If
        Hiddentask.Value = _timeexpenseObj.task_id.ToString
        ' Set to "1" only when task_id is a Guid that parses and is not empty. Otherwise it stays
        ' 0.
        Hiddenusertaskfortask.Value = 0


        If Not String.IsNullOrEmpty(Hiddentask.Value.Trim) Then
            If Hiddentask.Value <> System.Guid.Empty.ToString Then
                If System.Guid.TryParse(Hiddentask.Value, _timeexpenseObj.task_id) Then
                    Hiddenusertaskfortask.Value = "1"
                End If
            End If
        End If

        ''self taxable combo set entry

        If _timeexpenseObj.flag_tax1 = 1 Then
            ' The PST checkbox follows flag_tax1 here and is checked again later if tax1 is not
            ' zero.
            chkapplyPST.Checked = True
        Else
            chkapplyPST.Checked = False
        End If

        If _timeexpenseObj.flag_tax2 = 1 Then
            chkapplyGST.Checked = True
        Else
            chkapplyGST.Checked = False
        End If

        If Not String.IsNullOrEmpty(_timeexpenseObj.tax_method) Then
            If (ddlTaxType.Items.FindByValue(_timeexpenseObj.tax_method)) IsNot Nothing Then
                ddlTaxType.SelectedIndex = -1
                ddlTaxType.Items.FindByValue(_timeexpenseObj.tax_method).Selected = True
            End If
        End If

        lblExt.Text = AOCulture.gf_ApplyCurrencyFormat(_timeexpenseObj.total.ToString, 3)

        ' tax1 is held as a fraction and shown as a percent with three decimals. For example, 0.05
        ' becomes 5.000. A value that is not numeric shows "00".
        lblCalTax1.Text = AOCulture.gf_ApplyCurrencyFormat(IIf(Not IsNumeric(_timeexpenseObj.tax1), "00", (_timeexpenseObj.tax1 * 100).ToString), 3)
        txtapplyPST.Text = AOCulture.gf_ApplyCurrencyFormat(IIf(Not IsNumeric(_timeexpenseObj.tax1), "00", (_timeexpenseObj.tax1 * 100).ToString), 3)

        If IsNumeric(_timeexpenseObj.tax2) Then
            lblCalTax2.Text = _timeexpenseObj.tax2 * 100
            txtapplyGST.Text = _timeexpenseObj.tax2 * 100
        End If
        lblTotalWithTax.Text = AOCulture.gf_ApplyCurrencyFormat(_timeexpenseObj.total_with_tax, 3)
        hdnreceiptName.Value = _timeexpenseObj.clc_display_receipt_attached


        'SHOW HOURS USED AND REMAINING --to Show Hours Better for the Parent
        Dim _dtTaskhour As DataTable
        ' The first returned row supplies hours used (tHours) and budget_hours. With a budget of
        ' 40 and 12.5 used, 27.5 is shown as remaining.
        _dtTaskhour = Time_Expense.gf_GetHoursRemaining(_timeexpenseObj.phase_id, _timeexpenseObj.slip_type_id)
        If Not _dtTaskhour Is Nothing Then
            If _dtTaskhour.Rows.Count > 0 Then

                Dim usedhour As Decimal
                Dim budgethour As Decimal
                Dim lefthour As Decimal

                Decimal.TryParse(_dtTaskhour(0)("tHours").ToString(), usedhour)
                Decimal.TryParse(_dtTaskhour(0)("budget_hours").ToString(), budgethour)

                lefthour = budgethour - usedhour
                lblHrsRemaining.Text = Math.Round(lefthour, 2).ToString()
                lblHrsUsed.Text = usedhour

                ' This slip's own hours are taken out so the client can add the edited hours back.
                ' With 3 slip hours, used becomes 9.5 and remaining becomes 30.5.
                hiddenHoursUsed.Value = Convert.ToDouble(usedhour) - _timeexpenseObj.hours
                hiddenHoursRemaining.Value = Convert.ToDouble(lefthour) + _timeexpenseObj.hours

            End If
        End If

        ' Client-side tax data as "method;rate1;rate2" in percent. With tax1 0.05 and tax2 0.13
        ' this gives "METHOD;5;13".
        taxParams.Value = _timeexpenseObj.tax_method & ";" & _timeexpenseObj.tax1 * 100 & ";" & _timeexpenseObj.tax2 * 100
        ' The role is matched by its stored name first. role_id is used only when no name is
        ' stored.
        If String.IsNullOrEmpty(_timeexpenseObj.employee_role) = False Then
            If ddRole.Items.FindByText(_timeexpenseObj.employee_role) Is Nothing = False Then
                ddRole.SelectedIndex = -1
                ddRole.Items.FindByText(_timeexpenseObj.employee_role).Selected = True
            End If
        Else
            If ddRole.Items.FindByValue(_timeexpenseObj.role_id.ToString) Is Nothing = False Then
                ddRole.SelectedIndex = -1
                ddRole.Items.FindByValue(_timeexpenseObj.role_id.ToString).Selected = True
            End If
        End If

        Hiddenstate.Value = "SAVED"
        Dim ShortDate As Date = Nothing
        ' A start time equal to the default Date means none was recorded, and the box is left
        ' blank.
        If Not ShortDate.Date = _timeexpenseObj.start_time Then
            txtStartTime.Text = String.Format("{0:t}", _timeexpenseObj.start_time)
        Else
            txtStartTime.Text = ""

        End If

        ShortDate = Nothing
        If Not ShortDate.Date = _timeexpenseObj.end_time Then
            txtEndTime.Text = String.Format("{0:t}", _timeexpenseObj.end_time)
        Else
            txtEndTime.Text = ""
        End If

        ' The timer icon shows "on" while a slip has a start time but no end time.
        If Not String.IsNullOrEmpty(txtStartTime.Text) AndAlso String.IsNullOrEmpty(txtEndTime.Text) Then
            cmd_Timer.ImageUrl = "../AO_Images/on.png"
        Else
            cmd_Timer.ImageUrl = "../AO_Images/off.png"
        End If


        If _timeexpenseObj.flag_receipt = 1 Then
            lnkrcpt.Text = _timeexpenseObj.clc_display_receipt_attached
            hdnReceiptPath.Value = gf_GetReciptPath(lnkrcpt.Text, _timeexpenseObj.project_id.ToString)
        Else
            lnkrcpt.Text = ""
            hdnReceiptPath.Value = ""
        End If

        lnkslipstatus.Visible = True

        If _timeexpenseObj.invoice_id <> Guid.Empty Then
            If String.IsNullOrEmpty(_timeexpenseObj.invoice_id.ToString) = False Then
                ' The invoice number and "Billed" status are shown only when an invoice id is set
                ' and the image is the billed one, compared case-insensitively. An invoiced slip
                ' showing another image keeps its earlier labels.
                If _timeexpenseObj.completion_image.ToUpper.Contains("slip_billed".ToUpper) Then
                    lblStatus.Text = "Billed"
                    lblInvoiceNumber.Text = _timeexpenseObj.clc_invoice_number
                    lblInvoiceNumber.Visible = True
                    hdninvoicid.Value = _timeexpenseObj.invoice_id.ToString
                    hdninvoiceno.Value = _timeexpenseObj.clc_invoice_number
                End If

            Else
                hdninvoicid.Value = ""
                hdninvoiceno.Value = ""
                lblInvoiceNumber.Visible = False
                lblStatus.Text = "Current"
            End If
        Else
            hdninvoicid.Value = ""
            hdninvoiceno.Value = ""
            lblInvoiceNumber.Visible = False
            lblStatus.Text = "Current"

        End If

        hdntax_method.Value = _timeexpenseObj.tax_method
        ' Rates are kept as percents in hidden fields, then divided by 100 and shown with the
        ' culture's percent format. For example, 5 is shown as 0.05 formatted as a percent.
        hdntax_rate1.Value = _timeexpenseObj.tax1 * 100
        hdntax_rate2.Value = _timeexpenseObj.tax2 * 100
        If _timeexpenseObj.tax1 <> 0.0 Then
            chkapplyPST.Checked = True
        End If
        If _timeexpenseObj.tax2 <> 0.0 Then
            chkapplyGST.Checked = True
        End If
        txtapplyPST.Text = (Decimal.Parse(hdntax_rate1.Value) / 100).ToString("p")
        txtapplyGST.Text = (Decimal.Parse(hdntax_rate2.Value) / 100).ToString("p")
        If Not _timeexpenseObj Is Nothing Then
            If _timeexpenseObj.project_id <> Guid.Empty Then
                ' Project tax details are loaded only when a project is known, because an empty
                ' Guid has no project to read.
                lf_setTaxRelatedDetail(_timeexpenseObj.project_id)
            End If
        End If


        hiddeniscostrate.Value = _timeexpenseObj.cost_rate

        txtusercostrate.Text = AOCulture.gf_ApplyCurrencyFormat(_timeexpenseObj.cost_rate, 3)

        ' Marks the cost rate for the next Save_Click, which reads hiddeniscostrate only when this
        ' field is 1.
        hiddeniscostratechanged.Value = 1
        chkrequireApproval.Visible = False


        If _timeexpenseObj.charge_status_id <> -1 Then
            Dim slipApprove As String
            ' The approval checkbox appears only if the current user's project_member row for this
            ' project has flag_approve_slips set to 1. No row returns empty, and the checkbox
            ' stays hidden.
            slipApprove = mdlData.gf_ExecuteQueryScalar("select isnull(flag_approve_slips,0) as flag_approve_slips  from project_member where project_id='" & _timeexpenseObj.project_id.ToString & "' and user_id='" & Convert.ToString(Session("gs_user_id")).Replace("'", "''") & "'", Session("cnGlobal"))

            If Not String.IsNullOrEmpty(slipApprove) AndAlso slipApprove = "1" Then
                chkrequireApproval.Visible = True
            End If

        End If

        ddExpenseType.SelectedIndex = -1
        ' The expense type is matched by account code id first and by slip code text second. If
        ' neither matches, nothing is selected.
        If ddExpenseType.Items.FindByValue(_timeexpenseObj.account_code_id.ToString) IsNot Nothing Then
            ddExpenseType.Items.FindByValue(_timeexpenseObj.account_code_id.ToString).Selected = True
        ElseIf ddExpenseType.Items.FindByText(_timeexpenseObj.clc_slip_code.ToString) IsNot Nothing Then
            ddExpenseType.Items.FindByText(_timeexpenseObj.clc_slip_code.ToString).Selected = True
        End If

        ' The start and end times go into hidden fields as Date values converted to text with the
        ' current culture.
        HiddenStartTime.Value = _timeexpenseObj.start_time
        HiddenEndTime.Value = _timeexpenseObj.end_time
    End Sub

End Class
