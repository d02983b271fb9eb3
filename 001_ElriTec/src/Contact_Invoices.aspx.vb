Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class Contact_Invoice
    Inherits System.Web.UI.Page
    Dim fd_acct_Balance As Decimal
    Dim fd_Ret_Balance As Decimal
    Dim fd_total_amt As Decimal = 0
    Dim fd_total_paid As Decimal = 0
    Dim fd_total_balance As Decimal = 0
    Dim ls_sql As String = ""
    Dim obj_sqlnative As SQLNative
    ''' <summary>
    ''' Each request first compares Session("ID") with the current SessionID. On a mismatch it
    ''' writes the timeout message and calls Response.End, so nothing below runs. First-load setup
    ''' happens only when not a postback; on postbacks the dropdowns and filters come back from view
    ''' state and the event handlers rebuild the grid.
    ''' </summary>
    Protected Sub Page_Load(ByVal obj_sender As Object, ByVal obj_e As EventArgs) Handles MyBase.Load
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        ' These hidden fields are registered on every request, postbacks included, so the client
        ' script always has them.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        If Not IsPostBack Then
            ' Both SecContact entries, 39 and 40, must equal "1" for the hidden flag to be True.
            ' If either one is anything else, the flag is False.
            If CBool(Session("SecContact")(39).ToString() = "1") And CBool(Session("SecContact")(40).ToString() = "1") Then
                hdnCanCreateInv.Value = True
            Else
                hdnCanCreateInv.Value = False
            End If
            ' The order matters. The saved sort order must be in ViewState("OrderBy") before
            ' fp_fillgrid builds its ORDER BY. The project filter must be bound first so the grid
            ' sees its blank default selection.
            fp_getGridSortOrder()
            fp_FillInvoiceFilters()
            fp_fillActiveProjects()
            fp_fillgrid()
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Contacts, "Contact_Invoice", Session("Contactid"))
        End If
        ' Unlike the block above, this runs on postbacks too, so date and currency info is added
        ' to every response.
        AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)
    End Sub
    ''' <summary>
    ''' Binds the project filter to the distinct projects that have invoices for this contact within
    ''' the current client. If ContactId is Nothing, both tests are false (Nothing &amp; "" gives
    ''' ""), so the dropdown stays unbound.
    ''' </summary>
    Private Sub fp_FillInvoiceFilters()
        If Session("ContactId") IsNot Nothing OrElse Session("ContactId") & "" <> "" Then
            ls_sql = "SELECT DISTINCT P.project_number + ': ' + P.project_name as project,I.project_id FROM invoice I INNER JOIN project P ON I.project_id = P.project_id WHERE I.contact_id = '" & Session("ContactId").ToString() & "' AND I.ol_client_id = " & CInt(Session("gs_ol_client")) & "  ORDER BY P.project_number + ': ' + P.project_name  ASC"
            dd_Invoice_projectfilter.DataSource = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), ls_sql)
            dd_Invoice_projectfilter.DataValueField = "project_id"
            dd_Invoice_projectfilter.DataTextField = "project"
            dd_Invoice_projectfilter.DataBind()
            ' The blank item at index 0 is the default selection. fp_fillgrid treats its empty
            ' value as "no project filter".
            dd_Invoice_projectfilter.Items.Insert(0, "")
        End If
    End Sub
    ''' <summary>
    ''' Builds the finalized-invoice query for the contact from the date, project and sort settings.
    ''' It stores the column totals, the account balance and the retainer balance in the page
    ''' fields, then binds the grid. Binding must come last because the footer handler reads those
    ''' fields during DataBind. When ContactId is Nothing, nothing here runs and the grid is left
    ''' unbound.
    ''' </summary>
    Private Sub fp_fillgrid()
        obj_sqlnative = New SQLNative
        Dim wc_string As String
        Dim wc_from_date As String
        Dim wc_to_date As String
        If Session("ContactId") IsNot Nothing Then
            wc_string = " SELECT I.invoice_id, I.invoice_date, I.invoice_number, P.project_number, P.project_name, "
            wc_string = wc_string & "I.invoice_method, I.invoice_amount as amount, I.invoice_paid as paid, I.invoice_remaining as balance "
            wc_string = wc_string & "FROM invoice I INNER JOIN project P on I.project_id = P.project_id "
            wc_string = wc_string & "WHERE flag_finalized=1 AND I.Contact_id='" & Session("ContactId").ToString() & "' "
            'Date filters
            If Not String.IsNullOrEmpty(InvoiceFilter_FromDate.Text) Then
                ' The converted date is written back into the textbox, so the user sees the
                ' system-format value after the postback.
                InvoiceFilter_FromDate.Text = AOCulture.gf_ConvertToSystemDate(InvoiceFilter_FromDate.Text)
                wc_from_date = InvoiceFilter_FromDate.Text.Trim.Replace("'", "''")
            Else
                ' Defaults for the date range: the "from" date falls back to 01/01/1990, and the
                ' "to" date falls back to tomorrow. BETWEEN is inclusive, so with today's date an
                ' invoice dated today still falls inside the range.
                wc_from_date = "01/01/1990"
            End If
            If Not String.IsNullOrEmpty(InvoiceFilter_ToDate.Text) Then
                InvoiceFilter_ToDate.Text = AOCulture.gf_ConvertToSystemDate(InvoiceFilter_ToDate.Text)
                wc_to_date = InvoiceFilter_ToDate.Text.Trim.Replace("'", "''")
            Else
                wc_to_date = gf_GetMeDate((DateAdd(DateInterval.Day, 1, Date.Today)).ToString)
            End If
            wc_string = wc_string & " AND I.invoice_date BETWEEN '" & wc_from_date & "' AND '" & wc_to_date & "'"

            'Project filter
            If dd_Invoice_projectfilter.SelectedItem IsNot Nothing Then
                If dd_Invoice_projectfilter.SelectedValue <> "" Then
                    wc_string = wc_string & " AND I.project_id = '" & dd_Invoice_projectfilter.SelectedValue.Replace("'", "''") & "'"
                End If
            End If
            ' The stored order is appended only if fp_IsGridSortOrder accepts it. That means a
            ' grid column's SortExpression or invoice_number, optionally followed by ASC or DESC.
            If ViewState("OrderBy") IsNot Nothing AndAlso fp_IsGridSortOrder(ViewState("OrderBy").ToString()) Then
                wc_string += " ORDER BY  " & ViewState("OrderBy") & ""
            End If
            Dim ldt_Table As DataTable
            ldt_Table = obj_sqlnative.ExecuteSqlDatatable(wc_string)
            If ldt_Table IsNot Nothing Then
                If ldt_Table.Rows.Count > 0 Then
                    ' Compute returns DBNull when every value in the column is null. Its ToString
                    ' is "", so the total becomes 0. The totals also stay 0 when the table is
                    ' Nothing or empty.
                    fd_total_amt = If(ldt_Table.Compute("Sum(amount)", "").ToString() = "", 0, ldt_Table.Compute("Sum(amount)", ""))
                    fd_total_balance = If(ldt_Table.Compute("Sum(balance)", "").ToString() = "", 0, ldt_Table.Compute("Sum(balance)", ""))
                    fd_total_paid = If(ldt_Table.Compute("Sum(paid)", "").ToString() = "", 0, ldt_Table.Compute("Sum(paid)", ""))
                End If
            End If
            ' The Guid constructor throws if ContactId is not a GUID string.
            Dim entido As Guid = New Guid(Session("ContactId").ToString())
            Dim decPaid As Decimal
            ' Account balance is the sum of finalized invoice amounts for the contact, each
            ' rounded to 2 places with null as 0, minus the contact's total paid. For example,
            ' invoices of 500 and 250 with 600 paid give 150. Unlike the grid totals, this ignores
            ' the date and project filters.
            decPaid = Contact.ParseScalarDecimal(Contact.gf_ContactTotalPaid(entido, 1) & "")
            Dim decInvoiceValue As Double
            Dim ls_Invoice_str As String = "SELECT  SUM(ROUND(isnull( I.invoice_amount,0),2))   FROM " & vbTab & "invoice I " & _
            " WHERE  I.contact_id ='" & Session("ContactId").ToString() & "' AND I.flag_finalized =1"
            decInvoiceValue = Contact.ParseScalarDecimal(gf_ExecuteQueryScalar(ls_Invoice_str, Session("cnGlobal")) & "")
            fd_acct_Balance = CDec(decInvoiceValue - decPaid)

            ' Only Retainer items count toward the retainer balance. The amount is added when
            ' flag_payment_to_retainer = 1 or flag_payment_from_retainer = 2, and subtracted when
            ' flag_payment_from_retainer = 1. Every other row yields NULL, which SUM skips. For
            ' example, 1000 paid in and 300 drawn out give 700.
            wc_string = "SELECT SUM (CASE WHEN T.trans_type = 'Retainer' AND t1.flag_payment_to_retainer = 1 THEN T.amount " & _
                        "WHEN T.trans_type = 'Retainer' AND t1.flag_payment_from_retainer = 1 THEN "
            wc_string += "T.amount * -1 WHEN T.trans_type = 'Retainer' AND T1.flag_payment_from_retainer = 2 THEN T.amount  "
            wc_string += " ELSE NULL END) AS 'Retainer' FROM [transaction_items] T INNER JOIN [transaction_table] t1 ON t.trans_id = t1.trans_id WHERE "
            wc_string = wc_string & "T.ol_client_id = '" & Session("gs_ol_client").ToString() & "' AND T1.Contact_id='" & Session("ContactId").ToString() & "';"
            fd_Ret_Balance = Contact.ParseScalarDecimal(gf_ExecuteQueryScalar(wc_string, Session("cnGlobal")) & "")
            ' DataBind raises ItemDataBound for each row and for the footer, and the footer reads
            ' the fields set above.
            grid_invoice.DataSource = ldt_Table
            grid_invoice.DataBind()
        End If
    End Sub
    ''' <summary>
    ''' On data rows, the cmd_detail onclick depends on SecContact entries 44, 46 and 48, checked in
    ''' that order. The first one that is not "1" chooses which security message is shown. Only when
    ''' all three are "1" does the button open InvoiceDetail in a popup, passing the text of cell 0
    ''' as InvoiceID.
    ''' </summary>
    Private Sub grid_invoice_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles grid_invoice.ItemDataBound
        Select Case e.Item.ItemType
            Case ListItemType.Item, ListItemType.AlternatingItem
                Dim ll_invoiceID As String
                If CBool(Session("SecContact")(44).ToString() = "1") Then
                    If CBool(Session("SecContact")(46).ToString() = "1") Then
                        If CBool(Session("SecContact")(48).ToString() = "1") Then
                            ll_invoiceID = DirectCast(e.Item.Cells(0), TableCell).Text
                            DirectCast(e.Item.FindControl("cmd_detail"), ImageButton).Attributes.Add("onclick", "window.open('../Billing/InvoiceDetail.aspx?sCaller=CONTACT&ReturnPage=Contact_Invoices&RQF=CONTACT&Contact_Id=" & Session("Contactid").ToString() & "&InvoiceID=" & ll_invoiceID & "', 'InvoiceDetail', 'toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=650,width=1120,left=80,top=109.5');")
                        Else
                            DirectCast(e.Item.FindControl("cmd_detail"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View Invoices','Billing & Payments');return false;")
                        End If
                    Else
                        DirectCast(e.Item.FindControl("cmd_detail"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Preview and Print Invoices','Billing & Payments');return false;")
                    End If
                Else
                    DirectCast(e.Item.FindControl("cmd_detail"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Edit Invoice','Billing & Payments');return false;")
                End If
            Case ListItemType.Footer
                ' Footer values come from the fields filled by fp_fillgrid in this same request
                ' and are formatted to 2 decimals.
                DirectCast(e.Item.FindControl("txtAcctBalValue"), TextBox).Text = AOCulture.gf_ApplyCurrencyFormat(fd_acct_Balance.ToString, 2)
                DirectCast(e.Item.FindControl("txtRetBal"), TextBox).Text = AOCulture.gf_ApplyCurrencyFormat(fd_Ret_Balance.ToString, 2)
                DirectCast(e.Item.FindControl("txtamount"), TextBox).Text = AOCulture.gf_ApplyCurrencyFormat(fd_total_amt.ToString, 2)
                DirectCast(e.Item.FindControl("txtpaid"), TextBox).Text = AOCulture.gf_ApplyCurrencyFormat(fd_total_paid.ToString, 2)
                DirectCast(e.Item.FindControl("txtbalance"), TextBox).Text = AOCulture.gf_ApplyCurrencyFormat(fd_total_balance.ToString, 2)

        End Select
    End Sub
    ''' <summary>
    ''' No invoice data is kept between requests, so changing the page sets the new index and
    ''' re-queries.
    ''' </summary>
    Private Sub grid_invoice_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles grid_invoice.PageIndexChanged
        grid_invoice.CurrentPageIndex = e.NewPageIndex
        fp_fillgrid()
    End Sub
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        AOCulture.gf_ApplyFormat(0, InvoiceFilter_FromDate, InvoiceFilter_ToDate)
        ' The Find link replaces the document two frame levels up with the billing search page.
        lnkFind.Attributes.Add("OnClick", "window.parent.parent.document.location = '../Search/BillingSearch.aspx'")
        Dim ls_url As Object
        ls_url = "window.parent.parent.document.location = '../ListForms/InvoiceList.aspx?page=Contact&ReturnPage=Contact_Invoices&Contact_id=" & Session("ContactId") & "';return false;"
        ' In HOST mode the invoice list opens only one frame level up. Otherwise it opens two
        ' levels up, as the Find link does.
        If HttpContext.Current.Session("Mode") = "HOST" Then
            ls_url = "window.parent.document.location = '../ListForms/InvoiceList.aspx?page=Contact&ReturnPage=Contact_Invoices&Contact_id=" & Session("ContactId") & "';return false;"
        End If
        lnkList.Attributes.Add("OnClick", ls_url)
    End Sub 'Page_PreRender

    Private Sub grid_invoice_SortCommand(ByVal source As Object, _
                        ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles grid_invoice.SortCommand

        ' No code in this class sets ViewState("griddatasource"), so fp_fillgrid runs here on each
        ' sort. That also leaves the queried DataTable as grid_invoice.DataSource for the
        ' in-memory sort below.
        If ViewState("griddatasource") Is Nothing Then
            fp_fillgrid()
        End If

        'We manually need to add the ASC or DESC to the column sort expression
        If ViewState("fs_LastSortField") = e.SortExpression.ToString Then
            'once clicked on a column to sort, clicking on it again
            'toggles between sort order
            If ViewState("fs_LastSortOrder") = "ASC" Then
                ViewState("OrderBy") = e.SortExpression.ToString + " DESC"
                ViewState("fs_LastSortOrder") = "DESC"
            Else
                ViewState("OrderBy") = e.SortExpression.ToString + " ASC"
                ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            'first time clicking on a column to sort, we default
            'to DESC order

            ViewState("OrderBy") = e.SortExpression.ToString + " DESC"

            'everytime we sort on a new column, we remember which 
            'field and order was last used.
            ViewState("fs_LastSortField") = e.SortExpression.ToString
            ViewState("fs_LastSortOrder") = "DESC"
        End If

        'Once the Sort Order has been determined, update the List
        'so user sees sorted content immediately
        Dim grid_sort_css As String
        Dim header As String
        Dim i As Integer

        ' Column 0 is skipped. For the clicked column, the current header CSS class decides the
        ' final direction and overrides the toggle above: NoSort or ASC becomes DESC, and DESC
        ' becomes ASC. Every other sortable column is reset to gridHeaderNoSort.
        For i = 1 To grid_invoice.Columns.Count - 1
            If grid_invoice.Columns(i).SortExpression <> "" Then

                If e.SortExpression = grid_invoice.Columns(i).SortExpression Then
                    If grid_invoice.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                        grid_invoice.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                        grid_sort_css = i & "|gridHeaderSortDESC"
                        ViewState("OrderBy") = e.SortExpression.ToString + " DESC"
                    ElseIf grid_invoice.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                        grid_invoice.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                        grid_sort_css = i & "|gridHeaderSortDESC"
                        ViewState("OrderBy") = e.SortExpression.ToString + " DESC"
                    ElseIf grid_invoice.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                        grid_invoice.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC"
                        grid_sort_css = i & "|gridHeaderSortASC"
                        ViewState("OrderBy") = e.SortExpression.ToString + " ASC"
                    Else
                        ' An unrecognised class is reset without setting grid_sort_css or changing
                        ' OrderBy.
                        grid_invoice.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                    End If
                Else
                    grid_invoice.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            End If
        Next

        'this will be use by the list screen to display the sort order asc-desc
        'at the header with the column clicked for sort. uses javascript
        'to change the css class
        header = "ContactInvoiceSortOrder|" & Session("gs_user_Id").ToString()
        Dim square As String = (grid_sort_css & "|" & ViewState("OrderBy"))
        gf_WriteSettings(String.Empty, header, square)

        ' The already-queried table is re-sorted through a DataView instead of re-querying.
        ' Rebinding runs the footer again with the same totals.
        Dim dt As DataTable = TryCast(grid_invoice.DataSource, DataTable)
        If dt IsNot Nothing Then
            Dim dv As New DataView(dt)
            dv.Sort = ViewState("OrderBy")
            grid_invoice.DataSource = dv
            grid_invoice.DataBind()
        End If

    End Sub 'grid_invoice_SortCommand
    ''' <summary>
    ''' One handler serves the project dropdown and both date boxes, so any filter change re-queries
    ''' the grid.
    ''' </summary>
    Protected Sub dd_Invoice_projectfilter_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles dd_Invoice_projectfilter.SelectedIndexChanged, InvoiceFilter_FromDate.TextChanged, InvoiceFilter_ToDate.TextChanged
        fp_fillgrid()
    End Sub
    ''' <summary>
    ''' Only the date boxes are cleared, so a chosen project filter stays in effect.
    ''' </summary>
    Protected Sub clr_filter_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles clr_filter.Click
        InvoiceFilter_FromDate.Text = ""
        InvoiceFilter_ToDate.Text = ""
        fp_fillgrid()
    End Sub

    ''' <summary>
    ''' Fills the assign-project dropdown with the contact's active, non-Internal projects in the
    ''' current client. When exactly one project exists, its id is preset in hdn_project_Id; with
    ''' several, the field is set to "". With no rows, neither control is touched.
    ''' </summary>
    Private Sub fp_fillActiveProjects()
        Dim ls_sql As String = "SELECT DISTINCT(p.project_id), p.project_number + ': ' + p.project_name as ProjectName FROM project p  WHERE p.ol_client_id = '" & Session("gs_ol_client").ToString() & "'" & " AND p.contact_id = '" & Session("ContactId") & "' AND p.status = 'Active' AND project_type_display<>'Internal' ORDER BY ProjectName"
        Dim ldt_Projects As New DataTable
        ldt_Projects = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), ls_sql)
        If ldt_Projects IsNot Nothing Then
            If ldt_Projects.Rows.Count > 0 Then
                If ldt_Projects.Rows.Count = 1 Then
                    hdn_project_Id.Value = ldt_Projects.Rows(0)("project_id").ToString()
                Else
                    hdn_project_Id.Value = ""
                End If
                ddlAssignProject.DataSource = ldt_Projects
                ddlAssignProject.DataTextField = "ProjectName"
                ddlAssignProject.DataValueField = "project_id"
                ddlAssignProject.DataBind()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Generates an invoice for the project id in hdn_project_Id. That id is placed in
    ''' Session("pid") for the duration of the call and cleared again on both success and failure.
    ''' The period date is the session's ClientDate when present, otherwise today. An empty string
    ''' from gf_GenerateInvoice counts as failure and triggers the alert, as does any exception.
    ''' </summary>
    Protected Sub btnGenerateInvoice_Click(sender As Object, e As EventArgs) Handles btnGenerateInvoice.Click

        Try
            Dim bl_result As Boolean = False
            Dim lo_invoice As New Invoice
            Session("pid") = hdn_project_Id.Value
            Dim FirstDayInPeriodClient As Date = Date.Today
            If Session("ClientDate") IsNot Nothing Then
                FirstDayInPeriodClient = Session("ClientDate").Date
            End If
            If Invoice.gf_GenerateInvoice(hdn_project_Id.Value, Me, FirstDayInPeriodClient, Date.MinValue, Date.MinValue, False) = String.Empty Then
                bl_result = False
            Else
                bl_result = True
            End If
            If Not bl_result Then
                ClientScript.RegisterStartupScript(Me.GetType(), "InvoiceNotGenerated", "alert('The invoice could not be generated.');", True)
            End If
            Session("pid") = Nothing

            ' The hidden project id is cleared here. fp_fillActiveProjects runs only on first
            ' load, so a preset single-project id is not restored on later postbacks.
            hdn_project_Id.Value = ""

            fp_fillgrid()

            hdn_project_Id.Value = ""

        Catch ex As Exception
            Session("pid") = Nothing
            ClientScript.RegisterStartupScript(Me.GetType(), "InvoiceNotGenerated", "alert('The invoice could not be generated.');", True)

        End Try

    End Sub

    ''' <summary>
    ''' Restores the saved "columnIndex|cssClass|order" setting. It falls back to invoice_number
    ''' when the setting is empty, has fewer than three parts, or its order is not recognised.
    ''' OrderBy is assigned before the column index is parsed. If the index is not numeric or is out
    ''' of range, the exception is swallowed, the saved order is kept, and no header class is
    ''' applied.
    ''' </summary>
    Private Sub fp_getGridSortOrder()
        Try


            Dim ls_setting_filter As String = ""
            Dim ls_setting_value As String = "ContactInvoiceSortOrder|" + Session("gs_user_Id")
            Dim grid_string As String
            grid_string = gf_GetSettings(ls_setting_filter, ls_setting_value, String.Empty, "String")
            If grid_string = "" OrElse grid_string.Split("|"c).Length < 3 OrElse Not fp_IsGridSortOrder(grid_string.Split("|"c)(2)) Then
                ViewState("OrderBy") = "invoice_number"
            Else
                ViewState("OrderBy") = grid_string.Split("|"c)(2)
                Dim i As Integer
                i = CInt(grid_string.Split("|"c)(0))
                grid_invoice.Columns(i).HeaderStyle.CssClass = grid_string.Split("|"c)(1)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Trims the value and strips one trailing " ASC" or " DESC", ignoring case. It then accepts
    ''' only invoice_number or an exact, non-empty column SortExpression. For example,
    ''' "invoice_number desc" is accepted, while "foo ASC" is rejected unless a column sorts on foo.
    ''' </summary>
    Private Function fp_IsGridSortOrder(ByVal ls_order As String) As Boolean
        Dim ls_field As String = ls_order.Trim()
        If ls_field.EndsWith(" ASC", StringComparison.OrdinalIgnoreCase) OrElse ls_field.EndsWith(" DESC", StringComparison.OrdinalIgnoreCase) Then
            ls_field = ls_field.Substring(0, ls_field.LastIndexOf(" "c)).TrimEnd()
        End If
        If ls_field = "invoice_number" Then Return True
        For Each lo_column As DataGridColumn In grid_invoice.Columns
            If lo_column.SortExpression <> "" AndAlso lo_column.SortExpression = ls_field Then Return True
        Next
        Return False
    End Function
    Private Sub lnkPrintClientStatement_Click(sender As Object, e As EventArgs) Handles lnkPrintClientStatement.Click
        Dim ls_report_name As String
        Dim ls_print_method As String
        Dim ls_finance_note_xml As String

        Try
            ls_print_method = "Invoice Statement by Client"

            ' The report is limited to this contact by a CONID selection string passed to
            ' PrintReport.
            ls_report_name = "CONID = '" & Session("ContactId") & "'"

            Dim ReportDocumentname As String = "ReportDocument_" & ls_print_method
            Dim reportToOpen As String = report.PrintReport(ls_print_method, 0, ls_finance_note_xml, Nothing, Nothing, Nothing, False, ls_report_name, "")
            ' An empty result from PrintReport takes the success path. The viewer opens in a new
            ' window only if the session holds the report document under "ReportDocument_" plus
            ' the print method name.
            If reportToOpen = String.Empty Then
                If Session(ReportDocumentname) IsNot Nothing Then
                    Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", "<script language=Javascript>window.open('../ReportCenter/ReportView.aspx?SessionName=" + Server.UrlEncode(ReportDocumentname) + "','_Blank','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
                End If
            End If
        Catch ex As Exception
            ' Any exception while printing is shown to the user as a generic alert.
            Me.Page.ClientScript.RegisterStartupScript(Me.GetType(), "StatementNotPrinted", "alert('The client statement could not be printed.');", True)

        End Try

    End Sub
End Class
