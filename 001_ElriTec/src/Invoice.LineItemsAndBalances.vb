Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Web

Partial Public Class Invoice

    ''' <summary>
    ''' Calculates fixed fee total data, for invoice preview.
    ''' </summary>
    ''' <param name="objinv">Invoice object that contains the list of fixed fees.</param>
    ''' <returns>Returns true if successful, false otherwise.</returns>
    Private Shared Function calculateFixedFeeTotal(ByRef objinv As Invoice) As Boolean
        Dim dtBud As New DataTable
        Dim iRows As Integer
        If objinv.ds_fixedFees.Tables(0) IsNot Nothing Then
            iRows = objinv.ds_fixedFees.Tables(0).Rows.Count
        End If
        'init
        objinv.fixedFeeTotal = 0
        objinv.fixedFeeTotalBudgetPer = 0
        objinv.fixedFeeTotalBudget = 0
        objinv.fixedFeeTotalPreviousPer = 0
        objinv.fixedFeeTotalPrevious = 0
        objinv.fixedFeeTotalBillPer = 0
        objinv.fixedFeeTotalBill = 0
        objinv.fixedFeeTotalRemain = 0
        For i As Integer = 0 To iRows - 1
            objinv.fixedFeeTotal += objinv.ds_fixedFees.Tables(0).Rows(i).Item(7) 'Invoice amount
            objinv.fixedFeeTotalBudget += objinv.ds_fixedFees.Tables(0).Rows(i).Item(3) 'Budget amount
            objinv.fixedFeeTotalPrevious += objinv.ds_fixedFees.Tables(0).Rows(i).Item(5) 'previously billed
            objinv.fixedFeeTotalBill += objinv.ds_fixedFees.Tables(0).Rows(i).Item(7) 'billed to date
            objinv.fixedFeeTotalRemain += objinv.ds_fixedFees.Tables(0).Rows(i).Item(8) 'remaining
        Next
        'get bud/Prior percentages and amounts
        dtBud = gf_GetProjBudDetails()
        If dtBud Is Nothing Then Return False

        If dtBud IsNot Nothing AndAlso dtBud.Rows.Count > 0 Then
            objinv.fixedFeeTotalBudgetPer = CType(dtBud.Rows(0).Item("BudPer"), String)
            objinv.fixedFeeTotalPreviousPer = CType(dtBud.Rows(0).Item("PrevInvdAmt"), String)
            objinv.fixedFeeTotalBillPer = CType(dtBud.Rows(0).Item("InvBillPer"), String)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Calculates fixed fee data for invoice
    ''' </summary>
    Public Shared Function gf_GetProjBudDetails() As DataTable
        Dim dt As New DataTable
        Dim strSel As String = "SELECT SUM(ISNULL(budget_percent,0)) As BudPer, SUM(ISNULL(project_phase.invoice_bill_percent, 0)) As InvBillPer, SUM(ISNULL(clc_invoiced_percent,0)) "
        strSel &= "As PrevInvdAmt, SUM(ISNULL(budget_fees_fixed, 0)) As ssTotalBudFee, MAX(ISNULL(user_total_budget_fees, 0)) As TotalBudFee, MAX(flag_set_budget_by_percent) "
        strSel &= "As BudByPerc FROM project_phase INNER JOIN project ON "
        strSel += "project_phase.project_id = project.project_id WHERE project_phase.ol_client_id = " & HttpContext.Current.Session.Item("gs_ol_client")
        strSel &= " AND project_phase.project_id = '" & HttpContext.Current.Session.Item("pid").ToString().Replace("'", "''") & "' AND ISNULL(project_phase.node_has_children, 0) <> 1"
        Try
            dt = gf_GetDataTable2(CType(HttpContext.Current.Session.Item("cnGlobal"), SqlConnection), strSel)
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Calculates Time, Expenses and Basic Service transactions for invoice
    ''' </summary>
    Private Shared Sub setTransactionsOnInvoice(ByVal pOlClientID As String, ByVal pProjID As String, ByVal pInvID As Guid)
        '### create and save Hourly Services, Expenses and Basic Service invoice line items
        'get all time, expense, and basic services for an invoice line item for each of these 
        Dim dt As New DataTable
        Dim sSQL As String = "SELECT * FROM transaction_items WHERE ol_client_id = " & pOlClientID & " AND project_id = '" & Replace(pProjID, "'", "''") & "' AND invoice_id_on IS NULL" 'only transactions that aren't applied to an invoice, otherwise application would create duplicate transactions
        dt = gf_GetDataTable2(HttpContext.Current.Session.Item("cnGlobal"), sSQL)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim objTran As New TransactionItem
                gf_FillObjectProperties(objTran, dt.Rows(i))
                objTran.invoice_id_on = pInvID
                objTran.State = ElriTec.BoState.Old
                objTran.gf_Save()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Calculate line items for invoice
    ''' </summary>
    Private Shared Sub createInvoiceLineItems(ByVal objinv As Invoice)
        Dim dt As New DataTable
        Dim sSQL As String
        Dim hrAmt As String
        'create phase invoice line items
        sSQL = "SELECT PP.project_phase_id, PP.flag_hourly_fee, ROUND(COALESCE(PP.invoice_bill_fees,0),2) as fee, "
        sSQL &= "ISNULL(clc_budget_percent,0) As clc_budget_percent, ISNULL(budget_fees_fixed,0) As clc_budget_fees_fixed, "
        sSQL &= "ISNULL(clc_actual_percent,0) As clc_actual_percent, ISNULL(clc_invoiced_percent,0) As clc_invoiced_percent, "
        sSQL &= "ISNULL(invoice_bill_percent,0) As invoice_bill_percent, ISNULL(invoice_bill_fees,0) As invoice_bill_fees, "
        sSQL &= "ISNULL(clc_invoiced_fees_remaining,0) As clc_invoiced_fees_remaining, "
        sSQL &= "ISNULL(clc_invoiced_fees_fixed,0) As clc_invoiced_fees_fixed, "
        sSQL &= "ISNULL(node_expanded_for_billing, 0) * -1 As node_expanded_for_billing, "
        sSQL &= "ISNULL(flag_show_on_invoice, 0) As flag_show_on_invoice, parent_id "
        sSQL &= "FROM project_phase PP WHERE PP.ol_client_id = " & objinv.ol_client_id & " AND PP.project_id = '" & objinv.project_id.ToString() & "' ORDER BY PP.sort_order ASC"

        dt = gf_GetDataTable2(HttpContext.Current.Session.Item("cnGlobal"), sSQL)
        If dt IsNot Nothing Then
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim objLineItem As New InvoiceLineItem
                If dt.Rows(i).Item("flag_hourly_fee") <> 1 Then 'not hourly fee, the set flag_cap
                    objLineItem.flag_cap = 1
                End If
                objLineItem.invoice_id = objinv.invoice_id
                objLineItem.ol_client_id = objinv.ol_client_id
                objLineItem.project_id = objinv.project_id
                objLineItem.project_phase_id = dt.Rows(i).Item("project_phase_id")
                objLineItem.clc_budget_percent = dt.Rows(i).Item("clc_budget_percent")
                objLineItem.clc_budget_fees_fixed = dt.Rows(i).Item("clc_budget_fees_fixed")
                objLineItem.clc_actual_percent = dt.Rows(i).Item("clc_actual_percent")
                objLineItem.clc_invoiced_percent = dt.Rows(i).Item("clc_invoiced_percent")
                objLineItem.clc_invoiced_fees_fixed = dt.Rows(i).Item("clc_invoiced_fees_fixed")
                objLineItem.clc_budget_fees_fixed = dt.Rows(i).Item("clc_budget_fees_fixed")
                objLineItem.clc_actual_percent = dt.Rows(i).Item("clc_actual_percent")
                objLineItem.invoice_bill_percent = dt.Rows(i).Item("invoice_bill_percent")
                objLineItem.invoice_bill_fees = dt.Rows(i).Item("invoice_bill_fees")
                objLineItem.clc_invoiced_fees_remaining = dt.Rows(i).Item("clc_invoiced_fees_remaining")
                objLineItem.node_expanded_for_billing = dt.Rows(i).Item("node_expanded_for_billing")
                objLineItem.flag_show_on_invoice = CInt(dt.Rows(i).Item("flag_show_on_invoice"))
                If dt.Rows(i).Item("flag_hourly_fee") = 1 Or objinv.invoice_method = "Hourly Rate" Or objinv.invoice_method = "Multiple DSE/DPE" Then
                    sSQL = "SELECT ROUND(SUM(te.invoiced_amount),2) FROM time_expense te WHERE te.phase_id = '" & dt.Rows(i).Item("project_phase_id").ToString() & "' AND te.slip_type_id = 1 AND te.job_code_id IN (SELECT pj.project_job_code_id FROM project_job_code pj WHERE pj.project_id = '{" & objinv.project_id.ToString() & "}' AND pj.flag_cap = 1) AND te.invoice_id = '{" & objinv.invoice_id.ToString() & "}'"
                    hrAmt = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session.Item("cnGlobal")) ' sum all hourly amounts
                    If Not IsNumeric(hrAmt) Then
                        hrAmt = 0
                    End If
                    objLineItem.amount = CDbl(hrAmt)
                Else
                    objLineItem.amount = dt.Rows(i).Item("fee")
                    objLineItem.flag_cap = 1
                End If
                objLineItem.invoice_lineitem_id = System.Guid.NewGuid()
                objLineItem.gf_Save()
                'update remaining fees on project_phases with children of current phase
                If dt.Select("parent_id = '" & dt.Rows(i).Item("project_phase_id").ToString() & "'").Length = 0 Then
                    Dim objPhase As New project_phase
                    objPhase.budget_fees_fixed = dt.Rows(i).Item("clc_budget_fees_fixed")
                    objPhase.project_phase_id = dt.Rows(i).Item("project_phase_id")
                    objPhase.flag_hourly_fee = dt.Rows(i).Item("flag_hourly_fee")
                    objPhase.Update_project_phase(Guid.Parse(dt.Rows(i).Item("project_phase_id").ToString()))
                End If

                sSQL = "SELECT clc_invoiced_fees_remaining FROM project_phase WHERE project_phase_id = '" & dt.Rows(i).Item("project_phase_id").ToString() & "'"
                sSQL = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session.Item("cnGlobal"))
                If IsNumeric(sSQL) Then
                    sSQL = "UPDATE invoice_lineitems SET clc_invoiced_fees_remaining = " & sSQL & " WHERE invoice_lineitem_id = '" & objLineItem.invoice_lineitem_id.ToString() & "'"
                    sSQL = gf_ExecuteQuery(HttpContext.Current.Session.Item("cnGlobal"), sSQL)

                End If
                objLineItem = Nothing
            Next
        End If
        'create expense invoice line items
        sSQL = "SELECT pj.project_job_code_id FROM project_job_code pj WHERE pj.ol_client_id = " & objinv.ol_client_id & " AND pj.project_id = '{" & objinv.project_id.ToString() & "}' AND (pj.flag_cap IS NULL OR pj.flag_cap = 0) ORDER BY pj.sort_order ASC"
        dt = gf_GetDataTable2(HttpContext.Current.Session.Item("cnGlobal"), sSQL)
        If dt.Rows.Count > 0 Then
            For i As Integer = 0 To dt.Rows.Count - 1
                sSQL = "SELECT ROUND(SUM(t.invoiced_amount),2) as amt FROM time_expense t WHERE t.ol_client_id = " & objinv.ol_client_id & " AND t.invoice_id = '{" & objinv.invoice_id.ToString() & "}' AND t.slip_type_id = 1 AND t.job_code_id = '" & dt.Rows(i).Item("project_job_code_id").ToString() & "'"
                hrAmt = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session.Item("cnGlobal"))
                If IsNumeric(hrAmt) Then
                    Dim objLineItem As New InvoiceLineItem
                    objLineItem.invoice_id = objinv.invoice_id
                    objLineItem.ol_client_id = objinv.ol_client_id
                    objLineItem.project_id = objinv.project_id
                    objLineItem.project_jobcode_id = dt.Rows(i).Item("project_job_code_id")
                    objLineItem.amount = CDbl(hrAmt)
                    objLineItem.invoice_lineitem_id = System.Guid.NewGuid()
                    objLineItem.gf_Save()
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' support for projects, the only bills one invoice, so it is not necessary to look at more
    ''' </summary>
    Private Shared Function calculatePreviousBalance(ByVal pOlClientID As String, ByVal pProjID As String) As Double
        Dim previous_balance As String
        Dim query As String = "SELECT i.account_balance FROM invoice i WHERE i.invoice_id = (SELECT TOP(1) ii.invoice_id FROM invoice ii WHERE ii.ol_client_id = " & pOlClientID & " AND ii.project_id = '{" & Replace(pProjID, "'", "''") & "}' ORDER BY ii.invoice_date DESC, ii.create_date DESC)"
        previous_balance = gf_ExecuteQueryScalar(query, HttpContext.Current.Session.Item("cnGlobal"))
        If previous_balance = String.Empty Or Not IsNumeric(previous_balance) Then previous_balance = 0
        Return Convert.ToDouble(CDec(previous_balance))
    End Function

    ''' <summary>
    ''' Calculates taxes for invoice
    ''' </summary>
    Private Shared Function calculateTax(ByRef objinv As Invoice) As Boolean
        'set tax amount
        objinv.tax1Total = objinv.timeTax1 + objinv.expenseTax1 + objinv.fixedFeeTax1 + objinv.hourlyBasicSvcTax1
        objinv.tax2Total = objinv.timeTax2 + objinv.expenseTax2 + objinv.fixedFeeTax2 + objinv.hourlyBasicSvcTax2
        objinv.taxTotal = objinv.tax1Total + objinv.tax2Total

        'get tax labels
        Dim sSQL As String = "SELECT tax_label1 + '|.' + tax_label2 FROM tax WHERE ol_client_id = " & objinv.ol_client_id
        Dim taxLabels As String = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session.Item("cnGlobal"))
        If taxLabels = String.Empty Then
            objinv.taxLabel1 = "PST"
            objinv.taxLabel2 = "GST"
        Else
            objinv.taxLabel1 = taxLabels.Split(New String() {"|."}, StringSplitOptions.None)(0)
            objinv.taxLabel2 = taxLabels.Split(New String() {"|."}, StringSplitOptions.None)(1)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Calculates credits for invoice
    ''' </summary>
    Private Shared Function calculateCredits(ByRef objinv As Invoice) As Boolean
        'Credit total
        'get transactions for credits
        Dim dt As New DataTable
        Dim sSQL As String = "SELECT TI.transaction_item_id, invoice_id, amount FROM [transaction_items] TI WHERE TI.ol_client_id = " & objinv.ol_client_id & " AND TI.project_id = '{" & objinv.project_id.ToString() & "}' AND TI.flag_credit = 1 AND TI.invoice_id_on IS NULL"
        dt = gf_GetDataTable2(CType(HttpContext.Current.Session.Item("cnGlobal"), SqlConnection), sSQL)
        If dt.Rows.Count > 0 Then
            For tRow As Integer = 0 To dt.Rows.Count - 1
                If dt.Rows(tRow).Item("invoice_id").ToString <> "" Then
                    objinv.credits += dt.Rows(tRow).Item("amount") * -1
                Else
                    objinv.creditsForInvoice += dt.Rows(tRow).Item("amount") * -1
                End If
            Next
        Else
            objinv.credits = 0
            objinv.creditsForInvoice = 0
        End If
        Return True
    End Function

    ''' <summary>
    ''' Calculates refunds for invoice
    ''' </summary>
    Private Shared Function calculateRefunds(ByRef objinv As Invoice) As Boolean
        Dim sSQL As String = "SELECT SUM(TI.amount) FROM [transaction_items] TI WHERE TI.ol_client_id = " & objinv.ol_client_id & " AND TI.project_id = '{" & objinv.project_id.ToString() & "}' AND TI.flag_refund = 1 AND TI.invoice_id_on IS null "
        Dim refund As String = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session.Item("cnGlobal"))
        If Not IsNumeric(refund) Then
            refund = 0
        End If
        If refund > 0 Then refund = refund * -1
        objinv.refunds = CDbl(refund)
        Return True
    End Function

    ''' <summary>
    ''' Calculates retainer balance for invoice
    ''' </summary>
    Private Shared Function calculateRetainerBalance(ByRef objinv As Invoice) As Boolean
        Dim sSQL As String = "SELECT SUM (CASE WHEN T.trans_type = 'Retainer' AND T.flag_retainer_payment_to = 1 THEN T.amount " &
       "WHEN T.trans_type = 'Retainer' AND (T.flag_retainer_payment_to IS NULL OR T.flag_retainer_payment_to = 0) AND TT.flag_payment_from_retainer = 1 THEN T.amount * -1 " &
       "WHEN T.trans_type = 'Retainer' AND (T.flag_retainer_payment_to IS NULL OR T.flag_retainer_payment_to = 0) AND (TT.flag_payment_from_retainer = 2 OR TT.flag_payment_from_retainer = 3) THEN T.amount ELSE NULL END) AS 'Retainer' " &
       "FROM transaction_table TT INNER JOIN transaction_items t ON TT.trans_id = t.trans_id " &
       " WHERE t.ol_client_id = " & objinv.ol_client_id & " AND t.project_id = '{" & objinv.project_id.ToString() & "}'"

        Dim retainerBalance As String = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session.Item("cnGlobal"))
        If Not IsNumeric(retainerBalance) Then
            retainerBalance = 0
        End If
        objinv.retainerBalance = CDbl(retainerBalance)
        Return True
    End Function

    ''' <summary>
    ''' Calculates refunded retainers for invoice
    ''' </summary>
    Private Shared Function calculateRetainerRefund(ByRef objinv As Invoice) As Boolean
        Dim sSQL As String = "SELECT SUM(T.amount) FROM [transaction_table] T INNER JOIN [transaction_items] TI ON T.trans_id = TI.trans_id WHERE T.ol_client_id  = " & objinv.ol_client_id & " AND T.project_id = '{" & objinv.project_id.ToString() & "}' AND (T.flag_refund_retainer = 1 OR flag_payment_from_retainer = 2) AND TI.invoice_id_on IS null"

        Dim retainerRefund As String = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session.Item("cnGlobal"))
        If Not IsNumeric(retainerRefund) Then
            retainerRefund = 0
        End If
        If retainerRefund > 0 Then retainerRefund = retainerRefund * -1
        objinv.retainerRefund = CDbl(retainerRefund)
        Return True
    End Function

End Class
