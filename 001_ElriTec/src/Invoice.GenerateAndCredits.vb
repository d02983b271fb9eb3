' These shared Invoice routines read project billing data through the session's "cnGlobal"
' connection and either update invoice, phase and time-expense rows or build values for invoice
' creation. checkCredits matches a project's unlinked credit transaction items against one
' invoice's amount, and fp_UpdatePhaseCals adds or subtracts an invoice's fees and slip totals on
' each project phase. gf_GenerateInvoice copies the project_bill settings onto a new Invoice
' object and hands it to gf_CreateInvoice. getUnbilledExpenseSlips and setNonReimbExpenses share
' state through objInv.expenseSQLQuery: the first writes a quoted, comma-separated id list there,
' and the second puts that list into an IN clause. Every query is scoped by session values such as
' "gs_ol_client" and by project id.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.UI
Imports System.Web

Partial Public Class Invoice

    ''' <summary>
    ''' Applies the project's credit transaction items that have no invoice_id to invoice pInvID,
    ''' one credit at a time, reducing a running invoice balance. Example: invoice 500 with unlinked
    ''' credits 300 and 400. The first credit links in full, leaving 200. The second is split: 200
    ''' stays on the original credit without an invoice, a new 200 item is linked, and the invoice
    ''' is marked fully paid. It returns True early when there are no credits, when credits are used
    ''' up, or in the credit-minus-refund case below.
    ''' </summary>
    Private Shared Function checkCredits(ByVal pProjID As String, ByVal pInvID As String) As Boolean
        Dim mCreditSQLQuery As String
        Dim mResult As Boolean
        Dim mInvoicesDT As DataTable
        Dim mCreditsDT As DataTable
        Dim mInvoiceFullyPaid As Boolean
        Dim mInvoiceAmount As Decimal
        Dim mCreditAmount As Decimal
        Dim mCreditRemaining As Decimal
        Dim mCnSQLHub As SqlConnection
        Dim mTrans As SqlTransaction
        ' A single TransactionItem object is reused for every credit row and refilled from the row
        ' on each pass, so stale values can carry over only where a row lacks a column.
        Dim mTransItem As New TransactionItem
        Dim mInvoice As New Invoice
        Dim mTotalCredits As Decimal
        Dim mTotalCreditsApplied As Decimal

        mCreditsDT = New DataTable
        mInvoicesDT = New DataTable

        'Get credits already applied
        Dim mCreditSQLQuery2 As String
        ' Adds up credits already linked to an invoice, so they can be subtracted from the
        ' project's credit total and only the unused part gets applied.
        mCreditSQLQuery2 = "SELECT SUM(ISNULL(amount, 0)) FROM transaction_items WHERE project_id = '" & Replace(pProjID, "'", "''") & "' AND flag_credit = 1 AND trans_type = 'Credit' AND invoice_id IS NOT NULL"

        Dim mTempString As String
        mTempString = mdlData.gf_ExecuteQueryScalar(mCreditSQLQuery2, System.Web.HttpContext.Current.Session.Item("cnGlobal"))


        Dim mTotalCreditsAlreadyApplied As Decimal = 0
        ' A non-numeric scalar, such as an empty result, leaves the applied total at 0.
        If IsNumeric(mTempString) Then
            mTotalCreditsAlreadyApplied = mTempString

        End If

        mCreditSQLQuery = "SELECT * " & _
            "FROM transaction_items " & _
            "WHERE project_id = '" & Replace(pProjID, "'", "''") & "' AND trans_type = 'Credit'"


        ' All Credit rows for the project, linked or not, are loaded here; the loop later skips
        ' rows that already carry an invoice_id.
        mCreditsDT = mdlData.gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session.Item("cnGlobal"), SqlConnection), mCreditSQLQuery)

        If mCreditsDT Is Nothing OrElse mCreditsDT.Rows.Count = 0 Then
            Return True
        Else

            mTotalCredits = mCreditsDT.Compute("SUM(amount)", "")


            ' What remains is the credit not yet tied to any invoice. Example: credits summing to
            ' 700 with 300 already linked leave 400 to apply.
            mTotalCredits = mTotalCredits - mTotalCreditsAlreadyApplied
            If mTotalCredits <= 0 Then

                '1700 Current outstanding balance
                mCreditSQLQuery = "SELECT SUM(ISNULL(CASE WHEN T.trans_type = 'Credit' THEN T.amount END,0)) - SUM(ISNULL(CASE WHEN T.trans_type = 'Refund' THEN T.amount END,0)) AS REM FROM [transaction_items] T WHERE T.project_id = '" & Replace(pProjID, "'", "''") & "'"
                mTempString = mdlData.gf_ExecuteQueryScalar(mCreditSQLQuery, System.Web.HttpContext.Current.Session.Item("cnGlobal"))

                ' When no unlinked credit is left, a positive credit-minus-refund balance ends the
                ' method with True. Otherwise the applied amount is added back, which restores
                ' mTotalCredits to the full credit sum before the loop runs.
                If CDbl(mTempString) > 0 Then
                    Return True
                Else
                    mTotalCredits = mTotalCreditsAlreadyApplied + mTotalCredits

                End If

            End If
        End If

        'Apply available credits to the invoice

        mCnSQLHub = New SqlConnection(New SQLNative().ConnectionString)

        ' The updates use a separate connection built from SQLNative's connection string. The
        ' Finally block closes it whatever path the method takes, while the invoice itself is read
        ' through the session connection.
        If mCnSQLHub.State <> ConnectionState.Open Then mCnSQLHub.Open()
        Try
        mCreditSQLQuery = "SELECT * FROM invoice where invoice_id = '" & Replace(pInvID, "'", "''") & "'"

        mInvoicesDT = mdlData.gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session.Item("cnGlobal"), SqlConnection), mCreditSQLQuery)
        If mInvoicesDT IsNot Nothing AndAlso mInvoicesDT.Rows.Count > 0 Then
            ' mInvoiceAmount becomes the running unpaid balance; each credit used in full lowers
            ' it.
            mInvoiceAmount = mInvoicesDT.Rows(0).Item("invoice_amount")
            For i As Integer = 0 To mCreditsDT.Rows.Count - 1
                ' Credits already linked to an invoice are skipped before a transaction is
                ' started, so only rows that are processed open one.
                If Not IsDBNull(mCreditsDT.Rows(i).Item("invoice_id")) Then Continue For
                mTrans = mCnSQLHub.BeginTransaction()
                Dim mDataRowInvoice As DataRow = mCreditsDT.Rows.Item(i)
                mCreditAmount = mDataRowInvoice.Item("amount")
                'adjust credit amount
                If mCreditAmount > CDec(mTotalCredits - mTotalCreditsApplied) Then
                    mCreditAmount = mTotalCredits - mTotalCreditsApplied
                End If


                TypeHelper.gf_FillObjectProperties(mTransItem, mCreditsDT.Rows(i))

                'have to add transaction item to the link table.
                'Has the credit amount been entirely used
                If mInvoiceAmount >= mCreditAmount Then
                    mInvoiceAmount = mInvoiceAmount - mCreditAmount
                    mTransItem.State = BoState.Old
                    mTransItem.trans_type = "Credit"

                    mTransItem.invoice_id = mInvoicesDT.Rows(0).Item("invoice_id")
                    mTransItem.invoice_id_on = mInvoicesDT.Rows(0).Item("invoice_id")

                    mTransItem.account_code = Nothing
                    mTransItem.account_text = Nothing


                    'Check to see if the invoice is entirely paid with credit
                    mInvoice = New Invoice
                    ' Only an exact zero balance marks the invoice fully paid in this branch,
                    ' which ends the loop after this credit.
                    If mInvoiceAmount = 0 Then
                        mInvoiceFullyPaid = True
                        mInvoice.flag_fully_paid = 1
                    End If

                    mInvoice.invoice_id = Guid.Parse(pInvID)
                    ' invoice_paid is the original invoice amount minus the running balance, so it
                    ' includes every credit applied on earlier passes.
                    mInvoice.invoice_paid = mInvoicesDT.Rows(0).Item("invoice_amount") - mInvoiceAmount
                    ' invoice_remaining is taken from the running balance held in mInvoiceAmount,
                    ' after every credit applied so far.
                    mInvoice.invoice_remaining = mInvoiceAmount

                    ' The invoice update runs inside this credit's transaction and is committed
                    ' before the transaction item is saved through its own gf_Save.
                    InvoiceDAL.gf_UpdateInvoice(mInvoice, mCnSQLHub, mTrans, "flag_fully_paid,invoice_paid,invoice_remaining,invoice_id,invoice_id_on")
                    If mTrans IsNot Nothing Then
                        mTrans.Commit()
                    End If

                    mTransItem.gf_Save()

                    'Credit Amount has been applied and invoce has more room
                    mTotalCreditsApplied += mCreditAmount

                Else
                    'Credit Amount needs to be adjusted to only cover the invoice
                    mCreditRemaining = mCreditAmount - mInvoiceAmount

                    'Update transaction item credut amount
                    mTransItem.amount = mCreditRemaining
                    mTransItem.account_code = Nothing
                    mTransItem.account_text = Nothing
                    mTransItem.invoice_id = Nothing

                    mTransItem.State = BoState.Old
                    mTransItem.gf_Save()

                    'Add a transaction item for the invoice portion
                    'This will allow the completion of the linking table and its record
                    mTransItem.State = BoState.New
                    ' A fresh id together with State New makes this save insert a second row
                    ' instead of overwriting the credit just updated.
                    mTransItem.transaction_item_id = Guid.NewGuid()
                    mTransItem.invoice_id = System.Guid.Parse(mInvoicesDT.Rows(0).Item("invoice_id").ToString())
                    mTransItem.invoice_id_on = System.Guid.Parse(mInvoicesDT.Rows(0).Item("invoice_id").ToString())
                    mTransItem.amount = mInvoiceAmount
                    mTransItem.trans_type = "Credit"

                    mTransItem.gf_Save()

                    mInvoiceFullyPaid = True

                    mInvoice = New Invoice
                    mInvoice.invoice_id = Guid.Parse(pInvID)
                    mInvoice.flag_fully_paid = 1
                    mInvoice.invoice_paid = mInvoicesDT.Rows(0).Item("invoice_amount")
                    mInvoice.invoice_remaining = 0


                    InvoiceDAL.gf_UpdateInvoice(mInvoice, mCnSQLHub, mTrans, "flag_fully_paid,invoice_paid,invoice_remaining,invoice_id")
                    If mTrans IsNot Nothing Then
                        mTrans.Commit()
                    End If

                    ' The full pre-split credit amount is counted as applied, even though part of
                    ' it stays on the original unlinked item.
                    mTotalCreditsApplied += mCreditAmount

                End If
                If mInvoiceFullyPaid Then
                    Exit For
                End If
                mDataRowInvoice = Nothing

                '1570 Have any credits still not been applied?

                If mTotalCredits - mTotalCreditsApplied <= 0 Then
                    Return True
                End If

            Next

        End If

        '5000 Credits have been applied to the invoice but not entirely

        Return mResult
        Finally
            mCnSQLHub.Close()
        End Try

    End Function

    ''' <summary>
    ''' For every phase of the project, shifts the phase's invoiced fees and actual totals by this
    ''' invoice's amounts. It adds them when pInvAction is Finalized and subtracts them for any
    ''' other action, then clears the phase's pending invoice_bill values. The result is always
    ''' True.
    ''' </summary>
    Public Shared Function fp_UpdatePhaseCals(pProjID As String, pInvID As String, pInvAction As Action) As Boolean
        Dim mSQLQuery As String
        Dim mDTPhases As New DataTable
        Dim mPhase As New project_phase

        ' The left join gives each phase the sum of its time_expense totals on this invoice.
        ' ISNULL turns phases with no slips into 0, so total is always numeric.
        mSQLQuery = "SELECT ISNULL(t.total, 0) as total, pp.* From project_phase pp LEFT JOIN (" & _
                    "SELECT SUM(ISNULL(total,0)) as total, phase_id from time_expense where invoice_id = '" & Replace(pInvID, "'", "''") & "' " & _
                    "group by phase_id) t ON pp.project_phase_id = t.phase_id where pp.project_id = '" & Replace(pProjID, "'", "''") & "'"

        mDTPhases = mdlData.gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session.Item("cnGlobal"), SqlConnection), mSQLQuery)

        If mDTPhases Is Nothing Then
            Return True
        End If

        For i As Integer = 0 To mDTPhases.Rows.Count - 1
            Dim mRow As DataRow = mDTPhases.Rows(i)
            ' mPhase is one object shared by all rows and zeroed at the end of each pass. A row
            ' whose stored value is not numeric therefore starts from 0.
            If IsNumeric(mRow.Item("clc_invoiced_fees_fixed")) Then
                mPhase.clc_invoiced_fees_fixed = mRow.Item("clc_invoiced_fees_fixed")
            End If

            If IsNumeric(mRow.Item("invoice_bill_fees")) Then

                If Not IsNumeric(mPhase.clc_invoiced_fees_fixed) Then
                    mPhase.clc_invoiced_fees_fixed = 0
                End If

                ' Finalizing adds this invoice's bill fees to the invoiced fees; any other action
                ' takes them back off.
                If pInvAction = Action.Finalized Then
                    mPhase.clc_invoiced_fees_fixed += mRow.Item("invoice_bill_fees")
                Else
                    mPhase.clc_invoiced_fees_fixed -= mRow.Item("invoice_bill_fees")
                End If

            End If

            'calculate remining fields in Cal section
            If IsNumeric(mRow.Item("budget_fees_fixed") & "") Then

                ' The invoiced percent is a fraction, not a multiple of 100. Example: budget 10000
                ' with invoiced fees 2000 plus 500 finalized gives 2500 / 10000 = 0.25. A budget
                ' of zero or less leaves the percent at 0.
                If mRow.Item("budget_fees_fixed") > 0 Then
                    mPhase.clc_invoiced_percent = mPhase.clc_invoiced_fees_fixed / mRow.Item("budget_fees_fixed")

                End If

            End If

            If IsNumeric(mRow.Item("total") & "") Then
                If pInvAction = Action.Finalized Then
                    ' A non-numeric stored cap counts as 0, and the phase's slip total for this
                    ' invoice is added to it or subtracted from it.
                    mPhase.clc_actual_percent_cap = IIf(IsNumeric(mRow.Item("clc_actual_percent_cap") & ""), mRow.Item("clc_actual_percent_cap"), 0) + mRow.Item("total")
                Else
                    mPhase.clc_actual_percent_cap = IIf(IsNumeric(mRow.Item("clc_actual_percent_cap") & ""), mRow.Item("clc_actual_percent_cap"), 0) - mRow.Item("total")

                End If

            End If

            ' Zeroing the pending bill fields before the save stops them being counted a second
            ' time by a later run.
            mPhase.invoice_bill_fees = 0
            mPhase.invoice_bill_percent = 0
            mPhase.Update_project_phase(mRow.Item("project_phase_id"))

            ' Reset so the next phase row does not inherit these values.
            mPhase.clc_invoiced_fees_fixed = 0

            mPhase.clc_invoiced_percent = 0
            mPhase.clc_actual_percent_cap = 0
            mRow = Nothing

        Next

        Return True

    End Function

    ''' <summary>
    ''' Returns the invoice_number of the project invoice whose create_date equals the project's
    ''' latest create_date. If no row matches, the result is Nothing. Any exception returns an empty
    ''' string.
    ''' </summary>
    Public Shared Function getLastInvoiceNumber(pProjectID As String) As String
        Dim mDTInvoices As SqlDataReader
        Dim oSQL As New SQLNative
        Dim sSQL As String
        Dim mInvoiceNumber As String
        Try

            sSQL = "SELECT I.invoice_number FROM invoice I WHERE I.ol_client_id = " & HttpContext.Current.Session("gs_ol_client") & " "
            sSQL = sSQL & "AND I.project_id = '" & Replace(pProjectID, "'", "''") & "' AND I.invoice_id = "
            sSQL = sSQL & "(SELECT TOP 1 invoice_id FROM invoice WHERE ol_client_id = " & HttpContext.Current.Session("gs_ol_client") & " "
            ' The MAX(create_date) subquery is filtered by project only, while the outer queries
            ' also filter by client. If several invoices share that date, TOP 1 picks one without
            ' an ORDER BY.
            sSQL = sSQL & "AND project_id = '" & Replace(pProjectID, "'", "''") & "' AND create_date = (SELECT MAX(create_date) FROM invoice WHERE "
            sSQL = sSQL & "project_id = '" & Replace(pProjectID, "'", "''") & "'))"
            mDTInvoices = oSQL.ExecuteSqlReader(sSQL)
            If mDTInvoices.HasRows Then
                mDTInvoices.Read()
                ' Appending "" turns a DBNull number into an empty string.
                mInvoiceNumber = mDTInvoices.Item("invoice_number") & ""
            End If
            mDTInvoices.Close()
            Return mInvoiceNumber
        Catch ex As Exception
            Return String.Empty
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns the latest invoice_date among the project's other invoices for the current client,
    ''' leaving out objinv itself. If the scalar can't be turned into a date, or the query fails,
    ''' today's date is returned.
    ''' </summary>
    Public Shared Function getLastInvoiceDate(objinv As Invoice) As DateTime
        Try
            Dim mSQL As String
            ' The project and invoice Guids are wrapped in braces, a form SQL Server accepts when
            ' it converts a string to uniqueidentifier.
            mSQL = "SELECT MAX(invoice_date) FROM invoice WHERE ol_client_id = " & HttpContext.Current.Session("gs_ol_client") & " " & _
                        "AND project_id = '{" & objinv.project_id.ToString & "}' " & _
                        "AND invoice_id <> '{" & objinv.invoice_id.ToString & "}'"

            Dim mResult As Date

            mResult = CDate(mdlData.gf_ExecuteQueryScalar(mSQL, HttpContext.Current.Session.Item("cnGlobal")))

            Return mResult
        Catch ex As Exception
            Return Today
        End Try

    End Function

    ''' <summary>
    ''' Generates a draft invoice.
    ''' </summary>
    ''' <param name="sDate">Invoice date.</param>
    ''' <param name="pCutOffStart">Time/Exp cutoff start day</param>
    ''' <param name="pCutOffEnd">Time/Exp cutoff end day</param>
    Public Shared Function gf_GenerateInvoice(ByVal pProjId As String, ByVal pPage As Page, ByVal sDate As Date, Optional ByVal pCutOffStart As Date = Nothing, Optional ByVal pCutOffEnd As Date = Nothing, Optional ByVal pPreview As Boolean = False) As String
        ' Builds an Invoice from the project's project_bill row and creates it through
        ' gf_CreateInvoice. It returns the new invoice id on result 0. Result 1 shows an alert and
        ' returns "". A missing billing row, any other result or any exception also returns "".
        Dim mObjInvoice As New Invoice
        Dim mDTProjBill As New DataTable
        Dim mInvoiceID As String
        Dim mFlagRetainer As Boolean
        Dim mFlagBalanceDueNotZero As Boolean
        Dim mFlagCutOffDateStart As Boolean = False
        Dim mResult As Integer
        Dim mInvoiceTitle As String = "Project Balance"
        Try

            mDTProjBill = gf_GetDataTable2(CType(HttpContext.Current.Session.Item("cnGlobal"), SqlConnection), "SELECT * FROM project_bill WHERE project_id = '" & Replace(pProjId, "'", "''") & "'")
            ' And evaluates both sides, so a Nothing table throws here and the Catch returns "".
            If mDTProjBill IsNot Nothing And mDTProjBill.Rows.Count > 0 Then
                If mDTProjBill.Rows(0).Item("invoice_balance_due") & "" <> "0" Then mInvoiceTitle = "Invoice Total" 'Saves space on the invoice

                ' Non-numeric cap and markup amounts are written back into the DataTable as 0
                ' before use, so the later reads of these columns see numbers.
                If Not IsNumeric(mDTProjBill.Rows(0).Item("hourly_cap_amount").ToString) Then mDTProjBill.Rows(0).Item("hourly_cap_amount") = 0
                If Not IsNumeric(mDTProjBill.Rows(0).Item("expense_markup_amount").ToString) Then mDTProjBill.Rows(0).Item("expense_markup_amount") = 0

                mObjInvoice.project_id = Guid.Parse(pProjId)
                mObjInvoice.ol_client_id = HttpContext.Current.Session("gs_ol_client")
                ' Comparing with Nothing tests for the default Date. Without a start date, the
                ' cutoff falls back to 01/01/2000 and mFlagCutOffDateStart stays False, so
                ' gf_CreateInvoice is told no start cutoff was given.
                If pCutOffStart <> Nothing Then
                    mObjInvoice.cutOffStart = gf_GetMeDate(pCutOffStart)
                    mFlagCutOffDateStart = True
                Else
                    mObjInvoice.cutOffStart = CDate("01/01/2000")
                End If
                If pCutOffEnd <> Nothing Then
                    mObjInvoice.cutOffEnd = gf_GetMeDate(pCutOffEnd)
                Else
                    'use today
                    mObjInvoice.cutOffEnd = Today.Date
                End If

                mObjInvoice.invoice_date = gf_GetMeDate(sDate.ToString)

                'Invoice options
                mObjInvoice.invoice_method = mDTProjBill.Rows(0).Item("invoice_method").ToString
                mObjInvoice.user_id = Guid.Parse(HttpContext.Current.Session("gs_user_id").ToString)
                mObjInvoice.expense_markup_by = mDTProjBill.Rows(0).Item("expense_markup_by").ToString
                mObjInvoice.invoice_message = mDTProjBill.Rows(0).Item("invoice_message").ToString
                If IsNumeric(mDTProjBill.Rows(0).Item("expense_markup_amount").ToString) Then mObjInvoice.expenseMarkup = mDTProjBill.Rows(0).Item("expense_markup_amount").ToString

                If mDTProjBill.Rows(0).Item("flag_invoice_time").ToString = "1" Then mObjInvoice.timeShow = True
                If mDTProjBill.Rows(0).Item("flag_invoice_exp").ToString = "1" Then mObjInvoice.expenseShow = True

                ' An adjustment_by of "0" means a percentage adjustment; any other value, empty
                ' included, means a dollar amount.
                If mDTProjBill.Rows(0).Item("adjustment_by").ToString = "0" Then
                    mObjInvoice.adjustmentBy = "%"
                Else
                    mObjInvoice.adjustmentBy = "$"
                End If

                mObjInvoice.adjustmentApplyTo = IIf(IsNumeric(mDTProjBill.Rows(0).Item("adjustment_apply_to").ToString), mDTProjBill.Rows(0).Item("adjustment_apply_to").ToString, 0)
                mObjInvoice.adjustmentValue = IIf(IsNumeric(mDTProjBill.Rows(0).Item("adjustment_amount").ToString), mDTProjBill.Rows(0).Item("adjustment_amount").ToString, 0)
                mObjInvoice.adjustmentMethod = IIf(IsNumeric(mDTProjBill.Rows(0).Item("adjustment_type").ToString), mDTProjBill.Rows(0).Item("adjustment_type").ToString, 0)

                'default for invoice
                mObjInvoice.cap = 0
                mObjInvoice.capAmount = 0.0

                ' Both cases set cap and capAmount the same way; only the "Multiple of DSE/DPE"
                ' method also carries the multiplier and type.
                Select Case mObjInvoice.invoice_method
                    Case "Multiple of DSE/DPE" 'Added Multiple of DSE/DPE

                        mObjInvoice.cap = IIf(IsNumeric(mDTProjBill.Rows(0).Item("flag_cap").ToString), mDTProjBill.Rows(0).Item("flag_cap").ToString, 0)
                        mObjInvoice.capAmount = IIf(IsNumeric(mDTProjBill.Rows(0).Item("hourly_cap_amount")), mDTProjBill.Rows(0).Item("hourly_cap_amount"), 0)

                        mObjInvoice.dpesMult = IIf(IsNumeric(mDTProjBill.Rows(0).Item("dsedpe_rate").ToString), mDTProjBill.Rows(0).Item("dsedpe_rate").ToString, 0)
                        mObjInvoice.dpesType = mDTProjBill.Rows(0).Item("dsedpe_type").ToString

                    Case Else

                        mObjInvoice.cap = IIf(IsNumeric(mDTProjBill.Rows(0).Item("flag_cap").ToString), mDTProjBill.Rows(0).Item("flag_cap").ToString, 0)
                        mObjInvoice.capAmount = IIf(IsNumeric(mDTProjBill.Rows(0).Item("hourly_cap_amount")), mDTProjBill.Rows(0).Item("hourly_cap_amount"), 0)

                End Select

                ' Any value other than "0", DBNull included because it becomes "", turns the
                ' retainer display on; the balance-due flag below works the same way.
                If mDTProjBill.Rows(0).Item("flag_show_retainer") & "" <> "0" Then
                    mFlagRetainer = True
                Else
                    mFlagRetainer = False
                End If

                If mDTProjBill.Rows(0).Item("invoice_balance_due") & "" <> "0" Then
                    mFlagBalanceDueNotZero = True
                Else
                    mFlagBalanceDueNotZero = False
                End If

                mResult = gf_CreateInvoice(True, mObjInvoice, mFlagCutOffDateStart, mFlagRetainer, mFlagBalanceDueNotZero, mInvoiceID, False, pPreview)

                ' Only results 0 and 1 have their own handling; every other value falls through to
                ' the empty return.
                If mResult = 0 Then
                    Return mInvoiceID
                ElseIf mResult = 1 Then
                    Alert.Show("Draft Invoice already there")
                    Return ""
                End If

            End If
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Appends the ids of finished expense slips (slip_type_id 2) for the invoice's project and
    ''' client to objInv.expenseSQLQuery, each quoted and separated by ", ". It returns True
    ''' whatever it finds.
    ''' </summary>
    Private Shared Function getUnbilledExpenseSlips(ByRef objInv As Invoice, pCutOffDateStart As String, pCutOffDateEnd As String)

        Dim mDTExpSlips As New DataTable
        Dim mSQLQuery As String
        Dim mSQLApproval As String
        Dim mFlagSlipApproval As Short
        Dim mDR As DataRow
        mSQLQuery = ""
        ' A slip qualifies if its completion image marks it complete, approved or no-charge, its
        ' charge status is set and not -1, and its user links to a contact.
        mSQLQuery = "SELECT TE.time_expense_id FROM time_expense TE, [user_table] U, contact C WHERE " & _
                    "TE.ol_client_id = " & HttpContext.Current.Session("gs_ol_client") & " AND TE.project_id = '" & objInv.project_id.ToString & "' " & _
                    "AND (TE.completion_image LIKE '%slip_complete%' " & _
                    "OR TE.completion_image LIKE '%slip_approved%' " & _
                    "OR TE.completion_image LIKE '%slip_nocharge%') " & _
                    "AND (TE.charge_status_id <>-1 AND TE.charge_status_id IS NOT NULL) " & _
                    "AND U.contact_id = C.contact_id AND TE.user_id = U.user_id " & _
                    "AND TE.slip_type_id = 2 "

        mSQLApproval = ""
        mSQLApproval = "SELECT ISNULL(flag_slip_approval,0) From project WHERE project_id='" & objInv.project_id.ToString & "'"
        mFlagSlipApproval = mdlData.gf_ExecuteQueryScalar(mSQLApproval, HttpContext.Current.Session("cnGlobal"))

        ' Projects with slip approval switched on also require each slip to be approved.
        If mFlagSlipApproval = 1 Then mSQLQuery = mSQLQuery & "AND TE.flag_approved =1 "

        ' With a valid start date the filter is an inclusive range; otherwise every slip up to the
        ' end date qualifies.
        If IsDate(pCutOffDateStart) Then
            mSQLQuery = mSQLQuery & "AND TE.slip_date >= '" & Replace(pCutOffDateStart, "'", "''") & "' " & _
                                    "AND TE.slip_date <= '" & Replace(pCutOffDateEnd, "'", "''") & "'"
        Else
            mSQLQuery = mSQLQuery & " AND TE.slip_date <= '" & Replace(pCutOffDateEnd, "'", "''") & "'"
        End If

        mSQLQuery = mSQLQuery & " ORDER BY TE.slip_date ASC "

        mDTExpSlips = gf_GetDataTable2(CType(HttpContext.Current.Session.Item("cnGlobal"), SqlConnection), mSQLQuery)

        If mDTExpSlips IsNot Nothing AndAlso mDTExpSlips.Rows.Count > 0 Then
            For Each mDR In mDTExpSlips.Rows


                ' Text is appended to whatever expenseSQLQuery already holds. Example: ids a and b
                ' give "'a', 'b', ".
                objInv.expenseSQLQuery = objInv.expenseSQLQuery & "'"
                objInv.expenseSQLQuery = objInv.expenseSQLQuery & mDR.Item(0).ToString
                objInv.expenseSQLQuery = objInv.expenseSQLQuery & "'"
                objInv.expenseSQLQuery = objInv.expenseSQLQuery & ", "

            Next
        End If

        If objInv.expenseSQLQuery <> "" Then
            ' Cuts from the last comma onward, so "'a', 'b', " becomes "'a', 'b'", ready for an IN
            ' list.
            objInv.expenseSQLQuery = objInv.expenseSQLQuery.Remove(objInv.expenseSQLQuery.LastIndexOf(","))
        End If

        Return True

    End Function

    ''' <summary>
    ''' Uses the id list in objInv.expenseSQLQuery, in the form getUnbilledExpenseSlips builds, and
    ''' sets invoiced_amount to 0 on each listed slip whose flag_reimbursable is 1. Each update is a
    ''' separate statement, not grouped in a transaction. The result is always True.
    ''' </summary>
    Private Shared Function setNonReimbExpenses(objInv As Invoice)
        Dim mDT As New DataTable
        Dim mSQLQuery As String
        Dim oSQL As New SQLNative

        mSQLQuery = "SELECT time_expense_id, flag_reimbursable FROM time_expense WHERE time_expense_id IN (" & objInv.expenseSQLQuery & ")"
        mDT = gf_GetDataTable2(CType(HttpContext.Current.Session.Item("cnGlobal"), SqlConnection), mSQLQuery)
        If Not mDT Is Nothing Then
            For i As Integer = 0 To mDT.Rows.Count - 1
                ' Appending "" makes DBNull compare as an empty string, so only an explicit 1
                ' triggers the update.
                If mDT.Rows(i).Item("flag_reimbursable") & "" = "1" Then

                    mSQLQuery = "UPDATE time_expense SET invoiced_amount = 0 WHERE time_expense_id = '" & mDT.Rows(i).Item("time_expense_id").ToString & "'"
                    oSQL.ExecuteSql(mSQLQuery, False)
                End If
            Next
        End If

        Return True

    End Function

End Class
