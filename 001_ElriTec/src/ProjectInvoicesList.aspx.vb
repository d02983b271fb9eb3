' Code-behind for a page that lists a project's non-draft invoices in a paged grid, with a footer
' of totals. Page_Load checks the session and project, then binds the grid on the first request
' only. lf_FillInvoiceGrid works out an optional date range from the query string or session and
' runs the query. During DataBind, the RowDataBound handler formats each row and fills the footer
' through lf_FillInvoiceGridTotalDetail. That method reuses the fromdate and todate fields set
' just before, so the footer covers the same range as the grid.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient

Partial Public Class projectInvoicesList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Out targets for Date.TryParse; a failed parse resets them to Date.MinValue, but then
    ''' fromdate/todate are simply left without a value.
    ''' </summary>
    Public fdate As Date = DateTime.MinValue.AddYears(10)
    Public tdate As Date = DateTime.MaxValue.AddYears(-10)
    Dim projectId As Guid?
    ''' <summary>
    ''' Optional bounds of the date filter; they are not kept across postbacks, so every rebind
    ''' recomputes them before binding.
    ''' </summary>
    Dim fromdate, todate As Date?

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' If the stored ID does not match the current session, the page writes the expiry message
        ' and Response.End stops all further processing.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False 'used to fix full postback 
            Call gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' Without a selected project there is nothing to list, so the user is sent back to the
        ' project list.
        If Session("pid") Is Nothing Then
            Response.Redirect("ProjectList.asp")
        End If
        If Not Page.IsPostBack Then
            Call lf_FillInvoiceGrid()
        End If
    End Sub

    Private Sub lf_FillInvoiceGrid()
        Dim result As DataTable
        Dim sSQLInvoiceGrid As String
        Try
            ' A pid that is not a valid GUID throws here; the Catch only writes a trace warning
            ' and the grid stays unbound.
            projectId = New Guid(Session("Pid").ToString())
            If (projectId.HasValue) Then
                If (Date.TryParse(Page.Request.QueryString("fromdate"), fdate)) Then
                    fromdate = fdate
                ElseIf (Not (Session("invoicefromdate") Is Nothing) AndAlso Date.TryParse(Session("invoicefromdate").ToString(), fdate)) Then
                    fromdate = fdate
                End If
                ' The to-date is read from the second query-string entry by position, not by name,
                ' and falls back to the session value.
                If (Page.Request.QueryString.Count > 1) AndAlso (Date.TryParse(Page.Request.QueryString(1), tdate)) Then
                    todate = tdate
                ElseIf (Not (Session("invoicetodate") Is Nothing) AndAlso Date.TryParse(Session("invoicetodate").ToString(), tdate)) Then
                    todate = tdate
                End If
                ' COALESCE turns missing amounts into 0; EXP adds expense and markup, and 'Lock
                ' Icon' is '1' only for invoices flagged as exported.
                sSQLInvoiceGrid = "SELECT " & _
                                " I.invoice_id" & _
                                ", CAST(COALESCE (flag_fully_paid, 0) AS bit) AS FLAG" & _
                                ", I.invoice_date" & _
                                ", I.invoice_number" & _
                                ", I.invoice_method" & _
                                ",  COALESCE(I.cap_amount,0) AS CAP" & _
                                ", COALESCE(I.no_cap_amount,0) AS NOCAP" & _
                                ", COALESCE(I.expense_amount,0) + COALESCE(I.expense_markup_amount,0) AS EXP" & _
                                ", COALESCE(I.clc_total_adjustment,0) AS ADJUST" & _
                                ", COALESCE(I.interest,0) AS INTEREST" & _
                                ", COALESCE(I.clc_total_tax,0) AS TAX" & _
                                ", COALESCE(I.invoice_amount,0) AS TOTAL" & _
                                ", CASE WHEN I.flag_accounting_export = 1 THEN '1' END AS 'Lock Icon' " & _
                                " FROM invoice I" & _
                                " WHERE " & _
                                " I.project_id = '" & projectId.ToString() & _
                                "' AND " & _
                                " I.ol_client_id = 1" & _
                                " AND " & _
                                " (I.flag_draft IS NULL OR I.flag_draft = 0) "
                ' Each date condition is appended together with its parameter, so the SQL text and
                ' the parameter list always match.
                Dim lo_SqlNative As New SQLNative
                If fromdate.HasValue Then
                    sSQLInvoiceGrid &= " AND I.invoice_date >= @fromdate"
                    lo_SqlNative.AddParameter("@fromdate", SqlDbType.DateTime, fromdate.Value.Date)
                End If
                If todate.HasValue Then
                    ' The upper bound is exclusive at midnight of the next day, so a to-date of
                    ' day D at 14:00 still includes every invoice dated on D.
                    sSQLInvoiceGrid &= " AND I.invoice_date < @todate"
                    lo_SqlNative.AddParameter("@todate", SqlDbType.DateTime, todate.Value.Date.AddDays(1))
                End If

                result = New DataTable
                result = lo_SqlNative.ExecuteSqlDatatable(sSQLInvoiceGrid)
                projectinvoicesGrd.DataSource = result
                projectinvoicesGrd.DataBind()

            End If
        Catch ex As Exception
            Trace.Warn(ex.Message)
        End Try
    End Sub

    Private Sub lf_FillInvoiceGridTotalDetail(ByRef footerrow As GridViewRow)
        Dim result As DataTable
        Try
            projectId = New Guid(Session("Pid").ToString())
            If (projectId.HasValue) Then
                ' Open bounds become Date.MinValue and Date.MaxValue; the to-date becomes 23:59:59
                ' of its day, matching the grid's exclusive next-midnight bound.
                result = Invoice.gf_GetProjectInvoicesTotalDetail(projectId.Value, _
                                                                     1, If(fromdate, Date.MinValue).Date, If(todate.HasValue, todate.Value.Date.AddDays(1).AddSeconds(-1), Date.MaxValue))
                If Not result Is Nothing AndAlso result.Rows.Count > 0 Then
                    ' Only the first row of the totals is used; cells 5 to 11 line up with the
                    ' grid's amount columns and are shown as currency.
                    footerrow.Cells(5).Text = CDec(result(0).Item("Cap")).ToString("C")
                    footerrow.Cells(6).Text = CDec(result(0).Item("noCap")).ToString("C")
                    footerrow.Cells(7).Text = CDec(result(0).Item("expenseAmount")).ToString("C")
                    footerrow.Cells(8).Text = CDec(result(0).Item("Adjustment")).ToString("C")
                    footerrow.Cells(9).Text = CDec(result(0).Item("Intrest")).ToString("C")
                    footerrow.Cells(10).Text = CDec(result(0).Item("Tax")).ToString("C")
                    footerrow.Cells(11).Text = CDec(result(0).Item("total")).ToString("C")
                End If
            End If
        Catch ex As Exception
            Trace.Warn(ex.Message)
        End Try
    End Sub

    Protected Sub projectinvoiceslistHeader_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles projectinvoicesGrd.RowDataBound
        If e.Row.RowType = DataControlRowType.Header Then

        End If
        ' With Resume Next, a missing control in a row skips only that statement instead of
        ' failing the bind.
        On Error Resume Next
        Dim txtbox As Label
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim selectButton As ImageButton = TryCast(e.Row.FindControl("selectinvoice"), ImageButton)
            selectButton.Attributes.Add("onclick", "SelectRow()")
            txtbox = TryCast(e.Row.FindControl("invoicemethod"), Label)
            ' Spaces become hyphens, then anything over 15 characters is cut to 14 plus "...", so
            ' a 20-character method shows as 17 characters.
            txtbox.Text = txtbox.Text.Replace(" ", "-")
            txtbox.Text = If((txtbox.Text.Length > 15), txtbox.Text.Substring(0, 14) & "...", txtbox.Text)
            txtbox = TryCast(e.Row.FindControl("islock"), Label)
            ' The lock image, the second control in cell 12, stays visible only for exported
            ' invoices whose label holds "1".
            If txtbox.Text <> "1" Then
                Dim islockback As Image = TryCast(e.Row.Cells(12).Controls(1), Image)
                islockback.Visible = False
            End If
        ElseIf e.Row.RowType = DataControlRowType.Footer Then
            ' The footer is bound after the data rows, so the date fields set by
            ' lf_FillInvoiceGrid are already in place.
            Me.lf_FillInvoiceGridTotalDetail(e.Row)
        End If
    End Sub

    Protected Sub projectinvoicesGrd_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles projectinvoicesGrd.SelectedIndexChanged
        Dim key As Object
        key = projectinvoicesGrd.SelectedDataKey.Value
    End Sub

    Protected Sub projectinvoicesGrd_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles projectinvoicesGrd.PageIndexChanging
        projectinvoicesGrd.PageIndex = e.NewPageIndex
        ' Page_Load binds only on the first request, so paging must rebind explicitly after
        ' setting the new index.
        Call lf_FillInvoiceGrid()
    End Sub

End Class
