' Shows a contact's transaction history: it checks the session, works out the account balance from
' finalized invoice billings minus total paid, and binds a paged, sortable grid of transaction
' items that can be filtered by date range and project. On the first request Page_Load restores
' the user's saved sort, then fills the project filter, the grid and the assign-project list in
' that order, because fp_fillgrid reads ViewState("OrderBy") and the project filter's selection.
' The fd_ fields are shared state: Page_Load sets the balance and fp_fillgrid sets the column
' totals, and the footer reads both when it is data-bound. Sort clicks are saved to user settings
' keyed by user ID, while paging and filter changes fetch the rows again.
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient

Partial Public Class Contact_Transaction
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set in Page_Load before any grid binding, so the footer and hdnrefundamount always see the
    ''' final value; it stays 0 when the session holds no ContactId.
    ''' </summary>
    Dim fd_Acct_Balance As Decimal = 0

    ''' <summary>
    ''' Column totals set by fp_fillgrid before DataBind and read in the footer; a new page instance
    ''' starts them at 0, so they stay 0 when the query returns no rows.
    ''' </summary>
    Dim fd_payment As Decimal = 0
    Dim fd_Retainer As Decimal = 0
    Dim fd_Credit As Decimal = 0
    Dim fd_Refund As Decimal = 0

    ''' <summary>
    ''' Shared SQL buffer used by fp_FillTransactionFilters; fp_fillActiveProjects declares a local
    ''' of the same name that hides it.
    ''' </summary>
    Dim ls_sql As String = ""

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load


        'Force Login
        If Session("ID") <> Session.SessionID Then
            ' When the stored ID does not match the current session's ID, the expiry message is
            ' written and Response.End stops the request, so nothing below runs.
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' Hidden fields pass the product flavor name and mode to client script.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode) 'Mode Archicfg/sp/ug
        Dim contactid As Guid
        If Session("ContactId") IsNot Nothing Then
            contactid = New Guid(Session("ContactId").ToString())
            ' Holds the total paid only for a moment; the subtraction below turns it into the
            ' balance.
            fd_Acct_Balance = Contact.gf_ContactTotalPaid(contactid, 1)

            Dim ls_sql_ As String = "SELECT  SUM(ROUND(isnull( I.invoice_amount,0),2))  " & _
                                " FROM 	invoice I  " & _
                                " WHERE  I.contact_id ='" & Session("ContactId").ToString() & "' AND I.flag_finalized =1"

            Dim fd_billings As Double = Contact.ParseScalarDecimal(gf_ExecuteQueryScalar(ls_sql_, Session("cnGlobal")) & "")
            ' Balance is finalized billings minus total paid. For example, 1500.00 billed and
            ' 1200.00 paid leaves 300.00. A NULL sum becomes "", which parses to 0.
            fd_Acct_Balance = fd_billings - fd_Acct_Balance

        End If


        If Not IsPostBack Then
            Dim o As Object
            o = Session("SecContact")
            ' The flag at index 41 of the session's SecContact object is copied into a hidden
            ' field for client script; assigning a Boolean stores the text "True" or "False".
            If o(41).ToString = "1" Then
                hdnCanCreateTran.Value = True
            Else
                hdnCanCreateTran.Value = False
            End If

            ' Must run before fp_fillgrid so the saved ORDER BY is in ViewState when the first
            ' query is built.
            fp_getGridSortOrder()
            fp_FillTransactionFilters()
            fp_fillgrid()
            fp_fillActiveProjects()
            If Session("ContactId") IsNot Nothing Then
                hdncontactid.Value = Session("ContactId").ToString()
                ' The page view is recorded only when a contact is in the session.
                gf_SaveUserPageView(Me, SecModules.Contacts, "Contact_Transaction", Session("Contactid"))
            End If
        Else
            ' On postbacks the grid is refetched here only when the request parameter named by
            ' postEventSourceID equals "Transaction"; other postbacks rely on the control event
            ' handlers below.
            Select Case Page.Request.Params.Get(postEventSourceID)
                Case "Transaction"
                    fp_fillgrid()
            End Select
        End If

        ' Runs on every request, so the hidden refund amount always matches the balance just
        ' computed.
        hdnrefundamount.Value = fd_Acct_Balance
        If Session("ContactId") IsNot Nothing Then
            contactid = New Guid(Session("ContactId").ToString())
            ' hdnrefunmsg is 1 when the contact has unpaid invoices and 0 otherwise, including
            ' when there is no contact.
            If Invoice.gf_CheckForUnpaidInvoicesForContact(contactid) = True Then
                hdnrefunmsg.Value = 1
            Else
                hdnrefunmsg.Value = 0
            End If
        Else
            hdnrefunmsg.Value = 0
        End If

        Call gf_AddDateFormatAndCurrencyInfo(Me)
    End Sub



    ''' <summary>
    ''' Fills the project filter with each distinct project that has transactions for this contact
    ''' and client, sorted by its "number: name" text. A blank first item stands for all projects;
    ''' fp_fillgrid skips the project clause when SelectedIndex is 0.
    ''' </summary>
    Private Sub fp_FillTransactionFilters()

        ' Passes whenever ContactId is set; when it is Nothing, Nothing & "" gives "", so the
        ' second test also fails.
        If Session("ContactId") IsNot Nothing OrElse Session("ContactId") & "" <> "" Then
            ' Quotes in the contact ID are doubled, and the client ID is cast to Integer so it
            ' goes into the SQL as a bare number.
            ls_sql = " SELECT DISTINCT P.project_number + ': ' + P.project_name as project,T.project_id FROM transaction_table T INNER JOIN project P ON T.project_id = p.project_id" &
                     " WHERE T.contact_id = '" & Session("ContactId").ToString().Replace("'", "''") & "' AND T.ol_client_id =  " & CType(Session("gs_ol_client"), Integer) & " ORDER BY P.project_number + ': ' + P.project_name  ASC "

            dd_Transaction_projectfilter.DataSource = gf_GetDataTable2(Session("cnGlobal"), ls_sql)
            dd_Transaction_projectfilter.DataValueField = "project_id" 'Dropdpwn list of  project id of Company contact
            dd_Transaction_projectfilter.DataTextField = "project"      'display value of dropdownlist i.e project names.
            dd_Transaction_projectfilter.DataBind()
            ' The string "0" is converted to index 0, putting the blank item at the top.
            dd_Transaction_projectfilter.Items.Insert("0", "")

        End If
    End Sub


    ''' <summary>
    ''' Builds one row per transaction item, splitting the item amount into PAYMENT, CREDIT,
    ''' Retainer and REFUND columns by type. It then adds the date range, project and ORDER BY
    ''' clauses, totals every column over the full result, and binds the grid.
    ''' </summary>
    Private Sub fp_fillgrid()


        If Not Session("ContactId") Is Nothing Then
            ' Types are compared case-insensitively. For a RETAINER item of 100: with
            ' flag_payment_to_retainer = 1 it gives Retainer 100 and Payment 0. With
            ' flag_payment_from_retainer = 1 and no refund flag it gives Payment 100 and Retainer
            ' -100. With flag_payment_from_retainer 2 or 3 it gives Retainer 100. PAYMENT and
            ' OVERPAYMENT items go to Payment.
            Dim ls_GridSQL As String = "SELECT T.trans_id as Transaction_id,T.trans_no,P.project_name, T.transaction_date, TI.notes, COALESCE(CASE " & _
                                    "  WHEN upper( TI.trans_type) = 'RETAINER'  AND        T.flag_payment_from_retainer = 1 And  (TI.flag_retainer_refund Is NULL Or TI.flag_retainer_refund = 0)   THEN TI.amount WHEN upper( TI.trans_type) = 'PAYMENT' or upper( TI.trans_type) = 'OVERPAYMENT' THEN TI.amount" & _
                                    " ELSE 0" & _
                                    " end,0) AS PAYMENT," & _
                                    " COALESCE(CASE WHEN upper( TI.trans_type) = 'CREDIT' THEN TI.amount ELSE 0" & _
                                    " end,0) AS CREDIT," & _
                                 "  COALESCE(CASE WHEN upper( TI.trans_type) = 'RETAINER' AND T.flag_payment_to_retainer = 1 THEN TI.amount WHEN upper(TI.trans_type) = 'RETAINER' AND T.flag_payment_from_retainer = 1 THEN TI.amount * -1 WHEN upper(TI.trans_type) = 'RETAINER' AND (T.flag_payment_from_retainer = 2 OR T.flag_payment_from_retainer = 3) THEN TI.amount " & _
                                 " ELSE 0 END,0) AS 'Retainer',COALESCE(CASE WHEN upper( TI.trans_type) = 'REFUND' THEN TI.amount ELSE 0 end,0,0) AS REFUND ,  T.project_id " & _
                                  " FROM [transaction_items] TI INNER JOIN [transaction_table] T ON T.trans_id = TI.trans_id INNER JOIN   project P  ON p.project_id =ti.project_id   " & _
                                   " WHERE T.Contact_id='" & Session("ContactID").ToString().Replace("'", "''") & "' AND T.ol_client_id = '" & Session("gs_ol_client").ToString().Replace("'", "''") & "' "

            ''Filter
            Dim ld_FromDate As DateTime
            Dim ld_ToDate As DateTime
            ' The typed date is converted by gf_ConvertToSystemDate and written back into the
            ' textbox. A blank or unparseable From date falls back to 200 years ago, which leaves
            ' the lower bound effectively open.
            If Not String.IsNullOrEmpty(TransFilter_FromDate.Text) Then
                TransFilter_FromDate.Text = gf_ConvertToSystemDate(TransFilter_FromDate.Text)
                If Not DateTime.TryParse(TransFilter_FromDate.Text, ld_FromDate) Then
                    ld_FromDate = DateTime.Now.AddYears(-200).Date
                End If
            Else
                ld_FromDate = DateTime.Now.AddYears(-200).Date
            End If

            If Not String.IsNullOrEmpty(TransFilter_ToDate.Text) Then
                TransFilter_ToDate.Text = gf_ConvertToSystemDate(TransFilter_ToDate.Text)
                If Not DateTime.TryParse(TransFilter_ToDate.Text, ld_ToDate) Then
                    ' An unparseable To date becomes DateTime.MaxValue minus 500 years (year
                    ' 9499), while a blank one becomes 100 years from now; both leave the upper
                    ' bound effectively open.
                    ld_ToDate = DateTime.MaxValue.AddYears(-500).Date
                End If
            Else
                ld_ToDate = DateTime.Now.AddYears(100).Date
            End If

            ' Both bounds use the culture-independent yyyyMMdd form, and BETWEEN includes both
            ' ends.
            ls_GridSQL = ls_GridSQL & " AND T.transaction_date BETWEEN '" & ld_FromDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' AND '" & ld_ToDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"

            ' Index 0 is the blank "all projects" item, so it adds no project clause.
            If dd_Transaction_projectfilter.SelectedIndex > 0 Then
                ls_GridSQL = ls_GridSQL & " AND T.project_id = '" & dd_Transaction_projectfilter.SelectedValue.Replace("'", "''") & "'"
            End If

            ' OrderBy comes from fp_getGridSortOrder or from the sort handler, for example
            ' "transaction_date DESC", and is appended as it stands.
            If Not ViewState("OrderBy") Is Nothing Then
                ls_GridSQL = ls_GridSQL + " ORDER BY  " & ViewState("OrderBy") & ""
            End If


            Dim dt_Tran As DataTable
            'Repopulate the grid 
            dt_Tran = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), ls_GridSQL)
            'grid footer
            If dt_Tran IsNot Nothing AndAlso dt_Tran.Rows.Count > 0 Then
                ' Compute sums over every filtered row, not just the visible page, so footer
                ' totals cover the whole result. IIf evaluates both arguments, so each sum is
                ' computed twice, and a DBNull result becomes 0.
                fd_payment = IIf(dt_Tran.Compute("Sum(payment)", "") IsNot DBNull.Value, dt_Tran.Compute("Sum(payment)", ""), 0)
                fd_Retainer = IIf(dt_Tran.Compute("Sum(Retainer)", "") IsNot DBNull.Value, dt_Tran.Compute("Sum(Retainer)", ""), 0)
                fd_Credit = IIf(dt_Tran.Compute("Sum(Credit)", "") IsNot DBNull.Value, dt_Tran.Compute("Sum(Credit)", ""), 0)
                fd_Refund = IIf(dt_Tran.Compute("Sum(Refund)", "") IsNot DBNull.Value, dt_Tran.Compute("Sum(Refund)", ""), 0)
            End If

            ' Keeps the current page while it is within range. For example, 45 rows at PageSize 10
            ' gives (45 - 1) \ 10 = 4, so indexes 0 to 4 are kept. Otherwise the grid returns to the
            ' first page.
            If dt_Tran IsNot Nothing AndAlso dt_Tran.Rows.Count <= grid_Transaction.PageSize Then
                grid_Transaction.CurrentPageIndex = 0
            ElseIf dt_Tran IsNot Nothing AndAlso grid_Transaction.CurrentPageIndex <= (dt_Tran.Rows.Count - 1) \ grid_Transaction.PageSize Then
                grid_Transaction.CurrentPageIndex = grid_Transaction.CurrentPageIndex
            Else
                grid_Transaction.CurrentPageIndex = 0
            End If
            ' Clearing DataSource before assigning the new table makes sure the fresh result is
            ' what DataBind uses.
            grid_Transaction.DataSource = Nothing
            grid_Transaction.DataSource = dt_Tran
            grid_Transaction.DataBind()
        End If

    End Sub

    ''' <summary>
    ''' Header cells get "Sort by" tooltips. Each data row's edit button gets a client onclick
    ''' chosen by SecContact flags at indexes 45, 47 and 49, and the footer shows the balance and
    ''' the totals that fp_fillgrid set before binding.
    ''' </summary>
    Private Sub grid_Transaction_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles grid_Transaction.ItemDataBound

        If e.Item.ItemType = ListItemType.Header Then
            Dim click_setting As String
            For i1 As Integer = 0 To grid_Transaction.Columns.Count - 1
                click_setting = "Sort by " + grid_Transaction.Columns(i1).HeaderText
                Dim cell1 As TableCell = e.Item.Cells(i1)
                cell1.ToolTip = click_setting
            Next i1
        End If
        Select Case e.Item.ItemType
            Case ListItemType.AlternatingItem, ListItemType.Item
                Dim str As String

                ' The first flag that is not "1" picks the message shown. For example, 45 = "1"
                ' and 47 = "0" shows the Preview and Print Transaction message; only when all
                ' three are "1" does the button open the detail window.
                If Session("SecContact")(45).ToString() = "1" Then
                    If Session("SecContact")(47).ToString() = "1" Then
                        If Session("SecContact")(49).ToString() = "1" Then
                            str = "&cancel=Contact_Transaction.aspx&requestFrom=../Contact/ContactEdit.aspx"
                            ' The transaction and project IDs come from hidden fields inside the
                            ' row template.
                            Dim link As String = "../Billing/TransactionDetail.aspx?Contact_id=" & Session("ContactID").ToString() & "&TransID=" & CType(e.Item.FindControl("hdntransid"), HiddenField).Value & "&ProjectID=" & CType(e.Item.FindControl("hndprojectid"), HiddenField).Value + "&RQF=CONTACT"
                            Dim winProperty As String = "toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height= 765 ,width=965,left= 85 ,top= 140 "
                            ' "return false" stops the image button from also posting back.
                            CType(e.Item.FindControl("cmdEdit"), ImageButton).Attributes.Add("onclick", "javascript: var Nwnd= window.open('" & link & str & "', 'TransactionDetail', '" & winProperty & "');Nwnd.focus();return false;")
                        Else
                            CType(e.Item.FindControl("cmdEdit"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View Transaction','Billing & Payments');return false;")
                        End If
                    Else
                        CType(e.Item.FindControl("cmdEdit"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Preview and Print Transaction','Billing & Payments');return false;")
                    End If

                Else
                    CType(e.Item.FindControl("cmdEdit"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Edit Transaction','Billing & Payments');return false;")
                End If

            Case ListItemType.Footer


                lnkrefundAmount.Text = gf_ApplyCurrencyFormat(fd_Acct_Balance, 2)
                ' The refund link appears for any nonzero balance, positive or negative.
                If fd_Acct_Balance <> 0 Then
                    lnkrefund.Visible = True
                End If

                txtPayment.Text = gf_ApplyCurrencyFormat(fd_payment.ToString(), 2)
                txtRetainer.Text = gf_ApplyCurrencyFormat(fd_Retainer.ToString(), 2)
                txtCredit.Text = gf_ApplyCurrencyFormat(fd_Credit.ToString(), 2)
                txtRefund.Text = gf_ApplyCurrencyFormat(fd_Refund.ToString(), 2)

        End Select
    End Sub


    Private Sub grid_Transaction_PageIndexChanged(source As Object, e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles grid_Transaction.PageIndexChanged
        ' The new index is set before refetching, so fp_fillgrid keeps it while it is within
        ' range.
        grid_Transaction.CurrentPageIndex = e.NewPageIndex
        fp_fillgrid()
    End Sub

    ''' <summary>
    ''' One handler serves the project list and both date boxes; each refetch applies all current
    ''' filter values together.
    ''' </summary>
    Protected Sub dd_Transaction_projectfilter_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles dd_Transaction_projectfilter.SelectedIndexChanged, TransFilter_FromDate.TextChanged, TransFilter_ToDate.TextChanged
        fp_fillgrid()
    End Sub

    Private Sub grid_Transaction_SortCommand(source As Object, e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles grid_Transaction.SortCommand

        ' When ViewState holds no griddatasource entry, fp_fillgrid runs first. This sets the
        ' totals and leaves a DataTable in DataSource for the re-sort below, but its SQL still
        ' uses the previous OrderBy.
        If ViewState("griddatasource") Is Nothing Then
            fp_fillgrid()
        End If
        ' Clicking the same field again flips the direction, and a new field starts at DESC; the
        ' column loop below may then override OrderBy.
        If ViewState("fs_LastSortField") = e.SortExpression.ToString Then
            If ViewState("fs_LastSortOrder") = "ASC" Then
                ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
                ViewState("fs_LastSortOrder") = "DESC"
            Else
                ViewState("OrderBy") = e.SortExpression.ToString & " ASC"
                ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
            ViewState("fs_LastSortField") = e.SortExpression.ToString
            ViewState("fs_LastSortOrder") = "DESC"
        End If

        Dim fs_Sort As String
        Dim iCol As Integer
        Dim fs_OrderBy As String
        Dim fs_KeySort As String
        Dim fs_NewRecord As String

        'applies sort settings to grid and set sort icons 
        For iCol = 1 To grid_Transaction.Columns.Count - 1
            ' The loop starts at column 1, so column 0 is never considered. For the clicked
            ' column, the header class decides the final order: NoSort or ASC becomes DESC, and
            ' DESC becomes ASC. Every other sortable column is reset to NoSort.
            If grid_Transaction.Columns.Item(iCol).SortExpression = "" Then
                'do nothing 
            Else
                If e.SortExpression = grid_Transaction.Columns.Item(iCol).SortExpression Then

                    If grid_Transaction.Columns.Item(iCol).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                        grid_Transaction.Columns.Item(iCol).HeaderStyle.CssClass = "gridHeaderSortDESC"
                        fs_Sort = iCol & "|" & "gridHeaderSortDESC"
                        ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
                    ElseIf grid_Transaction.Columns.Item(iCol).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                        grid_Transaction.Columns.Item(iCol).HeaderStyle.CssClass = "gridHeaderSortDESC"
                        fs_Sort = iCol & "|" & "gridHeaderSortDESC"
                        ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
                    ElseIf grid_Transaction.Columns.Item(iCol).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                        grid_Transaction.Columns.Item(iCol).HeaderStyle.CssClass = "gridHeaderSortASC"
                        fs_Sort = iCol & "|" & "gridHeaderSortASC"
                        ViewState("OrderBy") = e.SortExpression.ToString & " ASC"
                    Else
                        grid_Transaction.Columns.Item(iCol).HeaderStyle.CssClass = "gridHeaderNoSort"
                    End If
                Else
                    grid_Transaction.Columns.Item(iCol).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            End If
        Next


        ' The saved record reads "columnIndex|cssClass|orderBy", for example
        ' "3|gridHeaderSortASC|transaction_date ASC", and fp_getGridSortOrder splits it on "|". If
        ' no column matched, fs_Sort is Nothing and the record starts with "|".
        fs_KeySort = "ContactTransactionSortOrder" & "|" & Session("gs_user_Id").ToString
        fs_NewRecord = fs_Sort & "|" & ViewState("OrderBy")
        gf_WriteSettings("", fs_KeySort, fs_NewRecord)

        ' sort dataset and rebind to grid    
        Dim DT_ProjResults As DataTable = TryCast(grid_Transaction.DataSource, DataTable)

        ' A DataView applies the new OrderBy in memory, since the rows were fetched with the old
        ' one; nothing is rebound unless DataSource is a DataTable.
        If DT_ProjResults IsNot Nothing Then
            Dim DV_ProjResults As DataView = New DataView(DT_ProjResults)
            DV_ProjResults.Sort = ViewState("OrderBy")

            grid_Transaction.DataSource = DV_ProjResults
            grid_Transaction.DataBind()
        End If


    End Sub

    ''' <summary>
    ''' Lists projects linked to the contact through project_contact, leaving out Template projects.
    ''' When there is exactly one, its ID goes into hdn_project_Id for client use; otherwise that
    ''' field is blank. With no rows the list is not bound.
    ''' </summary>
    Private Sub fp_fillActiveProjects()

        Dim ls_sql As String
        ls_sql = "SELECT DISTINCT(p.project_id), p.project_number + ': ' + p.project_name as ProjectName FROM project_contact pc" & _
        " LEFT JOIN project p ON pc.project_id = p.project_id " & _
        " WHERE pc.ol_client_id = '" & Session("gs_ol_client").ToString().Replace("'", "''") & "'" & _
        " AND pc.contact_id = '" & Replace(Session("ContactId") & "", "'", "''") & "' AND p.status != 'Template' ORDER BY ProjectName"

        Dim dt_project As New DataTable
        dt_project = gf_GetDataTable2(Session("cnGlobal"), ls_sql)

        If dt_project IsNot Nothing AndAlso dt_project.Rows.Count > 0 Then
            If dt_project.Rows.Count = 1 Then
                hdn_project_Id.Value = dt_project.Rows(0).Item("project_id").ToString
            Else
                hdn_project_Id.Value = ""
            End If
            ddlAssignProject.DataSource = dt_project
            ddlAssignProject.DataTextField = "ProjectName"
            ddlAssignProject.DataValueField = "project_id"
            ddlAssignProject.DataBind()
        End If

    End Sub

    Protected Sub clr_filter_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles clr_filter.Click
        ' Only the date filters are cleared; the selected project stays in effect for the refetch.
        TransFilter_FromDate.Text = ""
        TransFilter_ToDate.Text = ""

        fp_fillgrid()
    End Sub

    ''' <summary>
    ''' Runs after the event handlers, so it formats the filter boxes after fp_fillgrid has
    ''' rewritten them in system date form.
    ''' </summary>
    Private Sub Page_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender

        '''' applying date format and currency format in controls ''''
        Call gf_ApplyFormat(AOCulture.Format.Date, TransFilter_FromDate, TransFilter_ToDate)


    End Sub


    Private Sub fp_getGridSortOrder()
        Try
            Dim fs_SortSetting As String
            Dim iRetVal As Integer

            'get saved grid sort from user record
            fs_SortSetting = gf_GetSettings("", "ContactTransactionSortOrder|" + Session("gs_user_Id"), "", "String")
            ' With no saved setting, the default is transaction_date with the database's default
            ' direction.
            If fs_SortSetting = "" Then
                'set default sort order
                ViewState("OrderBy") = "transaction_date"
                Exit Sub
            Else
                ' OrderBy is set before the column index is parsed. If the index is empty,
                ' non-numeric or out of range, the exception is swallowed, OrderBy keeps the saved
                ' value and no header class is applied.
                ViewState("OrderBy") = fs_SortSetting.Split("|").GetValue(2)
                iRetVal = fs_SortSetting.Split("|").GetValue(0)
                grid_Transaction.Columns.Item(iRetVal).HeaderStyle.CssClass = fs_SortSetting.Split("|").GetValue(1)
            End If

        Catch ex As Exception
        End Try
    End Sub

End Class
