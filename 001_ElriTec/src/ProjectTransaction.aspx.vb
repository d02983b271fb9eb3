Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class ProjectTransaction
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Project totals, reloaded on every request in Page_Load; their difference becomes the balance
    ''' shown on the page and drives the refund offer in the grid footer.
    ''' </summary>
    Dim _totalinvoiced As Decimal = 0.0, _totalpaid As Decimal = 0.0
    Public fdate As Date = Date.MinValue.AddYears(10)
    Public tdate As Date = Date.MaxValue.AddYears(-10)
    Dim projectId As Guid?
    ''' <summary>
    ''' Invoiced minus paid. It must be set before lf_FillInvoiceGrid runs, because the footer's
    ''' RowDataBound reads it. A negative value means the client has paid more than was invoiced.
    ''' </summary>
    Private ldProjectBal As Decimal = 0
    ''' <summary>
    ''' Grand totals that lf_settotal fills while the footer row binds. They stay 0 whenever the
    ''' grid's DataSource is a DataView.
    ''' </summary>
    Dim tPayment As Decimal = 0, trefund As Decimal = 0, tretainer As Decimal = 0, tcredit As Decimal = 0 'total for paymen n retainer column(grand total)

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Session variable check
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            ' Response.End stops the request here, so none of the binding below runs for an
            ' expired session.
            Response.End()
        End If
        ' Put hidden fields into page for JS to reference
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        Try
            ' Permission flags and the saved sort order are set only on the first load; hidden
            ' fields and ViewState carry them across postbacks.
            If Not Page.IsPostBack Then

                ' A "0" in the project security array means the right is not granted. The hidden
                ' field passes that to the page's script.
                If Session("ProjectSec")(Security.ModProjects.Billing) = "0" Then
                    hdntransactionsNew.Value = "0"
                End If
                ' The rights are checked in this order and the first missing one wins. For
                ' example, if modify is denied, the field holds "0&Edit Transaction" whatever the
                ' other two rights are.
                If Session("ProjectSec")(Security.ModProjects.Billing_Modify_Transactions) = "0" Then
                    hdntransactionEdit.Value = "0&Edit Transaction"
                ElseIf Session("ProjectSec")(Security.ModProjects.Billing_Preview_then_Print_Transactions) = "0" Then
                    hdntransactionEdit.Value = "0&Preview and Print Transaction"
                ElseIf Session("ProjectSec")(Security.ModProjects.Billing_View_List_of_Transactions) = "0" Then
                    hdntransactionEdit.Value = "0&View Transaction"
                End If

                ' This must run before the grid is first bound, so that ViewState("sortBy")
                ' already holds the saved or default sort.
                fp_getGridSortOrder()
                gf_SaveUserPageView(Me, Security.SecModules.Projects, "ProjectBilling&BillingTab=TransactionBtn", Session("pid"))
            Else
                ' A client postback whose event source is "fp_refund" posts the refund. This
                ' happens before the totals below are read, so the balance shown afterwards
                ' already includes the new refund.
                If Page.Request.Params.Get(postEventSourceID) = "fp_refund" Then
                    fp_RefundPayment()
                End If

            End If

            ' Totals are recomputed on every request, including sort, page and filter postbacks,
            ' so the footer and text boxes always reflect stored data.
            _totalinvoiced = Project.gf_ProjectTotalInvoiced(New Guid(Session("Pid").ToString), Session("gs_ol_client"), True)
            _totalpaid = Project.gf_ProjectTotalPaid(New Guid(Session("Pid").ToString), Session("gs_ol_client"))
            ldProjectBal = _totalinvoiced - _totalpaid

            'Bind the projecttransaction
            lf_FillInvoiceGrid()
            totalinvoicedTxt.Text = _totalinvoiced.ToString
            totalpaidTxt.Text = _totalpaid.ToString
            projectbalanceTxt.Text = _totalinvoiced - _totalpaid
            billingclientTxt.Text = Session("clientname")
            hdnclientid.Value = Session("clientid").ToString()

        Catch ex As Exception

        Finally
            ' This runs whether or not the block above threw an exception.
            gf_AddDateFormatInfo(Me)
        End Try
        gf_AddDateFormatAndCurrencyInfo(Me)
    End Sub
    ''' <summary>
    ''' Sums the Payment, Credit, Retainer and Refund columns of the table bound to the grid. The
    ''' grid holds the whole filtered table and pages it itself, so these are grand totals over all
    ''' pages, not just the visible rows.
    ''' </summary>
    Public Sub lf_settotal()

        ' lf_FillInvoiceGrid binds dv.ToTable and the Sorting handler binds a table, so in
        ' practice the source is a DataTable and the sums are computed. For example, Payment rows
        ' of 100 and 50 give tPayment = 150.
        If Not projecttransactionGrd.DataSource.GetType().ToString().ToUpper = "System.Data.DataView".ToUpper Then
            Dim dtsum As DataTable = projecttransactionGrd.DataSource()
            Decimal.TryParse(dtsum.Compute("Sum(Payment)", ""), tPayment)
            Decimal.TryParse(dtsum.Compute("Sum(Credit)", ""), tcredit)
            Decimal.TryParse(dtsum.Compute("Sum(Retainer)", ""), tretainer)
            Decimal.TryParse(dtsum.Compute("Sum(Refund)", ""), trefund)
        End If

    End Sub
    ''' <summary>
    ''' Sets sort tooltips on the header, hides the lock icon on unlocked rows, and writes totals
    ''' plus the refund offer into the footer.
    ''' </summary>
    Protected Sub projecttransactionGrd_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles projecttransactionGrd.RowDataBound

        If e.Row.RowType = DataControlRowType.Header Then

            For i As Integer = 0 To projecttransactionGrd.Columns.Count - 1

                ' Every column except the one headed "Edit" gets a "Sort by ..." tooltip.
                If projecttransactionGrd.Columns(i).HeaderText <> "Edit" Then
                    e.Row.Cells(i).ToolTip = "Sort by " & projecttransactionGrd.Columns(i).HeaderText
                End If

            Next

        End If
        Try
            'ImgLock

            If e.Row.RowType = DataControlRowType.DataRow Then
                Dim hndtemp As HiddenField = TryCast(e.Row.FindControl("hndlock"), HiddenField)
                ' The lock image stays visible only when the row's hndlock value is "1".
                If hndtemp.Value <> "1" Then
                    Dim imgtemp As Image = TryCast(e.Row.FindControl("imglock"), Image)
                    imgtemp.Visible = False
                End If

            End If

            ' The footer binds after all data rows, so the DataSource that lf_settotal reads is
            ' already in place.
            If e.Row.RowType = DataControlRowType.Footer Then

                lf_settotal()
                Dim lblPayment As Label = TryCast(e.Row.FindControl("lblTotalPayment"), Label)
                If lblPayment IsNot Nothing Then
                    lblPayment.Text = gf_ApplyCurrencyFormat(tPayment, 2)
                End If

                Dim lblCredit As Label = TryCast(e.Row.FindControl("lblTotalCredit"), Label)
                If lblCredit IsNot Nothing Then
                    lblCredit.Text = gf_ApplyCurrencyFormat(tcredit, 2)
                End If

                Dim lblRetainer As Label = TryCast(e.Row.FindControl("lblTotalRetainer"), Label)
                If lblRetainer IsNot Nothing Then
                    lblRetainer.Text = gf_ApplyCurrencyFormat(tretainer, 2)
                End If

                Dim lblRefund As Label = TryCast(e.Row.FindControl("lblTotalRefund"), Label)
                If lblRefund IsNot Nothing Then
                    lblRefund.Text = gf_ApplyCurrencyFormat(trefund, 2)
                End If
                ' A negative balance means the client overpaid. For example, invoiced 1000 and
                ' paid 1200 give -200. The footer shows the formatted -200 and reveals the refund
                ' link, and both refund boxes and hdnAmountToApply get 200. fp_RefundPayment reads
                ' that hidden value on the refund postback.
                If ldProjectBal < 0 Then
                    CType(e.Row.FindControl("lnkrefundAmount"), Label).Text = gf_ApplyCurrencyFormat(ldProjectBal, 2)
                    CType(e.Row.FindControl("lnkrefund"), LinkButton).Visible = True
                    CType(e.Row.FindControl("lnkrefundAmount"), Label).Visible = True
                    txtRefundAvail.Text = ldProjectBal * (-1)
                    txtRefundApply.Text = ldProjectBal * (-1)
                    hdnAmountToApply.Value = ldProjectBal * (-1)
                End If

            End If
        Catch ex As Exception

        End Try

    End Sub

    Protected Sub projecttransactionGrd_PageIndexChanging(ByVal sender As Object, ByVal e As GridViewPageEventArgs) Handles projecttransactionGrd.PageIndexChanging
        ' The grid keeps no data between postbacks, so it has to be rebound after the page index
        ' changes.
        projecttransactionGrd.PageIndex = e.NewPageIndex
        lf_FillInvoiceGrid()

    End Sub

    ''' <summary>
    ''' PreRender runs after every event handler has written its values, so the currency and date
    ''' formats apply to the final text.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Try

            gf_ApplyFormat(AOCulture.Format.Currency, totalinvoicedTxt, totalpaidTxt, projectbalanceTxt)
            gf_ApplyFormat(AOCulture.Format.Date, transactionfromdateTxt, transactiontodateTxt)

        Catch ex As Exception
            Trace.Warn(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Uses the quoted ids saved by lf_FillInvoiceGrid to build an IN list, fills the search result
    ''' set with those transactions, then sends the parent window to the transaction list. For
    ''' example, ids a and b give "IN ('a', 'b')".
    ''' </summary>
    Protected Sub lnkcmd_mylist_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkcmd_mylist.Click
        Try
            Dim str(), strSearchCriteria As String
            If (Not Session("transID") Is Nothing) Then
                str = DirectCast(Session("transID"), String())
                If Not str Is Nothing AndAlso str.Length > 0 Then
                    strSearchCriteria = TransactionListf.gs_SQL & " transaction_table " & TransactionListf.gs_JoinClaus
                    strSearchCriteria = strSearchCriteria & " where transaction_table.trans_id IN (" + String.Join(", ", str) + ") ORDER BY transaction_table.trans_no "
                    SearchedResultSet.FillSearchedResultSet(Me, "transaction_table", gf_GetDataTable(strSearchCriteria))
                End If
            End If
            ' The redirect script is registered even when no ids are stored.
            ScriptManager.RegisterStartupScript(Me, Me.GetType, "redirct", "javascript: parent.parent.window.location = '../ListForms/TransactionList.aspx?requestFromSearch=true&PTList=true&Page=Billing&pid=" & Session("pid") & "';", True)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Both clear buttons share this handler; the sender's ID decides which date box is emptied
    ''' before the grid is rebound.
    ''' </summary>
    Protected Sub cmdcleardateFilter_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdclearfromdate.Click, cmdcleartodate.Click
        Try
            If (DirectCast(sender, ImageButton).ID = "cmdclearfromdate") Then
                transactionfromdateTxt.Text = ""
            Else
                transactiontodateTxt.Text = ""
            End If
            Me.lf_FillInvoiceGrid()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Both date boxes share this handler, so a change in either one rebinds the grid with the new
    ''' range.
    ''' </summary>
    Protected Sub transactionfromdateTxt_TextChanged(sender As Object, e As EventArgs) Handles transactionfromdateTxt.TextChanged, transactiontodateTxt.TextChanged
        lf_FillInvoiceGrid()
    End Sub

    ''' <summary>
    ''' Chooses the sort direction from the clicked column's header CSS class and stores it in
    ''' ViewState("sortBy"). The setting is saved per user as "index|class|sortBy" and the grid is
    ''' rebound.
    ''' </summary>
    Private Sub projecttransactionGrd_Sorting(sender As Object, e As GridViewSortEventArgs) Handles projecttransactionGrd.Sorting
        Try

            If Me.ViewState("fs_LastSortField") = e.SortExpression.ToString Then
                If Me.ViewState("fs_LastSortOrder") = "ASC" Then
                    Me.ViewState("sortBy") = e.SortExpression.ToString & " DESC"
                    Me.ViewState("fs_LastSortOrder") = "DESC"
                Else
                    Me.ViewState("sortBy") = e.SortExpression.ToString & " ASC"
                    Me.ViewState("fs_LastSortOrder") = "ASC"
                End If
            Else
                Me.ViewState("sortBy") = e.SortExpression.ToString & " DESC"
                Me.ViewState("fs_LastSortField") = e.SortExpression.ToString
                Me.ViewState("fs_LastSortOrder") = "DESC"
            End If
            Me.ViewState("sortBy") = e.SortExpression

            Dim SortColIndx As String
            ' The loop starts at column 1, so column 0's header class is never changed here.
            For iCol As Integer = 1 To projecttransactionGrd.Columns.Count - 1

                ' Columns with an empty SortExpression are skipped and keep their header class.
                If projecttransactionGrd.Columns(iCol).SortExpression = "" Then
                    Continue For
                End If

                If e.SortExpression = projecttransactionGrd.Columns(iCol).SortExpression Then
                    ' For the clicked column, the classes cycle like this: NoSort becomes DESC,
                    ' ASC becomes DESC, and DESC becomes ASC. ViewState("sortBy") gets the
                    ' matching direction.
                    If projecttransactionGrd.Columns(iCol).HeaderStyle.CssClass.ToString().Contains("gridHeaderNoSort") Then
                        projecttransactionGrd.Columns(iCol).HeaderStyle.CssClass = projecttransactionGrd.Columns(iCol).HeaderStyle.CssClass.Replace("gridHeaderNoSort", "gridHeaderSortDESC")
                        SortColIndx = CStr(iCol) & "|" & "gridHeaderSortDESC"
                        Me.ViewState("sortBy") = e.SortExpression.ToString & " DESC"
                    ElseIf projecttransactionGrd.Columns(iCol).HeaderStyle.CssClass.ToString().Contains("gridHeaderSortASC") Then
                        projecttransactionGrd.Columns(iCol).HeaderStyle.CssClass = projecttransactionGrd.Columns(iCol).HeaderStyle.CssClass.Replace("gridHeaderSortASC", "gridHeaderSortDESC")
                        SortColIndx = CStr(iCol) & "|" & "gridHeaderSortDESC"
                        Me.ViewState("sortBy") = e.SortExpression.ToString & " DESC"
                    ElseIf projecttransactionGrd.Columns(iCol).HeaderStyle.CssClass.ToString().Contains("gridHeaderSortDESC") Then
                        projecttransactionGrd.Columns(iCol).HeaderStyle.CssClass = projecttransactionGrd.Columns(iCol).HeaderStyle.CssClass.Replace("gridHeaderSortDESC", "gridHeaderSortASC")
                        SortColIndx = CStr(iCol) & "|" & "gridHeaderSortASC"
                        Me.ViewState("sortBy") = e.SortExpression.ToString & " ASC"
                    ElseIf projecttransactionGrd.Columns(iCol).HeaderStyle.CssClass.ToString().Contains("textalignright") Then
                        projecttransactionGrd.Columns(iCol).HeaderStyle.CssClass = "textalignright gridHeaderNoSort"
                    Else
                        projecttransactionGrd.Columns(iCol).HeaderStyle.CssClass = "gridHeaderNoSort"
                    End If
                Else
                    ' Every other sortable column is reset to gridHeaderNoSort, keeping
                    ' "textalignright" where the column already had it.
                    If projecttransactionGrd.Columns(iCol).HeaderStyle.CssClass.ToString().Contains("textalignright") Then
                        projecttransactionGrd.Columns(iCol).HeaderStyle.CssClass = "textalignright gridHeaderNoSort"
                    Else
                        projecttransactionGrd.Columns(iCol).HeaderStyle.CssClass = "gridHeaderNoSort"
                    End If
                End If

            Next

            ' The key is per user. A value such as "3|gridHeaderSortDESC|trans_no DESC" is split
            ' back into column index, class and sort by fp_getGridSortOrder.
            Dim lsSortSettingsKey As String = "ProjectTransactionSortOrder|" & Session("gs_user_Id").ToString
            Dim lsSortSettingsValue As String = SortColIndx & "|" & Me.ViewState("sortBy")
            Call gf_WriteSettings("", lsSortSettingsKey, lsSortSettingsValue)

            Call lf_FillInvoiceGrid()

            Dim dtrgview As DataView = TryCast(projecttransactionGrd.DataSource, DataView)

            If dtrgview Is Nothing Then
                Exit Sub
            End If

            Dim dtrgData As DataTable = dtrgview.ToTable
            If Not dtrgData Is Nothing Then
                Dim dvCrosstabData As DataView = New DataView(dtrgData)
                dvCrosstabData.Sort = Me.ViewState("sortBy")
                projecttransactionGrd.DataSource = dvCrosstabData.ToTable
                projecttransactionGrd.DataBind()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Binds the project's transaction items dated within the filter dates (no date: no limit on that
    ''' side), in the saved sort order, and keeps their transaction ids for "My list".
    ''' </summary>
    Private Sub lf_FillInvoiceGrid()
        Try
            Dim fromDate, toDate As Date?
            ' Each box's text is converted from the user's display format with AOCulture before it
            ' is used as a date.
            If transactionfromdateTxt.Text.Trim <> "" Then fromDate = AOCulture.gf_ConvertToSystemDate(transactionfromdateTxt.Text)
            If transactiontodateTxt.Text.Trim <> "" Then toDate = AOCulture.gf_ConvertToSystemDate(transactiontodateTxt.Text)
            Dim dt As DataTable = Transaction.gf_GetProjectTransactions(New Guid(Session("pid").ToString), CInt(Session("gs_ol_client")), fromDate, toDate)
            ' Each id is wrapped in single quotes and duplicates are removed, so
            ' lnkcmd_mylist_Click can join them straight into an SQL IN list.
            Session("transID") = (From r In dt.AsEnumerable() Select "'" & r("trans_id").ToString & "'").Distinct().ToArray()
            Dim dv As New DataView(dt)
            ' DataView.Sort takes the form "column ASC" or "column DESC". An empty ViewState value
            ' leaves the order as returned.
            If Convert.ToString(ViewState("sortBy")) <> "" Then dv.Sort = ViewState("sortBy")
            ' ToTable materialises the sorted rows, so the grid's DataSource is a DataTable, which
            ' is the type lf_settotal sums.
            projecttransactionGrd.DataSource = dv.ToTable
            projecttransactionGrd.DataBind()
        Catch ex As Exception
            Trace.Warn(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the user's saved sort from settings, or uses "transaction_date ASC" when nothing is
    ''' saved. A stored value needs three "|" parts; fewer parts throw an exception, which the Catch
    ''' ignores.
    ''' </summary>
    Private Sub fp_getGridSortOrder()
        Try
            Dim lsSortColIndx, lsSortSettingsKey As String
            Dim lnSortColIndx As Integer
            lsSortSettingsKey = ""

            lsSortSettingsKey = "ProjectTransactionSortOrder|" + Session("gs_user_Id")

            lsSortColIndx = gf_GetSettings("", lsSortSettingsKey, "", "String")

            If lsSortColIndx = "" Then
                Me.ViewState("sortBy") = "transaction_date ASC"
                Exit Try
            End If
            ' For example, "3|gridHeaderSortDESC|trans_no DESC" sets sortBy to "trans_no DESC".
            ' Column 3's header gets gridHeaderSortDESC, with "textalignright " put in front if
            ' the column already had that class.
            Me.ViewState("sortBy") = lsSortColIndx.Split("|")(2)
            lnSortColIndx = lsSortColIndx.Split("|")(0)

            If projecttransactionGrd.Columns(lnSortColIndx).HeaderStyle.CssClass.ToString().Contains("textalignright") Then
                projecttransactionGrd.Columns(lnSortColIndx).HeaderStyle.CssClass = "textalignright " & lsSortColIndx.Split("|")(1)
            Else
                projecttransactionGrd.Columns(lnSortColIndx).HeaderStyle.CssClass = lsSortColIndx.Split("|")(1)
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Posts a Refund transaction with one Refund item for the project, but only when the requested
    ''' amount is positive and no larger than the overpayment.
    ''' </summary>
    Private Sub fp_RefundPayment()

        Dim aoAmountAvailtoApply As Decimal = gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(hdnAmountToApply.Value)
        Dim ldInvoiced As Decimal = Project.gf_ProjectTotalInvoiced(New Guid(Session("Pid").ToString), Session("gs_ol_client"), True)
        Dim ldPaid As Decimal = Project.gf_ProjectTotalPaid(New Guid(Session("Pid").ToString), Session("gs_ol_client"))
        ' The available refund is recomputed from stored totals instead of the page's values. For
        ' example, invoiced 1000 and paid 1200 give 200.
        Dim aodAvailableRefund As Decimal = (ldInvoiced - ldPaid) * (-1)
        ' An amount of 0, a negative amount, or one above the available refund (for example 250
        ' against 200) saves nothing.
        If IsNumeric(aoAmountAvailtoApply) AndAlso aoAmountAvailtoApply > 0 AndAlso aoAmountAvailtoApply <= aodAvailableRefund Then
            Dim dt As New DataTable
            Dim trans As New Transaction(New Guid(Session("Pid").ToString), New Guid(Session("clientid").ToString), Session("gs_ol_client"))
            trans.trans_id = Guid.NewGuid()
            ' With 200 available: applying 200 gives a difference of 0, so amount = -200. Applying
            ' 150 gives a difference of 50, so amount = -50.
            trans.amount = If((aodAvailableRefund - aoAmountAvailtoApply) = 0, aoAmountAvailtoApply * -1, (aodAvailableRefund - aoAmountAvailtoApply) * -1)   ' The Amount field on the Refund row should always be negative
            trans.clc_retainer = 0
            trans.clc_credit = 0
            trans.clc_payment = 0
            trans.clc_transaction_type = "Refund"
            trans.notes = "Refund"
            ' clc_refund is the positive counterpart of amount, for example 200 or 50 in the cases
            ' above.
            trans.clc_refund = trans.amount * -1
            trans.flag_payment = 0
            trans.flag_payment_to_retainer = 0
            trans.flag_credit = 0
            trans.flag_refund = 1
            trans.created_by_id = New Guid(Session("gs_user_id").ToString)
            trans.cl_client_id = 1
            trans.transaction_date = Now.Date
            trans.amounttoapply = aoAmountAvailtoApply
            trans.flag_exported_to_accounting = False
            trans.flag_retainer = False
            trans.flag_payment_from_retainer = False
            trans.create_date = Now.Date
            trans.Modify_date = Now.Date
            ' The remaining overpayment, stored as a negative number: 200 available minus 150
            ' applied gives -50.
            trans.clc_account_balance = ((aodAvailableRefund - aoAmountAvailtoApply) * -1)

            'Save the transaction items

            Dim _transItem
            _transItem = New Object
            _transItem = New TransactionItem()
            _transItem.ol_client_id = 1
            _transItem.project_id = New Guid(Session("Pid").ToString)
            _transItem.trans_id = trans.trans_id
            _transItem.trans_type = "Refund"
            ' Set the date of the payment item based on the payment rather than on the memo when it is posted
            _transItem.tran_item_date = trans.transaction_date
            ' The item carries the amount requested (for example 150), not trans.amount.
            _transItem.amount = aoAmountAvailtoApply
            _transItem._tProjectName = trans.clc_project_name
            _transItem._tProjectnumber = trans.project_number
            _transItem.created_by_id = New Guid(Session("gs_user_id").ToString)
            _transItem.modify_date = DateTime.Now
            _transItem.ol_client_id = 1
            _transItem.notes = trans.notes
            _transItem.create_date = DateTime.Now
            _transItem.flag_refund = 1

            trans.TransactionItems.Add(_transItem)
            ' gf_save is called once, after the item has been added to trans.TransactionItems.
            trans.gf_save()
        End If
    End Sub


End Class
