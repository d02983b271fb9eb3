' Shows the finalized invoices of the session's client in a sortable, paged grid. Drop-downs, date
' boxes and number boxes filter the list. On first load, Page_Load reads the security flags,
' restores the user's saved sort, fills the filter lists and binds the grid. After that, every
' filter, paging, row-count or clear-date event calls fillGrid again, which re-queries through
' Invoice.gf_GetBillingHistory. The sort is held in ViewState("sortBy") and saved per user as
' "columnIndex|headerCssClass|sortExpression", which fp_getGridSortOrder splits again on the next
' first load.
Imports System.Data.SqlClient
Imports System.Web.UI
Imports BQTimeLock2014NET.bqTimeLock

Partial Public Class Billing_Histoyr
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' When the session ID stored at login differs from the current one, a time-out message is
        ' written and Response.End stops the request, so nothing below runs for an expired
        ' session.
        If Session("ID") <> Session.SessionID Then
            Page.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        'Read the product flavor
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)

        ' The hidden fields expose the product flavor and mode to the page's client script.
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        Dim scriptString As String
        If Not IsPostBack Then

            ' The project security string is fetched once and cached in the session. Later loads
            ' reuse it without another lookup.
            If Session("ProjectSec") Is Nothing Then
                Session("ProjectSec") = Security.gf_getSecurity(Security.SecModules.Projects)
            End If

            ' Character 77 of the security string decides whether finalized invoices may be
            ' printed. A "0" turns the option off through the hidden field, which the client
            ' reads.
            If Session("ProjectSec")(77) = "0" Then
                Me.hdnPrintFinalizeInvoice.Value = "0"
            End If

            If Session("ProjectSec")(79) = "0" Then 'view invoice option is disabled
                Me.hdnViewInv.Value = "0"
            End If

            ' The order matters: the saved sort must be in ViewState before fillGrid applies it,
            ' and the filter lists must exist before fillGrid reads their selected values.
            fp_getGridSortOrder()
            fpFillFilters()
            fillGrid()

        Else
            'Check for ScriptSourceID of type 'button' or type 'select' with ID= 'statusDDL'
            'Radio button has no script event associated with it
            scriptString = Page.Request.Params.Get(postEventSourceID)
            ' A postback raised by the "generateInvoice" source carries the invoice to preview as
            ' its event argument.
            If scriptString = "generateInvoice" Then
                Invoice.gf_PreviewInvoice(Page.Request.Params.Get(postEventArgumentID))
                ' The preview can set AbortTemplateLoad. The flag is cleared here so that it
                ' applies to this one request only, and in that case no report window is opened.
                If Session("AbortTemplateLoad") = True Then
                    Session("AbortTemplateLoad") = False
                Else
                    Page.ClientScript.RegisterClientScriptBlock(GetType(ProjectOptions), "MyWin", "<script language=Javascript>window.open('../ReportCenter/Reportview.aspx?SessionName=""','Test','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
                End If
            End If
        End If

        'Culture
        AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)
        ' Date formatting is removed from the date boxes here and put back in PreRender. Change
        ' handlers, which run between Load and PreRender, therefore read the boxes in their
        ' unformatted state.
        AOCulture.gf_RemoveFormat(AOCulture.Format.Date, startTxt, toTxt)

        If Not IsPostBack Then
            ' The page view is recorded only on the first load, not on every filter postback.
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.BillingPayments, "History", "")
        End If
    End Sub

    ''' <summary>
    ''' Turns the filter controls into arguments for gf_GetBillingHistory. The result is sorted by
    ''' ViewState("sortBy"), bound to the grid, and the count and totals labels are filled in. Any
    ''' exception is written to the trace, and the page renders without a grid update.
    ''' </summary>
    Private Sub fillGrid()

        Try

            Dim startDate As Date
            Dim finishDate As Date
            Dim clientId As Nullable(Of Guid)
            Dim requestorId As Nullable(Of Guid)
            Dim invoiceTable As DataTable
            Dim projectId As Nullable(Of Guid)
            Dim invMethod As String
            Dim isExported As Short
            Dim paymentStatus As Short

            Dim fromNumber As Long
            Dim toNumber As Long

            'Set number of rows per page
            Me.historyGrd.PageSize = CInt(Me.ddlrowsno.SelectedValue)

            Dim tGuid As Guid

            ' An empty value, or the Guid.Empty default row that fpFillFilters adds, leaves
            ' projectId as Nothing, meaning no project filter. The client and principal blocks
            ' below follow the same rule.
            If Not String.IsNullOrEmpty(Me.ddlprojects.SelectedValue) Then
                If Guid.Parse(Me.ddlprojects.SelectedValue) <> Guid.Empty Then
                    tGuid = New Guid(Me.ddlprojects.SelectedValue)
                    projectId = tGuid
                End If
            End If

            If Not String.IsNullOrEmpty(Me.ddlclients.SelectedValue) Then
                If Guid.Parse(Me.ddlclients.SelectedValue) <> Guid.Empty Then
                    tGuid = New Guid(Me.ddlclients.SelectedValue)
                    clientId = tGuid
                End If
            End If

            If Not String.IsNullOrEmpty(Me.ddlprincipal.SelectedValue) Then
                If Guid.Parse(Me.ddlprincipal.SelectedValue) <> Guid.Empty Then
                    tGuid = New Guid(Me.ddlprincipal.SelectedValue)
                    requestorId = tGuid
                End If
            End If

            ' A blank or unreadable start date becomes a date 200 years before today. For example,
            ' if today is 15 May, the start date is 15 May two centuries back at midnight, so no
            ' lower bound applies in practice.
            If Not String.IsNullOrEmpty(Me.startTxt.Text) Then
                If Date.TryParse(AOCulture.gf_ConvertToSystemDate(Me.startTxt.Text), startDate) = False Then
                    startDate = Date.Now.AddYears(-200).Date
                End If
            Else
                startDate = Date.Now.AddYears(-200).Date
            End If

            ' An unreadable end date becomes Date.MaxValue less 500 years, which is 31 Dec 9499. A
            ' blank one becomes today plus 100 years. Either way the range is open at the top.
            If Not String.IsNullOrEmpty(Me.toTxt.Text) Then
                If Date.TryParse(AOCulture.gf_ConvertToSystemDate(Me.toTxt.Text), finishDate) = False Then
                    finishDate = Date.MaxValue.AddYears(-500).Date
                End If
            Else
                finishDate = Date.Now.AddYears(100).Date
            End If

            If Not String.IsNullOrEmpty(Me.ddlinvmethod.SelectedValue) Then
                invMethod = Me.ddlinvmethod.SelectedValue
            Else
                invMethod = String.Empty
            End If

            ' If their lists have no value, the Short fields isExported and paymentStatus keep
            ' their default of 0. The Long invoice-number bounds below likewise stay 0 when their
            ' boxes are blank.
            If Not String.IsNullOrEmpty(Me.ddlExported.SelectedValue) Then
                isExported = CType(Me.ddlExported.SelectedValue, Int16)
            End If

            If Not String.IsNullOrEmpty(Me.ddlpaymentlst.SelectedValue) Then
                paymentStatus = CType(Me.ddlpaymentlst.SelectedValue, Int16)
            End If

            If Not String.IsNullOrEmpty(txtFrom.Text) Then
                fromNumber = CType(txtFrom.Text, Long)
            End If

            If Not String.IsNullOrEmpty(txtTo.Text) Then
                toNumber = CType(txtTo.Text, Long)
            End If

            invoiceTable = Invoice.gf_GetBillingHistory(projectId, startDate, finishDate, clientId, requestorId, invMethod, isExported, paymentStatus, fromNumber, toNumber)

            If Not invoiceTable Is Nothing Then
                Dim dv As New DataView(invoiceTable)
                ' The DataView applies the current sort, and ToTable binds a sorted copy. Grid
                ' paging then slices the rows in that order.
                dv.Sort = CStr(ViewState("sortBy"))

                'Bind the data with the GridView control
                historyGrd.DataSource = dv.ToTable
                historyGrd.DataBind()

            End If

            ' Compute over an empty table returns DBNull, which Convert.ToString turns into an
            ' empty string, so the total labels show blank rather than 0.
            lblNo.Text = invoiceTable.Rows.Count
            lblInvTotals.Text = Convert.ToString(invoiceTable.Compute("Sum(AMT)", ""))
            lblBalanceDue.Text = Convert.ToString(invoiceTable.Compute("Sum(INVREM)", ""))

        Catch ex As Exception
            Trace.Write(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' The new page index must be set before the rebind. fillGrid re-queries and rebinds, because
    ''' the grid keeps no data source between postbacks.
    ''' </summary>
    Private Sub historyGrd_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles historyGrd.PageIndexChanging
        historyGrd.PageIndex = e.NewPageIndex
        fillGrid()
    End Sub

    ''' <summary>
    ''' Adds tooltips and shortens cell text. The cell indexes are tied to the column order in the
    ''' markup, so reordering the columns breaks the lock icon, the abbreviations and the
    ''' truncation.
    ''' </summary>
    Protected Sub historyGrd_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles historyGrd.RowDataBound
        Try
            If e.Row.RowType = DataControlRowType.Header Then
                For rowCntr = 0 To historyGrd.Columns.Count - 1
                    'Add tooltip text to All header cells 
                    e.Row.Cells(rowCntr).ToolTip = "Sort by " & historyGrd.Columns(rowCntr).HeaderText
                Next
            End If

            If e.Row.RowType = DataControlRowType.DataRow Then

                'Add tooltip text to All data cells
                For rowCntr = 0 To historyGrd.Columns.Count - 1
                    ' Each data cell's tooltip is set before the shortening below, so abbreviated
                    ' or cut text still shows its full value on hover.
                    e.Row.Cells(rowCntr).ToolTip = e.Row.Cells(rowCntr).Text
                Next

                Dim lockImg As Image = DirectCast(e.Row.FindControl("lockImg"), Image)
                ' Column 9 holds the lock status text. The lock image appears only when that text
                ' is exactly "Locked".
                If e.Row.Cells(9).Text = "Locked" Then 'DO NOT CHANGE THE INDEX!!!!
                    lockImg.Visible = True
                Else
                    lockImg.Visible = False
                End If

                ' The invoice method in column 2 is shortened, compared case-insensitively:
                ' "Percent of Construction" becomes "POC".
                If e.Row.Cells(2).Text.ToUpper = "PERCENT OF CONSTRUCTION" Then
                    e.Row.Cells(2).Text = "POC"
                ElseIf e.Row.Cells(2).Text.ToUpper = "MULTIPLE OF DSE/DPE" Then
                    e.Row.Cells(2).Text = "DSE/DPE"
                End If
                'To limit text in mouse over (set to 20 characters)
                If e.Row.Cells(4).Text.Length > 20 Then
                    e.Row.Cells(4).ToolTip = e.Row.Cells(4).Text
                    ' Column 4 is cut to 18 characters plus "..." (21 in total). Column 5 below
                    ' keeps 20 characters plus "..." (23 in total).
                    e.Row.Cells(4).Text = e.Row.Cells(4).Text.Substring(0, 18) & "..."
                End If
                If e.Row.Cells(5).Text.Length > 20 Then
                    e.Row.Cells(5).ToolTip = e.Row.Cells(5).Text
                    e.Row.Cells(5).Text = e.Row.Cells(5).Text.Substring(0, 20) & "..."
                End If

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Fills the principal, client and project lists from the session client's finalized invoices.
    ''' Each query uses DISTINCT, so a name appears once even if it is on many invoices.
    ''' </summary>
    Private Sub fpFillFilters()
        Dim sSQLCmd As String
        Dim dt As DataTable
        Dim rowdefault As DataRow
        'Principal dropdownlist
        sSQLCmd = " SELECT DISTINCT C.contact_name, I.principle_id" & _
                  " FROM invoice I " & _
                  " INNER JOIN user_table U ON I.principle_id = U.user_id " & _
                  " INNER JOIN contact C ON U.contact_id = C.contact_id"
        ' The client ID is embedded in the SQL text with single quotes doubled, so a quote in the
        ' value cannot end the string literal.
        sSQLCmd += " WHERE I.ol_client_id = '" & Session("gs_ol_client").ToString.Replace("'", "''") & "'"
        sSQLCmd += " AND I.flag_finalized  = 1 "
        sSQLCmd += " ORDER BY C.contact_name ASC"
        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sSQLCmd)
        rowdefault = dt.NewRow
        rowdefault(0) = ""
        rowdefault(1) = Guid.Empty
        ' A blank row with Guid.Empty is put first in each list. fillGrid treats that value as "no
        ' filter", so it is the default selection.
        dt.Rows.InsertAt(rowdefault, 0)
        ddlprincipal.DataSource = dt
        ddlprincipal.DataTextField = "contact_name"
        ddlprincipal.DataValueField = "principle_id"
        ddlprincipal.DataBind()
        dt.Dispose()

        'Client dropdownlist
        sSQLCmd = " SELECT DISTINCT C.contact_name, I.contact_id" & _
        " FROM invoice I INNER JOIN contact C ON I.contact_id = C.contact_id " & _
                      " WHERE I.ol_client_id = '" & Session("gs_ol_client").ToString.Replace("'", "''") & "'"
        sSQLCmd += " AND I.flag_finalized  = 1 "
        sSQLCmd += " ORDER BY C.contact_name ASC "
        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sSQLCmd)
        rowdefault = dt.NewRow
        rowdefault(0) = ""
        rowdefault(1) = Guid.Empty
        dt.Rows.InsertAt(rowdefault, 0)
        ddlclients.DataSource = dt
        ddlclients.DataTextField = "contact_name"
        ddlclients.DataValueField = "contact_id"
        ddlclients.DataBind()
        dt.Dispose()

        'Projects dropdownlist
        sSQLCmd = "SELECT DISTINCT P.project_number + ' : ' + P.project_name as projectNameFull, " & _
                      " I.project_id" & _
                      " FROM invoice I INNER JOIN project  P ON I.project_id = P.project_id" & _
                      " WHERE I.ol_client_id = '" & Session("gs_ol_client").ToString.Replace("'", "''") & "' "
        sSQLCmd += " AND  I.flag_finalized  = 1 "
        sSQLCmd += " ORDER BY projectNameFull ASC "
        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sSQLCmd)
        rowdefault = dt.NewRow
        rowdefault(0) = ""
        rowdefault(1) = Guid.Empty
        dt.Rows.InsertAt(rowdefault, 0)
        ddlprojects.DataSource = dt
        ddlprojects.DataTextField = "projectNameFull"
        ddlprojects.DataValueField = "project_id"
        ddlprojects.DataBind()
        dt.Dispose()

    End Sub

    ''' <summary>
    ''' One handler serves every filter control. Any change to a number, list or date re-runs the
    ''' query with all current filter values.
    ''' </summary>
    Protected Sub startTxt_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFrom.TextChanged, txtTo.TextChanged, ddlpaymentlst.SelectedIndexChanged, ddlExported.SelectedIndexChanged, _
    ddlinvmethod.SelectedIndexChanged, ddlprojects.SelectedIndexChanged, ddlclients.SelectedIndexChanged, ddlprincipal.SelectedIndexChanged, startTxt.TextChanged, startTxt.TextChanged, toTxt.TextChanged

        fillGrid()
    End Sub

    ''' <summary>
    ''' Works out the new sort, rebinds, updates the header arrow classes and saves the result as
    ''' the user's preference. Clicking the same column again flips the direction. A different
    ''' column starts in DESC, so two clicks on invoice_date give "invoice_date DESC" and then
    ''' "invoice_date ASC".
    ''' </summary>
    Private Sub historyGrd_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles historyGrd.Sorting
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


        fillGrid()
        ' sortBy is set to the bare expression here. The header-class branches below add a
        ' direction back only when the clicked column carries one of the sort-state classes.
        ViewState("sortBy") = e.SortExpression
        'Start with the second column and add an arrow image depending on the sort.
        Dim valueSortChanged As String
        ' Column 0 is skipped, and columns without a SortExpression are left untouched.
        For i As Int32 = 1 To historyGrd.Columns.Count - 1
            'Only the columns with defined SortExpressions can be sorted.
            If historyGrd.Columns(i).SortExpression = "" Then
                Continue For
            End If
            'We found the column to sort on. Sort the data.
            If e.SortExpression = historyGrd.Columns(i).SortExpression Then
                ' The clicked column's header class moves through a cycle: NoSort goes to DESC,
                ' ASC goes to DESC, and DESC goes to ASC. The final sortBy follows the class, not
                ' the toggle computed above.
                If historyGrd.Columns(i).HeaderStyle.CssClass.ToString.Contains("gridHeaderNoSort") Then
                    'adding indication the column sort to user
                    historyGrd.Columns(i).HeaderStyle.CssClass = _
                        historyGrd.Columns(i).HeaderStyle.CssClass.Replace("gridHeaderNoSort", "gridHeaderSortDESC")
                    valueSortChanged = i & "|gridHeaderSortDESC"
                    ViewState("sortBy") = e.SortExpression.ToString & " DESC"

                ElseIf historyGrd.Columns(i).HeaderStyle.CssClass.ToString.Contains("gridHeaderSortASC") Then
                    'adding indication the column sort ASC to user
                    historyGrd.Columns(i).HeaderStyle.CssClass = _
                        historyGrd.Columns(i).HeaderStyle.CssClass.Replace("gridHeaderSortASC", "gridHeaderSortDESC")
                    valueSortChanged = i & "|gridHeaderSortDESC"
                    ViewState("sortBy") = e.SortExpression.ToString & " DESC"
                ElseIf historyGrd.Columns(i).HeaderStyle.CssClass.ToString.Contains("gridHeaderSortDESC") Then
                    'removing the indication of the column sort
                    historyGrd.Columns(i).HeaderStyle.CssClass = _
                        historyGrd.Columns(i).HeaderStyle.CssClass.Replace("gridHeaderSortDESC", "gridHeaderSortASC")
                    valueSortChanged = i & "|gridHeaderSortASC"
                    ViewState("sortBy") = e.SortExpression.ToString & " ASC"
                ElseIf historyGrd.Columns(i).HeaderStyle.CssClass.ToString.Contains("textalignright") Then
                    historyGrd.Columns(i).HeaderStyle.CssClass = "textalignright gridHeaderNoSort"
                Else
                    historyGrd.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            Else
                ' Every other sortable column is reset to the no-sort header. A right-aligned
                ' header keeps its textalignright class.
                If historyGrd.Columns(i).HeaderStyle.CssClass.ToString.Contains("textalignright") Then
                    historyGrd.Columns(i).HeaderStyle.CssClass = "textalignright gridHeaderNoSort"
                Else
                    historyGrd.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            End If
        Next

        Dim preferenceName As String
        Dim preferenceValue As String
        preferenceName = "BillingHistorySortOrder|" & Session("gs_user_Id").ToString 'sorting preference of current user
        ' The saved value has the form "index|class|sort", for example
        ' "3|gridHeaderSortDESC|invoice_date DESC". fp_getGridSortOrder reads parts 0, 1 and 2 in
        ' that order.
        preferenceValue = valueSortChanged & "|" & ViewState("sortBy") 'sortChanged--> which header changed the arrow position

        ' The empty first argument matches the empty projectId used when the preference is read
        ' back in fp_getGridSortOrder.
        gf_WriteSettings("", preferenceName, preferenceValue)

        ' fillGrid left the grid's DataSource as a DataTable. It is sorted again with the final
        ' sortBy and rebound, so the rows match the arrow shown in the header.
        Dim sourceTable As DataTable = TryCast(historyGrd.DataSource, DataTable)
        Dim sourceDV As DataView = If(sourceTable Is Nothing, Nothing, New DataView(sourceTable))
        If Not sourceDV Is Nothing Then
            Dim dt As DataTable = sourceDV.ToTable
            If Not dt Is Nothing Then
                Dim dv As New DataView(dt)
                dv.Sort = ViewState("sortBy")
                historyGrd.DataSource = dv.ToTable
                historyGrd.DataBind()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Queries every finalized invoice of the session's client, using InvoiceList's select and join
    ''' text, and places the result in the Search members. It then sends the parent window to the
    ''' invoice list page and closes this one.
    ''' </summary>
    Private Sub lnkList_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkList.Click
        Dim reportString As String = "../ListForms/InvoiceList.aspx?Page=Billing&requestFromSearch=true&ReturnPage=Billing_History"
        Dim dt As New DataTable
        Dim sqlCmd As String

        sqlCmd = InvoiceList.gs_SQL & " invoice " + InvoiceList.gs_JoinClaus + " WHERE invoice.flag_finalized = 1" &
            " AND invoice.ol_client_id = '" & Session("gs_ol_client").ToString.Replace("'", "''") & "'"

        dt = gf_GetDataTable2(CType(Context.Session("cnGlobal"), SqlConnection), sqlCmd)

        ' The list page reads the table stored in Search on its postbacks instead of running its
        ' own search, so the table must be set before the navigation script runs.
        If Not dt Is Nothing Then
            'save for future postback use so that the invoice list page does not invoke the search
            Search.currentTable = "invoice"
            Search.SearchedDataTable = dt

            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "refresh", "javascript:window.parent.location='" & reportString & "'; window.close();", True)
        End If

    End Sub

    ''' <summary>
    ''' One handler serves both clear buttons. The sender's ID decides which date box is emptied,
    ''' and the grid is refilled with that bound removed.
    ''' </summary>
    Protected Sub cmdcleardate_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdclearfromdate.Click, cmdcleartodate.Click

        Try

            Dim ibtn As ImageButton = CType(sender, Web.UI.WebControls.ImageButton)

            If ibtn.ID = "cmdclearfromdate" Then
                startTxt.Text = ""
            ElseIf ibtn.ID = "cmdcleartodate" Then
                toTxt.Text = ""
            End If

            fillGrid()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' PreRender runs after every event handler, so the date and currency formats are applied to
    ''' the final values of the boxes and total labels.
    ''' </summary>
    Private Sub Billing_Histoyr_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        AOCulture.gf_ApplyFormat(AOCulture.Format.Date, Me.startTxt, Me.toTxt)
        AOCulture.gf_ApplyFormat(AOCulture.Format.Currency, Me.lblInvTotals, Me.lblBalanceDue)
    End Sub

    ''' <summary>
    ''' Collects the invoice numbers of checked rows, using the checkbox in cell 7 and the lblInvNo
    ''' label, and passes them to the bulk preview. Unchecked rows leave Nothing at their position,
    ''' and the array has one slot per grid row plus one.
    ''' </summary>
    Private Sub lnkPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrint.Click
        Dim selectedIDsToPrint() As String
        Dim chkSelected As CheckBox
        Try
            For cntr = 0 To historyGrd.Rows.Count - 1
                ReDim Preserve selectedIDsToPrint(historyGrd.Rows.Count)
                chkSelected = CType(historyGrd.Rows(cntr).Cells(7).FindControl("chkSelect"), CheckBox)
                If chkSelected.Checked Then
                    selectedIDsToPrint(cntr) = CType(historyGrd.Rows(cntr).FindControl("lblInvNo"), Label).Text
                End If
            Next
            Invoice.gf_BulkPreviewInvoice(selectedIDsToPrint)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Restores the user's saved sort and header class. If no preference exists, the grid sorts by
    ''' invoice_date ascending. Any error while parsing the saved value is caught, so the page still
    ''' loads.
    ''' </summary>
    Private Sub fp_getGridSortOrder()
        Dim valueSaved As String

        Dim i As Integer
        Try
            Dim projectId As String = ""
            Dim preferenceName As String = "BillingHistorySortOrder|" + Session("gs_user_Id")

            valueSaved = gf_GetSettings(projectId, preferenceName, "", "String")

            If valueSaved = "" Then
                'Default sorting
                ViewState("sortBy") = "invoice_date ASC"
            Else
                ' Parts 2 and 0 give the sort expression and the column index. The class in part 1
                ' is put on that column's header, and textalignright is kept when the markup
                ' already has it.
                ViewState("sortBy") = valueSaved.Split("|")(2)
                i = CType(valueSaved.Split("|")(0), Integer)

                If historyGrd.Columns(i).HeaderStyle.CssClass.ToString.Contains("textalignright") Then
                    historyGrd.Columns(i).HeaderStyle.CssClass = "textalignright " & valueSaved.Split("|")(1)

                Else
                    historyGrd.Columns(i).HeaderStyle.CssClass = valueSaved.Split("|")(1)

                End If

            End If


        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Changing the rows-per-page value rebinds the grid, because fillGrid reads PageSize from this
    ''' list.
    ''' </summary>
    Protected Sub ddlrowsno_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlrowsno.SelectedIndexChanged
        Me.fillGrid()
    End Sub
End Class
