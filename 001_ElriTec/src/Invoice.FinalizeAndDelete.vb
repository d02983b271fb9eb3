' Manages invoice lifecycle data: moving the stored next-invoice number, finalizing a project's
' draft invoice, deleting an invoice while rolling back what it changed, and applying a project's
' overpayments to a newly finalized invoice. All SQL is built as text, with each quoted value
' passed through escapeSqlText first. Statements run either through the session's "cnGlobal"
' connection helpers or through SQLNative. finalizeInvoice drives the finalize path in a fixed
' order: flag the invoice, mark its slips billed, update phase calculations, then settle
' overpayments and credits. deleteAnyInvoice reverses slips, phase totals, project balance and
' applied transactions before recalculating previous balances.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.UI
Imports System.Text.RegularExpressions
Imports CrystalDecisions.Web
Imports System.Web.UI.HtmlControls
Imports System.Web.Configuration
Imports CrystalDecisions.Shared
Imports System.Web.HttpContext
Imports System.Web.SessionState
Imports System.Math
Imports Microsoft.VisualBasic.FileIO
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine

Partial Public Class Invoice

#Region "Attributes"

#End Region

#Region "New Methods/Factory Whatever"

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal. Nothing passes
    ''' through unchanged.
    ''' </summary>
    Private Shared Function escapeSqlText(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' With an old number, rolls the stored number back to it, but only when its trailing numeric
    ''' part is exactly one below the stored one. With an empty old number, writes the stored
    ''' number's successor instead. Either way the result is saved to invoice_defaults and returned;
    ''' an empty return means nothing was written.
    ''' </summary>
    Public Shared Function invoiceNumber_decrement(ByVal sOldNum As String)
        Dim sOldNumSingleString As String
        Dim sOldNumIntAmount As String
        Dim sNewNumberIntAmount As String
        Dim sNewNumberZeros As String

        Dim strArr() As String

        Dim sInvoiceNumber As String


        Dim db As New SQLNative


        ' Uses the class's shared strSQL rather than a local variable.
        strSQL = "SELECT Top 1 invoice_number FROM Invoice_defaults"

        sInvoiceNumber = db.ExecuteScalar(strSQL)

        ' A string compared with Nothing is also equal when it is empty, so an empty stored number
        ' gets a random "TEMP - n" placeholder as well.
        If sInvoiceNumber = Nothing Then
            Dim rnd As New Random
            sInvoiceNumber = "TEMP - " & rnd.Next
        End If

        If sInvoiceNumber <> "" Then
            ' The first separator found, in the order dash, space, dot, decides the split. With no
            ' separator, splitting on the null character leaves the whole string as the only
            ' element.
            If sInvoiceNumber.Contains("-") Then
                strArr = sInvoiceNumber.Split("-")
            ElseIf sInvoiceNumber.Contains(" ") Then
                strArr = sInvoiceNumber.Split(" ")
            ElseIf sInvoiceNumber.Contains(".") Then
                strArr = sInvoiceNumber.Split(".")
            Else
                strArr = sInvoiceNumber.Split(ControlChars.NullChar)
            End If
        End If
        ' The last piece is taken as the numeric part; CDbl below throws if it is not numeric.
        sNewNumberIntAmount = strArr(strArr.Length - 1)


        If sOldNum <> "" Then


            If sOldNum.Contains("-") Then
                strArr = sOldNum.Split("-")
            ElseIf sOldNum.Contains(" ") Then
                strArr = sOldNum.Split(" ")
            ElseIf sOldNum.Contains(".") Then
                strArr = sOldNum.Split(".")
            Else
                strArr = sOldNum.Split(ControlChars.NullChar)
            End If
            sOldNumIntAmount = strArr(strArr.Length - 1)
            ' Example: stored "INV-0042" and old "INV-0041" gives 41 = 42 - 1, so "INV-0041"
            ' becomes the stored number again.
            If CDbl(sOldNumIntAmount) = CDbl(sNewNumberIntAmount) - 1 Then
                sInvoiceNumber = sOldNum
            Else
                ' A gap between the numbers means another invoice was issued after the old one, so
                ' the counter is left alone.
                Return ""
            End If

        Else
            ' This branch builds the next number from the stored one, keeping its prefix and zero
            ' padding.
            Dim iSymbolPosition As Integer
            Dim i As Integer
            Dim count As Integer
            sOldNum = sInvoiceNumber

            Dim symbolList As String() = {"-", " ", "."}
            Dim item As String = ""
            Dim iSymbolCount As Integer
            For iSymbolPosition = 0 To symbolList.Length - 1
                item = symbolList(iSymbolPosition)
                Dim SymbolRegex As New Regex(item)

                iSymbolCount = SymbolRegex.Matches(sOldNum).Count


                If iSymbolCount > 0 Then Exit For
            Next

            If iSymbolCount > 0 Then
                iSymbolPosition = sOldNum.IndexOf(item, 0)
            Else
                iSymbolPosition = -1
            End If
            ' Everything after the separator is the counter; with position -1 this is the whole
            ' string.
            sOldNumIntAmount = sOldNum.Substring(iSymbolPosition + 1)
            count = sOldNum.Length - iSymbolPosition


            ' The prefix keeps the separator itself.
            sOldNumSingleString = sOldNum.Substring(0, sOldNum.Length - count + 1)
            sNewNumberIntAmount = (CDbl(sOldNumIntAmount) + 1)
            sNewNumberZeros = ""

            ' Pads back to the counter's original width. Example: "INV-0041" gives count 5 and
            ' "42", so 5 - 2 - 1 = 2 zeros and "INV-0042". A counter that grows a digit gets no
            ' padding.
            For i = 1 To count - sNewNumberIntAmount.Length - 1
                sNewNumberZeros += "0"
            Next
            sInvoiceNumber = sOldNumSingleString & sNewNumberZeros & sNewNumberIntAmount

        End If


        ' Rewrites invoice_number on every invoice_defaults row, since the statement has no WHERE
        ' clause.
        strSQL = "UPDATE invoice_defaults SET invoice_number='" + escapeSqlText(sInvoiceNumber) + "'"
        db.ExecuteSql(strSQL, False)

        Return sInvoiceNumber

    End Function

    ''' <summary>
    ''' Swaps the invoice's slips to the billed images, limited to the session's client. Any
    ''' exception is swallowed and reported as False.
    ''' </summary>
    Private Shared Function finalizeSlips(ByVal pInvID As String) As Boolean
        Try
            Dim strSQL As String = "UPDATE time_expense SET completion_image = '../AO_Images/slip_billed.png', clc_completion_image = '../AO_Images/slip_billed_sm.png' " & _
            "WHERE ol_client_id = " & HttpContext.Current.Session("gs_ol_client") & " " & _
            "AND invoice_id = '" + escapeSqlText(pInvID) + "'"
            gf_ExecuteQuery(Current.Session("cnGlobal"), strSQL)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Nulls the invoice billing fee and percent columns on every phase of the project, then on the
    ''' project row. If the first update throws, the second is skipped and False is returned.
    ''' </summary>
    Private Shared Function clearProjectInvoicedAmounts(ByVal iProjectID As String) As Boolean

        Dim db As New SQLNative

        Try
            Dim strSQL As String
            strSQL = "UPDATE project_phase SET clc_invoice_bill_fees = NULL, clc_invoice_bill_percent = NULL, invoice_bill_fees = NULL, invoice_bill_percent = NULL " & _
                 "WHERE project_id = '" + escapeSqlText(iProjectID) + "'"
            db.ExecuteSql(strSQL, False)

            strSQL = "UPDATE project SET invoice_bill_fees = NULL, invoice_bill_percent = NULL, clc_inv_t_bill_fees = NULL, clc_inv_t_bill_prcnt = NULL WHERE project_id = '" + escapeSqlText(iProjectID) + "'"
            db.ExecuteSql(strSQL, False)

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Undoes an invoice and deletes it. The sequence is: restore its slips, reverse phase and
    ''' project totals (finalized invoices only), delete line items and the invoice, unapply
    ''' transactions, recalculate previous balances, refresh the contact's billing colour. Returns
    ''' True whenever it finishes; exceptions propagate.
    ''' </summary>
    Public Shared Function deleteAnyInvoice(ByVal iInvoiceID As String, ByVal iProjectID As String, ByVal ol_client_id As String, Optional ByVal isDraft As Boolean = True) As Boolean
        Dim strSQL As String
        ' Draft deletion restores every draft-marked slip of the project, not only this invoice's
        ' slips.
        strSQL = "SELECT * From Time_Expense WHERE completion_image LIKE '%slip_draft%' AND project_id = '" + escapeSqlText(iProjectID) + "'"


        Dim timeExpense As New Time_Expense
        Dim dt As New DataTable
        Dim columns As New ArrayList
        Dim iSlipCount As Integer
        Dim contactid As String

        ' Finalized invoices restore only the billed slips carrying this invoice's id.
        If (Not isDraft) Then
            strSQL = "SELECT * From Time_Expense WHERE completion_image LIKE '%slip_billed%' AND project_id = '" + escapeSqlText(iProjectID) + "' AND invoice_id = '" + escapeSqlText(iInvoiceID) + "'"

        End If

        ' Each row is written back through Time_Expense. ParamList names exactly the columns the
        ' update touches.
        dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), strSQL)
        If (Not dt Is Nothing) Then

            For iSlipCount = 0 To dt.Rows.Count - 1
                timeExpense = New Time_Expense
                columns.Clear()

                ''Logic to return slips back to proper status
                '*********************************************
                If fnSlipApprovalRequird(iProjectID) = True Then
                    If (dt.Rows(iSlipCount)("flag_approved") & "" = "" Or dt.Rows(iSlipCount)("flag_approved") & "" = "0") Then
                        timeExpense.completion_image = "..\AO_Images\slip_complete.png"
                    Else
                        timeExpense.completion_image = "..\AO_Images\slip_approved.png"
                    End If
                ElseIf dt.Rows(iSlipCount)("charge_status_id") = 0 Then
                    timeExpense.completion_image = "..\AO_Images\slip_nocharge.png"
                Else
                    timeExpense.completion_image = "..\AO_Images\slip_complete.png"
                End If
                ' Every restored slip loses its markup and invoiced amount.
                columns.Add("completion_image")
                timeExpense.markup = 0
                columns.Add("markup")
                timeExpense.invoiced_amount = 0
                columns.Add("invoiced_amount")

                ''Totals
                '*********
                'Slip type 1 which is credit is gonna be ZERO
                If (dt.Rows(iSlipCount)("charge_status_id") & "" = "0" And dt.Rows(iSlipCount)("slip_type_ID") & "" = "1") Then
                    timeExpense.total = 0
                    columns.Add("total")
                    timeExpense.total_with_tax = 0
                    columns.Add("total_with_tax")

                ElseIf (dt.Rows(iSlipCount)("rate_type_id") & "" = "1" And IsNumeric(dt.Rows(iSlipCount)("hours") & "") _
                    And IsNumeric(dt.Rows(iSlipCount)("bill_rate") & "")) Then
                    ' Hourly rate type: total = hours × bill rate.
                    timeExpense.total = dt.Rows(iSlipCount)("hours") * dt.Rows(iSlipCount)("bill_rate")
                    columns.Add("total")

                ElseIf (dt.Rows(iSlipCount)("rate_type_id") & "" = "2" And IsNumeric(dt.Rows(iSlipCount)("bill_rate"))) Then
                    ' Rate type 2 takes the bill rate itself as the total. Other rate types leave
                    ' total unset.
                    timeExpense.total = dt.Rows(iSlipCount)("bill_rate")
                    columns.Add("total")

                End If

                'Taxes
                '******
                'Tax 1
                If ((dt.Rows(iSlipCount)("flag_tax1") & "" <> "") AndAlso (dt.Rows(iSlipCount)("flag_tax1") & "" = True And IsNumeric(dt.Rows(iSlipCount)("tax1") & "") And dt.Rows(iSlipCount)("tax_method") & "" <> "no_tax")) Then
                    ' Tax is first accumulated here as the tax amount alone. Tax 1 applies unless
                    ' the method is "no_tax"; tax 2 only applies under "two_rates".
                    timeExpense.total_with_tax = dt.Rows(iSlipCount)("tax1") * timeExpense.total
                End If

                'Tax 2
                If ((dt.Rows(iSlipCount)("flag_tax2") & "" <> "") AndAlso (dt.Rows(iSlipCount)("flag_tax2") & "" = "True" And IsNumeric(dt.Rows(iSlipCount)("tax2") & "") And dt.Rows(iSlipCount)("tax_method") & "" = "two_rates")) Then
                    timeExpense.total_with_tax += dt.Rows(iSlipCount)("tax2") * timeExpense.total
                End If

                ' Turns the accumulated tax into the gross amount. Example: 2 hours at 50 with
                ' tax1 0.1 gives total 100, tax 10 and total_with_tax 110.
                timeExpense.total_with_tax = timeExpense.total + timeExpense.total_with_tax
                columns.Add("total_with_tax")
                Dim emptyGuid As Guid
                ' An unassigned Guid is the all-zero value, written to detach the slip from the
                ' invoice.
                timeExpense.invoice_id = emptyGuid
                columns.Add("invoice_id")

                timeExpense.time_expense_id = dt.Rows(iSlipCount)("time_expense_id")
                columns.Add("time_expense_id")

                timeExpense.ParamList = columns
                timeExpense.CreateUpdateTimeExpense(True, False)

            Next

        End If

        'updating the project_phase table by deleting the invoice
        strSQL = "SELECT SUM(ISNULL(amount,0)) AS amount, project_phase_id FROM invoice_lineitems WHERE invoice_id = '" + escapeSqlText(iInvoiceID) + "' GROUP BY project_phase_id"
        ' Per-phase sums must be read before the delete below removes the line items they come
        ' from.
        dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), strSQL)
        strSQL = "DELETE From invoice_lineitems WHERE invoice_id = '" + escapeSqlText(iInvoiceID) + "'"
        gf_ExecuteQuery(Current.Session("cnGlobal"), strSQL)
        ' Draft line items never reached the phase totals, so only finalized invoices are reversed
        ' here.
        If (Not dt Is Nothing) AndAlso (dt.Rows.Count > 0) AndAlso (Not isDraft) Then
            Dim phaseRow As DataRow
            For Each phaseRow In dt.Rows

                If (phaseRow("amount") <> 0) Then
                    strSQL = "UPDATE project_phase SET "
                    strSQL = strSQL & "clc_invoiced_fees_fixed = ISNULL(clc_invoiced_fees_fixed, 0) - " & phaseRow("amount")
                    strSQL = strSQL & ", clc_invoiced_fees_remaining = ISNULL(clc_invoiced_fees_remaining, 0) + " & phaseRow("amount")
                    ' Moves the amount from invoiced back to remaining, only on phases whose
                    ' invoiced fixed fees are still positive.
                    strSQL = strSQL & " WHERE project_phase_id = '" & phaseRow("project_phase_id").ToString & "'" & " AND ISNULL(clc_invoiced_fees_fixed, 0) > 0"

                    gf_ExecuteQuery(Current.Session("cnGlobal"), strSQL)
                    ' Recomputes the percent from the new fixed amount. Example: 1500 invoiced
                    ' against a 3000 budget gives 0.5; a null budget divides by 1.
                    strSQL = "UPDATE project_phase SET clc_invoiced_percent = clc_invoiced_fees_fixed / ISNULL(budget_fees_fixed, 1)" & " WHERE project_phase_id = '" & phaseRow("project_phase_id").ToString & "'"

                    gf_ExecuteQuery(Current.Session("cnGlobal"), strSQL)

                End If

            Next

        End If

        If (Not isDraft) Then
            ' The join needs the invoice row, so the balance must drop before the invoice is
            ' deleted.
            strSQL = "UPDATE project SET clc_t_project_balance = ISNULL(clc_t_project_balance, 0) - ISNULL(invoice_amount, 0) from invoice WHERE "
            strSQL += "project.project_id=invoice.project_id AND invoice.invoice_id= '" + escapeSqlText(iInvoiceID) + "'"

            gf_ExecuteQuery(Current.Session("cnGlobal"), strSQL)
        End If
        'delete draft invoice
        strSQL = "DELETE From invoice WHERE invoice_id = '" + escapeSqlText(iInvoiceID) + "'"
        gf_ExecuteQuery(Current.Session("cnGlobal"), strSQL)

        'unapply any transaction on this invoice
        strSQL = "UPDATE transaction_items SET invoice_id_on = null WHERE invoice_id_on = '" + escapeSqlText(iInvoiceID) + "'"
        ' Transactions that pointed at the invoice stay but no longer target it.
        gf_ExecuteQuery(Current.Session("cnGlobal"), strSQL)

        Dim db As New SQLNative
        Dim conn As New System.Data.SqlClient.SqlConnection(db.ConnectionString)
        Try
            Dim command As New SqlCommand
            If (conn.State <> ConnectionState.Open) Then
                conn.Open()
            End If
            ' The stored procedure runs inside its own transaction on a separate connection,
            ' committed on success.
            Dim SqlTrans As SqlTransaction = conn.BeginTransaction

            command = conn.CreateCommand()
            command.Connection = conn
            command.Transaction = SqlTrans

            command.CommandType = CommandType.StoredProcedure
            command.CommandText = "Recal_Inv_Previous_Balance"
            command.Parameters.Add(New SqlParameter("@in_proj", SqlDbType.UniqueIdentifier))

            ' Guid.Parse throws on a non-GUID project id; by then the deletes above have already
            ' run.
            command.Parameters("@in_proj").Value = Guid.Parse(iProjectID)

            command.ExecuteNonQuery()

            SqlTrans.Commit()
            conn.Close()
        Finally
            If conn IsNot Nothing Then
                conn.Dispose()
            End If
        End Try

        ' A missing project yields an empty contact id through the & "" concatenation.
        contactid = gf_ExecuteQueryScalar("SELECT Contact_ID FROM Project WHERE Project_ID='" + escapeSqlText(iProjectID) + "'", Current.Session("cnGlobal")) & ""
        Contact.gf_BillingColor(contactid)

        Return True

    End Function

    ''' <summary>
    ''' Finalizes the project's draft invoice, if there is one, and returns True in every case. The
    ''' helper results are not checked.
    ''' </summary>
    Public Shared Function finalizeInvoice(ByVal pProjID As String) As Object

        ' The scalar query takes only the first draft invoice it finds.
        Dim sSQL As String = "SELECT invoice_id from invoice WHERE project_id = '" & escapeSqlText(pProjID) & "' AND flag_draft=1"
        Dim InvoiceID As String = gf_ExecuteQueryScalar(sSQL, Current.Session("cnGlobal"))

        If InvoiceID <> "" Then
            ' The alternate invoice number replaces the regular one when present.
            sSQL = "UPDATE invoice set flag_draft = null, flag_finalized = 1, clc_outstanding = 1, invoice_number = ISNULL(alt_invoice_number, invoice_number)  WHERE invoice_id = '" & escapeSqlText(InvoiceID) & "'"
            gf_ExecuteQuery(Current.Session("cnGlobal"), sSQL)

            ' The later steps must follow the flag update: the phase calculations and overpayment
            ' checks read the finalized invoice.
            finalizeSlips(InvoiceID)

            'this function will save the amounts from lineitems to project_phase
            fp_UpdatePhaseCals(pProjID, InvoiceID, Invoice.Action.Finalized)

            'Fix overpayment and refund
            checkOverPayments(pProjID, InvoiceID)
            checkCredits(pProjID, InvoiceID)
        End If

        Return True
    End Function

#End Region

    ''' <summary>
    ''' Converts the project's overpayment transactions into payments on the given invoice until the
    ''' invoice is paid or the net overpayment runs out. Any remainder is split off and left as an
    ''' overpayment. Each invoice update is committed in its own transaction on one connection,
    ''' disposed in Finally.
    ''' </summary>
    Private Shared Function checkOverPayments(ByVal pProjID As String, ByVal pInvID As String) As Boolean
        Dim conn As System.Data.SqlClient.SqlConnection
        Dim isFixed As Boolean
        Dim dtOverPayments As DataTable
        Dim dtInvoice As DataTable
        Dim isFullyPaid As Boolean
        Dim deltaPayment As Decimal
        Dim overPayment As Decimal
        Dim invoiceRemAmount As Decimal
        Dim newPayment As Decimal
        Dim totPaymentAmount As Decimal = 0
        Dim totRefundAmount As Decimal = 0
        Dim itemTransaction As New TransactionItem
        Dim invoiceToUpdate As New Invoice
        Dim overPaymentRow As DataRow
        Dim lTransTemp As SqlTransaction
        Dim strSQL As String

        dtOverPayments = New DataTable
        dtInvoice = New DataTable

        'Check total refund amount first
        strSQL = "SELECT SUM(ISNULL(amount, 0)) FROM transaction_items WHERE project_id = '" & escapeSqlText(pProjID) & "' AND flag_refund = 1 AND trans_type = 'Refund'"

        ' strSQL is reused to hold the scalar result; a non-numeric result leaves the refund total
        ' at zero.
        strSQL = gf_ExecuteQueryScalar(strSQL, Current.Session("cnGlobal"))
        If IsNumeric(strSQL) = True Then
            totRefundAmount = CType(strSQL, Decimal)
        End If

        'Check overpayments and credits after finalization. Move them to last invoice layer
        strSQL = "SELECT * FROM transaction_items WHERE project_id = '" & escapeSqlText(pProjID) & "' AND trans_type = 'Overpayment'"
        dtOverPayments = gf_GetDataTable2(Current.Session("cnGlobal"), strSQL)

        If dtOverPayments Is Nothing OrElse dtOverPayments.Rows.Count = 0 Then
            Return True
        End If

        ' Sums the overpayment rows and nets out refunds to get the most that may be applied.
        overPayment = dtOverPayments.Compute("SUM(amount)", "")
        overPayment = Decimal.Subtract(overPayment, totRefundAmount) ' deduct total refund amount first

        ' The overpayment net of refunds is checked again in SQL. When that is not positive
        ' either, nothing is left to apply.
        ' For example, 100 overpaid and 150 refunded gives -50, so nothing is applied.
        If overPayment <= 0 Then
            'Check if overpayment exists first before doing anything
            strSQL = "SELECT SUM(CASE WHEN T.trans_type = 'Overpayment' THEN T.amount END) - SUM(CASE WHEN T.trans_type = 'Refund' THEN T.amount END) AS REM FROM [transaction_items] T WHERE T.project_id = '" & escapeSqlText(pProjID) & "'"
            ' Both outcomes of this re-check return True, so no overpayment is applied when the
            ' netted sum is not positive.
            strSQL = gf_ExecuteQueryScalar(strSQL, Current.Session("cnGlobal"))
            If CDbl(strSQL) > 0 Then
                'overPayment exists
                Return True
            End If
            Return True
        End If

        ' Opened before Try, so an Open failure skips the Finally dispose.
        Dim db As New SQLNative
        conn = New System.Data.SqlClient.SqlConnection(db.ConnectionString)
        If (conn.State <> ConnectionState.Open) Then
            conn.Open()
        End If
        Try
        strSQL = "SELECT * FROM invoice where invoice_id = '" & escapeSqlText(pInvID) & "'"
        dtInvoice = gf_GetDataTable2(Current.Session("cnGlobal"), strSQL)

        If (dtInvoice Is Nothing OrElse dtInvoice.Rows.Count <= 0) Then
            Return False
        End If

        ' The invoice amount is the starting balance still owed.
        invoiceRemAmount = CDec(dtInvoice.Rows(0)("invoice_amount"))

        ' Example: invoice 300 with overpayments 100 and 250 and no refunds. The 100 is applied in
        ' full, leaving 200 owed. The 250 is then split into a 200 payment and a 50 overpayment,
        ' and the loop stops as fully paid.
        For counter As Integer = 0 To dtOverPayments.Rows.Count - 1
            ' A fresh transaction per row, since each one is committed inside the loop.
            lTransTemp = conn.BeginTransaction
            overPaymentRow = dtOverPayments.Rows(counter)
            newPayment = CDec(overPaymentRow("amount"))

            ' Caps the row at the net overpayment not yet applied.
            If newPayment > (overPayment - totPaymentAmount) Then
                newPayment = overPayment - totPaymentAmount
            End If

            TypeHelper.gf_FillObjectProperties(itemTransaction, dtOverPayments.Rows(counter))

            ' The whole row fits, so the existing transaction is retyped as a payment against the
            ' invoice.
            If invoiceRemAmount >= newPayment Then
                invoiceRemAmount -= newPayment
                itemTransaction.State = BoState.Old
                itemTransaction.trans_type = "Payment"
                itemTransaction.invoice_id = dtInvoice.Rows(0)("invoice_id")
                itemTransaction.account_code = Nothing
                itemTransaction.account_text = Nothing
                invoiceToUpdate = New Invoice
                If invoiceRemAmount = 0 Then
                    isFullyPaid = True
                    invoiceToUpdate.flag_fully_paid = 1
                End If
                invoiceToUpdate.invoice_id = Guid.Parse(pInvID)
                invoiceToUpdate.invoice_paid = totPaymentAmount + newPayment
                invoiceToUpdate.invoice_remaining = invoiceRemAmount
                InvoiceDAL.gf_UpdateInvoice(invoiceToUpdate, conn, lTransTemp, "flag_fully_paid,invoice_paid,invoice_remaining,invoice_id")
                If lTransTemp IsNot Nothing Then
                    lTransTemp.Commit()
                End If
                itemTransaction.gf_Save()
                totPaymentAmount += newPayment
            Else
                ' The row is larger than the amount owed. The old row keeps the excess with no
                ' invoice, and a new payment row covers what was owed.
                deltaPayment = newPayment - invoiceRemAmount
                itemTransaction.amount = deltaPayment
                itemTransaction.account_code = Nothing
                itemTransaction.account_text = Nothing
                itemTransaction.invoice_id = Nothing
                itemTransaction.State = BoState.Old
                itemTransaction.gf_Save()

                ' Marking it New with a new id makes gf_Save insert a second row instead of
                ' updating the first.
                itemTransaction.State = BoState.New
                itemTransaction.transaction_item_id = Guid.NewGuid()
                itemTransaction.invoice_id = Guid.Parse(dtInvoice.Rows(0)("invoice_id").ToString)
                itemTransaction.amount = invoiceRemAmount
                itemTransaction.trans_type = "Payment"
                itemTransaction.gf_Save()
                isFullyPaid = True

                invoiceToUpdate = New Invoice
                invoiceToUpdate.invoice_id = Guid.Parse(pInvID)
                invoiceToUpdate.flag_fully_paid = 1
                invoiceToUpdate.invoice_paid = totPaymentAmount + invoiceRemAmount
                invoiceToUpdate.invoice_remaining = 0
                InvoiceDAL.gf_UpdateInvoice(invoiceToUpdate, conn, lTransTemp, "flag_fully_paid,invoice_paid,invoice_remaining,invoice_id")
                If lTransTemp IsNot Nothing Then
                    lTransTemp.Commit()
                End If
                totPaymentAmount += newPayment
            End If

            ' A fully paid invoice takes no more overpayments.
            If isFullyPaid = True Then Exit For

            overPaymentRow = Nothing
            ' Stops once the net overpayment is used up.
            If (overPayment - totPaymentAmount) <= 0 Then
                Return True
            End If

        Next

        Return isFixed
        Finally
            ' Runs on every exit from the Try, including the early Return statements.
            conn.Dispose()
        End Try

    End Function

End Class
