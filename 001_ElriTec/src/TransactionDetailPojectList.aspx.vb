' Shows the transaction kept in Session("transObj") as two grids: the client's projects from its
' HelperTable, and its items that are not deleted. Page_Load restores the transaction and ids from
' Session on every request. Picking a project applies the transaction's remaining amount to it as
' a new item and adjusts that project's balances in HelperTable. Picking an item deletes it. Both
' paths end in ff_FillGrd, which rebinds the grids and recomputes the totals that Page_PreRender
' writes into the labels.
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Linq

Partial Public Class TransactionDetailPojectList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Left Nothing if the session values are missing or unparsable, because the exception in
    ''' Page_Load is swallowed; applyToProject checks HasValue for this case.
    ''' </summary>
    Private _projectId As Guid?
    Private _clientid As Guid?
    Private _transaction As Transaction
    Public _projectbalance As Decimal
    ''' <summary>
    ''' These footer totals are set by setinvoiceFooter and read by Page_PreRender within the same
    ''' request.
    ''' </summary>
    Protected _retainderbalance As Decimal
    Protected _duetotal As Decimal
    Protected _transaitemtotla As Decimal

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The session's stored ID must match the current SessionID, otherwise a timeout message is
        ' written and the response ends before anything else runs.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' Client script reads these hidden fields.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        Try
            _projectId = New Guid(Session("Pid").ToString)
            _clientid = New Guid(Session("clientid").ToString)
            _transaction = DirectCast(Session("transObj"), Transaction)
        Catch ex As Exception

        End Try

        ' The grids are bound only on first load; on postbacks the event handlers rebind them
        ' after changing the transaction.
        If Not Page.IsPostBack Then
            ff_FillGrd()
        End If
        AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)

    End Sub

    Public Sub ff_FillGrd()

        Try
            If Not _transaction.HelperTable Is Nothing Then
                If _transaction.HelperTable.Rows.Count > 0 Then
                    projectsGrd.DataSource = _transaction.HelperTable
                    projectsGrd.DataBind()
                End If
            End If


            ' DefaultIfEmpty puts a single Nothing element in the list when every item is deleted,
            ' so setinvoiceFooter has to skip null items when summing.
            transItemDetailGrd.DataSource = _transaction.TransactionItems.Where(Function(t) t.State <> BoState.Deleted).DefaultIfEmpty.ToList()
            transItemDetailGrd.DataBind()
            setinvoiceFooter()
        Catch ex As Exception
            Trace.TraceMode = TraceMode.SortByTime
            Trace.Warn(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The selected row's data key is the project id; the name and number labels are copied onto
    ''' the new item.
    ''' </summary>
    Private Sub projectsGrd_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles projectsGrd.SelectedIndexChanged

        _projectId = New Guid(projectsGrd.SelectedDataKey.Value.ToString)
        Dim _projectname As String = CType(projectsGrd.SelectedRow.FindControl("projectnamelbl"), Label).Text
        Dim _projectnumber As String = CType(projectsGrd.SelectedRow.FindControl("projectnumberlbl"), Label).Text
        applyToProject(_projectname, _projectnumber)

    End Sub

    ''' <summary>
    ''' Applies all that is left to apply of the session's transaction to the project picked in
    ''' projectsGrd, as an item without invoice, and updates that project's balances.
    ''' </summary>
    Public Sub applyToProject(ByVal pProjectName As String, ByVal pProjectNumber As String)
        ' This call runs before amounttoapply is read.
        TransactionDetail.setMainTransactionData(_transaction, transFieldspnl)
        Dim amount As Decimal = _transaction.amounttoapply
        ' Nothing is applied when no project is known or nothing is left to apply.
        If Not _projectId.HasValue OrElse amount = 0 Then Exit Sub
        Dim item As TransactionItem = TransactionDetail.lf_AddTransactionItem(_transaction, _projectId.Value, amount, Nothing)
        item._tProjectName = pProjectName
        item._tProjectnumber = pProjectNumber
        updateProjectTable(amount)
        ' Stored back so the next postback's Page_Load restores the updated transaction.
        Session("transObj") = _transaction
        _transAmountApply.Value = _transaction.amounttoapply
        _transAmountRemaing.Value = _transaction.clc_amount_remaining
        ff_FillGrd()
    End Sub

    ''' <summary>Total of the transaction's items and the balances of the client's projects.</summary>
    Public Sub setinvoiceFooter()
        ' Null entries, such as the placeholder added by DefaultIfEmpty, and deleted items are
        ' skipped; items without an amount count as 0.
        _transaitemtotla = _transaction.TransactionItems.Where(Function(t) t IsNot Nothing AndAlso t.State <> BoState.Deleted).Sum(Function(t) CDec(t.amount.GetValueOrDefault))
        Dim projects As DataTable = _transaction.HelperTable
        ' Each balance is summed only if the helper table has that column; Val turns the computed
        ' sum's text into a number.
        If projects.Columns.Contains("clc_t_project_balance") Then _projectbalance = Val(projects.Compute("Sum(clc_t_project_balance)", "").ToString)
        If projects.Columns.Contains("clc_project_retainer_balance") Then _retainderbalance = Val(projects.Compute("Sum(clc_project_retainer_balance)", "").ToString)
    End Sub

    ''' <summary>
    ''' Moves the applied amount into the selected project's row of HelperTable. Example: with a
    ''' retainer balance of 500 and a project balance of 1000, a payment of 200 from the retainer
    ''' leaves 300 and 800. A payment to the retainer only raises the retainer balance. Any other
    ''' transaction only lowers the project balance.
    ''' </summary>
    Private Function updateProjectTable(ByVal _transamount As Decimal) As Boolean
        Dim projecttbl As DataTable = _transaction.HelperTable
        'update the helper table 
        Dim _row As DataRow = (From pr In projecttbl _
                              Where pr.Field(Of Guid)("project_id") = _projectId.Value _
                              Select pr).DefaultIfEmpty.First

        If Not _row Is Nothing Then
            Dim _clctfield As String = "clc_t_project_balance"
            Dim _project_balance As Object
            Dim project_retainer_balance As Object
            If _transaction.flag_retainer = 1 Then

                If _transaction.flag_payment_to_retainer = 1 Then
                    _clctfield = "clc_project_retainer_balance"
                    project_retainer_balance = _row(_clctfield)
                    If Not project_retainer_balance Is DBNull.Value OrElse project_retainer_balance Is Nothing Then
                        _row(_clctfield) = project_retainer_balance + _transamount
                    Else
                        _row(_clctfield) = _transamount
                    End If

                    ' Returning here keeps a payment to the retainer from also reducing the
                    ' project balance below.
                    Return True
                End If

            End If
            If _transaction.flag_retainer = 1 Then
                If _transaction.flag_payment_from_retainer = 1 Then
                    _clctfield = "clc_project_retainer_balance"
                    project_retainer_balance = _row(_clctfield)
                    If Not project_retainer_balance Is DBNull.Value OrElse project_retainer_balance Is Nothing Then
                        _row(_clctfield) = project_retainer_balance - _transamount
                    Else
                        _row(_clctfield) = -_transamount
                    End If
                    ' Switching back makes the shared code below also subtract the amount from the
                    ' project balance.
                    _clctfield = "clc_t_project_balance"
                End If
            End If

            _project_balance = _row(_clctfield)
            If Not _project_balance Is DBNull.Value OrElse _project_balance Is Nothing Then
                _row(_clctfield) = _project_balance - _transamount
            Else
                _row(_clctfield) = -_transamount
            End If
        End If

        Return True
    End Function

#Region "convertToInvoice() gf_parseDataRow"
    ''' <summary>
    ''' Copies every non-null column of the row onto the Invoice property with the same name;
    ''' columns without a matching property are ignored. Any failure, such as a type mismatch in
    ''' SetValue, returns Nothing.
    ''' </summary>
    Public Function convertToInvoice(ByVal _row As System.Data.DataRow) As Invoice
        Try
            Dim _invoice As New Invoice
            Dim type As Type = _invoice.GetType
            Dim properties As Reflection.PropertyInfo() = type.GetProperties

            For Each column As DataColumn In _row.Table.Columns
                Dim pro$
                If _row(column) Is DBNull.Value Then
                    Continue For
                Else
                    pro$ = column.ColumnName
                End If
                Dim prop As Reflection.PropertyInfo = type.GetProperty(pro$)
                If Not prop Is Nothing Then
                    prop.SetValue(_invoice, _row(column), Nothing)
                End If
            Next
            Return _invoice
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region

    Protected Sub transItemDetailGrd_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles transItemDetailGrd.RowDataBound
        ' Header and footer rows have no transtypeLbl1 label, so the resulting error is skipped
        ' instead of breaking the bind.
        On Error Resume Next
        Dim _tranlbl As Label = DirectCast(e.Row.FindControl("transtypeLbl1"), Label)
        _tranlbl.Text = TransactionDetail.gf_GetTransactionTypeDisplay(_tranlbl.Text)
    End Sub

    ''' <summary>
    ''' Selecting an item row deletes that item rather than opening it.
    ''' </summary>
    Protected Sub transItemDetailGrd_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles transItemDetailGrd.SelectedIndexChanged
        Dim _transActionitemid As Guid

        Try

            _transActionitemid = New Guid(transItemDetailGrd.SelectedDataKey.Value.ToString)
            Dim projectTable As DataTable = _transaction.HelperTable
            ' The item is removed from the transaction, and the helper table is passed along with
            ' it.
            TransactionDetail.deleteTransactionItem(_transaction, _transActionitemid, _transaction.TransactionItems, _transaction.InvoiceCollection, projectTable)
            Dim gv_projectId As New Guid(Session("pid").ToString)
            ' Recomputes the balances of the session's project into the hidden fields before the
            ' grids are rebound.
            TransactionDetail.gf_setProjectAmount(gv_projectId, projectTable, _hiddenprojectbalance, _hiddenretainerbalance)


            ff_FillGrd()
        Catch ex As Exception
            Trace.TraceMode = TraceMode.SortByTime
            Trace.Warn(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' PreRender runs after the grid event handlers, so the labels show the totals from the latest
    ''' setinvoiceFooter call in this request, formatted as currency.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        lblretainerbalance.Text = _retainderbalance.ToString("c")
        lbltransactiontotal.Text = _transaitemtotla.ToString("c")
        lblprojectbalance.Text = _projectbalance.ToString("c")
    End Sub

End Class
