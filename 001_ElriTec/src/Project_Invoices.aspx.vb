Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.Shared
Imports System.Web

Partial Public Class ProjectInvoiceBase
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Holds the invoiced total only for the current request. It is computed on first load, cached
    ''' in Session("ProjectTotalInvoice"), and read back from there at the end of every Page_Load.
    ''' </summary>
    Private _totalinvoiced As Decimal = 0
    Private _totalpaid As Decimal = 0
    Public fdate As DateTime = Date.MinValue.AddYears(+10)
    Public tdate As DateTime = Date.MaxValue.AddYears(-10)
    ''' <summary>
    ''' Set from Session("Pid") by both grid-filling methods. A missing or malformed Pid makes the
    ''' Guid constructor throw, so the HasValue branch is reached only with a parsed id, and the
    ''' surrounding Catch absorbs the failure.
    ''' </summary>
    Private projectId As Guid?

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A stored ID that differs from the live session ID counts as an expired session.
        ' Response.End stops the request, so nothing below runs and the page body is replaced by
        ' the timeout message.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            mdlGlobalProcs.gp_DisplaySessionTimeOutMessage()
            Response.Write(mdlGlobalDeclarations.gs_SessionExpireMessageRoot)
            Response.End()
        End If
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", mdlGlobalDeclarations.gs_ProductMode)
        ' The filter text is copied to Session on every request, postbacks included. Any
        ' clear-button handler runs after this, so Session keeps the pre-clear text until the next
        ' request.
        Session("invoicefromdate") = invoicefromdateTxt.Text
        Session("invoicetodate") = invoicetodateTxt.Text
        If Not Page.IsPostBack Then
            ' Session("ProjectSec") is indexed by character position, and a "0" at a position
            ' means the right is denied. Position 70 is copied to hdnInvoice as a plain "0" or "1"
            ' for client script.
            If Session("ProjectSec")(70) = "0" Then
                hdnInvoice.Value = "0"
            Else
                hdnInvoice.Value = "1"
            End If
            ' The checks at positions 75, 77 and 79 cascade, and the first "0" wins. The value is
            ' "0&" plus the label of the denied action. If none of the three is "0",
            ' hdnInvoiceEdit keeps whatever value its markup gives it.
            If Session("ProjectSec")(75) = "0" Then
                hdnInvoiceEdit.Value = "0&Edit Invoices"
            Else
                If Session("ProjectSec")(77) = "0" Then
                    hdnInvoiceEdit.Value = "0&Preview and Print Invoices"
                Else
                    If Session("ProjectSec")(79) = "0" Then
                        hdnInvoiceEdit.Value = "0&View Invoices"
                    End If
                End If
            End If

            Me.billingclientTxt.Text = Session("clientname").ToString()

            If Session("clientid").ToString() <> String.Empty Then
                hdnClientId.Value = Session("clientid").ToString()
            End If

            ' Concatenating with "" turns a missing session value into an empty string. With no
            ' project, both totals stay 0, and those zeros are what gets cached below.
            If Session("Pid") & "" <> "" Then
                _totalinvoiced = Project.gf_ProjectTotalInvoiced(New Guid(Session("Pid").ToString), CShort(Session("gs_ol_client")), True)
            End If

            If Session("Pid") & "" <> "" Then
                _totalpaid = Project.gf_ProjectTotalPaid(New Guid(Session("Pid").ToString), CShort(Session("gs_ol_client")))
            End If

            Session("ProjectTotalInvoice") = _totalinvoiced
            Session("ProjectTotalPaid") = _totalpaid

            ' The saved sort order must be in ViewState before the grid is filled, because
            ' lf_FillInvoiceGrid appends ViewState("sortBy") as the ORDER BY clause.
            fp_getGridSortOrder()
            lf_FillInvoiceGrid()

            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Projects, "ProjectBilling&BillingTab=InvoiceBtn", CStr(Session("pid")))
        Else
            ' On postback the grid is re-queried here only when one of the two date boxes raised
            ' the postback. Other postbacks rebind through their own handlers or rely on the
            ' grid's view state.
            If Me.Page.Request.Params.Get(postEventSourceID) = "invoicetodateTxt" Or Me.Page.Request.Params.Get(postEventSourceID) = "invoicefromdateTxt" Then
                lf_FillInvoiceGrid()
            End If

        End If
        If Page.IsPostBack Then
            If Not IsNothing(Request.Form(postEventSourceID)) Then
                ' The two print reports run when client script posts back with these names as the
                ' event source, not through server button handlers.
                If Request.Form(postEventSourceID).Trim() = "rptPrintStatement" Then
                    RunPrintStatement()
                End If
                If Request.Form(postEventSourceID).Trim() = "rptPrintSummary" Then
                    RunPrintSummary()
                End If
            End If
        End If

        ' On postbacks these are the totals cached on first load. A missing session entry converts
        ' to 0.
        _totalinvoiced = Session("ProjectTotalInvoice")
        _totalpaid = Session("ProjectTotalPaid")
        Me.totalpaidTxt.Text = _totalpaid.ToString()
        ' The balance is invoiced minus paid: for example, 1500 invoiced and 400 paid shows 1100.
        Me.projectbalanceTxt.Text = (_totalinvoiced - _totalpaid).ToString()
        AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)
    End Sub


    ''' <summary>
    ''' Looks up the current project's number and restricts the "Invoice Statement" report to it
    ''' through a Crystal selection formula. An empty string from PrintReport is treated as success.
    ''' The viewer window opens only if a report document was then stored under the session key
    ''' built below.
    ''' </summary>
    Private Sub RunPrintStatement()

        Try
            Dim currentImageSessionKey As String
            Dim reportName As String
            Dim reportSelectionFormula As String

            Dim DestinationFormat = 0

            Dim sql As String
            Dim pnumber As String


            ' Report Master Are In Table Check The Values And Construct The Report Selection Formula
            reportName = "Invoice Statement"
            'To got project number
            sql = "select project_number from project where project_id='" & Session("pid").ToString() & "'"
            pnumber = mdlData.gf_ExecuteQueryScalar(sql, System.Web.HttpContext.Current.Session("cnGlobal"))

            ' For a project number P-100, the formula becomes {Report_DataTable.PROJNO}="P-100"
            ' with a trailing space.
            reportSelectionFormula = "{Report_DataTable.PROJNO}=""" & pnumber & """ "

            'Session Variable for check if there are into The First Page
            currentImageSessionKey = "ReportDocument_" & reportName
            ' The viewer page is given the session key, URL-encoded because it contains a space,
            ' and reads the rendered document from Session.
            If report.PrintReport(reportName, CType(DestinationFormat, Int16), reportSelectionFormula, Nothing, Nothing, Nothing, False, "", "") = String.Empty Then


                If (Session(currentImageSessionKey) IsNot Nothing) Then

                    Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", "<script language=Javascript>window.open('../ReportCenter/ReportView.aspx?SessionName=" & Server.UrlEncode(currentImageSessionKey) & "','Test','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
                End If
            End If

        Catch ex As Exception
            ' Failures are written to the trace log, and the user gets a generic alert instead of
            ' an error page.
            Trace.Warn(ex.Message)
            ScriptManager.RegisterStartupScript(Me, Me.[GetType](), "printStatementError", "alert('The report could not be generated.');", True)
        End Try
    End Sub

    ''' <summary>
    ''' Binds the grid to the current project's non-draft invoices, optionally bounded by the two
    ''' date boxes and ordered by the saved sort. The user-entered dates are converted to system
    ''' dates first, so each literal reflects the user's culture-formatted input.
    ''' </summary>
    Private Sub lf_FillInvoiceGrid()

        Try
            projectId = New Guid(Session("Pid").ToString)

            If projectId.HasValue() Then
                Dim from As DateTime? = Nothing
                Dim [to] As DateTime? = Nothing
                Dim query As String
                If invoicefromdateTxt.Text <> "" Then
                    from = AOCulture.gf_ConvertToSystemDate(invoicefromdateTxt.Text)
                End If
                If invoicetodateTxt.Text <> "" Then
                    [to] = AOCulture.gf_ConvertToSystemDate(invoicetodateTxt.Text)
                End If

                ' Payments are summed per invoice in a derived table and left-joined, so an unpaid
                ' invoice still appears with a balance equal to its total. For example, an invoice
                ' of 1000 with payments of 250 and 150 shows a balance of 600. 'Lock Icon' is '1'
                ' for exported invoices and NULL otherwise, which RowDataBound uses to show or
                ' hide the lock image.
                query = "SELECT  I.invoice_id, CAST(COALESCE (flag_fully_paid, 0) AS bit) AS FLAG, I.invoice_date, I.invoice_number, I.invoice_method, " &
                "COALESCE(I.cap_amount,0) AS CAP, COALESCE(I.no_cap_amount,0) AS NOCAP, COALESCE(I.expense_amount,0) + COALESCE(I.expense_markup_amount,0) AS EXP, " &
                "COALESCE(I.clc_total_adjustment,0) AS ADJUST, COALESCE(I.interest,0) AS INTEREST, ISNULL(tax_amount1, 0) + ISNULL(tax_amount2, 0)  AS TAX, COALESCE(I.invoice_amount,0) AS TOTAL, " &
                "CASE WHEN I.flag_accounting_export = 1 THEN '1' END AS 'Lock Icon', COALESCE(I.invoice_amount,0) - COALESCE(Payments, 0) As Balance " &
                "FROM invoice I LEFT JOIN " &
                "(SELECT invoice_id, SUM(amount) AS Payments FROM transaction_items GROUP BY invoice_id) T " &
                "ON I.invoice_id = T.invoice_id " &
                "WHERE " &
                "I.project_id = '" & projectId.ToString() & "' AND  " &
                "I.ol_client_id = 1 AND  " &
                "(I.flag_draft IS NULL OR I.flag_draft = 0) "


                ' Both bounds are inclusive, and an empty box leaves that side open. The
                ' invariant-culture yyyyMMdd format keeps the date literal independent of the
                ' user's date format.
                If from.HasValue Then
                    query &= "AND I.invoice_date >= '" & from.Value.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' "
                End If
                If [to].HasValue Then
                    query &= "AND I.invoice_date <= '" & [to].Value.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' "
                End If

                ' Each appended clause ends with a space, so the ORDER BY text can be concatenated
                ' directly.
                If ViewState("sortBy") IsNot Nothing Then
                    query += "ORDER By " & ViewState("sortBy") & ""
                End If

                Dim projectInvoices As New DataTable
                ' The grid is bound to a DataTable, not a DataView, which matters to the TryCast
                ' in projectinvoicesGrd_Sorting.
                projectInvoices = TypeHelper.gf_GetDataTable(query)
                projectinvoicesGrd.DataSource = projectInvoices
                projectinvoicesGrd.DataBind()
            End If
        Catch ex As Exception
            Trace.Warn(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the grid footer with totals over the same project and date range as the rows. The
    ''' totals are fetched separately rather than summed from the bound rows, so they cover every
    ''' page of the grid.
    ''' </summary>
    Private Sub lf_FillInvoiceGridTotalDetail(ByRef footerrow As GridViewRow)

        Try
            projectId = New Guid(Session("Pid").ToString)

            If projectId.HasValue() Then
                Dim from As DateTime
                Dim [to] As DateTime
                ' Empty boxes become the full DateTime range, so the totals then span every
                ' invoice date.
                If invoicefromdateTxt.Text <> "" Then
                    from = AOCulture.gf_ConvertToSystemDate(invoicefromdateTxt.Text)
                Else
                    from = Date.MinValue
                End If
                If invoicetodateTxt.Text <> "" Then
                    [to] = AOCulture.gf_ConvertToSystemDate(invoicetodateTxt.Text)
                Else
                    [to] = Date.MaxValue
                End If
                Dim projectInvoicesTotal As DataTable
                projectInvoicesTotal = Invoice.gf_GetProjectInvoicesTotalDetail(projectId, 1, from, [to])
                If projectInvoicesTotal IsNot Nothing AndAlso projectInvoicesTotal.Rows.Count > 0 Then
                    ' Cells 6 to 10 must line up with the Cap, NoCap, expense, total and balance
                    ' columns in the markup, and each value is formatted as currency with 2
                    ' decimals. No rows leaves the footer cells blank.
                    footerrow.Cells(6).Text = AOCulture.gf_ApplyCurrencyFormat(projectInvoicesTotal(0)("Cap"), 2)
                    footerrow.Cells(7).Text = AOCulture.gf_ApplyCurrencyFormat(projectInvoicesTotal(0)("noCap"), 2)
                    footerrow.Cells(8).Text = AOCulture.gf_ApplyCurrencyFormat(projectInvoicesTotal(0)("expenseAmount"), 2)
                    footerrow.Cells(9).Text = AOCulture.gf_ApplyCurrencyFormat(projectInvoicesTotal(0)("total"), 2)
                    footerrow.Cells(10).Text = AOCulture.gf_ApplyCurrencyFormat(projectInvoicesTotal(0)("Balance"), 2)

                End If
            End If
        Catch ex As Exception
            Trace.Warn(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the hidden invoice id in the clicked row to repoint Session("pid") and the project
    ''' number, name and client name at that invoice's project. Any failure, such as no matching
    ''' project row, is swallowed silently.
    ''' </summary>
    Private Sub projectinvoicesGrd_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles projectinvoicesGrd.RowCommand
        Dim dtproj As New DataTable
        Try
            ' Get Row Index To Select
            Dim index As String = DirectCast(e.CommandSource.FindControl("invoiceid"), HiddenField).Value

            Dim objInvoice As Invoice = Invoice.gf_GetInvoiceDetail(System.Guid.Parse(index))
            Session("pid") = objInvoice.project_id.ToString()
            Dim sqldetails As String = "select project_number, project_name, clc_contact_name from project PRJ where PRJ.project_id = '" & Session("pid").ToString() & "'"
            dtproj = mdlData.gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), sqldetails)
            Session("pnum") = dtproj(0)("project_number").ToString()
            Session("pnumber") = dtproj(0)("project_number").ToString()
            Session("pname") = dtproj(0)("project_name").ToString()
            Session("clientname") = dtproj(0)("clc_contact_name").ToString()


        Catch ex As Exception

        End Try
    End Sub

    Private Sub projectinvoicesGrd_RowEditing(ByVal sender As Object, ByVal e As GridViewEditEventArgs) Handles projectinvoicesGrd.RowEditing

    End Sub
    Protected Sub projectinvoiceslistHeader_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles projectinvoicesGrd.RowDataBound
        ' Each header cell gets a "Sort by" tooltip built from its header text. Column 8's tooltip
        ' is then replaced with a fixed label.
        If (e.Row.RowType = DataControlRowType.Header) Then
            For i As Integer = 0 To projectinvoicesGrd.Columns.Count - 1
                e.Row.Cells(i).ToolTip = "Sort by " & projectinvoicesGrd.Columns(i).HeaderText
                If (i = 8) Then
                    e.Row.Cells(i).ToolTip = "Sort by Reimbursable Expense"
                End If
            Next
        End If
        'error come when expand and show balance then cause error on Method Column
        On Error Resume Next
        If (e.Row.RowType = DataControlRowType.DataRow) Then
            'this is use to show ... in string which more than 14 character
            Dim lblText As Label = (CType(e.Row.FindControl("invoicemethod"), Label))
            ' Spaces become hyphens, and text longer than 15 characters is cut to 14 plus "...".
            ' For example, "Electronic Mail Copy" becomes "Electronic-Mai...", while a
            ' 15-character value is left whole.
            lblText.Text = lblText.Text.Replace(" ", "-")
            lblText.Text = If(lblText.Text.Length > 15, lblText.Text.Substring(0, 14) & "...", lblText.Text)
            ' The lock image is the second control in cell 12. It stays visible only when the
            ' hidden islock label holds "1", that is, when the invoice was exported.
            Dim chk As System.Web.UI.WebControls.Image = e.Row.Cells(12).Controls(1)
            Dim imgLbl As Label = (CType(e.Row.FindControl("islock"), Label))
            If imgLbl.Text <> "1" Then
                chk.Visible = False
            End If


        ElseIf e.Row.RowType = DataControlRowType.Footer Then
            ' The footer row is the last row bound, so its totals are filled after all data rows.
            lf_FillInvoiceGridTotalDetail(e.Row)
        End If

    End Sub
    Protected Sub projectinvoicesGrd_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles projectinvoicesGrd.SelectedIndexChanged
        Dim selKey As Object
        selKey = projectinvoicesGrd.SelectedDataKey.Value
    End Sub

    Protected Sub projectinvoicesGrd_PageIndexChanging(ByVal sender As Object, ByVal e As GridViewPageEventArgs) Handles projectinvoicesGrd.PageIndexChanging
        ' The new page index must be set before rebinding, because the grid is re-queried from the
        ' database rather than re-paged from stored data.
        projectinvoicesGrd.PageIndex = e.NewPageIndex
        lf_FillInvoiceGrid()
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' Runs after Page_Load has written the paid and balance figures, so the number format
        ' applies to the final values.
        AOCulture.gf_ApplyFormat(formatNum6Dec, Me.totalpaidTxt, Me.projectbalanceTxt)
    End Sub

    ''' <summary>
    ''' Works out the new direction, restyles the column headers, saves the choice per user and
    ''' rebinds. The first block flips the direction when the same field is clicked again and starts
    ''' a new field at DESC.
    ''' </summary>
    Private Sub projectinvoicesGrd_Sorting(ByVal sender As Object, ByVal e As GridViewSortEventArgs) Handles projectinvoicesGrd.Sorting

        If ViewState("fs_LastSortField") = e.SortExpression.ToString Then
            If ViewState("fs_LastSortOrder") = "ASC" Then
                ViewState("sortBy") = e.SortExpression.ToString & " DESC"
                ViewState("fs_LastSortOrder") = "DESC"
            Else
                ViewState("sortBy") = e.SortExpression.ToString & " ASC"
                ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            ViewState("sortBy") = e.SortExpression.ToString & " DESC"
            ViewState("fs_LastSortField") = e.SortExpression.ToString
            ViewState("fs_LastSortOrder") = "DESC"
        End If
        Dim arrowClass As String
        ' Column 0 is skipped, and so are columns without a sort expression. For the clicked
        ' column, its current header class decides the direction and overrides
        ' ViewState("sortBy"): NoSort and ASC go to DESC, and DESC goes to ASC. Every other column
        ' is reset to NoSort, keeping textalignright when it was present.
        For i As Integer = 1 To projectinvoicesGrd.Columns.Count - 1
            If projectinvoicesGrd.Columns.Item(i).SortExpression = "" Then Continue For
            If e.SortExpression = projectinvoicesGrd.Columns.Item(i).SortExpression Then
                If projectinvoicesGrd.Columns(i).HeaderStyle.CssClass.ToString().Contains("gridHeaderNoSort") Then
                    projectinvoicesGrd.Columns(i).HeaderStyle.CssClass = projectinvoicesGrd.Columns(i).HeaderStyle.CssClass.Replace("gridHeaderNoSort", "gridHeaderSortDESC")
                    arrowClass = i & "|" & "gridHeaderSortDESC"
                    ViewState("sortBy") = e.SortExpression.ToString & " DESC"
                Else
                    If projectinvoicesGrd.Columns(i).HeaderStyle.CssClass.ToString().Contains("gridHeaderSortASC") Then
                        projectinvoicesGrd.Columns(i).HeaderStyle.CssClass = projectinvoicesGrd.Columns(i).HeaderStyle.CssClass.Replace("gridHeaderSortASC", "gridHeaderSortDESC")
                        arrowClass = i & "|" & "gridHeaderSortDESC"
                        ViewState("sortBy") = e.SortExpression.ToString & " DESC"
                    Else
                        If projectinvoicesGrd.Columns(i).HeaderStyle.CssClass.ToString().Contains("gridHeaderSortDESC") Then
                            projectinvoicesGrd.Columns(i).HeaderStyle.CssClass = projectinvoicesGrd.Columns(i).HeaderStyle.CssClass.Replace("gridHeaderSortDESC", "gridHeaderSortASC")
                            arrowClass = i & "|" & "gridHeaderSortASC"
                            ViewState("sortBy") = e.SortExpression.ToString & " ASC"
                        Else
                            If projectinvoicesGrd.Columns(i).HeaderStyle.CssClass.ToString().Contains("textalignright") Then
                                projectinvoicesGrd.Columns(i).HeaderStyle.CssClass = "textalignright gridHeaderNoSort"
                            Else
                                projectinvoicesGrd.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                            End If

                        End If
                    End If

                End If
            Else
                If projectinvoicesGrd.Columns(i).HeaderStyle.CssClass.ToString().Contains("textalignright") Then
                    projectinvoicesGrd.Columns(i).HeaderStyle.CssClass = "textalignright gridHeaderNoSort"
                Else
                    projectinvoicesGrd.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            End If
        Next i

        ' The setting is stored as "column|class|sortBy", for example
        ' "3|gridHeaderSortDESC|invoice_date DESC". fp_getGridSortOrder splits it on "|" and reads
        ' the parts by position.
        Dim key As String = "ProjectInvoiceSortOrder|" & Session("gs_user_Id").ToString()
        Dim ThisValue As String = arrowClass & "|" & ViewState("sortBy")
        mdlGlobalFunctions.gf_WriteSettings(String.Empty, key, ThisValue)

        ' On a postback the grid has no DataSource, so it is re-queried with the new ORDER BY. The
        ' DataView branch below only runs when the grid is bound to a DataView.
        If projectinvoicesGrd.DataSource Is Nothing Then
            lf_FillInvoiceGrid()
        End If
        Dim dataView As DataView = TryCast(projectinvoicesGrd.DataSource, DataView)

        If dataView Is Nothing Then
            Exit Sub
        End If

        Dim toSortDataTable = dataView.ToTable()

        If toSortDataTable IsNot Nothing Then
            Dim suggestionDataView As New DataView(toSortDataTable)
            ' The sort string has the form "field ASC" or "field DESC", which DataView.Sort
            ' accepts as it is.
            suggestionDataView.Sort = ViewState("sortBy")

            projectinvoicesGrd.DataSource = suggestionDataView.ToTable()
            projectinvoicesGrd.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Handles both clear buttons, using the sender's ID to decide which date box to empty, then
    ''' re-queries the grid with that bound removed.
    ''' </summary>
    Protected Sub cmdcleardateFilter_Click(ByVal sender As Object, ByVal e As ImageClickEventArgs) Handles cmdclearfromdate.Click, cmdcleartodate.Click
        Try
            If CType(sender, ImageButton).ID = "cmdclearfromdate" Then
                invoicefromdateTxt.Text = ""
            Else
                invoicetodateTxt.Text = ""
            End If

            lf_FillInvoiceGrid()
        Catch ex As Exception

        End Try

    End Sub

    Protected Sub lnkList_Click(sender As Object, e As EventArgs) Handles lnkList.Click
        ' Navigates the window two frames up to the invoice list, passing the current project id
        ' when there is one. Both branches close the quoted URL and the statement.
        Dim strScript As String = "javascript: parent.parent.window.location = '../ListForms/InvoiceList.aspx?Page=Billing&ReturnPage=Project_Invoices"

        If Not Session("pid") Is Nothing And Session("pid") <> String.Empty Then
            strScript = strScript & "&pid=" & Session("pid").ToString().Trim() & "';"
        Else
            strScript = strScript & "';"
        End If

        ScriptManager.RegisterStartupScript(Me, Me.[GetType](), "redirct", strScript, True)

    End Sub

    Private Sub btngenerateInvoice_Click(sender As Object, e As EventArgs) Handles btngenerateInvoice.Click


        ' The invoice id comes from a hidden field set on the client. Preview generation can set
        ' Session("AbortTemplateLoad") to stop the viewer from opening.
        Invoice.gf_PreviewInvoice(hdnSelInvId.Value)

        If Session("AbortTemplateLoad") = True Then
            ' The flag is reset so that the next preview is not suppressed.
            Session("AbortTemplateLoad") = False

        Else
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ProjectOptions), "MyWin", "<script language=Javascript>window.open('../ReportCenter/Reportview.aspx?SessionName=""','Test','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
        End If

    End Sub

    ''' <summary>
    ''' Follows the same steps as RunPrintStatement for the "Print Summary" report. Unlike
    ''' RunPrintStatement, any failure here is swallowed with no log entry and no alert.
    ''' </summary>
    Private Sub RunPrintSummary()

        Try
            Dim currentImageSessionKey As String
            Dim reportName As String
            Dim reportSelectionFormula As String


            Dim DestinationFormat = 0

            Dim sql As String
            Dim pnumber As String


            ' Report Master Are In Table Check The Values And Construct The Report Selection Formula
            reportName = "Print Summary"
            'To got project number
            sql = "select project_number from project where project_id='" & Session("pid").ToString() & "'"
            pnumber = mdlData.gf_ExecuteQueryScalar(sql, System.Web.HttpContext.Current.Session("cnGlobal"))

            reportSelectionFormula = "{Report_DataTable.PROJNO}=""" & pnumber & """ "

            'Session Variable for check if there are into The First Page
            currentImageSessionKey = "ReportDocument_" & reportName
            If report.PrintReport(reportName, CType(DestinationFormat, Int16), reportSelectionFormula, Nothing, Nothing, Nothing, False, "", "") = String.Empty Then


                If (Session(currentImageSessionKey) IsNot Nothing) Then

                    Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", "<script language=Javascript>window.open('../ReportCenter/ReportView.aspx?SessionName=" & Server.UrlEncode(currentImageSessionKey) & "','Test','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Restores the user's saved sort and header arrow from a setting written by
    ''' projectinvoicesGrd_Sorting. With no saved value, the sort defaults to invoice date ascending
    ''' and all headers keep their markup classes.
    ''' </summary>
    Private Sub fp_getGridSortOrder()
        Try
            Dim res As String
            Dim gridkey As String = "ProjectInvoiceSortOrder|" + Session("gs_user_Id")
            Dim siteCode As String
            siteCode = ""
            res = mdlGlobalFunctions.gf_GetSettings(siteCode, gridkey, "", "String")
            If res = "" Then
                ViewState("sortBy") = "invoice_date ASC"
                Exit Sub
            End If
            ' For a saved value of "3|gridHeaderSortDESC|invoice_date DESC", the sort becomes
            ' "invoice_date DESC" and column 3 gets the DESC header class. A malformed value
            ' throws and is swallowed, and if the throw comes before this assignment, the grid
            ' query gets no ORDER BY.
            ViewState("sortBy") = (res.Split("|"))(2)
            Dim sortCol As Integer = CInt((res.Split("|"))(0))

            ' The textalignright class is kept so that right-aligned numeric headers stay aligned
            ' once the arrow class is applied.
            If projectinvoicesGrd.Columns.Item(sortCol).HeaderStyle.CssClass.ToString().Contains("textalignright") Then
                projectinvoicesGrd.Columns.Item(sortCol).HeaderStyle.CssClass = "textalignright " & (res.Split("|"))(1)
            Else
                projectinvoicesGrd.Columns.Item(sortCol).HeaderStyle.CssClass = (res.Split("|"))(1)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Prints the client-level statement filtered by CONID on the current client id. Unlike the
    ''' project reports, the filter travels in the eighth PrintReport argument. The viewer opens in
    ''' a new window, and failures are traced and reported with an alert.
    ''' </summary>
    Private Sub rptPrintClientStatement_Click(sender As Object, e As EventArgs) Handles rptPrintClientStatement.Click
        Try
            Dim reportName As String
            Dim reportSelectionFormula As String
            Dim reportImageSessionKey As String
            reportName = "Invoice Statement by Client"
            reportSelectionFormula = "CONID  = '" & Session("clientid").ToString() & "'"
            Dim currentImageSessionKey As String = "ReportDocument_" & reportName
            If report.PrintReport(reportName, 0, reportImageSessionKey, Nothing, Nothing, Nothing, False, reportSelectionFormula, "") = String.Empty Then
                If (Session(currentImageSessionKey) IsNot Nothing) Then
                    Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", "<script language=Javascript>window.open('../ReportCenter/ReportView.aspx?SessionName=" & Server.UrlEncode(currentImageSessionKey) & "','_Blank','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")

                End If
            End If
        Catch ex As Exception
            Trace.Warn(ex.Message)
            ScriptManager.RegisterStartupScript(Me, Me.[GetType](), "printClientStatementError", "alert('The report could not be generated.');", True)
        End Try
    End Sub
End Class
