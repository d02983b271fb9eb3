' Shows a transaction kept in session under "transObj" next to the client's projects (its
' HelperTable), its unpaid invoices and its items, and lets the user apply the transaction's open
' amount to one invoice or one project. Page_Load reloads the transaction from session on every
' request and rebinds the project and invoice grids, but binds the item grid only on the first
' load. Picking a grid row, directly or through btnapplyamount, reaches applyToInvoice or
' applyToProject. These add an item, lower the project's balance in HelperTable, store the
' transaction back in session and refresh the totals and hidden amount fields. Footer totals are
' computed into page fields before each grid binds, because the footer RowDataBound handlers read
' them.
Imports System
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BizTypeHelper
Imports TracChartHelper


Imports AOCurrencyFormatInfo
Partial Public Class TransactionDetailInvoiceList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Starts as the session transaction's project; the projects grid selection overwrites it for
    ''' the current request before applyToProject reads it.
    ''' </summary>
    Private _projectId As Guid?
    Private _clientid As Guid?
    Private _transaction As Transaction

    ''' <summary>
    ''' These totals are filled by setinvoiceFooter and seProjectFooter before binding, then written
    ''' into the grid footers.
    ''' </summary>
    Public _invtotal As Decimal

    Protected _paidtotal As Decimal
    Protected _duetotal As Decimal
    Protected _transaitemtotla As Decimal
    Public _projectbalance As Decimal
    Protected _retainderbalance As Decimal


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' When the stored "ID" does not match the current session id, a timeout message is written
        ' and Response.End stops the page, so nothing below runs.
        If (Session("ID") <> Session.SessionID) Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        Try

            ' If the session holds no transaction, CType yields Nothing and reading project_id
            ' throws; the Catch only traces it, and no grid is bound.
            _projectId = CType(Session("transObj"), Transaction).project_id
            _clientid = CType(Session("transObj"), Transaction).contact_id
            _transaction = Session("transObj")
            ' Project and invoice grids rebind on every request; on postbacks the item grid is
            ' rebound by the event handlers after they change the items.
            ff_FillProjectGrd()
            ff_FillInvoiceGrd()
            If Not Page.IsPostBack Then
                ff_FillTransactionDetailGrd()

                AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)
            End If

        Catch ex As Exception
            ' Errors only reach the trace output; the page still renders whatever was bound before
            ' the failure.
            Trace.TraceMode = TraceMode.SortByTime
            Trace.Warn(ex.Message)
        Finally

            AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)
        End Try


    End Sub
    Public Sub ff_FillInvoiceGrd()
        Try
            Dim tbltempinv As DataTable = _transaction.HelperTable
            ' Keeps invoices whose flag_fully_paid is null or any value but 1, so 0 and Nothing
            ' are listed and 1 is hidden; setinvoiceFooter uses the same rule.
            Dim tabl = (From invcl As Invoice In _transaction.InvoiceCollection Where Not invcl.flag_fully_paid.HasValue OrElse Not invcl.flag_fully_paid = 1 Select invcl).ToList()

            ' Totals must exist before DataBind, since the footer is written during binding.
            setinvoiceFooter()
            If tabl.Count = 0 Then
                ' "1>2" is never true, so the query returns an empty table that still has the
                ' invoice columns for the grid to bind.
                Dim tab3 = TypeHelper.gf_GetDataTable("select * from invoice where 1>2")
                projectinvoiceGrd.DataSource = tab3
                projectinvoiceGrd.DataBind()

                Exit Sub
            End If


            projectinvoiceGrd.DataSource = tabl
            projectinvoiceGrd.DataBind()

        Catch ex As Exception
            Trace.TraceMode = TraceMode.SortByTime
            Trace.Warn(ex.Message)

        End Try
    End Sub
    Public Sub ff_FillTransactionDetailGrd()
        Try


            If _transaction.TransactionItems.Count = 0 Then
                ' Same empty-table approach, including the computed tInvoice_id_on column, which
                ' is null when an item on an invoice is a retainer payment.
                Dim _tab As DataTable = TypeHelper.gf_GetDataTable("select * ,case when (invoice_id_on IS not null and flag_retainer_payment_to=1) then null else invoice_id_on end as tInvoice_id_on from transaction_items where 1>2")
                transItemDetailGrd.DataSource = _tab

            Else
                ' Deleted items stay in the collection but are not shown; if every item is
                ' deleted, the empty table below is bound instead.
                transItemDetailGrd.DataSource = (From t As TransactionItem In _transaction.TransactionItems Where t.State <> BoState.Deleted).ToList
                If Not transItemDetailGrd.DataSource Is Nothing Then

                    If (transItemDetailGrd.DataSource.count = 0) Then
                        Dim _tab As DataTable = TypeHelper.gf_GetDataTable("select * ,case when (invoice_id_on IS not null and flag_retainer_payment_to=1) then null else invoice_id_on end as tInvoice_id_on from transaction_items where 1>2")
                        transItemDetailGrd.DataSource = _tab
                    End If
                End If
            End If
            transItemDetailGrd.DataBind()
        Catch ex As Exception
            Trace.TraceMode = TraceMode.SortByTime
            Trace.Warn(ex.Message)

        End Try
    End Sub

    Public Sub ff_FillProjectGrd()
        Try

            seProjectFooter()
            ' With no project rows, the grid is not bound on this request.
            If Not _transaction.HelperTable Is Nothing AndAlso _transaction.HelperTable.Rows.Count > 0 Then
                projectsGrd.DataSource = _transaction.HelperTable
                projectsGrd.DataBind()
            End If
        Catch ex As Exception
            Trace.TraceMode = TraceMode.SortByTime
            Trace.Warn(ex.Message)

        End Try

    End Sub
    Public Sub fillTransactionDetail()

        Try

            Dim _trans = Session("transObj")

        Catch ex As Exception

        End Try
    End Sub
    Private Sub projectinvoiceGrd_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles projectinvoiceGrd.RowDataBound

        If e.Row.RowType = DataControlRowType.Footer Then
            Dim projecttotal As Label = CType(e.Row.FindControl("lblinvoicetotal"), Label)
            ' Values come from setinvoiceFooter and are formatted with two decimals.
            projecttotal.Text = AOCulture.gf_ApplyCurrencyFormat(_invtotal.ToString(), 2)
            Dim projectpaid As Label = CType(e.Row.FindControl("lblpaidtotal"), Label)
            projectpaid.Text = AOCulture.gf_ApplyCurrencyFormat(_paidtotal.ToString(), 2)
            Dim projectdew As Label = CType(e.Row.FindControl("lblduetotal"), Label)
            projectdew.Text = AOCulture.gf_ApplyCurrencyFormat(_duetotal.ToString(), 2)

        End If

    End Sub
    Protected Sub projectinvoiceGrd_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles projectinvoiceGrd.SelectedIndexChanged

        ' The data key is the invoice id and the hidden field holds that invoice's remaining
        ' amount; Decimal.Parse throws on an empty or non-numeric value.
        Dim _invid As Guid = New Guid(projectinvoiceGrd.SelectedDataKey.Value.ToString())
        Dim _remaing As Decimal = Decimal.Parse(CType(projectinvoiceGrd.SelectedRow.FindControl("hdninvoicereaming"), HiddenField).Value)
        applyToInvoice(_invid, _remaing, Nothing)
        ff_FillTransactionDetailGrd()

    End Sub
    Public Shared Sub setTransactionControlData(ByRef _transaction As Transaction, ByRef panelcontrol As Panel)
        ' Any failing line, such as a missing control, is skipped and the next one runs.
        On Error Resume Next

        ' Remaining = amount − |amounttoapply| + previous remaining; e.g. 100 − 30 + 20 = 90. The
        ' apply field then receives this remaining value as well.
        _transaction.clc_amount_remaining = (_transaction.amount - Math.Abs(_transaction.amounttoapply)) + _transaction.clc_amount_remaining
        Dim _transdate As Object = panelcontrol.FindControl("_transDate")
        Dim _transamount As Object = panelcontrol.FindControl("_transAmount")
        If Not _transamount Is Nothing Then
            _transamount.Value = _transaction.amount
        End If

        Dim _transAmountRemaing As Object = panelcontrol.FindControl("_transAmountRemaing")
        If Not _transAmountRemaing Is Nothing Then
            _transAmountRemaing.Value = _transaction.clc_amount_remaining
        End If

        Dim _transAmountApply As Object = panelcontrol.FindControl("_transAmountApply")
        If Not _transAmountApply Is Nothing Then
            _transAmountApply.Value = _transaction.clc_amount_remaining
        End If

    End Sub

    Protected Sub transItemDetailGrd_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles transItemDetailGrd.SelectedIndexChanged
        Dim _transitemid As Guid = New Guid(transItemDetailGrd.SelectedDataKey.Value.ToString())
        Dim _tempTable As DataTable = _transaction.HelperTable
        ' The item is removed before project amounts are recomputed, then all three grids rebind
        ' and the balances are posted, so every view reflects the deletion.
        TransactionDetail.deleteTransactionItem(_transaction, _transitemid, _transaction.TransactionItems, _transaction.InvoiceCollection, _tempTable)
        TransactionDetail.gf_setProjectAmount(_projectId, _transaction.HelperTable, _hiddenprojectbalance, _hiddenretainerbalance)
        ff_FillInvoiceGrd()
        ff_FillProjectGrd()
        ff_FillTransactionDetailGrd()
        lf_SetPbalance()

    End Sub

    Protected Sub transItemDetailGrd_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles transItemDetailGrd.RowDataBound
        ' Header rows may lack transtypeLbl; the resulting error is skipped instead of stopping
        ' the bind.
        On Error Resume Next
        Dim transtype As Label = CType(e.Row.FindControl("transtypeLbl"), Label)
        ' Turns the stored transaction type into its display text.
        transtype.Text = TransactionDetail.gf_GetTransactionTypeDisplay(transtype.Text)

        If e.Row.RowType = DataControlRowType.Footer Then
            Dim _total As Label = CType(e.Row.FindControl("lbltransactiontotal"), Label)
            _total.Text = AOCulture.gf_ApplyCurrencyFormat(_transaitemtotla.ToString(), 2)

        End If


    End Sub
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender

    End Sub
    Private Sub projectsGrd_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles projectsGrd.RowDataBound
        Try
            If e.Row.RowType = DataControlRowType.Footer Then
                Dim lblretainerbalance As Label = CType(e.Row.FindControl("lblretainerbalance"), Label)
                ' Any error here, such as a missing footer label, is swallowed and leaves the
                ' footer blank.
                lblretainerbalance.Text = AOCulture.gf_ApplyCurrencyFormat(_retainderbalance, 2)
                Dim lblprojectbalance As Label = CType(e.Row.FindControl("lblprojectbalance"), Label)
                lblprojectbalance.Text = AOCulture.gf_ApplyCurrencyFormat(_projectbalance, 2)

            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub projectsGrd_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles projectsGrd.SelectedIndexChanged

        ' The data key is the project id; name and number are read from the row's labels for the
        ' new item.
        _projectId = New Guid(projectsGrd.SelectedDataKey.Value.ToString())
        Dim _projectname As String = CType(projectsGrd.SelectedRow.FindControl("projectnamelbl"), Label).Text
        Dim _projectnumber As String = CType(projectsGrd.SelectedRow.FindControl("projectnumberlbl"), Label).Text
        applyToProject(_projectname, _projectnumber)
        ff_FillTransactionDetailGrd()


    End Sub


    ''' <summary>
    ''' Applies what is left to apply of the transaction to the invoice, at most pRemaining. With
    ''' pTransaction Nothing, the session's transaction is used with the main fields posted in
    ''' transFieldspnl, and the project balances and posted amounts are brought up to date.
    ''' </summary>
    Public Sub applyToInvoice(ByVal pInvoiceId As Guid, ByVal pRemaining As Decimal, ByVal pTransaction As Transaction)
        ' With no transaction passed, the page's session transaction is used.
        Dim trans As Transaction = If(pTransaction, _transaction)
        ' Posted field values are copied into the transaction first, so amounttoapply below
        ' reflects what the user entered.
        If pTransaction Is Nothing Then TransactionDetail.setMainTransactionData(trans, transFieldspnl)
        Dim inv As Invoice = trans.InvoiceCollection.FirstOrDefault(Function(i) i.invoice_id = pInvoiceId)
        ' The item never exceeds the invoice's remainder: with 500 to apply and 120 remaining the
        ' item is 120; with 50 to apply it is 50.
        Dim amount As Decimal = Math.Min(trans.amounttoapply, pRemaining)
        ' An unknown invoice id, or nothing left to apply, adds no item.
        If inv Is Nothing OrElse amount <= 0 Then Exit Sub
        ' The invoice's project wins, then the transaction's, otherwise Guid.Empty.
        Dim projectId As Guid = If(inv.project_id, trans.project_id).GetValueOrDefault
        TransactionDetail.lf_AddTransactionItem(trans, projectId, amount, inv)
        If pTransaction Is Nothing Then
            ' The negative amount lowers that project's row in HelperTable; a missing transaction
            ' type is treated as "Payment".
            TransactionDetail.updateTransactionProjectTbl(trans, trans.HelperTable, "project_id", projectId, -amount, Transaction.gf_GetTransactionType(If(trans.clc_transaction_type, "Payment")))
            ' Stored back so the next request reloads the transaction with the new item.
            Session("transObj") = trans
            lf_SetPbalance()
        End If
    End Sub

    ''' <summary>
    ''' Applies all that is left to apply of the session's transaction to the project picked in
    ''' projectsGrd, as an item without invoice.
    ''' </summary>
    Public Sub applyToProject(ByVal pProjectName As String, ByVal pProjectNumber As String)
        TransactionDetail.setMainTransactionData(_transaction, transFieldspnl)
        Dim amount As Decimal = _transaction.amounttoapply
        ' Only a missing project or exactly zero stops here; unlike applyToInvoice, a negative
        ' amount passes.
        If Not _projectId.HasValue OrElse amount = 0 Then Exit Sub
        Dim item As TransactionItem = TransactionDetail.lf_AddTransactionItem(_transaction, _projectId.Value, amount, Nothing)
        item._tProjectName = pProjectName
        item._tProjectnumber = pProjectNumber
        ' The balance change uses the amount on the returned item, not the requested amount.
        TransactionDetail.updateTransactionProjectTbl(_transaction, _transaction.HelperTable, "project_id", _projectId.Value, -CDec(item.amount), Transaction.gf_GetTransactionType(If(_transaction.clc_transaction_type, "Payment")))
        Session("transObj") = _transaction
        lf_SetPbalance()
    End Sub

    ''' <summary>Totals of the unpaid invoices and of the transaction's items, for the grid footers.</summary>
    Public Sub setinvoiceFooter()
        ' A null flag counts as unpaid, matching the invoice grid's filter.
        Dim unpaid = _transaction.InvoiceCollection.Where(Function(i) i.flag_fully_paid.GetValueOrDefault <> 1).ToList()
        _invtotal = unpaid.Sum(Function(i) CDec(i.invoice_amount.GetValueOrDefault))
        _paidtotal = unpaid.Sum(Function(i) CDec(i.invoice_paid.GetValueOrDefault))
        _duetotal = unpaid.Sum(Function(i) CDec(i.invoice_remaining.GetValueOrDefault))
        ' Deleted items are excluded; this is the same sum lf_SetPbalance posts as the applied
        ' amount.
        _transaitemtotla = _transaction.TransactionItems.Where(Function(t) t.State <> BoState.Deleted).Sum(Function(t) CDec(t.amount.GetValueOrDefault))
    End Sub

    ''' <summary>Balance and retainer balance of the client's projects, for the project grid footer.</summary>
    Public Sub seProjectFooter()
        Dim projects As DataTable = _transaction.HelperTable
        ' Compute returns DBNull on no rows, whose ToString is empty, and Val("") is 0. A missing
        ' column leaves the field unchanged, 0 on a new page instance.
        If projects.Columns.Contains("clc_t_project_balance") Then _projectbalance = Val(projects.Compute("Sum(clc_t_project_balance)", "").ToString)
        If projects.Columns.Contains("clc_project_retainer_balance") Then _retainderbalance = Val(projects.Compute("Sum(clc_project_retainer_balance)", "").ToString)
    End Sub

    ''' <summary>Brings the footer totals up to date and posts the amount still to apply and the amount applied back to the parent page's fields.</summary>
    Private Sub lf_SetPbalance()
        setinvoiceFooter()
        ' Written to hidden fields so the posted page carries the current amounts.
        _transAmountApply.Value = _transaction.amounttoapply
        _transAmountRemaing.Value = _transaction.clc_amount_remaining
        _transAppliedAmount.Value = _transaction.TransactionItems.Where(Function(t) t.State <> BoState.Deleted).Sum(Function(t) CDec(t.amount.GetValueOrDefault))
    End Sub

    ''' <summary>
    ''' Copies every non-null column into the Invoice property with the same name, matched
    ''' case-sensitively; columns without a property are skipped, and a type mismatch in SetValue
    ''' makes the whole call return Nothing.
    ''' </summary>
    Public Function convertToInvoice(ByVal _row As System.Data.DataRow) As Invoice
        Try
            Dim tempInvoice As New Invoice
            Dim invoiceType As Type = tempInvoice.GetType
            Dim pis() As Reflection.PropertyInfo = invoiceType.GetProperties
            ' loop through the row's columns and set the matching invoice property
            For Each column As DataColumn In _row.Table.Columns
                If _row(column) Is DBNull.Value Then Continue For
                Dim storeColumnName As String = column.ColumnName
                Dim subType As Reflection.PropertyInfo = invoiceType.GetProperty(storeColumnName)
                If Not subType Is Nothing Then subType.SetValue(tempInvoice, _row(column), Nothing)
            Next
            Return tempInvoice
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Sub btnapplyamount_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnapplyamount.Click
        ' rowid and gridname are hidden fields set before the button posts back; Convert.ToInt16
        ' throws on an empty or non-numeric row id.
        Dim _rowid As String = rowid.Value
        Dim _gridname As String = gridname.Value
        If _gridname = "projectinvoiceGrd" Then
            ' SelectRow raises the grid's selection events, so the matching SelectedIndexChanged
            ' handler applies the amount.
            projectinvoiceGrd.SelectRow(Convert.ToInt16(_rowid))

        ElseIf _gridname = "projectsGrd" Then
            projectsGrd.SelectRow(Convert.ToInt16(_rowid))
        End If

        ' Rebinding afterwards shows the balances and unpaid invoices as changed by the
        ' application; any other gridname only rebinds.
        ff_FillProjectGrd()
        ff_FillInvoiceGrd()


    End Sub

End Class
