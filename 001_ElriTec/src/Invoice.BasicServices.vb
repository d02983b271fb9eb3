' Selects the time and expense slips an invoice bills, changes their billed amounts, and totals
' the project's fixed-fee phases with tax. Three selectors (getHourlyBasicSrvcs,
' getHourlyBasicSrvcs_hourly, getBasicSer_FixFee_HourlyPhases) each fill ds_HourlyBasicSvc and
' overwrite hourlyBasicSvcSQLQuery with a quoted, comma-separated id list. applyAdjustment,
' applyDseDpeRate and setDraftStatus_time_expense paste that list, or timeSQLQuery or
' expenseSQLQuery, into an IN (...) clause, so the matching list must be built before they run.
' fp_SetBillDefaults loads the shared dtBillDefaults table, and getFixedFees reads its first row
' for the tax method and rates.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports BQ.TimeLock
Imports Microsoft.VisualBasic
Imports System.Web
Imports ElriTec.Time_Expense
Imports ElriTec.Invoice

Partial Public Class Invoice

#Region "Properites"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, for example
    ''' O'Neil becomes O''Neil; Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return String.Empty
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Parses the trimmed text as a Long using invariant culture and writes it back as plain
    ''' digits, so " +42 " becomes "42". Non-integer or out-of-range text throws before any SQL is
    ''' built, and so does Nothing, because Trim is called on it.
    ''' </summary>
    Private Shared Function SqlNumber(ByVal value As String) As String
        Return Long.Parse(value.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Applying Adjustment for Hourly Basic Service Phase
    ''' </summary>
    ''' <param name="objinv">Object Invoice</param>
    ''' <param name="Type">Type means expense or time</param>
    ''' <remarks></remarks>
    Public Shared Sub applyAdjustment(ByVal objinv As Invoice, ByVal Type As String, ByVal pQType As String)
        Try
            Dim dt As New DataTable
            Dim adjustment As Decimal

            Dim oTE As New Time_Expense
            Dim applayTo As New ArrayList

            ' Adjusts only when adjustmentMethod is 1 and the value is nonzero; otherwise no slip
            ' or total changes.
            If objinv.adjustmentMethod = 1 And objinv.adjustmentValue <> 0 Then

                ' Reads each selected slip's current amount. pQType only matters for "Time"; any
                ' other Type uses the expense id list.
                strSQL = "SELECT time_expense_id, ISNULL(invoiced_amount, 0) AS invoiced_amount FROM time_expense WHERE time_expense_id IN "
                If Type = "Time" Then
                    If pQType = "Basic" Then
                        strSQL &= "(" & objinv.hourlyBasicSvcSQLQuery & ")"
                    Else
                        strSQL &= "(" & objinv.timeSQLQuery & ")"
                    End If
                Else
                    strSQL &= "(" & objinv.expenseSQLQuery & ")"
                End If

                ' The connection comes from the session key "cnGlobal", so this needs a live web
                ' request with that session entry set.
                Dim cn As SqlConnection = CType(HttpContext.Current.Session("cnGlobal"), SqlConnection)
                dt = gf_GetDataTable2(cn, strSQL)

                If dt Is Nothing Then
                    Exit Sub
                End If

                For i As Integer = 0 To dt.Rows.Count - 1
                    ' With "%" the adjustment scales each slip: an amount of 200 with a value of
                    ' 10 gives 20, so 220 is written. Any other adjustmentBy adds the same flat
                    ' value to every slip, so a value of 15 adds 15 to each one.
                    If objinv.adjustmentBy = "%" Then
                        adjustment = CDec(dt.Rows(i).Item("invoiced_amount") * objinv.adjustmentValue / 100)
                    Else
                        adjustment = CDec(objinv.adjustmentValue)
                    End If

                    ' Slips billed at zero are skipped, so a flat adjustment never gives them an
                    ' amount and they add nothing to the running totals.
                    If CDec(dt.Rows(i).Item("invoiced_amount")) = 0 Then
                        Continue For
                    End If
                    oTE.invoiced_amount = dt.Rows(i).Item("invoiced_amount") + adjustment
                    ' The same oTE object and the same applayTo list are reused for every row. The
                    ' field names go in as ParamList before CreateUpdateTimeExpense writes the
                    ' row.
                    applayTo.Add("invoiced_amount")
                    oTE.time_expense_id = dt.Rows(i).Item("time_expense_id")
                    applayTo.Add("time_expense_id")

                    oTE.ParamList = applayTo
                    oTE.CreateUpdateTimeExpense(True, False)

                    ' These invoice totals are added to, never reset here. Two Basic time slips
                    ' adjusted by 20 and 15 raise both slipAdjustmentBasic and slipAdjustment by
                    ' 35, and a second call adds again.
                    If Type = "Time" Then
                        If pQType = "Basic" Then
                            objinv.slipAdjustmentBasic += adjustment
                        Else
                            objinv.slipAdjustmentAdditional += adjustment
                        End If
                        objinv.slipAdjustment += adjustment
                    Else
                        objinv.expenseAdjustment += adjustment
                    End If
                Next

            End If
        Catch ex As Exception
            ' Rethrows the same exception, so the caller sees the original stack.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds invoiced_amount for the selected slips as salary × dpesMult × hours. For example, a
    ''' salary of 40, a multiplier of 2.5 and 3 hours give 300. The inner join leaves slips whose
    ''' user has no user_hr row unchanged.
    ''' </summary>
    Public Shared Sub applyDseDpeRate(ByVal objInv As Invoice, qType As String)
        Try
            Dim db As New SQLNative
            ' "DSE" uses dse_salary; any other dpesType falls through to dpe_salary.
            If objInv.dpesType = "DSE" Then
                strSQL = "Update T set T.invoiced_amount = U.dse_salary * " & objInv.dpesMult.ToString() & " * hours From time_expense T Inner Join user_hr U on U.user_id=T.user_id "
            Else
                strSQL = "Update T set T.invoiced_amount = U.dpe_salary * " & objInv.dpesMult.ToString() & " * hours From time_expense T Inner Join user_hr U on U.user_id=T.user_id "
            End If
            ' The project id is braced to match how project_id is compared elsewhere in this
            ' class. qType "Basic" and "Time" choose the time lists, and any other value chooses
            ' the expense list.
            strSQL &= "WHERE project_id = '{" & objInv.project_id.ToString & "}'  AND time_expense_id IN ("
            If qType = "Basic" Then
                strSQL += objInv.hourlyBasicSvcSQLQuery
            ElseIf qType = "Time" Then
                strSQL += objInv.timeSQLQuery
            Else
                strSQL += objInv.expenseSQLQuery
            End If
            strSQL += ")"
            db.ExecuteSql(strSQL, False)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Fills dtBillDefaults, which holds one table per thread, so the last call on the thread
    ''' wins. getFixedFees reads Rows(0) of it, so this must run first for the same project.
    ''' </summary>
    Public Shared Sub fp_SetBillDefaults(ByVal ls_ProjectID As String, ByVal ol_client_id As String)
        ' On an empty or non-numeric client id, SqlNumber throws here, and the exception reaches
        ' the caller because this method has no handler.
        Dim db As New SQLNative

        Dim lsSQL As String
        lsSQL = "SELECT pb.invoice_method, pb.flag_cap, pb.hourly_cap_amount, pb.payment_terms, pb.invoice_summarize_by, pb.flag_compound_interest, "
        lsSQL = lsSQL & "pb.interest_terms, pb.interest_rate, pb.tax_rate1, pb.tax_rate2, pb.tax_method, pb.tax_rate_exp, pb.tax_rate_time, pb.flag_invoice_time, "
        lsSQL = lsSQL & "pb.invoice_time_method, pb.flag_invoice_time_showhrs, pb.flag_invoice_time_showrate, pb.flag_invoice_exp, pb.invoice_exp_method, "
        lsSQL = lsSQL & "pb.flag_invoice_exp_qtyrate, pb.invoice_report, pb.invoice_title, pb.invoice_message, pb.flag_invoice_msg_top, pb.adjustment_description, "
        lsSQL = lsSQL & "pb.adjustment_type, pb.adjustment_apply_to, pb.adjustment_amount, pb.adjustment_by, pb.flag_show_fee_calc, pb.show_optional_report, "
        lsSQL = lsSQL & "pb.flag_show_retainer, pb.flag_include_statement, pb.flag_invoice_msg_top FROM project_bill pb "
        lsSQL = lsSQL & "WHERE pb.ol_client_id = " & SqlNumber(ol_client_id) & " AND pb.project_id = '{" & SqlText(ls_ProjectID) & "}'"

        ' The table is replaced even when the project has no bill row. getFixedFees then fails at
        ' Rows(0) and returns False.
        dtBillDefaults = db.ExecuteSqlDataSet(lsSQL).Tables(0)

    End Sub

    ''' <summary>
    ''' Returns True once totals, percentages and tax are set. On any exception it closes the reader
    ''' and returns False, leaving whatever values were set before the failure.
    ''' </summary>
    Public Shared Function getFixedFees(ByRef objInv As Invoice, ByVal ls_ProjectID As String, ByVal ol_client_id As String) As Boolean

        Dim lo_dr As SqlDataReader = Nothing
        Try

            Dim lo_db As New SQLNative
            Dim lsSQL As String


            ' Totals are zeroed first so that an early failure leaves zeros rather than figures
            ' from a previous project.
            objInv.fixedFeeTotal = 0
            objInv.fixedFeeTotalBudget = 0
            objInv.fixedFeeTotalPrevious = 0
            objInv.fixedFeeTotalBill = 0
            objInv.fixedFeeTotalRemain = 0

            objInv.fixedFeeTotalBudgetPer = 0
            objInv.fixedFeeTotalPreviousPer = 0
            objInv.fixedFeeTotalBillPer = 0

            ' Lists non-hourly phases shown on the invoice, both top-level phases and children
            ' whose parent is expanded for billing, in sort_order. The CASE gives 0 instead of
            ' dividing by a zero budget.
            lsSQL = "SELECT PP.project_phase_id,PP.clc_display_phasename as phase_name,PP.clc_budget_percent as clc_budget_percent, "
            lsSQL &= " COALESCE(PP.clc_budget_fees_fixed,0) AS clc_budget_fees_fixed,CASE WHEN clc_budget_fees_fixed > 0 "
            lsSQL &= " THEN PP.clc_invoiced_fees_fixed / PP.clc_budget_fees_fixed  ELSE 0   END  AS PreviousInvoicedPercent,"
            lsSQL &= " COALESCE(PP.clc_invoiced_fees_fixed,0) AS PreviousInvoiced,PP.clc_invoice_bill_percent,"
            lsSQL &= " COALESCE(PP.invoice_bill_fees,0) as clc_invoice_bill_fees,"
            lsSQL &= " COALESCE(PP.clc_invoiced_fees_remaining,0) AS Remaining,"
            lsSQL &= "  PP.project_id, PP.parent_id FROM project_phase PP  WHERE 	"
            lsSQL &= "  PP.ol_client_id = " & SqlNumber(ol_client_id)
            lsSQL &= "  AND  PP.project_id ='{" & SqlText(ls_ProjectID) & "}'"
            lsSQL &= "  AND (PP.flag_hourly_fee = 0 OR PP.flag_hourly_fee IS NULL) "
            lsSQL &= "  AND ((PP.flag_show_on_invoice = 1 AND (PP.parent_id IS NULL))"
            lsSQL &= "  OR (PP.flag_show_on_invoice = 1 AND PP.parent_id IS NOT NULL AND PP.parent_id IN "
            lsSQL &= " (SELECT PP2.project_phase_id FROM project_phase PP2 "
            lsSQL &= " WHERE PP2.node_expanded_for_billing = 1 and PP2.project_id = '{" & SqlText(ls_ProjectID) & "}'"
            lsSQL &= " AND PP2.ol_client_id = " & SqlNumber(ol_client_id) & "))) ORDER BY PP.sort_order ASC "

            objInv.ds_fixedFees = lo_db.ExecuteSqlDataSet(lsSQL)
            ' The query text is kept on the invoice alongside its result set.
            objInv.fixedFeeSQLQuery = lsSQL


            ' Only rows with no parent are summed, so an expanded parent and its listed children
            ' are not counted twice. fixedFeeTotal and fixedFeeTotalBill come from the same column
            ' and therefore hold the same value.
            objInv.fixedFeeTotal = objInv.ds_fixedFees.Tables(0).Compute("SUM(clc_invoice_bill_fees)", "parent_id IS NULL")
            objInv.fixedFeeTotalBudget = objInv.ds_fixedFees.Tables(0).Compute("SUM(clc_budget_fees_fixed)", "parent_id IS NULL")
            objInv.fixedFeeTotalPrevious = objInv.ds_fixedFees.Tables(0).Compute("SUM(PreviousInvoiced)", "parent_id IS NULL")
            objInv.fixedFeeTotalBill = objInv.ds_fixedFees.Tables(0).Compute("SUM(clc_invoice_bill_fees)", "parent_id IS NULL")
            objInv.fixedFeeTotalRemain = objInv.ds_fixedFees.Tables(0).Compute("SUM(Remaining)", "parent_id IS NULL")

            ' get percentage values
            lsSQL = "SELECT SUM(ISNULL(budget_percent,0)) As BudPer, SUM(ISNULL(invoice_bill_percent, 0)) As InvBillPer, SUM(ISNULL(clc_invoiced_percent,0)) "
            lsSQL &= "As PrevInvdAmt FROM project_phase WHERE ol_client_id = " & SqlNumber(ol_client_id) & " AND project_id = '{" & SqlText(ls_ProjectID) & "}'"
            ' These sums cover every phase of the project, without the visibility and hourly
            ' filters used for the phase list, so their scope can differ from the amount totals.
            lo_dr = lo_db.ExecuteSqlReader(lsSQL)

            If lo_dr.HasRows = True Then
                lo_dr.Read()
                objInv.fixedFeeTotalBudgetPer = lo_dr("BudPer")
                objInv.fixedFeeTotalPreviousPer = lo_dr("PrevInvdAmt")
                objInv.fixedFeeTotalBillPer = lo_dr("InvBillPer")

            End If

            ' Depends on fp_SetBillDefaults having loaded this project's bill row. Rates are
            ' multiplied directly: under "two_rates", a total of 1000 with rates of 0.05 and 0.07
            ' gives taxes of 50 and 70 and 1120 with tax. "flat_rate" applies rate1 only, and any
            ' other method adds no tax.
            objInv.projectTaxModel = dtBillDefaults.Rows(0)("tax_method")
            If objInv.projectTaxModel = "flat_rate" Then
                objInv.fixedFeeTax1 = objInv.fixedFeeTotal * dtBillDefaults.Rows(0)("tax_rate1")
                objInv.fixedFeeTax2 = 0 'Not used for flat_rate
            ElseIf objInv.projectTaxModel = "two_rates" Then
                objInv.fixedFeeTax1 = objInv.fixedFeeTotal * dtBillDefaults.Rows(0)("tax_rate1")
                objInv.fixedFeeTax2 = objInv.fixedFeeTotal * dtBillDefaults.Rows(0)("tax_rate2")
            Else
                objInv.fixedFeeTax1 = 0
                objInv.fixedFeeTax2 = 0
            End If
            objInv.fixedFeeTotal_withTax = objInv.fixedFeeTotal + objInv.fixedFeeTax1 + objInv.fixedFeeTax2


            ' The reader is closed on the success path here; the Catch closes it when an error
            ' interrupts.
            lo_dr.Close()

            Return True

        Catch ex As Exception

            If lo_dr IsNot Nothing AndAlso Not lo_dr.IsClosed Then lo_dr.Close()
            Return False

        End Try

    End Function


    ''' <summary>
    ''' Marks the selected slips as drafts by setting both image paths and stamping them with this
    ''' invoice's id and number. Slips are chosen by Type and pQType as in applyAdjustment. Returns
    ''' False if building or running the update throws.
    ''' </summary>
    Public Shared Function setDraftStatus_time_expense(ByRef objInv As Invoice, Type As String, pQType As String) As Boolean

        Dim db As SQLNative
        Dim lsSQL As String

        Try

            lsSQL = "UPDATE time_expense SET completion_image= '../AO_Images/slip_draft.png', "

            lsSQL &= "clc_completion_image = '../AO_Images/slip_draft_sm.png', invoice_id='" _
                   & SqlText(objInv.invoice_id.ToString()) & "', clc_invoice_number = '" & SqlText(objInv.invoice_number.ToString) & "'"

            lsSQL &= " WHERE time_expense.time_expense_id IN "

            If Type = "Time" Then
                If pQType = "Basic" Then
                    lsSQL &= "(" & objInv.hourlyBasicSvcSQLQuery & ")"
                Else
                    lsSQL &= "(" & objInv.timeSQLQuery & ")"
                End If
            Else
                lsSQL &= "(" & objInv.expenseSQLQuery & ")"
            End If

            db = New SQLNative
            db.ExecuteSql(lsSQL, False)

            Return True

        Catch ex As Exception

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Picks approved or completed time slips (slip_type_id 1) with a valid charge status whose job
    ''' code is capped and whose phase is not hourly-fee. Because &lt;&gt; never matches NULL,
    ''' phases with a NULL flag_hourly_fee are left out too.
    ''' </summary>
    Public Shared Function getHourlyBasicSrvcs(ByVal ls_ProjectID As String, ByVal ol_client_id As String, ByVal lb_SlipRequireApproval As Boolean, ByVal ls_cutOffStart As String, ByVal ls_cutOffEnd As String, ByRef objInv As Invoice) As Boolean
        Try

            ' get the hours and data;
            'Use capped rate
            'variable strSQL is shared between Slips and Expenses functions, so don't use it.
            Dim lsSQL As String
            lsSQL = "SELECT TE.time_expense_id FROM time_expense TE, [user_table] U, contact C, project_phase PP, project_job_code PJC WHERE TE.job_code_id = PJC.project_job_code_id AND PJC.flag_cap = 1 AND PP.project_phase_id = TE.phase_id AND TE.ol_client_id = " & SqlNumber(ol_client_id) _
            & " AND TE.project_id = '" & SqlText(ls_ProjectID) & "' AND (TE.completion_image LIKE '%slip_complete%' OR TE.completion_image LIKE '%slip_approved%' OR TE.completion_image LIKE '%nocharge%') " _
            & " AND (TE.charge_status_id <> -1 AND TE.charge_status_id IS NOT NULL) AND TE.slip_type_id = 1 AND U.contact_id = C.contact_id AND TE.user_id = U.user_id " _
            & " AND PP.flag_hourly_fee <> 1"

            ' When the project requires slip approval, only approved slips qualify.
            If lb_SlipRequireApproval = True Then
                lsSQL = lsSQL & " AND TE.flag_approved = 1 "
            End If


            ' Both date bounds apply only when both strings are recognised as dates through
            ' gf_GetMeDate. Otherwise only the end bound is used, so every earlier slip qualifies.
            If IsDate(gf_GetMeDate(ls_cutOffStart)) And IsDate(gf_GetMeDate(ls_cutOffEnd)) Then
                lsSQL = lsSQL & " AND TE.slip_date >= '" & SqlText(ls_cutOffStart) & "' AND TE.slip_date <= '" & SqlText(ls_cutOffEnd) & "'"
            Else
                lsSQL = lsSQL & " AND TE.slip_date <= '" & SqlText(ls_cutOffEnd) & "'"
            End If

            ' Grouped by phase and then job code; the id list below keeps this order.
            lsSQL = lsSQL & " ORDER BY TE.phase_id asc, TE.job_code_id asc "
            Dim lo_db As New SQLNative()
            objInv.ds_HourlyBasicSvc = lo_db.ExecuteSqlDataSet(lsSQL)

            Dim dr As DataRow
            ' Each id is wrapped in quotes and followed by ", ". Ids A and B give "'A', 'B', ",
            ' and removing from the last comma onward leaves "'A', 'B'". No rows leave the list
            ' empty, and each call overwrites the list from any earlier selector.
            objInv.hourlyBasicSvcSQLQuery = ""
            With objInv.ds_HourlyBasicSvc
                If Not .Tables(0) Is Nothing Then
                    If .Tables(0).Rows.Count > 0 Then

                        For Each dr In .Tables(0).Rows
                            objInv.hourlyBasicSvcSQLQuery &= "'"
                            objInv.hourlyBasicSvcSQLQuery &= dr(0).ToString
                            objInv.hourlyBasicSvcSQLQuery &= "'"
                            objInv.hourlyBasicSvcSQLQuery &= ", "
                        Next
                    End If
                End If
            End With
            If objInv.hourlyBasicSvcSQLQuery <> "" Then
                objInv.hourlyBasicSvcSQLQuery = objInv.hourlyBasicSvcSQLQuery.Remove(objInv.hourlyBasicSvcSQLQuery.LastIndexOf(","))
            End If

            ' True also when no slip matched; callers find an empty hourlyBasicSvcSQLQuery in that
            ' case.
            Return True

        Catch ex As Exception

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Same slip rules as getHourlyBasicSrvcs but with no phase join, so capped job codes count
    ''' from any phase, hourly-fee or not. The subquery takes the client id from objInv rather than
    ''' from the parameter.
    ''' </summary>
    Public Shared Function getHourlyBasicSrvcs_hourly(ByVal ls_ProjectID As String, ByVal ol_client_id As String, ByVal lb_SlipRequireApproval As Boolean, ByVal ls_cutOffStart As String, ByVal ls_cutOffEnd As String, ByRef objInv As Invoice) As Boolean
        Try

            ' get the hours and data for hourly basic billed phases; copy from getHourlyBasicSrvcs()
            Dim lsSQL As String
            lsSQL = "SELECT TE.time_expense_id FROM time_expense TE, [user_table] U, contact C WHERE TE.ol_client_id = " & SqlNumber(ol_client_id) _
            & " AND TE.project_id = '" & SqlText(ls_ProjectID) & "' AND (TE.completion_image LIKE '%slip_complete%' OR TE.completion_image LIKE '%slip_approved%' OR TE.completion_image LIKE '%nocharge%' )" _
            & " AND (TE.charge_status_id <> -1 AND TE.charge_status_id IS NOT NULL) AND TE.slip_type_id = 1 AND U.contact_id = C.contact_id AND TE.user_id = U.user_id " _
            & " AND TE.job_code_id IN (SELECT j.project_job_code_id FROM project_job_code j WHERE j.ol_client_id = " & SqlNumber(CStr(objInv.ol_client_id)) _
            & " AND j.project_id = '" & SqlText(ls_ProjectID) & "' AND j.flag_cap = 1) "

            If lb_SlipRequireApproval = True Then
                lsSQL = lsSQL & " AND TE.flag_approved = 1 "
            End If


            ' Same rule as in getHourlyBasicSrvcs: without two valid dates, only the end bound
            ' filters.
            If IsDate(gf_GetMeDate(ls_cutOffStart)) And IsDate(gf_GetMeDate(ls_cutOffEnd)) Then
                lsSQL = lsSQL & " AND TE.slip_date >= '" & SqlText(ls_cutOffStart) & "' AND TE.slip_date <= '" & SqlText(ls_cutOffEnd) & "' "
            Else
                lsSQL = lsSQL & " AND TE.slip_date <= '" & SqlText(ls_cutOffEnd) & "'"
            End If

            ' Ordered by job code only, since phase is not joined.
            lsSQL = lsSQL & " ORDER BY TE.job_code_id asc "
            Dim lo_db As New SQLNative()
            objInv.ds_HourlyBasicSvc = lo_db.ExecuteSqlDataSet(lsSQL)

            Dim dr As DataRow
            ' Builds the same quoted id list as getHourlyBasicSrvcs and replaces whatever list the
            ' invoice held.
            objInv.hourlyBasicSvcSQLQuery = ""
            With objInv.ds_HourlyBasicSvc
                If Not .Tables(0) Is Nothing Then
                    If .Tables(0).Rows.Count > 0 Then

                        For Each dr In .Tables(0).Rows
                            objInv.hourlyBasicSvcSQLQuery &= "'"
                            objInv.hourlyBasicSvcSQLQuery &= dr(0).ToString
                            objInv.hourlyBasicSvcSQLQuery &= "'"
                            objInv.hourlyBasicSvcSQLQuery &= ", "
                        Next
                    End If
                End If
            End With
            If objInv.hourlyBasicSvcSQLQuery <> "" Then
                objInv.hourlyBasicSvcSQLQuery = objInv.hourlyBasicSvcSQLQuery.Remove(objInv.hourlyBasicSvcSQLQuery.LastIndexOf(","))
            End If

            Return True

        Catch ex As Exception

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Same capped-job-code selection as getHourlyBasicSrvcs_hourly, restricted to phases with
    ''' flag_hourly_fee = 1, the opposite phase condition to getHourlyBasicSrvcs.
    ''' </summary>
    Public Shared Function getBasicSer_FixFee_HourlyPhases(ByVal ls_ProjectID As String, ByVal ol_client_id As String, ByVal lb_SlipRequireApproval As Boolean, ByVal ls_cutOffStart As String, ByVal ls_cutOffEnd As String, ByRef objInv As Invoice) As Boolean
        Try

            ' get the hours and data for hourly phases; copy from getHourlyBasicSrvcs(); 2/28/12
            Dim lsSQL As String
            lsSQL = "SELECT TE.time_expense_id FROM time_expense TE, [user_table] U, contact C, project_phase PP WHERE PP.project_phase_id = TE.phase_id AND TE.ol_client_id = " & SqlNumber(ol_client_id) _
            & " AND TE.project_id = '" & SqlText(ls_ProjectID) & "' AND (TE.completion_image LIKE '%slip_complete%' OR TE.completion_image LIKE '%slip_approved%' OR TE.completion_image LIKE '%nocharge%')" _
            & " AND (TE.charge_status_id <> -1 AND TE.charge_status_id IS NOT NULL) AND TE.slip_type_id = 1 AND U.contact_id = C.contact_id AND TE.user_id = U.user_id " _
            & " AND TE.job_code_id IN (SELECT j.project_job_code_id FROM project_job_code j WHERE j.ol_client_id = " & SqlNumber(CStr(objInv.ol_client_id)) _
            & " AND j.project_id = '" & SqlText(ls_ProjectID) & "' AND j.flag_cap = 1) AND PP.flag_hourly_fee =1"

            If lb_SlipRequireApproval = True Then
                lsSQL = lsSQL & " AND TE.flag_approved = 1 "
            End If


            ' Falls back to the end bound alone unless both cutoff strings parse as dates.
            If IsDate(gf_GetMeDate(ls_cutOffStart)) And IsDate(gf_GetMeDate(ls_cutOffEnd)) Then
                lsSQL = lsSQL & " AND TE.slip_date >= '" & SqlText(ls_cutOffStart) & "' AND TE.slip_date <= '" & SqlText(ls_cutOffEnd) & "' "
            Else
                lsSQL = lsSQL & " AND TE.slip_date <= '" & SqlText(ls_cutOffEnd) & "'"
            End If

            lsSQL = lsSQL & " ORDER BY TE.job_code_id asc "
            Dim lo_db As New SQLNative()
            objInv.ds_HourlyBasicSvc = lo_db.ExecuteSqlDataSet(lsSQL)

            Dim dr As DataRow
            ' Overwrites hourlyBasicSvcSQLQuery, so whichever selector ran last decides which
            ' slips the adjustment, rate and draft methods change.
            objInv.hourlyBasicSvcSQLQuery = ""
            With objInv.ds_HourlyBasicSvc
                If Not .Tables(0) Is Nothing Then
                    If .Tables(0).Rows.Count > 0 Then

                        For Each dr In .Tables(0).Rows
                            objInv.hourlyBasicSvcSQLQuery &= "'"
                            objInv.hourlyBasicSvcSQLQuery &= dr(0).ToString
                            objInv.hourlyBasicSvcSQLQuery &= "'"
                            objInv.hourlyBasicSvcSQLQuery &= ", "
                        Next
                    End If
                End If
            End With
            If objInv.hourlyBasicSvcSQLQuery <> "" Then
                objInv.hourlyBasicSvcSQLQuery = objInv.hourlyBasicSvcSQLQuery.Remove(objInv.hourlyBasicSvcSQLQuery.LastIndexOf(","))
            End If

            ' An empty result still returns True, leaving hourlyBasicSvcSQLQuery empty.
            Return True

        Catch ex As Exception

            Return False

        End Try

    End Function

#End Region

End Class
