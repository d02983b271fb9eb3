Imports System.Web.HttpContext
Imports System.Data.SqlClient
Partial Public Class Invoice

    Public Shared Function gf_CreateInvoice(ByVal lb_FromProject As Boolean, ByVal objInv As Invoice, ByVal bCutOffStart As Boolean, ByVal lb_ShowRetainer As Boolean, ByVal ls_TextonTop As String, Optional ByRef pInvNo As String = "", Optional ByVal pPermitted As Boolean = False, Optional ByVal pPreview As Boolean = True)
        Dim ls_ProjectID As String, lb_ApprovalReq As Boolean
        ls_projectID = objInv.project_ID.ToString
        iTotal = 0
        lb_ApprovalReq = fnSlipApprovalRequird(ls_projectID)
        If HasDraftInvoice(ls_projectID, "1") > 0 Then Return 1
        'ENFORCE MIDDLE OF THE MONTH INVOICE RULES
        If lb_FromProject And pPermitted = False Then
            If checkSlipsIncomplete(ls_projectID, "1", bCutOffStart, objInv.cutOffStart, objInv.cutOffEnd) > 0 Then Return 4
            If lb_ApprovalReq Then
                lb_ApprovalReq = True
                If checkSlipsUnapproved(ls_projectID, "1", bCutOffStart, objInv.cutOffStart, objInv.cutOffEnd) > 0 Then Return 5
            End If
            If checkSlipsOnHold(ls_projectID, "1", bCutOffStart, objInv.cutOffStart, objInv.cutOffEnd) > 0 Then Return 6
            If fnCheckForInvTemplate("1", ls_projectID) <= 0 Then Return 7
        End If
        objInv.invoice_ID = Guid.NewGuid
        objInv.project_ID = Guid.Parse(ls_projectID)
        objInv.numberPrevious = getLastInvoiceNumber(ls_projectID)
        If objInv.alt_invoice_number = String.Empty Then objInv.alt_invoice_number = invoiceNumber_increment(True)
        objInv.invoice_number = "<" & gf_AutoIncrement(System.Web.HttpContext.Current.Session, "DRAFT") & ">"
        'check alt_invoice_number if in use already
        If fp_checkInvoiceNumberInUse(objInv.alt_invoice_number) Then
            Do While fp_checkInvoiceNumberInUse(objInv.alt_invoice_number)
                objInv.alt_invoice_number = invoiceNumber_increment(True)
            Loop
        End If
        'set time total
        objInv.timeTotal = 0.0
        objInv.expenseTotal = 0.0
        objInv.total = 0.0
        objInv.slipAdjustment = 0.0
        objInv.slipAdjustmentBasic = 0.0
        objInv.slipAdjustmentAdditional = 0.0
        objInv.timeAdjustment = 0.0
        objInv.expenseAdjustment = 0.0
        objInv.showTimeAdj = "0"
        'disable calculation button if the invoice is single line item only, no calc adder
        If (objInv.invoice_method = "Percent of Construction" Or objInv.invoice_method = "Unit Cost") And objInv.showFeeCalc = True Then
            objInv.showFeeCalc = True
        Else
            objInv.showFeeCalc = False
        End If

        'Determine project tax model.
        dtBillDefaults = project_bill.gf_GetProjectTaxDetail(objInv.project_ID)

        If dtBillDefaults.Rows.Count > 0 Then
            If Not dtBillDefaults.Rows(0).Item("payment_terms").ToString = "" Then objInv.payment_terms = dtBillDefaults.Rows(0).Item("payment_terms")
        End If

        'load slips to invoice
        'NO PHASE ROLL UP and NO Fixed fee as a whole
        If objInv.invoice_method = "Stipulated Sum" Or objInv.invoice_method = "Percent of Construction" Or objInv.invoice_method = "Unit Cost" Then
            'get values of the fixed fee table 
            getFixedFees(objInv, ls_projectID, objInv.ol_client_id)
            'get values for the hourly table
            getBasicSer_FixFee_HourlyPhases(ls_projectID, objInv.ol_client_id, lb_ApprovalReq, objInv.cutOffStart, objInv.cutOffEnd, objInv)
            'once got basic services of selected hourly -> mark as invoiced
            If String.Concat(objInv.hourlyBasicSvcSQLQuery, "") = String.Empty Then objInv.hourlyBasicSvcSQLQuery = "NULL"
            'mark as draft
            setDraftStatus_time_expense(objInv, "Time", "Basic") 'only basic
            'nocharge
            applyNoCharge(objInv, "Time", "Basic", False)
            'adjustment
            applyAdjustment(objInv, "Time", "Basic")
            'cap
            applyHourlyBasicSvcCap(objInv.ol_client_id, ls_projectID, objInv)
            'tax
            applyTax_time(objInv, "Basic")
            'total
            calculateHourlyBasicSvcTotal(objInv)
            'tax total
            calculateHourlyBasicSvcTax(objInv, objInv.adjustmentMethod, objInv.adjustmentApplyTo, objInv.adjustmentValue)
        Else
            objInv.fixedFeeSQLQuery = Nothing
            objInv.fixedFeeTotal = 0
            objInv.fixedFeeTotalBudgetPer = 0
            objInv.fixedFeeTotalBudget = 0
            objInv.fixedFeeTotalPreviousPer = 0
            objInv.fixedFeeTotalPrevious = 0
            objInv.fixedFeeTotalBillPer = 0
            objInv.fixedFeeTotalBill = 0
            objInv.fixedFeeTotalRemain = 0
            objInv.fixedFeeTax1 = 0
            objInv.fixedFeeTax2 = 0
            objInv.fixedFeeTotal_withTax = 0
        End If

        'HOURLY ITEMS
        'hourly items phase to be billed (whether prorated or not)
        If objInv.invoice_method = "Stipulated Sum" Or objInv.invoice_method = "Percent of Construction" Or objInv.invoice_method = "Unit Cost" Or objInv.timeShow = True Then
            If objInv.invoice_method = "Stipulated Sum" Or objInv.invoice_method = "Percent of Construction" Or objInv.invoice_method = "Unit Cost" Then
                'get values for the hourly table
                getHourlyBasicSrvcs(ls_projectID, objInv.ol_client_id, lb_ApprovalReq, objInv.cutOffStart, objInv.cutOffEnd, objInv)
            Else

                getHourlyBasicSrvcs_hourly(ls_projectID, objInv.ol_client_id, lb_ApprovalReq, objInv.cutOffStart, objInv.cutOffEnd, objInv)
            End If

            'once got basic services of selected hourly -> mark as invoiced
            If String.Concat(objInv.hourlyBasicSvcSQLQuery, "") = String.Empty Then objInv.hourlyBasicSvcSQLQuery = "NULL"
            'mark as draft
            setDraftStatus_time_expense(objInv, "Time", "Basic") 'only basic
            'Calculate the DSE DPE rate
            If objInv.invoice_method = "Multiple of DSE/DPE" Then applyDseDpeRate(objInv, "Basic") 'only BASIC
            'nocharge - If construction/unit cost nocharge should pertain to construction value. Applying the no charge logic to only "construction_value amt" slip at this point.
            If objInv.invoice_method = "Stipulated Sum" Or objInv.invoice_method = "Percent of Construction" Or objInv.invoice_method = "Unit Cost" Then
                applyNoCharge(objInv, "Time", "Basic", True)
            Else
                applyNoCharge(objInv, "Time", "Basic", False)
            End If
            'adjustment
            applyAdjustment(objInv, "Time", "Basic")
            'cap
            applyHourlyBasicSvcCap(objInv.ol_client_id, ls_projectID, objInv)
            'apply project time total cap
            If (objInv.invoice_method = "Hourly Rate" Or objInv.invoice_method = "Multiple of DSE/DPE") And objInv.cap = 1 And objInv.capAmount > 0 Then applyTotalTimeCap(objInv.ol_client_id, ls_projectID, objInv)
            'tax
            applyTax_time(objInv, "Basic")
            'total
            calculateHourlyBasicSvcTotal(objInv)
            'tax total
            calculateHourlyBasicSvcTax(objInv, objInv.adjustmentMethod, objInv.adjustmentApplyTo, objInv.adjustmentValue)
        Else
            objInv.hourlyBasicSvcSQLQuery = ""
            objInv.hourlyBasicSvcTax1 = 0
            objInv.hourlyBasicSvcTax2 = 0
            objInv.hourlyBasicSvcTaxTotal = 0
            objInv.hourlyBasicSvcTotal = 0
            objInv.hourlyBasicSvcTotal_withTax = 0
        End If

        'remaining hourly time slips added to invoice
        If objInv.timeShow = True Then
            getUnbilledTimeSlips(ls_projectID, objInv, objInv.ol_client_id, lb_ApprovalReq, True)
            If String.Concat(objInv.timeSQLQuery, "") = String.Empty Then objInv.timeSQLQuery = "NULL"
            'Calculate the DSE DPE rate
            If objInv.invoice_method = "Multiple of DSE/DPE" Then applyDseDpeRate(objInv, "Time") 'only BASIC
            'nocharge
            applyNoCharge(objInv, "Time", "Time", False)
            'adjustment
            applyAdjustment(objInv, "Time", "Time")

            'tax
            applyTax_time(objInv, "Time")
            'total
            getTotal_time(objInv)
            'Adjustment Amount check
            If (((objInv.invoice_method <> "Multiple of DSE/DPE" And objInv.invoice_method <> "Hourly Rate") And objInv.adjustmentApplyTo = 0) Or ((objInv.invoice_method = "Multiple of DSE/DPE" Or objInv.invoice_method = "Hourly Rate") And objInv.adjustmentApplyTo = 0)) And objInv.adjustmentMethod = 2 Then
                objInv.timeAdjustment = objInv.adjustmentValue
            Else
                objInv.timeAdjustment = 0
            End If
            setDraftStatus_time_expense(objInv, "Time", "Time")
        Else
            If Not (objInv.invoice_method = "Stipulated Sum" Or objInv.invoice_method = "Percent of Construction" Or objInv.invoice_method = "Unit Cost") Then
                objInv.hourlyBasicSvcSQLQuery = "NULL"
                objInv.hourlyBasicSvcTax1 = 0
                objInv.hourlyBasicSvcTax2 = 0
                objInv.hourlyBasicSvcTaxTotal = 0
                objInv.hourlyBasicSvcTotal = 0
                objInv.hourlyBasicSvcTotal_withTax = 0
            End If
            objInv.timeTax1 = 0
            objInv.timeTax2 = 0
            objInv.timeTaxTotal = 0
            objInv.timeTotal = 0
            objInv.timeTaxTotal = 0
        End If

        If objInv.expenseShow = True Then
            'load expenses to invoice
            getUnbilledExpenseSlips(objInv, objInv.cutOffStart, objInv.cutOffEnd)
            If String.Concat(objInv.expenseSQLQuery, "") = String.Empty Then objInv.expenseSQLQuery = "NULL"
            'mark as draft
            setDraftStatus_time_expense(objInv, "Expense", "")
            'nocharge
            applyNoCharge(objInv, "Expense", "", False)
            'Set Non Reimbursable
            setNonReimbExpenses(objInv)
            'expense markup
            applyExpMarkup(objInv)
            'expenses tax
            applyTax_expense(objInv)
            'expense totals 
            getTotal_expense(objInv)

            'Adjustment Amount check
            If ((objInv.invoice_method <> "Multiple of DSE/DPE" And objInv.invoice_method <> "Hourly Rate") And objInv.adjustmentApplyTo = 1) Or ((objInv.invoice_method = "Multiple of DSE/DPE" Or objInv.invoice_method = "Hourly Rate") And objInv.adjustmentMethod = 2 And objInv.adjustmentApplyTo = 1) Then
                objInv.expenseAdjustment = objInv.adjustmentValue
            Else
                objInv.expenseAdjustment = 0
            End If
        Else
            objInv.expenseSQLQuery = "NULL"
            objInv.expenseMarkup = 0
            objInv.expenseTax1 = 0
            objInv.expenseTax2 = 0
            objInv.expenseTaxTotal = 0
            objInv.expenseAdjustment = 0
            objInv.expenseTotal = 0
            objInv.expenseTotal_withTax = 0
        End If


        'INVOICE TOTALS (FEES, EXPENSES, PAYMENTS AND DUE DATE)
        'get past due interest
        calculatePastDueInterest(objInv)
        'payments and refunds
        calculatePayments(objInv)

        'Calculate the Retainer "to" balance
        calculateRetainer_to(objInv)
        'calculate retainer "from"
        'get retainer balance to use
        calculateRetainer_from(objInv)
        'calculate retainer refund
        calculateRetainerRefund(objInv)
        'update retainer balance
        calculateRetainerBalance(objInv)
        'calculate retainer credit
        calculateCredits(objInv)

        calculateRefunds(objInv)

        'sum total taxes
        calculateTax(objInv)

        'DUE DATE
        objInv.dueDate = ff_CalcDueDate(objInv)
        'total adjustment
        If (objInv.adjustmentMethod = 2 And ((objInv.invoice_method = "Stipulated Sum" Or objInv.invoice_method = "Percent of Construction") And objInv.adjustmentApplyTo = 2)) Or ((objInv.invoice_method <> "Stipulated Sum" Or objInv.invoice_method <> "Percent of Construction") And objInv.adjustmentMethod = 2 And objInv.adjustmentApplyTo = 2) Or (objInv.invoice_method = "Unit Cost" And objInv.adjustmentApplyTo = 2) Then
            objInv.totalAdjustment = objInv.adjustmentValue
        Else
            objInv.totalAdjustment = 0
        End If

        objInv.previousBalance = calculatePreviousBalance(objInv.ol_client_id, objInv.project_ID.ToString)
        objInv.invoiceBalanceDue = ls_TextonTop
        If objInv.interest Is Nothing Then
            objInv.interest = 0
        End If
        iTotal = objInv.fixedFeeTotal + objInv.timeTotal + objInv.expenseTotal

        objInv.total = objInv.fixedFeeTotal + objInv.timeTotal + objInv.expenseTotal + objInv.taxTotal + objInv.interest

        If objInv.additionalTotal > 0 And objInv.hourlyBasicSvcTotal > 0 Then objInv.timeAdjustment = objInv.timeAdjustment / 2

        'Apply adjustments based on its settings
        If objInv.timeAdjustment <> 0 And objInv.timeTotal > 0 Then
            'Adjust %
            If objInv.adjustmentBy = "%" Then objInv.timeAdjustment = (objInv.timeTotal * objInv.timeAdjustment) / 100
        Else
            objInv.timeAdjustment = 0
        End If

        If objInv.expenseAdjustment <> 0 And objInv.expenseTotal > 0 Then
            'Adjust %
            If objInv.adjustmentBy = "%" Then objInv.expenseAdjustment = (objInv.expenseTotal * objInv.expenseAdjustment) / 100
        Else
            objInv.expenseAdjustment = 0
        End If

        If objInv.totalAdjustment <> 0 And objInv.total > 0 Then
            'Adjust %
            If objInv.adjustmentBy = "%" Then objInv.totalAdjustment = (iTotal) * objInv.totalAdjustment / 100
        Else
            objInv.totalAdjustment = 0
        End If
        'Calculate Invoice Totals.

        'Recalculate Taxes based on Adjustment
        If objInv.totalAdjustment <> 0 Or objInv.timeAdjustment <> 0 Or objInv.expenseAdjustment <> 0 Then
            Dim multitotal As Double = objInv.total - objInv.tax1Total - objInv.tax2Total - objInv.interest
            Dim total_tax As Double
            If objInv.additionalTotal > 0 And objInv.hourlyBasicSvcTotal > 0 Then
                total_tax = (multitotal + objInv.totalAdjustment + (objInv.timeAdjustment * 2) + objInv.expenseAdjustment + objInv.slipAdjustment)
            Else
                total_tax = (multitotal + objInv.totalAdjustment + objInv.timeAdjustment + objInv.expenseAdjustment + objInv.slipAdjustment)
            End If

            If multitotal <> Nothing Then
                objInv.tax1Total = (total_tax * objInv.tax1Total) / multitotal
                objInv.tax2Total = (total_tax * objInv.tax2Total) / multitotal
            Else
                objInv.tax1Total = 0
                objInv.tax2Total = 0
            End If
            objInv.total = (total_tax + objInv.tax1Total + objInv.tax2Total + objInv.interest)
        End If

        objInv.total = Convert.ToDouble(Decimal.Round(objInv.total, 2, MidpointRounding.AwayFromZero))
        objInv.showRetainer = lb_ShowRetainer

        If objInv.showRetainer = True Then
            objInv.balance = objInv.previousBalance + objInv.total + objInv.payments + objInv.credits + objInv.creditsForInvoice + objInv.retainerFromForInvoice + objInv.retainerFrom - objInv.refunds
        Else
            objInv.balance = objInv.previousBalance + objInv.total + objInv.payments + objInv.credits + objInv.creditsForInvoice - objInv.refunds
        End If

        objInv.projectBalance = objInv.balance

        If completeNewInvoiceRecord(ls_projectID, objInv, objInv.user_id) = False Then Return -1

        createInvoiceLineItems(objInv)

        setTransactionsOnInvoice(objInv.ol_client_id, ls_projectID, objInv.invoice_ID)

        pInvNo = objInv.invoice_number
        If pPreview Then gf_PreviewInvoice(objInv.invoice_number)

        Return 0
    End Function

    Private Shared Function getBasicServices(ByVal objInv As Invoice, ByVal pApprovalReq As Boolean) As Boolean
        Dim dt As New DataTable, ls_SQL As String, objTimeExpense As New Time_Expense
        Dim alColumnNames As New ArrayList
        ls_SQL = "SELECT TE.time_expense_id FROM time_expense TE, [user_table] U, contact C" & _
                 " WHERE TE.ol_client_id = " & objInv.ol_client_id & " AND TE.project_id = '" & objInv.project_ID.ToString & _
                 "' AND (TE.completion_image LIKE '%slip_complete%' OR TE.completion_image LIKE '%slip_approved%' OR TE.completion_image LIKE '%nocharge%') AND TE.charge_status_id = 1 AND TE.slip_type_id = 1 AND U.contact_id = C.contact_id AND TE.user_id = U.user_id AND TE.phase_id IN (SELECT DISTINCT PP.project_phase_id FROM project_phase PP WHERE " & _
                 " PP.project_id = '" & objInv.project_ID.ToString & "' AND PP.ol_client_id = " & objInv.ol_client_id & " AND (PP.flag_hourly_fee IS NULL OR PP.flag_hourly_fee = 0))"
        'ONLY APPROVED
        If pApprovalReq = True Then ls_SQL = ls_SQL & " AND TE.flag_approved = 1 "
        'cut off
        If IsDate(gf_GetMeDate(objInv.cutOffStart)) = True And IsDate(gf_GetMeDate(objInv.cutOffEnd)) = True Then
            ls_SQL = ls_SQL & " AND TE.slip_date >= '" & Replace(objInv.cutOffStart, "'", "''") & "' AND TE.slip_date <= '" & Replace(objInv.cutOffEnd, "'", "''") & "' "
        Else
            ls_SQL = ls_SQL & " AND TE.slip_date <= '" & Replace(objInv.cutOffEnd, "'", "''") & "' "
        End If
        ls_SQL = ls_SQL & "ORDER BY TE.phase_id asc, TE.job_code_id asc"

        dt = gf_GetDataTable2(Current.Session("cnGlobal"), ls_SQL)
        If Not dt Is Nothing Then
            For i As Integer = 0 To dt.Rows.Count - 1
                objTimeExpense.invoiced_amount = 0
                alColumnNames.Add("invoiced_amount")
                objTimeExpense.time_expense_ID = dt.Rows(i).Item("time_expense_id")
                alColumnNames.Add("time_expense_id")
                objTimeExpense.CreateUpdateTimeExpense(True, False)
                objInv.timeSQLQuery = objInv.timeSQLQuery & "'"
                objInv.timeSQLQuery = objInv.timeSQLQuery & objTimeExpense.time_expense_ID.ToString
                objInv.timeSQLQuery = objInv.timeSQLQuery & "'"
                objInv.timeSQLQuery = objInv.timeSQLQuery & ", "
            Next
        End If

        'delete last comma
        If objInv.timeSQLQuery <> "" Then
            objInv.timeSQLQuery = objInv.timeSQLQuery.Remove(objInv.timeSQLQuery.LastIndexOf(","))
        Else
            objInv.timeSQLQuery = "NULL"
        End If
        Return True
    End Function
    Private Shared Function calculateFixedFeeTax(ByRef objinv As Invoice) As Boolean
        If objinv.projectTaxModel = "flat_rate" Then
            objinv.fixedFeeTax1 = objinv.fixedFeeTotal * objinv.projectTaxRate1
            objinv.fixedFeeTax2 = 0
        ElseIf objinv.projectTaxModel = "two_rates" Then
            objinv.fixedFeeTax1 = objinv.fixedFeeTotal * objinv.projectTaxRate1
            objinv.fixedFeeTax2 = objinv.fixedFeeTotal * objinv.projectTaxRate2
        Else
            objinv.fixedFeeTax1 = 0
            objinv.fixedFeeTax2 = 0
        End If

        objinv.fixedFeeTotal_withTax = CDbl(objinv.fixedFeeTotal) + CDbl(objinv.fixedFeeTax1) + CDbl(objinv.fixedFeeTax2)

        Return True
    End Function
End Class
