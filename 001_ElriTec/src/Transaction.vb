' Models a billing transaction (payment, credit, refund, retainer or overpayment) with its line
' items and the invoices it touches, and persists all of them to SQL Server. gf_save and gf_Delete
' each open their own connection and run every header, item and invoice write inside one
' SqlTransaction. After the commit, they recalculate project balances through
' lf_UpdateClientProjectBalance on a separate connection with no transaction, and call
' Contact.gf_BillingColor last in a Finally block. The State property drives persistence: New
' headers and items are inserted, others are updated or deleted, and gf_GetTransaction marks
' everything it loads as Old so a later save leaves those rows alone. The constructors prefill a
' fresh transaction number and project or contact details, or reload a stored row's number and
' amounts.
Imports System.Data.SqlClient
Imports System.Web
#Region " Transaction class "
''' <summary>
''' this transaction class to do the transaction  actions
''' </summary>
''' <remarks></remarks>
Public Class Transaction
    Public Property trans_id As Guid
    Public Property trans_no As Integer
    Public Property project_id As Nullable(Of Guid)
    Public Property contact_id As Nullable(Of Guid)
    Public Property cl_client_id As Nullable(Of Integer)
    Public Property create_date As Nullable(Of Date)
    Public Property Modify_date As Nullable(Of Date)
    Public Property account_code As String
    Public Property account_name As String
    Public Property retainer_amount As Nullable(Of Double)
    ''' <summary>
    ''' Starts at 0 rather than Nothing, so a new transaction has a numeric amount before any value
    ''' is assigned; gf_save negates this value when a retainer is transferred to another project.
    ''' </summary>
    Public Property amount As Nullable(Of Double) = 0
    Public Property flag_credit As Nullable(Of Integer)
    Public Property flag_exported_to_accounting As Nullable(Of Integer)
    Public Property project_number As String
    Public Property notes() As String
        Get
            ' Only the getter truncates: snote keeps the full text that was set, while every read
            ' through notes returns at most its first 298 characters.
            Return Left(snote, 298)
        End Get
        Set(ByVal value As String)
            snote = value
        End Set
    End Property
    Public Property flag_payment As Nullable(Of Integer)
    Public Property flag_payment_to_retainer As Nullable(Of Integer)
    Public Property flag_refund As Nullable(Of Integer)
    Public Property flag_refund_retainer As Nullable(Of Integer)
    Public Property transaction_date As Nullable(Of Date)
    Public Property flag_retainer As Nullable(Of Integer)
    Public Property last_bill_id As Nullable(Of Integer)
    Public Property clc_refund As Nullable(Of Double)
    Public Property clc_retainer As Nullable(Of Double)
    Public Property clc_payment As Nullable(Of Double)
    Public Property clc_credit As Nullable(Of Double)
    Public Property modified_by_id As Nullable(Of Guid)
    Public Property created_by_id As Nullable(Of Guid)
    Public Property clc_contact_name As String
    Public Property clc_project_number As String
    Public Property clc_project_name As String
    Public Property credit_amount As Nullable(Of Double)
    Public Property cetainer_amount As Nullable(Of Double)
    Public Property temp_project_number As String
    Public Property clc_transaction_type As String
    Public Property flag_payment_from_retainer As Nullable(Of Integer)
    ''' <summary>
    ''' Defaults to 0; the loading constructor overwrites it from the stored row, where a NULL
    ''' column also becomes 0 through gettablefieldval.
    ''' </summary>
    Public Property clc_amount_remaining As Nullable(Of Double) = 0
    Public Property clc_account_balance As Nullable(Of Double)
    Public Property clc_retainer_balance As Nullable(Of Double)
    Public Property qblinkid As String
    ''' <summary>
    ''' gf_save inserts the header when this is New and updates it for any other value; the
    ''' parameterless and project/contact constructors leave it New, while the loading constructor
    ''' and gf_GetTransaction set it to Old.
    ''' </summary>
    Public Property State As BoState = BoState.New
    Public Property amounttoapply As Decimal
    ''' <summary>
    ''' Comma-separated list of invoice columns handed to InvoiceDAL.gf_UpdateInvoice; gf_save
    ''' appends clc_outstanding to it, and gf_Delete overwrites it both before its loop and inside
    ''' the payment branch.
    ''' </summary>
    Public Property helperInvocieFields As String
    Private snote As String
    ''' <summary>
    ''' Set only on the target copy created in gf_save, where it holds the trans_id of the source
    ''' transaction the retainer was moved from.
    ''' </summary>
    Public Property transfer_trans_id As Nullable(Of Guid)

    ''' <summary>
    ''' Each item's State decides in gf_save whether it is inserted, updated, deleted or skipped,
    ''' except items in a retainer transfer, which are always inserted.
    ''' </summary>
    Public Property TransactionItems As New List(Of TransactionItem)
    ''' <summary>
    ''' gf_save writes back only the entries whose State is Dirty; gf_GetTransaction fills this list
    ''' with the invoices referenced by the loaded items and marks them Old.
    ''' </summary>
    Public Property AfecttedInvoices As New List(Of Invoice)
    Public Property InvoiceCollection As New List(Of Invoice)
    Public Property ProjectCollection As List(Of Project)

    ''' <summary>
    ''' to store the helper table 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HelperTable As New DataTable

    ''' <summary>
    ''' this function will add the the  a new transaction  with it items 
    ''' </summary>
    ''' <returns>1  if saved  and 0 if not </returns>
    ''' <remarks></remarks>
    Public Function gf_save() As Integer
        ' Returns 1 after a commit. An exception from any write propagates to the caller, and
        ' because the commit was never reached, disposing the connection rolls back everything
        ' written so far.
        Try
            ' A new connection is opened per call, and every DAL call below receives both it and
            ' sqlTrn, so the header, items and invoice updates commit or roll back together.
            Using GlobalConnection As New SqlConnection(New SQLNative().ConnectionString)
                If GlobalConnection.State <> ConnectionState.Open Then
                    GlobalConnection.Open()
                End If
                Dim sqlTrn As SqlTransaction
                sqlTrn = GlobalConnection.BeginTransaction
                ' Any State other than New, including Old, Dirty and Deleted, leads to an update
                ' of the header row.
                If Me.State = BoState.[New] Then
                    TransactionDAL.gf_AddTransaction(Me, GlobalConnection, sqlTrn)
                Else
                    TransactionDAL.gf_UpdateTransaction(Me, GlobalConnection, sqlTrn)
                End If

                ' Keeps Me.amount from being negated more than once when several items are
                ' transferred in the same save.
                Dim sourceAmountNegated As Boolean = False
                For Each Item In Me.TransactionItems
                    Dim flag_diff_payment As Boolean?
                    flag_diff_payment = (Item.project_id <> Me.project_id)
                    ' Only the value 3 selects the transfer path; other values of
                    ' flag_payment_from_retainer leave items to the State-based handling below.
                    Dim flag_retainer_to_another_project As Boolean? = (Me.flag_payment_from_retainer = 3)
                    Dim flag_update_transactionItemRetainer As Boolean? = (flag_diff_payment AndAlso flag_retainer_to_another_project)
                    If flag_update_transactionItemRetainer Then
                        ' MemberwiseClone makes a shallow copy, so the target shares
                        ' TransactionItems, AfecttedInvoices and HelperTable with Me. Because it
                        ' is typed as Object, its members are reached by late binding.
                        Dim _Target_transaction = Me.MemberwiseClone
                        ' The link to the source is copied before the id is replaced, so the
                        ' target keeps a reference to the original trans_id.
                        _Target_transaction.transfer_trans_id = _Target_transaction.trans_id
                        _Target_transaction.trans_id = Guid.NewGuid()
                        _Target_transaction.project_id = Item.project_id
                        ' The target carries only this item's amount, not the header total. For
                        ' example, a 500 item taken from a 1200 header gives a target of 500.
                        _Target_transaction.amount = Item.amount
                        ' Flipping the flags makes the target a payment into the retainer of the
                        ' item's project, instead of another draw from a retainer.
                        _Target_transaction.flag_payment_from_retainer = 0
                        _Target_transaction.flag_payment_to_retainer = 1
                        ' The target takes its number from gf_GetNewTransactionNumber.
                        _Target_transaction.trans_no = TransactionDAL.gf_GetNewTransactionNumber(GlobalConnection, sqlTrn)
                        ' Me.amount is negated only once further down, so the target records the
                        ' positive transfer amount.
                        _Target_transaction.clc_retainer_balance = If(sourceAmountNegated, -Me.amount, Me.amount)
                        _Target_transaction.clc_project_name = Item._tProjectName
                        _Target_transaction.clc_project_number = Item._tProjectnumber
                        ' The target header is inserted before its item, inside the same SQL
                        ' transaction.
                        TransactionDAL.gf_AddTransaction(_Target_transaction, GlobalConnection, sqlTrn)

                        ' First write of the item, attached to the target transaction. Empty or
                        ' Nothing notes become "Retainer Transfer", and flag_retainer_payment_to =
                        ' 1 marks this row as the incoming side.
                        Item.flag_exported_for_accounting = flag_exported_to_accounting
                        Item.flag_payment = _Target_transaction.flag_payment
                        Item.trans_id = _Target_transaction.trans_id
                        If Item.notes = "" Then Item.notes = "Retainer Transfer"
                        Item.flag_retainer_payment_to = 1
                        TransactionItemDALC.gf_CreateNewTransactionItem(Item, GlobalConnection, sqlTrn)

                        ' The same Item object is reused for the outgoing row: a new id, the
                        ' source trans_id and project, and the negated amount. A 500 transfer
                        ' therefore stores +500 on the target project and -500 on the source
                        ' project, and the Item keeps the source-side values in memory.
                        Item.trans_id = Me.trans_id
                        Item.transaction_item_id = Guid.NewGuid
                        Item.project_id = Me.project_id
                        Item._tProjectName = Me.clc_project_name
                        Item._tProjectnumber = Me.clc_project_number
                        Item.amount *= -1
                        Item.flag_retainer_payment_to = 0
                        TransactionItemDALC.gf_CreateNewTransactionItem(Item, GlobalConnection, sqlTrn)
                        ' Negated once per save. For example, 500 becomes -500, and further
                        ' transfer items leave it at -500.
                        If Not sourceAmountNegated Then
                            Me.amount *= -1
                            sourceAmountNegated = True
                        End If
                        ' The header is rewritten after each transfer item so the stored amount
                        ' matches the negated value.
                        TransactionDAL.gf_UpdateTransaction(Me, GlobalConnection, sqlTrn)
                    Else
                        ' Non-transfer items are persisted by State: New rows are inserted with
                        ' the header's flag_payment, Dirty rows updated, Deleted rows removed by
                        ' id, and Old rows left untouched.
                        Item.flag_exported_for_accounting = flag_exported_to_accounting
                        If Item.State = BoState.[New] Then
                            Item.flag_payment = flag_payment
                            TransactionItemDALC.gf_CreateNewTransactionItem(Item, GlobalConnection, sqlTrn)
                        ElseIf Item.State = BoState.Dirty Then
                            TransactionItemDALC.gf_UpdateTransactionItem(Item, GlobalConnection, sqlTrn)
                        ElseIf Item.State = BoState.Deleted Then
                            TransactionItemDALC.gf_DeleteTransactionItem(Item.transaction_item_id, GlobalConnection, sqlTrn)
                        End If
                    End If
                Next

                'update the transaction affected invoice if any 
                For Each invoiceItem In AfecttedInvoices
                    ' The column list is the caller-set helperInvocieFields with clc_outstanding
                    ' appended.
                    If invoiceItem.State = BoState.Dirty Then
                        InvoiceDAL.gf_UpdateInvoice(invoiceItem, GlobalConnection, sqlTrn, Me.helperInvocieFields + ",clc_outstanding")
                    End If
                Next

                ' Balances are recalculated only after the commit and on their own connection, so
                ' they read the rows just committed.
                If sqlTrn IsNot Nothing Then
                    sqlTrn.Commit()
                    ' contact_id is converted to Guid for this call, so it must hold a value here.
                    lf_UpdateClientProjectBalance(Me.contact_id)

                    Return 1
                Else
                    Return 0
                End If
            End Using
        Catch ex As SqlException
            ' Both handlers rethrow to the caller; the Using block has already disposed the
            ' connection by then.
            Throw ex
        Catch ex As Exception
            Throw ex
        Finally
            ' Runs after success, failure and the early -1 return of gf_Delete alike, outside the
            ' SQL transaction.
            Contact.gf_BillingColor(Me.contact_id.ToString)
        End Try
    End Function

    ''' <summary>
    ''' this function will delete all transaction info including its items if any  and all database table 
    ''' and files related to this transaction 
    ''' </summary>
    ''' <returns>0 if not deleted  1 if deleted</returns>
    ''' <remarks>it will return 0 if not deleted  1 if deleted </remarks>
    Public Function gf_Delete() As Integer
        ' Reverses each item's effect on its invoices, deletes the items and the header, and then
        ' recalculates invoice totals, all in one SQL transaction. Returns 1 after a commit, or -1
        ' when a retainer that was paid into has already been drawn from.
        Try
            ' Same pattern as gf_save: one connection and one SqlTransaction cover every write, so
            ' an exception or the early -1 return leaves nothing committed.
            Using GlobalConnection As New SqlConnection(New SQLNative().ConnectionString)
                If GlobalConnection.State <> ConnectionState.Open Then
                    GlobalConnection.Open()
                End If

                Dim sqlTrn As SqlTransaction
                sqlTrn = GlobalConnection.BeginTransaction

                'get all invocie columns  
                helperInvocieFields = "invoice_id,invoice_number, invoice_date, invoice_amount, invoice_method, invoice_paid, invoice_remaining,flag_fully_paid"
                Dim projectInfo As New Project
                Dim InvoicesIDs As New List(Of Guid)
                ' Projects of those invoices; Recal_Inv_Previous_Balance is run once for each.
                Dim ProectfectedIDs As New List(Of Guid)
                Dim affectedInvociesCollecton As New List(Of Invoice)
                ' Each item's reversal is chosen by item.flag_retainer and then by the header
                ' flags, tested in order: to-retainer, from-retainer, credit, payment, refund, and
                ' otherwise a generic reversal.
                For Each item In Me.TransactionItems
                    Dim transactionItemHelperInvocieFields As String = Me.helperInvocieFields
                    Dim Invoice As Invoice = Nothing
                    ' Reset for each item, so the payment branch only updates invoices gathered
                    ' for the current item.
                    affectedInvociesCollecton = New List(Of Invoice)
                    If item.flag_retainer = 1 Then
                        If (Me.flag_payment_to_retainer = 1) Then 'flag retainer payment To
                            'check that there is no ignoting fromthat retainer
                            If Me.project_id IsNot Nothing Then
                                ' Sums the project's from-retainer transactions on the session
                                ' connection held in cnGlobal, outside sqlTrn. This requires a
                                ' current HttpContext with that session entry. ISNULL makes the
                                ' sum 0 when nothing was drawn.
                                Dim amount = mdlData.gf_ExecuteQueryScalar("select ISNULL(SUM(  amount ),0) as amount from transaction_table where project_id='" & Me.project_id.ToString & "' and  flag_payment_from_retainer=1",
                                  CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
                                If (IsNothing(amount) = False AndAlso amount.ToString() <> String.Empty) Then
                                    ' Any nonzero total blocks the delete, but draws that net to
                                    ' zero allow it. Returning inside the Using discards invoice
                                    ' updates already made for earlier items, because no commit
                                    ' has happened.
                                    If Decimal.Parse(amount) <> 0 Then
                                        'do not allow to delete
                                        Return -1
                                    End If
                                End If
                            End If


                            ' Undoes the payment into the retainer by lowering retainer_payment_to
                            ' on the invoice the item was applied on.
                            If item.invoice_id_on IsNot Nothing Then
                                Invoice = lf_GetInvoice(item.invoice_id_on, GlobalConnection, sqlTrn)
                                Invoice.retainer_payment_to = Invoice.retainer_payment_to - item.amount
                                Invoice.State = BoState.Dirty
                                InvoiceDAL.gf_UpdateInvoice(Invoice, GlobalConnection, sqlTrn, "invoice_id,retainer_payment_to")
                            End If
                        ElseIf (Me.flag_payment_from_retainer <> 0) Then 'flag retainer payment From
                            If item.invoice_id IsNot Nothing Then
                                Invoice = lf_GetInvoice(item.invoice_id, GlobalConnection, sqlTrn)
                                ' Reopens the invoice. For example, paid 1000 and remaining 0 with
                                ' a 300 item become paid 700 and remaining 300, and the invoice is
                                ' no longer fully paid.
                                Invoice.invoice_paid = Invoice.invoice_paid - item.amount
                                Invoice.invoice_remaining = Invoice.invoice_remaining + item.amount
                                Invoice.State = BoState.Dirty
                                Invoice.flag_fully_paid = 0

                                InvoiceDAL.gf_UpdateInvoice(Invoice, GlobalConnection, sqlTrn, "invoice_id,invoice_paid,invoice_remaining,flag_fully_paid")
                                ' Also removes the amount from retainer_payment_from, either on
                                ' this invoice or, when the item's on-invoice differs, on the
                                ' project's next invoice by create_date.
                                lf_UpdateInvoices(Invoice.project_id, Invoice.create_date, Invoice.invoice_id, item.invoice_id_on, "retainer_payment_from", item.amount, GlobalConnection, sqlTrn)

                                If item.invoice_id_on IsNot Nothing AndAlso item.invoice_id = item.invoice_id_on.Value Then
                                    Dim command = GlobalConnection.CreateCommand()
                                    command.Transaction = sqlTrn
                                    command.CommandText = "update invoice set retainer_balance=isnull(retainer_payment_to, 0)+isnull(retainer_payment_from, 0) where project_id='" & Me.project_id.ToString & "' and invoice_id='" & item.invoice_id.Value.ToString() & "'  "
                                    command.ExecuteNonQuery()
                                End If
                            End If
                        End If
                    Else
                        ' Credits prefer invoice_id over invoice_id_on, and they build their own
                        ' column list instead of using the shared one.
                        If (Me.flag_credit = 1) Then ' flag credit
                            transactionItemHelperInvocieFields = String.Empty
                            If item.invoice_id IsNot Nothing Then
                                Invoice = lf_GetInvoice(item.invoice_id, GlobalConnection, sqlTrn)
                            ElseIf item.invoice_id_on IsNot Nothing Then
                                Invoice = lf_GetInvoice(item.invoice_id_on, GlobalConnection, sqlTrn)
                            End If
                            If Invoice IsNot Nothing Then
                                Invoice.flag_fully_paid = 0
                                Invoice.invoice_paid = Invoice.invoice_paid - item.amount
                                Invoice.invoice_remaining = Invoice.invoice_remaining + item.amount
                                ' credit_payment is adjusted only when it already holds a nonzero
                                ' value.
                                If Invoice.credit_payment <> 0.0 Then
                                    Invoice.credit_payment = Invoice.credit_payment + item.amount
                                End If
                                ' Clamps the results: paid never goes below 0, and remaining is
                                ' reset to invoice_amount when it goes negative or above it. For
                                ' example, amount 1000, remaining 900 and a 200 item give 1100,
                                ' which is stored as 1000.
                                If (Invoice.invoice_paid < 0.0) Then Invoice.invoice_paid = 0
                                If ((Invoice.invoice_remaining < 0.0) OrElse ((Invoice.invoice_remaining > Invoice.invoice_amount))) Then Invoice.invoice_remaining = Invoice.invoice_amount
                                Invoice.State = BoState.Dirty
                                transactionItemHelperInvocieFields += "invoice_id,invoice_remaining,invoice_paid,flag_fully_paid,credit_payment"
                                InvoiceDAL.gf_UpdateInvoice(Invoice, GlobalConnection, sqlTrn, transactionItemHelperInvocieFields)
                            End If
                        ElseIf (Me.flag_payment = 1) Then 'flag payment
                            ' Gathers the invoices to reverse; when invoice_id and invoice_id_on
                            ' name the same invoice (compared case-insensitively as text), it is
                            ' added once, otherwise both are added.
                            If item.invoice_id IsNot Nothing AndAlso item.invoice_id_on IsNot Nothing Then
                                If item.invoice_id_on.ToString().ToUpper() = item.invoice_id.ToString().ToUpper Then
                                    Invoice = lf_GetInvoice(item.invoice_id, GlobalConnection, sqlTrn)
                                    If Invoice IsNot Nothing Then affectedInvociesCollecton.Add(Invoice)
                                Else
                                    Invoice = lf_GetInvoice(item.invoice_id, GlobalConnection, sqlTrn)
                                    If Invoice IsNot Nothing Then affectedInvociesCollecton.Add(Invoice)
                                    Invoice = lf_GetInvoice(item.invoice_id_on, GlobalConnection, sqlTrn)
                                    If Invoice IsNot Nothing Then affectedInvociesCollecton.Add(Invoice)
                                End If
                            ElseIf item.invoice_id IsNot Nothing Then
                                Invoice = lf_GetInvoice(item.invoice_id, GlobalConnection, sqlTrn)
                                If Invoice IsNot Nothing Then affectedInvociesCollecton.Add(Invoice)
                            ElseIf item.invoice_id_on IsNot Nothing Then
                                Invoice = lf_GetInvoice(item.invoice_id_on, GlobalConnection, sqlTrn)
                                If Invoice IsNot Nothing Then affectedInvociesCollecton.Add(Invoice)
                            End If

                            For Each item_invoice In affectedInvociesCollecton
                                If (item_invoice IsNot Nothing) Then

                                    helperInvocieFields = "invoice_id,invoice_paid,flag_fully_paid"
                                    If item.invoice_id_on IsNot Nothing Then
                                        transactionItemHelperInvocieFields = helperInvocieFields + ",payment_received"
                                        ' An overpayment item reduces payment_received by the
                                        ' whole header amount rather than the item amount. For
                                        ' example, header 1200 with a 1000 item subtracts 1200.
                                        If item.trans_type.ToUpper = "OVERPAYMENT" Then
                                            item_invoice.payment_received = item_invoice.payment_received - Me.amount
                                        Else
                                            item_invoice.payment_received = item_invoice.payment_received - item.amount
                                        End If
                                    End If



                                    ' Floors both payment_received and invoice_paid at 0, and
                                    ' clears the fully-paid flag before the update.
                                    If (item_invoice.payment_received < 0.0) Then item_invoice.payment_received = 0
                                    item_invoice.flag_fully_paid = 0

                                    item_invoice.invoice_paid = item_invoice.invoice_paid - item.amount
                                    If (item_invoice.invoice_paid < 0.0) Then item_invoice.invoice_paid = 0

                                    ' Duplicate ids are skipped, so each invoice and project is
                                    ' recalculated only once after the loop.
                                    If InvoicesIDs.Contains(item_invoice.invoice_id) = False Then InvoicesIDs.Add(item_invoice.invoice_id)
                                    If ProectfectedIDs.Contains(item_invoice.project_id) = False Then ProectfectedIDs.Add(item_invoice.project_id)

                                    item_invoice.State = BoState.Dirty
                                    InvoiceDAL.gf_UpdateInvoice(item_invoice, GlobalConnection, sqlTrn, transactionItemHelperInvocieFields)

                                    ' Loads the project's next invoice by create_date (excluding
                                    ' this one) inside the transaction, so it sees the updates
                                    ' made so far.
                                    Dim dt_nextInvocie = New DataTable
                                    Dim command = GlobalConnection.CreateCommand()
                                    command.Connection = GlobalConnection
                                    command.Transaction = sqlTrn
                                    ' get th next invoice 
                                    command.CommandText = "select  top(1) * from Invoice where project_id='" & item_invoice.project_id.ToString & "' and create_date>'" & gf_GetMeDate(item_invoice.create_date) & "'and invoice_id<>'" & item_invoice.invoice_id.ToString & "' order by create_date "

                                    Dim Adp = New SqlClient.SqlDataAdapter(command)
                                    Adp.Fill(dt_nextInvocie)
                                    If dt_nextInvocie IsNot Nothing AndAlso dt_nextInvocie.Rows.Count > 0 Then
                                        Dim invo_next = dt_nextInvocie(0)
                                        Dim tem_invi = New Invoice
                                        Dim outval As Decimal
                                        'new payemnt 
                                        Guid.TryParse(invo_next("invoice_id").ToString(), tem_invi.invoice_id)
                                        Decimal.TryParse(invo_next("payment_received").ToString, outval)
                                        tem_invi.payment_received = outval
                                        ' Only a nonzero payment_received is reduced. For example,
                                        ' 1500 with a 400 item becomes 1100, while 0 stays 0. The
                                        ' bare Invoice carries just the id and this column, and
                                        ' the column list limits the update to them.
                                        If tem_invi.payment_received <> 0 Then
                                            tem_invi.payment_received = tem_invi.payment_received - item.amount
                                            InvoiceDAL.gf_UpdateInvoice(tem_invi, GlobalConnection, sqlTrn, "invoice_id,payment_received")
                                        End If
                                    End If
                                End If

                            Next
                        ElseIf (Me.flag_refund = 1) Then   'flag refund
                            ' Refunds prefer invoice_id_on over invoice_id, and the item amount is
                            ' added back to refund_amount.
                            If item.invoice_id_on IsNot Nothing Then
                                Invoice = lf_GetInvoice(item.invoice_id_on, GlobalConnection, sqlTrn)
                            ElseIf item.invoice_id IsNot Nothing Then
                                Invoice = lf_GetInvoice(item.invoice_id, GlobalConnection, sqlTrn)
                            End If
                            If Invoice IsNot Nothing Then
                                Invoice.refund_amount = Invoice.refund_amount + item.amount
                                Invoice.State = BoState.Dirty
                                InvoiceDAL.gf_UpdateInvoice(Invoice, GlobalConnection, sqlTrn, "invoice_id,refund_amount")
                            End If
                        Else
                            ' Generic reversal for items with an invoice but none of the header
                            ' flags above; the on-invoice wins when both ids are present, and
                            ' paid, payment_received and remaining are all adjusted by the item
                            ' amount.
                            If (item.invoice_id IsNot Nothing) OrElse (item.invoice_id_on IsNot Nothing) Then
                                'flag_payment = false And flag_refund = false And flag_credit = false And refund_Rtainer = false And retainer_payment_from = false And retainer_payment_to = false
                                If item.invoice_id_on IsNot Nothing Then
                                    Invoice = lf_GetInvoice(item.invoice_id_on, GlobalConnection, sqlTrn)
                                Else
                                    If item.invoice_id IsNot Nothing Then
                                        Invoice = lf_GetInvoice(item.invoice_id, GlobalConnection, sqlTrn)
                                    End If
                                End If
                                Invoice.flag_fully_paid = 0
                                Invoice.invoice_paid = Invoice.invoice_paid - item.amount
                                Invoice.payment_received = Invoice.payment_received - item.amount
                                Invoice.invoice_remaining = Invoice.invoice_remaining + item.amount
                                Invoice.State = BoState.Dirty
                                InvoiceDAL.gf_UpdateInvoice(Invoice, GlobalConnection, sqlTrn, "invoice_id,payment_received,invoice_remaining,invoice_paid,flag_fully_paid")
                            End If
                        End If
                    End If
                    ' Every item row is deleted after its invoice reversal, whichever branch ran.
                    TransactionItemDALC.gf_DeleteTransactionItem(item.transaction_item_id, GlobalConnection, sqlTrn)

                Next

                'delete transaction after deleting all related records
                TransactionDAL.gf_Delete(trans_id, GlobalConnection, sqlTrn)

                'first update all table invocie only ( to update remainning ) then recalculate previous balance amount 
                Dim command1 = GlobalConnection.CreateCommand()
                ' One command object is reused: first as a stored procedure called once per
                ' affected project, with only the parameter value changing between calls.
                command1.Connection = GlobalConnection
                command1.Transaction = sqlTrn

                command1.CommandType = CommandType.StoredProcedure
                command1.CommandText = "Recal_Inv_Previous_Balance"
                command1.Parameters.Add(New SqlParameter("@in_proj", SqlDbType.UniqueIdentifier))
                For Each _projectid In ProectfectedIDs
                    command1.Parameters("@in_proj").Value = _projectid
                    command1.ExecuteNonQuery()
                Next


                'update invoice balance amount for later transactions after deleted invocie in  this repeated way  for all together 
                Dim retConn As String = ""
                For Each item In InvoicesIDs
                    retConn &= "'" & item.ToString & "',"
                Next
                retConn &= "'" & Guid.Empty.ToString & "'"
                command1.CommandType = CommandType.Text

                ' Runs after all items are deleted, so paid becomes the sum of the remaining
                ' transaction_items and remaining is amount minus that sum. For example, amount
                ' 1000 with 600 left gives paid 600 and remaining 400, and with no items left,
                ' paid 0 and remaining 1000.
                command1.CommandText = "update i set i.invoice_remaining=(ISNULL( i.invoice_amount,0)-ISNULL(ti.pymt,0)) ,i.invoice_paid=isnull(ti.pymt,0),clc_outstanding=case when flag_fully_paid=1 then 0 else 1 end  from invoice i left join (select sum(amount) as pymt,invoice_id from transaction_items group by invoice_id) ti on i.invoice_id=ti.invoice_id  where i.invoice_id in(" & retConn & ")"
                ' Removes @in_proj before the command is reused as plain text.
                command1.Parameters.Clear()
                command1.ExecuteNonQuery()

                ' As in gf_save, balances are refreshed only after the commit.
                If sqlTrn IsNot Nothing Then
                    sqlTrn.Commit()
                    lf_UpdateClientProjectBalance(Me.contact_id)
                    Return 1
                Else
                    Return 0
                End If
            End Using
        Catch ex As SqlException
            Throw ex
        Catch ex As Exception
            Throw ex
        Finally
            Contact.gf_BillingColor(Me.contact_id.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Returns the first matching row mapped onto a new Invoice; when no row matches it returns an
    ''' empty Invoice rather than Nothing, so the callers' IsNot Nothing checks always pass.
    ''' </summary>
    Private Function lf_GetInvoice(ByVal invocieid As Guid, _con As SqlConnection, _trn As SqlTransaction) As Invoice
        Dim dt = New DataTable
        Dim command = _con.CreateCommand()
        command.Connection = _con
        command.Transaction = _trn
        command.CommandText = "select  top(1) * from Invoice where Invoice_id='" & invocieid.ToString() & "' "

        Dim adapter = New SqlClient.SqlDataAdapter(command)
        adapter.Fill(dt)
        Dim Invoice = New Invoice
        For Each item In dt.Rows
            Invoice = New Invoice
            TypeHelper.gf_FillObjectProperties(Invoice, item)
            Exit For
        Next
        Return Invoice
    End Function



    ''' <summary>
    ''' Subtracts tAmount from the named column, either on invoice_id itself when invoice_id_ON
    ''' equals it, or on the project's earliest invoice created after create_date. It returns the
    ''' rows affected, which is 0 when no later invoice exists.
    ''' </summary>
    Private Function lf_UpdateInvoices(ByVal project_id As Guid, _
                                    ByVal create_date As Date, _
                                    ByVal invoice_id As Guid, _
                                    ByVal invoice_id_ON As Nullable(Of Guid), _
                                    ByVal columnName As String, _
                                    ByVal tAmount As Decimal, _
                                    ByVal _con As SqlConnection, _
                                    ByVal _trn As SqlTransaction) As Integer
        Dim command = _con.CreateCommand()
        command.Connection = _con
        command.Transaction = _trn
        If invoice_id_ON IsNot Nothing AndAlso invoice_id_ON.Value = invoice_id Then
            ' The column name is placed into the SQL text while the amount is a parameter; in SQL
            ' a NULL column stays NULL after the subtraction.
            command.CommandText = "update invoice set  " & columnName & "=" & columnName & "-@tAmount where  project_id='" & project_id.ToString & "' and invoice_id='" & invoice_id.ToString & "'  "
        Else
            command.CommandText = "update invoice set  " & columnName & "=" & columnName & "-@tAmount where  invoice_id=( select top 1 invoice_id from invoice where project_id='" & project_id.ToString & "' and create_date>'" & gf_GetMeDate(create_date) & "'and invoice_id<>'" & invoice_id.ToString & "' order by create_date asc ) "
        End If
        command.Parameters.AddWithValue("@tAmount", tAmount)

        Return command.ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' For Decimal columns, DBNull gives 0.0 and any other value CDec of it; every other type
    ''' returns 0, whatever the field holds.
    ''' </summary>
    Private Function gettablefieldval(ByVal field As Object, _
                             fieldtype As SqlDbType) As Object
        If fieldtype = SqlDbType.Decimal Then

            If field Is DBNull.Value Then
                Return 0.0
            Else
                Return CDec(field)
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' On Error Resume Next passes over any failing statement, so errors never reach the caller. It
    ''' works on its own connection with no transaction, after the callers' commits.
    ''' </summary>
    Public Function lf_UpdateClientProjectBalance(ByVal clientid As Guid)
        On Error Resume Next
        Dim GlobalNative As New SQLNative

        Using GlobalConnection As New SqlConnection(GlobalNative.ConnectionString)
            If GlobalConnection.State <> ConnectionState.Open Then
                GlobalConnection.Open()
            End If

            Dim comm As New SqlClient.SqlCommand()
            ' For retainer transactions, one UPDATE rebuilds clc_project_retainer_balance for each
            ' of the contact's projects with ol_client_id = 1. The balance is the sum of
            ' to-retainer items minus from-retainer (flag 1) items, plus amount × -1 for flags 2
            ' and 3. A 500 transfer with flag 3 stores -500 on the source project, contributing
            ' -500, and +500 with to-retainer on the target project.
            If Me.flag_retainer = 1 Then

                ' a transferred retainer must be taken into the sum as well

                comm.CommandText = "update project set clc_project_retainer_balance= " & _
                          " (select isnull(SUM(case when t.flag_payment_to_retainer =1 then ti.amount else 0 end)- " & _
                          " SUM(case when t.flag_payment_from_retainer = 1 then ti.amount else" & _
                          " CASE WHEN t.flag_payment_from_retainer = 2 OR t.flag_payment_from_retainer = 3 THEN ti.amount * -1 else 0 end end),0) " & _
                          " from transaction_items ti inner join transaction_table t  on t.trans_id=ti.trans_id " & _
                          " where ti.flag_retainer=1 and ti.project_id=project.project_id ) " & _
                          " where ol_client_id=1 and project.contact_id='" & clientid.ToString() & "'"


                comm.Connection = GlobalConnection
                comm.Transaction = Nothing
                comm.ExecuteNonQuery()
                ' The retainer path skips the project balance refresh in the Else branch.
                Exit Function
            Else

                ' Replaces HelperTable with the client's projects and writes each row's
                ' clc_t_project_balance back to its project; a value that fails to parse raises an
                ' error that Resume Next passes over.
                Me.HelperTable = Project.gf_GetClientProjects(clientid, 1, "")
                For Each Row In Me.HelperTable.Rows
                    comm.CommandText = "update project set clc_t_project_balance=" & CStr(Decimal.Parse((Row("clc_t_project_balance")))) & " where  project_id='" & Guid.Parse(Row("project_id").ToString()).ToString() & "'"


                    comm.Connection = GlobalConnection
                    comm.Transaction = Nothing
                    comm.ExecuteNonQuery()
                Next

            End If
        End Using

    End Function
    ''' <summary>
    ''' default comstructor for new transaction
    ''' </summary>
    ''' <param name="projectid"></param>
    ''' <param name="contactid"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal projectid As Guid, _
                  ByVal contactid As Guid, _
                  olclient As Byte)
        ' Prefills a new transaction for a project. The trans_no is taken outside any SQL
        ' transaction, and contact_id comes from the project row rather than the contactid
        ' argument. When no project row is found, project_id and the names stay unset.
        Try

            Using GlobalConnection As New SqlConnection(New SQLNative().ConnectionString)
                If GlobalConnection.State <> ConnectionState.Open Then
                    GlobalConnection.Open()
                End If

                Me.trans_no = TransactionDAL.gf_GetNewTransactionNumber(GlobalConnection, Nothing)
                Dim listofcolumns As List(Of String) = New List(Of String)(New String() {"COALESCE(clc_project_retainer_balance,0.00) as retainerBalnce", "project_name", "project_number", "contact_id", "clc_t_project_balance"})
                Dim _projectval = Project.gf_GetProjectColumnValue(listofcolumns, projectid, olclient, contactid, GlobalConnection)

                If _projectval IsNot Nothing AndAlso _projectval.Rows.Count > 0 Then
                    Me.clc_retainer_balance = _projectval(0)("retainerBalnce")
                    Me.clc_project_name = _projectval(0)("project_name")
                    Me.project_number = _projectval(0)("project_number")
                    Me.clc_project_number = Me.project_number
                    Me.contact_id = _projectval(0)("contact_id")
                    Me.project_id = projectid
                    ' A new transaction starts with an account balance of 0, while the retainer
                    ' balance comes from the project row, with NULL read as 0.00.
                    Me.clc_account_balance = 0.0
                    Dim contactName As String = mdlData.gf_ExecuteQueryScalar(("SELECT contact_name FROM contact WHERE contact_id = '" & Me.contact_id.ToString & "'"), GlobalConnection)
                    If Not contactName Is Nothing And contactName <> "" Then Me.clc_contact_name = contactName

                End If
            End Using
        Catch ex As SqlException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Public Sub New(ByVal contactid As Guid, _
                 olclient As Byte)
        ' Prefills a transaction tied only to a contact: a new trans_no and the contact's name,
        ' with no project fields set.
        Try
            Using GlobalConnection As New SqlConnection(New SQLNative().ConnectionString)
                If GlobalConnection.State <> ConnectionState.Open Then
                    GlobalConnection.Open()
                End If
                Me.trans_no = TransactionDAL.gf_GetNewTransactionNumber(GlobalConnection, Nothing)
                Me.contact_id = contactid
                Dim contactName As String = mdlData.gf_ExecuteQueryScalar(("SELECT contact_name FROM contact WHERE contact_id = '" & Me.contact_id.ToString & "'"), GlobalConnection)
                If Not contactName Is Nothing And contactName <> "" Then Me.clc_contact_name = contactName
            End Using
        Catch ex As SqlException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Public Sub New(ByVal transid As Guid, _
               ByVal projectid As Guid, _
               ByVal contactid As Guid, _
               olclient As Byte)
        ' some time we dll pass the project that is different than the current project , in case of first retainer payment to retainer 
        Me.State = BoState.Old
        ' trans_id is set before the Try, so it is kept even if loading fails; with State Old, a
        ' later gf_save updates this row.
        Me.trans_id = transid
        Try
            Using GlobalConnection As New SqlConnection(New SQLNative().ConnectionString)
                ' Only trans_no, amount and clc_amount_remaining are read from the stored row.
                If GlobalConnection.State <> ConnectionState.Open Then
                    GlobalConnection.Open()
                End If
                ' The list is immediately cleared, so only the project's retainer balance, with
                ' NULL read as 0.00, is requested.
                Dim listofcolumns As List(Of String) = New List(Of String)(New String() {"SUM(clc_t_project_balance)"})
                listofcolumns.Clear()
                listofcolumns.Add("COALESCE(clc_project_retainer_balance,0.00) as retainerBalnce")
                Dim _projectval = Project.gf_GetProjectColumnValue(listofcolumns, projectid, olclient, contactid, GlobalConnection)
                If _projectval IsNot Nothing AndAlso _projectval.Rows.Count > 0 Then
                    Me.clc_retainer_balance = _projectval(0)("retainerBalnce")
                End If

                ' _projectval is reused for the transaction row; when no row exists, trans_no
                ' stays 0 and both amounts keep their defaults of 0.
                _projectval = TransactionDAL.gf_GetTransactionByID(transid, GlobalConnection, Nothing)
                If _projectval IsNot Nothing AndAlso _projectval.Rows.Count > 0 Then
                    Me.trans_no = CInt(_projectval(0)("trans_no"))
                    Me.amount = gettablefieldval(_projectval(0)("amount"), SqlDbType.Decimal)
                    Me.clc_amount_remaining = gettablefieldval(_projectval(0)("clc_amount_remaining"), SqlDbType.Decimal)
                End If
            End Using
        Catch ex As SqlException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Leaves every property at its default, including State New; gf_GetTransaction uses it before
    ''' filling properties from a row.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Shared Function gf_GetProjectTransactions(ByVal projectId As Guid, _
                                                     olclientID As Integer, _
                                                     Optional ByVal invoiceFromDate As Nullable(Of Date) = Nothing, _
                                                     Optional ByVal invoiceToDate As Nullable(Of Date) = Nothing) As DataTable
        ' Omitted date bounds become 30 years before and 10 years after the current time, so a
        ' call with no dates covers that whole range.
        Try
            Dim GlobalNative As New SQLNative
            Using GlobalConnection As New SqlConnection(GlobalNative.ConnectionString)
                If GlobalConnection.State <> ConnectionState.Open Then
                    GlobalConnection.Open()
                End If
                Dim _tTable As DataTable
                _tTable = TransactionDAL.gf_GetProjectTransactions(projectId, olclientID, If(invoiceFromDate, Date.Now.AddYears(-30)), If(invoiceToDate, Date.Now.AddYears(10)), GlobalConnection, Nothing)
                Return _tTable
            End Using
        Catch ex As SqlException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    '''  this function will get the transaction type 
    ''' </summary>
    ''' <param name="_transtype"></param>
    ''' <returns>the tran type </returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetTransactionType(_transtype As String) As TransactionType
        ' Matches case-insensitively by upper-casing both sides. Any other text falls through and
        ' returns the enum's default value of zero, and a Nothing argument throws on ToUpper.
        Select Case _transtype.ToUpper
            Case "Payment".ToUpper
                Return TransactionType.Payment
            Case "Credit".ToUpper
                Return TransactionType.Credit
            Case "Refund".ToUpper
                Return TransactionType.Refund
            Case "Retainer".ToUpper
                Return TransactionType.Retainer
            Case "Overpayment".ToUpper
                Return TransactionType.Overpayment
        End Select
    End Function
    ''' <summary>
    ''' function to get the transaction insance from the db 
    ''' </summary>
    ''' <param name="transaction_id"></param>
    ''' <returns>Transaction</returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetTransaction(ByVal transaction_id As Guid) As Transaction
        ' Returns Nothing when no row has this id; otherwise it returns the header with its items
        ' and their invoices, all marked Old.
        Try

            Using GlobalConnection As New SqlConnection(New SQLNative().ConnectionString)
                If GlobalConnection.State <> ConnectionState.Open Then
                    GlobalConnection.Open()
                End If
                Dim _transaction_table = TransactionDAL.gf_GetTransactionByID(transaction_id, GlobalConnection, Nothing)

                Dim _transaction As Transaction = Nothing

                If _transaction_table IsNot Nothing AndAlso _transaction_table.Rows.Count > 0 Then
                    _transaction = New Transaction
                    TypeHelper.gf_FillObjectProperties(_transaction, _transaction_table(0))
                    If (_transaction.project_id IsNot Nothing) Then
                        Dim tconn As SqlCommand = GlobalConnection.CreateCommand()
                        ' Same retainer formula as lf_UpdateClientProjectBalance, limited to this
                        ' transaction's project.
                        tconn.CommandText = "select isnull(SUM(case when t.flag_payment_to_retainer =1 then ti.amount else 0 end)-  SUM(case when t.flag_payment_from_retainer = 1 then ti.amount else CASE WHEN t.flag_payment_from_retainer = 2 OR t.flag_payment_from_retainer = 3 THEN ti.amount * -1 else 0 end end),0) from transaction_items ti inner join transaction_table t  on t.trans_id=ti.trans_id  where ti.flag_retainer=1 and ti.project_id=t.project_id and t.project_id='" & _transaction.project_id.Value.ToString() & "'"
                        Dim retVal = tconn.ExecuteScalar()
                        ' The computed sum replaces clc_retainer_balance only when the stored row
                        ' already supplied a value.
                        If _transaction.clc_retainer_balance IsNot Nothing Then
                            Decimal.TryParse((retVal), _transaction.clc_retainer_balance)
                        End If

                    End If

                    _transaction.State = BoState.Old
                    'get the associated transaction_item 
                    _transaction_table = Nothing
                    _transaction_table = TransactionItemDALC.gf_GetTransactionItemsByTransID(transaction_id, GlobalConnection, Nothing)
                    'build the invoice condtion 
                    Dim invoiceCondition As String = ""
                    For Each item In _transaction_table.Rows
                        Dim _transactionItem As New TransactionItem
                        TypeHelper.gf_FillObjectProperties(_transactionItem, item)
                        If (_transactionItem.invoice_id IsNot Nothing) Then
                            invoiceCondition &= "'" & _transactionItem.invoice_id.ToString & "' "
                        End If
                        _transactionItem.State = BoState.Old
                        _transaction.TransactionItems.Add(_transactionItem)
                    Next

                    'load affected invocie s
                    invoiceCondition = invoiceCondition.Trim.Replace(" ", ",")
                    ' Invoices are loaded only when at least one item references one, and they are
                    ' marked Old so gf_save writes them only after a caller marks them Dirty.
                    If Not String.IsNullOrEmpty(invoiceCondition) Then
                        _transaction_table = InvoiceDAL.gf_GetInvoicesDetailbyIDs(invoiceCondition, GlobalConnection, Nothing)
                        For Each invo In _transaction_table.Rows
                            Dim affectedInvoice As New Invoice
                            TypeHelper.gf_FillObjectProperties(affectedInvoice, invo)
                            affectedInvoice.State = BoState.Old
                            _transaction.AfecttedInvoices.Add(affectedInvoice)
                        Next
                    End If
                End If
                Return _transaction
            End Using
        Catch ex As SqlException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class

#End Region
