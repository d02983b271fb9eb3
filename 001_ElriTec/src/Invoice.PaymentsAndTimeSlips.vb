Imports System.Data.SqlClient
Imports System.Web

Partial Public Class Invoice

    ''From calculateRetainer_from
    Private Shared Function calculateRetainer_from(ByRef objinv As Invoice)
        Dim sSQL As String
        Dim dt As New DataTable
        Dim i As Integer

        objinv.retainerFrom = 0
        objinv.retainerFromForInvoice = 0

        ''FIX 2 X 100: Detect and select all transactions from retainer on the current client AND project.
        sSQL = "SELECT TI.transaction_item_id, invoice_id, TI.amount" & _
            " FROM [transaction_items] TI" & _
            " INNER JOIN [transaction_table] T ON T.trans_id = TI.trans_id" & _
            " WHERE T.ol_client_id = " & objinv.ol_client_id & _
            " AND T.project_id = '{" & objinv.project_id.ToString & "}'" & _
            " AND T.flag_payment_from_retainer = 1 AND TI.invoice_id_on IS NULL"

        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sSQL)

        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            For i = 0 To dt.Rows.Count - 1 Step 1
                If dt.Rows(i).Item("invoice_id").ToString <> String.Empty Then
                    objinv.retainerFrom += (dt.Rows(i).Item("amount") * -1)
                Else
                    objinv.retainerFromForInvoice += (dt.Rows(i).Item("amount") * -1)

                    If objinv.showRetainer = "hide" Then
                        'Inverted signal for Transaction==Payment.
                        objinv.payments += (dt.Rows(i).Item("amount") * -1)
                    Else
                        objinv.payments += objinv.retainerFrom
                    End If
                End If
            Next
        Else
            objinv.retainerFrom = 0
            objinv.retainerFromForInvoice = 0
        End If

        Return True
    End Function

    ''From calculateRetainer_to
    Private Shared Function calculateRetainer_to(ByRef objinv As Invoice)
        Dim sSQL As String
        Dim sReturn As String

        sSQL = "SELECT SUM(TI.amount)" & _
            " FROM [transaction_table] T" & _
            " INNER JOIN [transaction_items] TI ON T.trans_id = TI.trans_id" & _
            " WHERE T.ol_client_id = " & objinv.ol_client_id & _
            " AND TI.project_id = '{" & objinv.project_id.ToString & "}'" & _
            " AND (T.flag_payment_to_retainer = 1 OR ISNULL(T.flag_payment_from_retainer,0) = 3)  AND TI.invoice_id_on IS NULL;"

        sReturn = gf_ExecuteQueryScalar(sSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

        If IsNumeric(sReturn) = False Then
            sReturn = 0
        End If

        objinv.retainerTo = sReturn

        Return True
    End Function

    ''From calculatePayments
    Private Shared Function calculatePayments(ByRef objinv As Invoice) As Double
        Dim sSQL As String

        sSQL = "SELECT SUM(TI.amount)" & _
        " FROM [transaction_items] TI" & _
        " WHERE TI.ol_client_id = " & objinv.ol_client_id & _
        " AND TI.project_id = '{" & objinv.project_id.ToString & "}'" & _
        " AND TI.flag_payment = 1 AND TI.invoice_id_on IS NULL"

        Dim sReturn As String

        sReturn = gf_ExecuteQueryScalar(sSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

        If IsNumeric(sReturn) = False Then
            sReturn = 0
        End If

        'Invert signal for now-changed transactions objects
        If sReturn > 0 Then
            sReturn = sReturn * -1
        End If

        objinv.payments = sReturn
        Return -1

    End Function

    ''From getPastDueInterest()
    Private Shared Function calculatePastDueInterest(ByRef objinv As Invoice) As Double
        Dim dPastDueInterest As Double
        Dim currentInvoiceDate, CurrentBalanceDueDate As Date
        Dim dDiff As Short
        Dim dSimpleInterest As Double
        Dim dCompoundTotal As Double
        Dim ifUnpaidInvoices As Boolean
        Dim dInvoiceBalance As Double
        Dim dInterestTotal As Double
        Dim sReturn As String
        Dim dCompoundinterest As Double
        Dim dYearFraction As Double
        Dim dCompoundMultiplier As Double

        Try

            '1. Fetchs the interestTerms && interestRate && compoundInterest flag.
            sReturn = "SELECT description FROM value_lists_values WHERE vl_values_id = (SELECT TOP 1 interest_terms FROM project_bill WHERE project_id = '" & HttpContext.Current.Session("pid").ToString.Replace("'", "''") & "')"
            sReturn = gf_ExecuteQueryScalar(sReturn, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

            If IsNumeric(sReturn) Then
                objinv.interestTerms = sReturn
            Else
                objinv.interestTerms = 0
            End If

            sReturn = "SELECT TOP 1 interest_rate FROM project_bill WHERE project_id = '" & HttpContext.Current.Session("pid").ToString.Replace("'", "''") & "'"
            sReturn = gf_ExecuteQueryScalar(sReturn, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

            If IsNumeric(sReturn) Then
                objinv.interestRate = sReturn
            Else
                objinv.interestRate = 0
            End If

            sReturn = "SELECT TOP 1 flag_compound_interest FROM project_bill WHERE project_id = '" & HttpContext.Current.Session("pid").ToString.Replace("'", "''") & "'"
            sReturn = gf_ExecuteQueryScalar(sReturn, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

            If IsNumeric(sReturn) Then
                objinv.compoundInterest = sReturn
            End If

        Catch ex As Exception
            dPastDueInterest = 0
            Return dPastDueInterest
        End Try

        '2.1 Fetchs all unpaid invoices
        ifUnpaidInvoices = getUnpaidInvoices(objinv)

        dSimpleInterest = 0

        '1. Fix 1 X 100: Recalculate every previous unpaid invoice accordingly to the new cycle based on the balance due date.
        CurrentBalanceDueDate = getLastInvoiceDate(objinv)

        If ifUnpaidInvoices Then

            '3. Calculate Past Interest for current invoice
            Dim dt As DataTable = objinv.dtUnpaidInvs
            Dim i As Integer
            For i = 0 To dt.Rows.Count - 1

                '2.1.1 Balance due for each available invoice
                dInvoiceBalance = CDbl(dt.Rows(i).Item("invoice_amount").ToString) - CDbl(dt.Rows(i).Item("invoice_paid").ToString)

                '2.1.2
                If IsDate(dt.Rows(i).Item("invoice_date")) Then
                    currentInvoiceDate = CDate(dt.Rows(i).Item("invoice_date"))
                Else
                    currentInvoiceDate = CurrentBalanceDueDate
                End If

                dDiff = DateDiff(DateInterval.Day, currentInvoiceDate, CDate(objinv.invoice_date)) 'get the difference of days between the two dates


                ''Calculate interests for each invoice due only if there are days available
                If dDiff > 0 Then
                    dSimpleInterest = (dInvoiceBalance * (CDbl(objinv.interestRate) / 100)) / 365 * dDiff

                    ''Compound interest applies only when the flag is set.
                    If objinv.compoundInterest <> Nothing AndAlso CBool(objinv.compoundInterest) Then

                        dSimpleInterest = 0

                        ''2. Get days count between the invoice and the current one divided by days on a year
                        dYearFraction = dDiff / 365

                        ''3. Get compound interest multiplier
                        If CDbl(objinv.interestTerms) = 0 Then
                            dCompoundMultiplier = 365
                        Else
                            dCompoundMultiplier = 365 / CDbl(objinv.interestTerms)
                        End If

                        ''4. Get the interest rate divided by 100
                        dCompoundinterest = (CDbl(objinv.interestRate) / 100)

                        ''5. Apply Compound Interest Formula.
                        dCompoundinterest = dInvoiceBalance * ((dCompoundinterest / dCompoundMultiplier + 1) ^ (dCompoundMultiplier * dYearFraction))

                        ''6. Subtract the balance to keep only the interest.
                        dCompoundinterest = dCompoundinterest - dInvoiceBalance

                        dCompoundTotal += dCompoundinterest

                    End If

                    dInterestTotal += dSimpleInterest

                End If

            Next

            ''6. Save the result && send it back.
            If dInterestTotal > 0 Or dCompoundTotal > 0 Then
                dInterestTotal = dInterestTotal + dCompoundTotal
            Else
                dInterestTotal = 0
            End If
            objinv.interest = dInterestTotal
            Return -1

        End If

        Return dPastDueInterest
    End Function

    ''From getUnpaidInvoices()
    Private Shared Function getUnpaidInvoices(ByRef objinv As Invoice) As Boolean
        Dim sSQL As String
        Dim dtReturn As New DataTable

        '3. Fetch invoice_id, invoice_balance created on the selected project && client && which are not fully paid (yet)
        sSQL = "SELECT I.invoice_id, ISNULL(I.invoice_amount,0) AS invoice_amount, ISNULL(I.invoice_paid,0) AS invoice_paid, I.invoice_date" & _
            " FROM invoice I" & _
            " WHERE I.ol_client_id = " & objinv.ol_client_id & _
            " AND I.project_id = '{" & objinv.project_id.ToString & "}'" & _
            " AND (I.flag_fully_paid IS NULL OR I.flag_fully_paid = 0)" & _
            " AND DATEDIFF(DAY, ISNULL(I.remit_date, GETDATE()), @invoice_date) > @interest_terms"

        Using cmd As New SqlCommand(sSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            cmd.Parameters.Add("@invoice_date", SqlDbType.VarChar).Value = objinv.invoice_date & ""
            cmd.Parameters.Add("@interest_terms", SqlDbType.Float).Value = CDbl(objinv.interestTerms)
            Using da As New SqlDataAdapter(cmd)
                da.Fill(dtReturn)
            End Using
        End Using

        If Not dtReturn Is Nothing AndAlso dtReturn.Rows.Count > 0 Then
            objinv.dtUnpaidInvs = dtReturn
            Return True
        Else
            objinv.dtUnpaidInvs = Nothing
            Return False
        End If

    End Function

    ''From popTotal_time()
    Private Shared Function getTotal_time(ByRef objInv As Invoice)
        Dim sSQL As String
        Dim dt As New DataTable
        Dim i As Integer
        Dim dInvoicedAmount As Decimal = 0.0

        sSQL = "SELECT time_expense_id, invoiced_amount from time_expense where time_expense_id IN (" & objInv.timeSQLQuery & ")"

        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sSQL)

        If Not dt Is Nothing Then
            For i = 0 To dt.Rows.Count - 1 Step 1
                If Not IsDBNull(dt.Rows(i).Item("invoiced_amount")) Then dInvoicedAmount += dt.Rows(i).Item("invoiced_amount")
            Next
        End If

        If dInvoicedAmount > 0 Then
            objInv.showTimeAdj = "2"
            objInv.timeTotal += dInvoicedAmount
            objInv.additionalTotal = dInvoicedAmount

        End If

        If Not IsNumeric(objInv.timeTaxTotal) Then objInv.timeTaxTotal = 0
        objInv.timeTotal_withTax = objInv.timeTotal + objInv.timeTaxTotal
        Return objInv
    End Function

    ''From applyNoCharge
    Private Shared Function applyNoCharge(ByRef objinv As Invoice, Type As String, pQType As String, Optional isFixedFeeTime As Boolean = False) As Boolean
        Dim sSQL As String
        Dim SQLNative As New SQLNative
        Dim dt As New DataTable
        Dim i As Integer

        sSQL = "SELECT time_expense_id, invoiced_amount, charge_status_id, total from time_expense where time_expense_id IN "

        If Type = "Time" Then
            If pQType = "Basic" Then
                sSQL &= "(" & objinv.hourlyBasicSvcSQLQuery & ")"
            Else
                sSQL &= "(" & objinv.timeSQLQuery & ")"
            End If
        Else
            sSQL &= "(" & objinv.expenseSQLQuery & ")"
        End If

        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sSQL)

        If dt Is Nothing Then Return False

        For i = 0 To dt.Rows.Count - 1 Step 1
            sSQL = "UPDATE time_expense " & _
                "SET invoiced_amount = "

            If dt.Rows(i).Item("charge_status_id") = 0 Or isFixedFeeTime Then
                'set amt to none
                sSQL &= 0
            ElseIf IsNumeric(dt.Rows(i).Item("total") & "") Then
                'set amount
                If IsNumeric(dt.Rows(i).Item("invoiced_amount")) AndAlso dt.Rows(i).Item("invoiced_amount") > 0 Then
                    sSQL &= CDbl(dt.Rows(i).Item("invoiced_amount"))
                Else
                    If dt.Rows(i).Item("total") > 0 Then
                        sSQL &= CDbl(dt.Rows(i).Item("total"))
                    Else
                        sSQL &= 0
                    End If
                End If
            Else
                sSQL &= "invoiced_amount"
            End If

            sSQL &= " WHERE time_expense_id = '" & dt.Rows(i).Item("time_expense_id").ToString & "'"

            SQLNative.ExecuteSql(sSQL, False)
        Next

        Return True
    End Function

    ''From getUnbilledTimeSlips_pInvoice.
    Public Shared Sub getUnbilledTimeSlips(pProjectID As String, objinv As Invoice, ol_client_id As Integer, pSlipsReqApproval As Boolean, Optional pAdditOnly As Boolean = True)
        Dim dt As New DataTable
        Dim sSQL As String

        If objinv.invoice_method = "Hourly Rate" Or objinv.invoice_method = "Multiple of DSE/DPE" Or pAdditOnly Then
            sSQL = "SELECT TE.time_expense_id" & _
                        " FROM time_expense TE, [user_table] U, contact C" & _
                        " WHERE TE.ol_client_id = " & ol_client_id & _
                        " AND TE.project_id = '{" & Replace(pProjectID, "'", "''") & "}'" & _
                        " AND (TE.completion_image LIKE '%slip_complete%' OR TE.completion_image LIKE '%slip_approved%' OR TE.completion_image LIKE '%nocharge%')  AND (TE.charge_status_id <> -1 AND TE.charge_status_id IS NOT NULL) AND TE.slip_type_id = 1 " & _
                        " AND U.contact_id = C.contact_id" & _
                        " AND TE.user_id = U.user_id AND TE.job_code_id IN (" & _
                        "SELECT j.project_job_code_id FROM project_job_code j WHERE j.ol_client_id = " & ol_client_id & " AND j.project_id = '{" & Replace(pProjectID, "'", "''") & "}' AND (j.flag_cap = 0 OR j.flag_cap IS NULL))"
        Else
            sSQL = "SELECT TE.time_expense_id" & _
                " FROM time_expense TE" & _
                " WHERE TE.ol_client_id = " & ol_client_id & _
                " AND TE.project_id = '{" & Replace(pProjectID, "'", "''") & "}'" & _
                " AND (TE.completion_image LIKE '%slip_draft%' OR TE.completion_image LIKE '%slip_approved%')  AND (TE.charge_status_id <> -1 AND TE.charge_status_id IS NOT NULL) AND TE.slip_type_id = 1 " & _
                " AND TE.job_code_id IN (SELECT DISTINCT PJC.project_job_code_id  FROM project_job_code PJC WHERE PJC.project_id = '{" & Replace(pProjectID, "'", "''") & "}' AND PJC.ol_client_id = " & ol_client_id & " AND (PJC.flag_cap = 0 OR PJC.flag_cap IS NULL)) " & _
                "AND TE.phase_id NOT IN (SELECT DISTINCT PP.project_phase_id FROM project_phase PP WHERE PP.project_id = '{" & Replace(pProjectID, "'", "''") & "}' AND PP.ol_client_id = " & ol_client_id & " AND PP.flag_hourly_fee = 1) "
        End If

        '.. Slips
        If pSlipsReqApproval Then
            sSQL &= " AND TE.flag_approved = 1 "
        End If

        If objinv.cutOffStart <> "" And objinv.cutOffEnd <> "" Then
            sSQL &= " AND TE.slip_date <= '" & Replace(objinv.cutOffEnd, "'", "''") & "' AND TE.slip_date >= '" & Replace(objinv.cutOffStart, "'", "''") & "'"
        Else
            sSQL &= " AND TE.slip_date <= '" & Replace(objinv.cutOffEnd, "'", "''") & "'"
        End If

        sSQL &= " ORDER BY TE.slip_date ASC "

        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sSQL)

        objinv.timeSQLQuery = ""
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            For Each row As DataRow In dt.Rows
                objinv.timeSQLQuery &= "'"
                objinv.timeSQLQuery &= row.Item(0).ToString
                objinv.timeSQLQuery &= "'"
                objinv.timeSQLQuery &= ", "
            Next
        End If

        If objinv.timeSQLQuery <> "" Then
            objinv.timeSQLQuery = objinv.timeSQLQuery.Remove(objinv.timeSQLQuery.LastIndexOf(","))
        End If

    End Sub

    ''From calculateHourlyBasicSvcTax
    Private Shared Function calculateHourlyBasicSvcTax(ByRef objinv As Invoice, ls_AdjustmentType As String, ls_AdjustmentBy As String, ByVal ld_AdjustmentValue As Double)

        Dim sSQL As String
        Dim SQLNative As New SQLNative
        Dim dt As New DataSet
        Dim ld_InvoicedAmount, ld_tax1, ld_tax1Ac As Double
        Dim ld_tax2, ld_tax2Ac, ld_adjust As Double
        Dim i As Integer

        sSQL = "SELECT time_expense_id, isnull(invoiced_amount,0) as invoiced_amount, slip_type_id, isnull(tax1,0) as tax1, isnull(tax2,0) as tax2, isnull(markup,0) as markup from time_expense where time_expense_id IN (" & objinv.hourlyBasicSvcSQLQuery & ")"
        dt = SQLNative.ExecuteSqlDataSet(sSQL)

        '.. modifies the invoiced_amount in the data row
        For i = 0 To dt.Tables(0).Rows.Count - 1 Step 1
            applyTax(dt.Tables(0).Rows(i), objinv)
            ld_tax1 = objinv.tax1
            ld_tax2 = objinv.tax2
            If CDbl(ls_AdjustmentType) = 1 Then
                If CDbl(ls_AdjustmentBy) = 0 Then
                    ld_adjust += dt.Tables(0).Rows(0).Item("invoiced_amount") * ld_AdjustmentValue
                Else
                    ld_adjust += ld_AdjustmentValue
                End If
                ld_InvoicedAmount = dt.Tables(0).Rows(0).Item("invoiced_amount") + ld_adjust
                ld_tax1Ac += ld_tax1
                ld_tax2Ac += ld_tax2
            Else
                ld_tax1Ac += ld_tax1
                ld_tax2Ac += ld_tax2
            End If
        Next

        ''.. Totals
        objinv.hourlyBasicSvcTax1 += ld_tax1Ac
        objinv.hourlyBasicSvcTax2 += ld_tax2Ac
        objinv.hourlyBasicSvcTotal_withTax = objinv.hourlyBasicSvcTotal + objinv.hourlyBasicSvcTax1 + objinv.hourlyBasicSvcTax2
        Return True
    End Function

    Private Shared Function applyTax(ByVal pRow As DataRow, ByRef objinv As Invoice) As Boolean

        '.. calc the tax
        objinv.tax1 = 0
        objinv.tax2 = 0
        If pRow.Item("slip_type_id") = 1 Then
            iTotal = pRow.Item("invoiced_amount")
        Else
            iTotal = pRow.Item("invoiced_amount") + pRow.Item("markup")
        End If

        If pRow.Item("tax1") > 0 Then
            objinv.tax1 = iTotal * pRow.Item("tax1")
        End If
        If pRow.Item("tax2") > 0 Then
            objinv.tax2 = iTotal * pRow.Item("tax2")
        End If

        Return True

    End Function

    Private Shared Function applyTax_time(ByRef objinv As Invoice, pQType As String) As Boolean
        Dim sSQL As String
        Dim dt As New DataTable
        Dim ld_tax1, ld_tax2, ld_totaltax1, ld_totaltax2 As Double
        Dim i As Integer

        sSQL = "SELECT time_expense_id, tax1, tax2, flag_tax1, flag_tax2, invoiced_amount from time_expense where time_expense_id IN "

        If pQType = "Basic" Then
            sSQL &= "(" & objinv.hourlyBasicSvcSQLQuery & ")"
        Else
            sSQL &= "(" & objinv.timeSQLQuery & ")"
        End If
        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sSQL)

        If dt Is Nothing Then Return True

        For i = 0 To dt.Rows.Count - 1 Step 1
            If IsNumeric(dt.Rows(i).Item("invoiced_amount")) AndAlso dt.Rows(i).Item("invoiced_amount") > 0 Then
                If Not IsNumeric(dt.Rows(i).Item("tax1") & "") Then dt.Rows(i).Item("tax1") = 0
                If Not IsNumeric(dt.Rows(i).Item("tax2") & "") Then dt.Rows(i).Item("tax2") = 0
                If Not IsNumeric(dt.Rows(i).Item("flag_tax1") & "") Then dt.Rows(i).Item("flag_tax1") = 0
                If Not IsNumeric(dt.Rows(i).Item("flag_tax2") & "") Then dt.Rows(i).Item("flag_tax2") = 0

                If dt.Rows(i).Item("flag_tax1") = 1 Then
                    ld_tax1 = dt.Rows(i).Item("invoiced_amount") * dt.Rows(i).Item("tax1")
                Else
                    ld_tax1 = 0
                End If
                If dt.Rows(i).Item("flag_tax2") = 1 Then
                    ld_tax2 = dt.Rows(i).Item("invoiced_amount") * dt.Rows(i).Item("tax2")
                Else
                    ld_tax2 = 0
                End If

                ld_totaltax1 += ld_tax1
                ld_totaltax2 += ld_tax2
            End If
        Next

        objinv.timeTax1 = ld_totaltax1
        objinv.timeTax2 = ld_totaltax2
        objinv.timeTaxTotal += (objinv.timeTax1 + objinv.timeTax2)

        Return True
    End Function

    Private Shared Function calculateHourlyBasicSvcTotal(ByRef objinv As Invoice) As Boolean
        Dim sSQL As String
        Dim SQLNative As New SQLNative
        Dim dt As New DataTable
        Dim i As Integer
        iTotal = 0

        sSQL = "SELECT time_expense_id, invoiced_amount from time_expense where time_expense_id IN (" & objinv.hourlyBasicSvcSQLQuery & ")"
        dt = SQLNative.ExecuteSqlDatatable(sSQL)

        For i = 0 To dt.Rows.Count - 1 Step 1
            iTotal += dt.Rows(i).Item("invoiced_amount")
        Next

        objinv.hourlyBasicSvcTotal += iTotal
        If iTotal > 0 Then
            objinv.showTimeAdj = "1"
            objinv.timeTotal += iTotal
        End If
        Return True

    End Function

End Class
