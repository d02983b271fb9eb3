Imports System.Web
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Math
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Data.SqlTypes
Imports System.Reflection
Imports System.Collections
Imports System.Data.OleDb

Partial Public Class Invoice

    Private Shared Function ff_CalculatePreviousBalance(ByVal pProjectID As String) As Double
        Try
            Dim ls_PreviousBalance As String
            Dim rsSQL As New SQLNative

            '***** BEGIN PREVIOUS BALANCE *****
            strSQL = _
                "SELECT i.account_balance " & _
                "FROM invoice i " & _
                "WHERE i.invoice_id = " & _
                "(SELECT TOP(1) ii.invoice_id " & _
                "FROM invoice ii " & _
                "WHERE ii.ol_client_id = 1 " & _
                "AND ii.project_id = '{" & Replace(pProjectID, "'", "''") & "}' " & _
                "ORDER BY ii.invoice_date DESC)"

            ls_PreviousBalance = CStr(rsSQL.ExecuteScalar(strSQL))
            'Always default to zero
            If Not IsNumeric(ls_PreviousBalance) Then
                ls_PreviousBalance = 0
            End If

            ff_CalculatePreviousBalance = CDbl(ls_PreviousBalance)
        Catch ex As Exception
            ff_CalculatePreviousBalance = 0
        End Try
    End Function

    '****************************************************************
    '1:Calculate The Adjustment Amount (in Project Billing Module)
    '****************************************************************
    Private Shared Function ff_SetAdjustmentTotals(ByRef objinv As Invoice, ByVal pProjectID As String, ByVal pAdjustmentType As String, ByVal pAdjustmentBy As String, ByVal pAdjustmentValue As Double) As Double

        Dim ls_AdjustAmt As String
        Dim rsSQL As SQLNative

        Try
            rsSQL = New SQLNative
            'Get Adjustment Amount
            strSQL = "SELECT adjustment_amount " & _
                    "FROM project_bill pb " & _
                    "WHERE pb.ol_client_id = 1 AND pb.project_id = '{" & Replace(pProjectID, "'", "''") & "}' "
            ls_AdjustAmt = CStr(rsSQL.ExecuteScalar(strSQL))

            If Not IsNumeric(ls_AdjustAmt) Then
                ls_AdjustAmt = 0
            End If

            If objinv.cap_amount > 0 And objinv.no_cap_amount > 0 Then
                objinv.clc_total_adjustments = objinv.clc_total_adjustments / 2
            End If

            ff_SetAdjustmentTotals = CDbl(ls_AdjustAmt)

        Catch ex As Exception
            ff_SetAdjustmentTotals = 0
        End Try
    End Function

    '****************************************************************
    'To calculate Due Date with invoice date 
    ' and payment terms code
    '****************************************************************
    Private Shared Function ff_CalcDueDate(ByRef objinv As Invoice) As DateTime
        Dim ls_PaymentTerms As String
        Dim rsSQL As SQLNative
        Dim sSQL As String

        Try
            rsSQL = New SQLNative
            'Get Payment Terms Code
            sSQL = "SELECT description from project_bill pb inner join value_lists_values vlv on pb.payment_terms = vlv.vl_values_id WHERE project_id = '{" & objinv.project_id.ToString & "}' "
            ls_PaymentTerms = CStr(rsSQL.ExecuteScalar(sSQL))

            If Not IsNumeric(ls_PaymentTerms) Then
                ls_PaymentTerms = 30
            End If
            Return DateAdd(DateInterval.Day, CInt(ls_PaymentTerms), DateTime.Parse(objinv.invoice_date))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    '*** Calculate Time Taxes, Expenses Taxes, Fixed Fee Taxes
    Private Shared Function ff_AllTaxCalcs(ByRef objinv As Invoice) As Boolean

        Try
            'Calc Tax Totals
            objinv.tax_amount1 = objinv.timeTax1 + objinv.expenseTax1 + CDbl(objinv.fixedFeeTax1)
            objinv.tax_amount2 = objinv.timeTax2 + objinv.expenseTax2 + CDbl(objinv.fixedFeeTax2)
            objinv.taxTotal = objinv.tax_amount1 + objinv.tax_amount2
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    '******************************************************************************************
    ' FUNCTION:     ff_AllPaymentCalcs()
    '
    ' Description:  The function does all the payment calcs of each invoice. Data manupulted
    '               is then used to print Crystal Report for the invoice.
    'Modified:	06/18/04	Added Input Paramerter: pShowRetainer
    '*********************************************************************************************
    Private Shared Function ff_AllPaymentCalcs(ByVal pProjectID As String, ByRef objinv As Invoice, ByVal pShowRetainer As Boolean) As Boolean

        Dim ls_Value1 As String
        Dim oRs As SqlDataReader
        Dim rsSQL As SQLNative

        Try
            '****************************
            'See if Client made a payment
            rsSQL = New SQLNative
            strSQL = "SELECT SUM(TI.amount) FROM [transaction_items] TI WHERE TI.ol_client_id = 1 AND TI.project_id = '{" & Replace(pProjectID, "'", "''") & "}' AND TI.flag_payment = 1 AND TI.invoice_id_on IS NULL"

            ls_Value1 = CStr(rsSQL.ExecuteScalar(strSQL))
            If Not IsNumeric(ls_Value1) Then
                ls_Value1 = 0
            End If
            objinv.payment_received = CDbl(ls_Value1)

            ls_Value1 = 0
            strSQL = "SELECT SUM(TI.amount) FROM [transaction_table] T INNER JOIN [transaction_items] TI ON T.trans_id = TI.trans_id WHERE T.ol_client_id = 1 AND T.project_id = '{" & Replace(pProjectID, "'", "''") & "}' AND T.flag_payment_to_retainer = 1 AND TI.invoice_id_on IS NULL"

            ls_Value1 = CStr(rsSQL.ExecuteScalar(strSQL))
            If Not IsNumeric(ls_Value1) Then
                ls_Value1 = 0
            End If
            objinv.retainer_payment_to = CDbl(ls_Value1)

            ls_Value1 = 0
            'Add a flag to check if it is billed to client already
            'Improper Calculation with Retainer From and showing on invoice. Add condition of invoice_id_on is null
            strSQL = "SELECT SUM(retainerFrom) as retainerFrom, SUM(retainerFromForInvoice) as retainerFromForInvoice " & _
                "FROM(SELECT CASE WHEN invoice_id IS NOT NULL THEN ISNULL(T.amount,0) ELSE 0 END As retainerFrom, CASE WHEN invoice_id IS NULL THEN ISNULL(T.amount, 0)" & _
             " ELSE 0 END As retainerFromForInvoice, invoice_id, TI.transaction_item_id FROM [transaction_items] TI INNER JOIN [transaction_table] T ON T.trans_id = TI.trans_id WHERE" & _
             " T.ol_client_id = 1 AND T.project_id = '{" & Replace(pProjectID, "'", "''") & "}' AND T.flag_payment_from_retainer = 1 AND TI.invoice_id_on IS NULL) TRANS"

            oRs = rsSQL.ExecuteSqlReader(strSQL)

            If oRs.HasRows Then
                oRs.Read()
                If Not IsNumeric(oRs("retainerFrom") & "") = True Then
                    objinv.retainer_payment_from = 0
                Else
                    objinv.retainer_payment_from = oRs("retainerFrom")
                End If
                If Not IsNumeric(oRs("retainerFromForInvoice") & "") = True Then
                    objinv.retainerFromForInvoice = 0
                Else
                    objinv.retainerFromForInvoice = oRs("retainerFromForInvoice")
                End If
            End If

            'Modified:	06/18/04
            'Added:		Parameter	pShowRetainer
            '***************************************************
            'Consider the retainer payment whethar it appears on 
            'current invoice or next invoice
            'if boolean pShowRetainer = 1 it always appears on 
            'invoice otherwise the invoice_id_on update script set the value
            'and forget the payment from retainer
            '****************************************************
            If pShowRetainer = True Then
                objinv.payment_received += objinv.retainer_payment_from
            Else
                objinv.payment_received += objinv.retainerFromForInvoice
            End If

            oRs.Close()

            'Refunded payments back to client should decrement money to payment
            strSQL = "SELECT SUM(T.amount) FROM [transaction_table] T INNER JOIN [transaction_items] TI ON T.trans_id = TI.trans_id WHERE T.ol_client_id = 1 AND T.project_id = '{" & Replace(pProjectID, "'", "''") & "}' AND T.flag_refund_retainer = 1 AND TI.invoice_id_on IS null"

            ls_Value1 = CStr(rsSQL.ExecuteScalar(strSQL))
            If Not IsNumeric(ls_Value1) Then
                ls_Value1 = 0
            End If

            objinv.retainer_refund = CDbl(ls_Value1)

            ls_Value1 = 0

            strSQL = "SELECT SUM (CASE WHEN T.trans_type = 'Retainer' AND T.flag_retainer_payment_to = 1 THEN T.amount WHEN T.trans_type = 'Retainer' AND (T.flag_retainer_payment_to IS NULL OR T.flag_retainer_payment_to = 0) THEN T.amount * -1 ELSE NULL END) AS 'Retainer' FROM transaction_items t WHERE t.ol_client_id = 1 AND t.project_id = '{" & Replace(pProjectID, "'", "''") & "}'"

            ls_Value1 = CStr(rsSQL.ExecuteScalar(strSQL))
            If Not IsNumeric(ls_Value1) Then
                ls_Value1 = 0
            End If

            objinv.retainer_balance = CDbl(ls_Value1)

            'Credit & Adjustmnet
            ls_Value1 = 0

            'Improper Calculation with creditsForInvoice and showing on invoice. Add condition of invoice_id_on is null
            strSQL = "SELECT SUM(credits) as credits, SUM(creditsForInvoice) as creditsForInvoice " & _
                "FROM(SELECT CASE WHEN invoice_id IS NOT NULL THEN ISNULL(T.amount,0) ELSE 0 END As credits, CASE WHEN invoice_id IS NULL THEN ISNULL(T.amount, 0)" & _
                " ELSE 0 END As creditsForInvoice, invoice_id, TI.transaction_item_id FROM [transaction_items] TI INNER JOIN [transaction_table] T ON T.trans_id = TI.trans_id WHERE" & _
                " T.ol_client_id = 1 AND T.project_id = '{" & Replace(pProjectID, "'", "''") & "}' AND T.flag_credit = 1 AND TI.invoice_id_on IS NULL) TRANS"

            oRs = rsSQL.ExecuteSqlReader(strSQL)
            If oRs.HasRows Then
                oRs.Read()
                If Not IsNumeric(oRs("credits") & "") = True Then
                    objinv.credit_payment = 0
                Else
                    objinv.credit_payment = oRs("credits")
                End If
                If Not IsNumeric(oRs("creditsForInvoice") & "") = True Then
                    objinv.creditsForInvoice = 0
                Else
                    objinv.creditsForInvoice = oRs("creditsForInvoice")
                End If
            End If

            oRs.Close()

            strSQL = "SELECT SUM(TI.amount) FROM [transaction_items] TI WHERE TI.ol_client_id = 1 AND TI.project_id = '{" & Replace(pProjectID, "'", "''") & "}' AND TI.flag_refund = 1 AND TI.invoice_id_on IS null "

            ls_Value1 = CStr(rsSQL.ExecuteScalar(strSQL))
            If Not IsNumeric(ls_Value1) Then
                ls_Value1 = 0
            End If

            objinv.refund_amount = CDbl(ls_Value1)

            ls_Value1 = 0

            ff_AllPaymentCalcs = True
        Catch ex As Exception
            Return False
        End Try
    End Function

    '******************************************************************
    ' FUNCTION:     fp_NoChargeCalcs()
    '
    'When no charge was clickced for the invoice
    '                   Tax and Reimbursable charges get set to zero
    '******************************************************************
    Private Shared Function fp_NoChargeCalcs(ByVal pProjectID As String) As Boolean
        Dim rsSQL As SQLNative

        Try
            rsSQL = New SQLNative
            strSQL = "UPDATE time_expense SET invoiced_amount = 0 "
            strSQL += "WHERE project_id = '{" + Replace(pProjectID, "'", "''") + "}' " & " AND completion_image = '" & HttpContext.Current.Session("IMAGE_PATH") & "slip_draft.png' AND "
            'Added reimbursable condition
            strSQL += "(flag_reimbursable = 1 OR charge_status_id = 0)"

            rsSQL.ExecuteSql(strSQL, False)

            fp_NoChargeCalcs = True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Sub fp_ApplyTax(ByVal ls_ProjectID As String, ByRef objInv As Invoice)

        Dim rsSQL As SQLNative
        Dim oRs As SqlDataReader = Nothing

        Try
            rsSQL = New sqlnative
            'Get Tax 1 and Tax 2 based on project ID for Time
            strSQL = "SELECT SUM(ISNULL(time_expense.invoiced_amount, 0)) AS Amt, " & _
                    "CASE WHEN time_expense.flag_tax1 <> 0 then SUM(time_expense.invoiced_amount * time_expense.tax1) else 0 end AS Tax1," & _
                    "CASE WHEN time_expense.flag_tax2<> 0 then SUM(time_expense.invoiced_amount * time_expense.tax2) else 0 end AS Tax2 " & _
                    "From time_expense WHERE project_id = '{" & Replace(ls_ProjectID, "'", "''") & "}' " & " AND completion_image = '" & HttpContext.Current.Session("IMAGE_PATH") & "slip_draft.png'" & _
                    "AND slip_type_id = 1 GROUP BY flag_tax1,flag_tax2"

            oRs = rsSQL.ExecuteSqlReader(strSQL)
            If oRs.HasRows Then
                objInv.timeTax1 = 0
                objInv.timeTax2 = 0
                objInv.hourlyBasicSvcTotal = 0
                While oRs.Read()
                    objInv.timeTax1 += CDbl(oRs("Tax1"))
                    objInv.timeTax2 += CDbl(oRs("Tax2"))
                    objInv.hourlyBasicSvcTotal += CDbl(oRs("Amt"))
                End While
                objInv.timeTaxTotal = objInv.timeTax1 + objInv.timeTax2
                If objInv.hourlyBasicSvcTotal > 0 Then
                    objInv.showTimeAdj = "1"
                    objInv.timeTotal = objInv.timeTotal + objInv.hourlyBasicSvcTotal
                End If
            End If
            oRs.Close()

            'Get Tax 1 and Tax 2 based on project ID for Expense
            strSQL = "SELECT SUM(ISNULL(time_expense.invoiced_amount, 0)) AS Amt, " & _
                    "CASE WHEN time_expense.flag_tax1 <> 0 then SUM(time_expense.invoiced_amount * time_expense.tax1) else 0 end AS Tax1," & _
                    "CASE WHEN time_expense.flag_tax2<> 0 then SUM(time_expense.invoiced_amount * time_expense.tax2) else 0 end AS Tax2 " & _
                    "From time_expense WHERE project_id = '{" & Replace(ls_ProjectID, "'", "''") & "}' " & " AND completion_image = '" & HttpContext.Current.Session("IMAGE_PATH") & "slip_draft.png'" & _
                    "AND slip_type_id = 2 GROUP BY flag_tax1, flag_tax2"

            oRs = rsSQL.ExecuteSqlReader(strSQL)
            If oRs.HasRows Then
                objInv.expenseTax1 = 0
                objInv.expenseTax2 = 0
                objInv.expenseTotal = 0
                While oRs.Read()
                    objInv.expenseTax1 += CDbl(oRs("Tax1"))
                    objInv.expenseTax2 += CDbl(oRs("Tax2"))
                    objInv.expenseTotal += CDbl(oRs("Amt"))
                End While
                objInv.expense_tax_percent = objInv.expenseTax1 + objInv.expenseTax2
                If objInv.expense_amount > 0 Then
                    objInv.expenseTotal = objInv.expenseTotal + objInv.expense_amount
                End If
            End If

            oRs.Close()
        Catch ex As Exception
            If oRs IsNot Nothing AndAlso Not oRs.IsClosed Then
                oRs.Close()
            End If
            Throw
        End Try
    End Sub

    Public Shared Sub applyHourlyBasicSvcCap(ByVal ol_client_id As Integer, ByVal pProjectID As String, ByVal objinv As Invoice)

        Dim sSQL As String

        Dim dtPhaseHourly As New DataTable
        Dim dtTimeExp As New DataTable
        Dim capHourly As Boolean
        Dim iTotalPhase As Double
        Dim invAmt As Double
        Dim invAmtTotal As Double
        Dim phase_id As System.Guid
        Dim appliedAmount As Double
        Dim objTexp As Time_Expense
        Dim list As ArrayList

        sSQL = "SELECT PP.project_phase_id, MAX(COALESCE(PP.budget_fees_hourly,0)), SUM(COALESCE(IL.amount,0)) FROM project_phase PP LEFT JOIN invoice_lineitems IL ON PP.project_phase_id = IL.project_phase_id WHERE PP.ol_client_id = " & ol_client_id & " AND PP.project_id = '{" & Replace(pProjectID, "'", "''") & "}' AND PP.flag_hourly_cap = 1 GROUP BY PP.project_phase_id"

        dtPhaseHourly = mdlData.gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sSQL)

        sSQL = "SELECT time_expense_id, phase_id, invoiced_amount from time_expense where time_expense_id IN (" & objinv.hourlyBasicSvcSQLQuery & ")"

        dtTimeExp = mdlData.gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sSQL)

        If dtPhaseHourly IsNot Nothing Then
            If dtPhaseHourly.Rows.Count > 0 Then
                Dim i As Integer
                For i = 0 To dtPhaseHourly.Rows.Count - 1
                    iTotalPhase = dtPhaseHourly.Rows(i)(1)
                    phase_id = dtPhaseHourly.Rows(i)(0)
                    invAmt = dtPhaseHourly.Rows(i)(2)
                    appliedAmount = 0
                    If invAmt >= iTotalPhase Then
                        capHourly = True
                    Else
                        capHourly = False
                    End If
                    Dim y As Integer
                    For y = 0 To dtTimeExp.Rows.Count - 1
                        list = New ArrayList
                        If CType(dtTimeExp.Rows(y)("phase_id"), Guid) = phase_id Then
                            objTexp = New Time_Expense
                            If capHourly = True Then
                                objTexp.invoiced_amount = 0
                                list.Add("invoiced_amount")
                            Else
                                If iTotalPhase - invAmt - appliedAmount - dtTimeExp.Rows(y)("invoiced_amount") < 0 Then
                                    invAmtTotal = iTotalPhase - invAmt - appliedAmount
                                    objTexp.invoiced_amount = invAmtTotal
                                    list.Add("invoiced_amount")
                                    capHourly = True
                                End If
                                appliedAmount += dtTimeExp.Rows(y)("invoiced_amount")
                            End If
                            objTexp.time_expense_id = dtTimeExp.Rows(y)("time_expense_id")
                            list.Add("time_expense_id")
                            objTexp.ParamList = list
                            objTexp.CreateUpdateTimeExpense(True, False)
                            objTexp = Nothing
                        End If
                    Next
                Next
            End If
        End If
    End Sub

    Public Shared Sub applyTotalTimeCap(ByVal ol_client_id As Integer, ByVal pProjectID As String, ByVal objinv As Invoice)

        Dim sSQL As String
        Dim sUpdateSQL As String

        Dim dtPhaseHourly As New DataTable
        Dim dtTimeExp As New DataTable
        Dim capHourly As Boolean
        Dim invAmtTotal As Double
        Dim appliedAmount As Double

        Dim rsData As SQLNative
        rsData = New SQLNative
        sSQL = "SELECT SUM(TE.invoiced_amount) As invoiced_amount FROM time_expense TE WHERE TE.ol_client_id = " & ol_client_id & " AND TE.project_id = '{" & Replace(pProjectID, "'", "''") & "}' AND TE.slip_type_id = 1 AND TE.completion_image LIKE '%billed%' AND TE.job_code_id NOT IN (SELECT pjc.project_job_code_id FROM project_job_code pjc WHERE pjc.project_id = TE.project_id AND (pjc.flag_cap IS NULL OR pjc.flag_cap = 0))"

        dtPhaseHourly = rsData.ExecuteSqlDatatable(sSQL)

        sSQL = _
             "SELECT time_expense_id, invoiced_amount from time_expense TE INNER JOIN project_phase PP ON TE.phase_id=PP.project_phase_id where time_expense_id IN (" & objinv.hourlyBasicSvcSQLQuery & ") ORDER BY flag_hourly_cap DESC, invoiced_amount"

        dtTimeExp = rsData.ExecuteSqlDatatable(sSQL)
        iTotal = 0
        If dtPhaseHourly IsNot Nothing AndAlso dtPhaseHourly.Rows.Count > 0 AndAlso dtPhaseHourly.Rows(0)(0) & "" <> String.Empty Then
            iTotal = dtPhaseHourly.Rows(0)(0)
        End If
        If iTotal >= objinv.capAmount Then
            capHourly = True
        Else
            capHourly = False
        End If
        Dim y As Integer 
        For y = 0 To dtTimeExp.Rows.Count - 1
            sUpdateSQL = "UPDATE time_expense SET invoiced_amount = " 
            appliedAmount = appliedAmount + dtTimeExp.Rows(y)("invoiced_amount")
            If capHourly Then
                sUpdateSQL += "0"
            Else

                If objinv.capAmount - iTotal - appliedAmount <= 0 Then
                    invAmtTotal = dtTimeExp.Rows(y)("invoiced_amount")
                    sUpdateSQL &= dtTimeExp.Rows(y)("invoiced_amount") - (iTotal + appliedAmount - objinv.capAmount)
                    capHourly = True
                Else
                    sUpdateSQL = ""
                End If
            End If

            If sUpdateSQL <> "" Then
                sUpdateSQL += " WHERE time_expense_id = '" & dtTimeExp.Rows(y)("time_expense_id").ToString & "'"

                rsData.ExecuteSql(sUpdateSQL, False)
            End If
        Next

        iTotal = 0
    End Sub

End Class
