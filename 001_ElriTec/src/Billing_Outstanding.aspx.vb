' Code-behind for a page that lists outstanding (not fully paid) invoices in a pageable, sortable
' grid with project, client, principal, date range, invoicing method and aging filters, plus
' running totals. Page_Load checks the session, fills the filter dropdowns and restores the saved
' sort on first load, then calls fillGrid on every request. The filter, paging and clear-date
' handlers run after Load and call fillGrid again, so the grid shows the new selection.
' ViewState("sortBy") is shared by fillGrid, the Sorting handler and fp_getGridSortOrder. The
' header CSS class of the sorted column is saved per user and read back on the next first load.
Imports System.Web.Services
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Partial Class Billing_Outstanding
    Inherits System.Web.UI.Page


#Region "Page Load"

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' A session whose stored ID differs from the current SessionID is treated as expired: the
        ' message is written and Response.End stops the request before any grid work runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        Dim eventSource As String, userSecurity

        ' On the first load, the filters must be filled and the saved sort restored before
        ' fillGrid below, because it reads the dropdown values and ViewState("sortBy").
        If Not IsPostBack Then
            ' Security strings are cached in session once and read by position; position 79 of the
            ' project string gates invoice viewing.
            If Session("ProjectSec") Is Nothing Then
                Session("ProjectSec") = gf_getSecurity(SecModules.Projects)
            End If
            If Session("BillingSec") Is Nothing Then
                Session("BillingSec") = gf_getSecurity(SecModules.BillingPayments)
            End If
            userSecurity = Session("ProjectSec")
            If userSecurity(79) = "0" Then ' View Invoices Section 
                hdnViewInv.Value = "0"
            End If
            fpFillFilters()
            fp_getGridSortOrder()
        Else
            eventSource = Page.Request.Params.Get(postEventSourceID)
            ' A postback raised by client script with the event target "generateInvoice" carries
            ' the invoice to preview as its event argument.
            If eventSource = "generateInvoice" Then ''this is needed for the preview invoice functionality
                Invoice.gf_PreviewInvoice(Page.Request.Params.Get(postEventArgumentID))
                ' When the preview sets AbortTemplateLoad, the flag is reset and no report window
                ' is opened for this request.
                If Session("AbortTemplateLoad") = True Then
                    Session("AbortTemplateLoad") = False
                Else
                    Page.ClientScript.RegisterClientScriptBlock(GetType(ProjectOptions), "MyWin", "<script language=Javascript>window.open('../ReportCenter/Reportview.aspx?SessionName=""','Test','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
                End If
            End If

        End If
        ' Runs on every request, postbacks included; control change events fire after Load and
        ' rebind again with the new values.
        fillGrid()
        gf_AddDateFormatAndCurrencyInfo(Me)
        gf_RemoveFormat(AOCulture.Format.DateSystem, startTxt, toTxt)
        ' The page view is recorded only on the first load, not on each postback.
        If Not IsPostBack Then gf_SaveUserPageView(Me, SecModules.BillingPayments, "Outstanding", "")

    End Sub

    ''' <summary>
    ''' Builds the filter arguments from the controls, fetches the outstanding rows, binds them
    ''' sorted by ViewState("sortBy") and fills the count and total labels. Any exception, such as a
    ''' dropdown value that is not a GUID, is only traced, and the grid keeps its previous binding.
    ''' </summary>
    Private Sub fillGrid()
        Try
            outstandingGrd.PageSize = CInt(ddlrowsno.SelectedValue)
            Dim projectID As Guid? = Nothing
            Dim clientID As Guid? = Nothing
            Dim principalID As Guid? = Nothing
            Dim fromDate, _
                toDate As DateTime
            Dim invmethod As String
            Dim aging As Int16
            Dim tempGuid As Guid
            ' An empty value or Guid.Empty (the blank first item added by fpFillFilters) leaves
            ' the ID as Nothing, which means no filter on that field. The client and principal
            ' blocks below follow the same rule.
            If Not String.IsNullOrEmpty(ddlprojects.SelectedValue) Then
                If Guid.Parse(ddlprojects.SelectedValue) <> Guid.Empty Then
                    tempGuid = New Guid(ddlprojects.SelectedValue)
                    projectID = tempGuid
                End If
            End If

            If Not String.IsNullOrEmpty(ddlclients.SelectedValue) Then
                If Guid.Parse(ddlclients.SelectedValue) <> Guid.Empty Then
                    tempGuid = New Guid(ddlclients.SelectedValue)
                    clientID = tempGuid
                End If
            End If
            If Not String.IsNullOrEmpty(ddlprincipal.SelectedValue) Then
                If Guid.Parse(ddlprincipal.SelectedValue) <> Guid.Empty Then
                    tempGuid = New Guid(ddlprincipal.SelectedValue)
                    principalID = tempGuid
                End If
            End If
            ' START OF DATE CHECKING
            If Not String.IsNullOrEmpty(startTxt.Text) Then
                ' A missing or unparseable start date becomes today minus 200 years, so no lower
                ' bound applies in practice.
                If Not DateTime.TryParse(gf_ConvertToSystemDate(startTxt.Text), fromDate) Then
                    fromDate = DateTime.Now.AddYears(-200).Date
                End If
            Else
                fromDate = DateTime.Now.AddYears(-200).Date
            End If

            If Not String.IsNullOrEmpty(toTxt.Text) Then
                ' An unparseable end date becomes DateTime.MaxValue minus 500 years (31 Dec 9499);
                ' an empty one becomes today plus 100 years. Either way no upper bound applies in
                ' practice.
                If Not DateTime.TryParse(gf_ConvertToSystemDate(toTxt.Text), toDate) Then
                    toDate = DateTime.MaxValue.AddYears(-500).Date
                End If
            Else
                toDate = DateTime.Now.AddYears(+100).Date
            End If
            ' END OF DATE CHECKING
            If Not String.IsNullOrEmpty(ddlinvmethod.SelectedValue) Then
                invmethod = ddlinvmethod.SelectedValue
            Else
                invmethod = String.Empty
            End If

            aging = 0
            ' "0" is the no-aging choice; any other value is converted implicitly to Int16.
            If ddlaging.SelectedValue <> "0" Then
                aging = ddlaging.SelectedValue
            End If
            Dim temptable As DataTable = Invoice.gf_GetBillingOutstandings(projectID, fromDate, toDate, clientID, principalID, invmethod, aging)
            If Not temptable Is Nothing Then
                Dim dv As New DataView(temptable)
                dv.Sort = ViewState("sortBy")
                ' ToTable copies the rows in sorted order, so the grid's DataSource is a
                ' DataTable. The Sorting handler and lnkList_Click rely on reading it back as one.
                outstandingGrd.DataSource = dv.ToTable
                outstandingGrd.DataBind()
            End If
            lblNo.Text = temptable.Rows.Count
            ' Totals are computed over all filtered rows, not just the visible page.
            lblInvTotals.Text = fp_SumOrZero(temptable, "Sum(AMT)")
            lblBalanceDue.Text = fp_SumOrZero(temptable, "Sum(REMAINING)")
            lblTotalPaid.Text = fp_SumOrZero(temptable, "Sum(PAID)")
        Catch ex As Exception
            Trace.Write(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Evaluates an aggregate such as "Sum(AMT)" over every row. Compute returns DBNull when the
    ''' table has no rows, so an empty result shows "0" rather than an empty string.
    ''' </summary>
    Private Function fp_SumOrZero(table As DataTable, expr As String) As String
        Dim result As Object = table.Compute(expr, "")
        If IsDBNull(result) Then Return "0"
        Return CStr(result)
    End Function

    ''' <summary>
    ''' The new index is set before rebinding; fillGrid does not reset it.
    ''' </summary>
    Protected Sub outstandingGrd_PageIndexChanging(sender As Object, e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles outstandingGrd.PageIndexChanging
        outstandingGrd.PageIndex = e.NewPageIndex
        fillGrid()
    End Sub

    ''' <summary>
    ''' fillGrid runs first so the DataSource holds this request's rows before they are re-sorted
    ''' below. The final sort direction comes from the header-class loop, which reassigns
    ''' ViewState("sortBy").
    ''' </summary>
    Protected Sub outstandingGrd_Sorting(sender As Object, e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles outstandingGrd.Sorting
        fillGrid()
        Dim lastSortOrder As String
        Dim strSortAndOrder As String
        If ViewState("fs_LastSortField") = e.SortExpression.ToString Then
            If ViewState("fs_LastSortOrder") = "ASC" Then
                ViewState("sortBy") = e.SortExpression.ToString + " DESC"
                ViewState("fs_LastSortOrder") = "DESC"
            Else
                ViewState("sortBy") = e.SortExpression.ToString + " ASC"
                ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            ViewState("sortBy") = e.SortExpression.ToString + " DESC"
            ViewState("fs_LastSortField") = e.SortExpression.ToString
            ViewState("fs_LastSortOrder") = "DESC"
        End If

        'need to update the sort for the grid
        ViewState("sortBy") = e.SortExpression
        ' Column 0 is skipped, and so is any column with an empty SortExpression. For the clicked
        ' column, the header class picks the next direction: no sort or ASC becomes DESC, and DESC
        ' becomes ASC. Every other column is reset to gridHeaderNoSort, keeping textalignright
        ' where present.
        For i As Integer = 1 To outstandingGrd.Columns.Count - 1
            If outstandingGrd.Columns(i).SortExpression = "" Then
                Continue For
            End If
            If e.SortExpression = outstandingGrd.Columns(i).SortExpression Then
                If outstandingGrd.Columns(i).HeaderStyle.CssClass.ToString.Contains("gridHeaderNoSort") Then
                    outstandingGrd.Columns(i).HeaderStyle.CssClass = outstandingGrd.Columns(i).HeaderStyle.CssClass.Replace("gridHeaderNoSort", "gridHeaderSortDESC")
                    lastSortOrder = i & "|gridHeaderSortDESC"
                    ViewState("sortBy") = e.SortExpression.ToString + " DESC"
                ElseIf outstandingGrd.Columns(i).HeaderStyle.CssClass.ToString.Contains("gridHeaderSortASC") Then
                    outstandingGrd.Columns(i).HeaderStyle.CssClass = outstandingGrd.Columns(i).HeaderStyle.CssClass.Replace("gridHeaderSortASC", "gridHeaderSortDESC")
                    lastSortOrder = i & "|gridHeaderSortDESC"
                    ViewState("sortBy") = e.SortExpression.ToString + " DESC"
                ElseIf outstandingGrd.Columns(i).HeaderStyle.CssClass.ToString.Contains("gridHeaderSortDESC") Then
                    outstandingGrd.Columns(i).HeaderStyle.CssClass = outstandingGrd.Columns(i).HeaderStyle.CssClass.Replace("gridHeaderSortDESC", "gridHeaderSortASC")
                    lastSortOrder = i & "|gridHeaderSortASC"
                    ViewState("sortBy") = e.SortExpression.ToString + " ASC"
                ElseIf outstandingGrd.Columns(i).HeaderStyle.CssClass.ToString.Contains("textalignright") Then
                    outstandingGrd.Columns(i).HeaderStyle.CssClass = "textalignright" & " gridHeaderNoSort"
                Else
                    outstandingGrd.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            Else
                If outstandingGrd.Columns(i).HeaderStyle.CssClass.ToString.Contains("textalignright") Then
                    outstandingGrd.Columns(i).HeaderStyle.CssClass = "textalignright" & " gridHeaderNoSort"
                Else
                    outstandingGrd.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            End If
        Next
        ' Saved per user as "column|headerClass|sortBy". For example, a first click on column 4
        ' with sort expression X stores "4|gridHeaderSortDESC|X DESC". fp_getGridSortOrder splits
        ' it on "|" into those three parts.
        strSortAndOrder = "BillingOutstandingSortOrder|" & Session("gs_user_Id").ToString()
        gf_WriteSettings("", strSortAndOrder, lastSortOrder & "|" & ViewState("sortBy"))

        'Sorting data 
        Dim listSortTable As DataTable = TryCast(outstandingGrd.DataSource, DataTable)

        ' The DataSource is only a DataTable after fillGrid has bound a result during this
        ' request; otherwise nothing is re-sorted.
        If listSortTable Is Nothing Then
            Return
        End If
        Dim temp As DataTable = listSortTable
        If Not temp Is Nothing Then
            Dim dv As New DataView(temp)
            dv.Sort = ViewState("sortBy")

            outstandingGrd.DataSource = dv.ToTable
            outstandingGrd.DataBind()
        End If

    End Sub

    ''' <summary>
    ''' Adds tooltips, shortens long cell text and wires the per-row payment button according to
    ''' billing permissions. Any exception is ignored, so a failure on one row does not stop
    ''' binding.
    ''' </summary>
    Protected Sub outstandingGrd_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles outstandingGrd.RowDataBound
        Try
            ''Adding sort tooltip
            If e.Row.RowType = DataControlRowType.Header Then
                For i As Integer = 0 To outstandingGrd.Columns.Count - 1
                    If (Not String.IsNullOrEmpty(outstandingGrd.Columns(i).HeaderText)) Then
                        e.Row.Cells(i).ToolTip = "Sort by " + outstandingGrd.Columns(i).HeaderText
                    End If
                Next
            End If

            ' Each data cell's tooltip is set before the truncation below, so it keeps the full
            ' text.
            If e.Row.RowType = DataControlRowType.DataRow Then
                For i As Integer = 0 To outstandingGrd.Columns.Count - 1
                    e.Row.Cells(i).ToolTip = e.Row.Cells(i).Text
                Next
            End If

            ''''''''''''' For row datarow - Create Transaction '''''''''''''''''
            If e.Row.RowType = DataControlRowType.DataRow Then
                If e.Row.Cells(3).Text.ToUpper = "MULTIPLE OF DSE/DPE" Then
                    e.Row.Cells(3).Text = "DSE/DPE"
                ElseIf e.Row.Cells(3).Text.ToUpper = "PERCENT OF CONSTRUCTION" Then
                    e.Row.Cells(3).Text = "POC"
                End If

                ' Text longer than 18 characters is cut to 15 plus "...". For example, 20
                ' characters becomes 18, while text of 16 to 18 characters is kept whole.
                If e.Row.Cells(5).Text.Length > 18 Then
                    e.Row.Cells(5).Text = e.Row.Cells(5).Text.Substring(0, 15) + "..."
                End If
                If e.Row.Cells(6).Text.Length > 18 Then
                    e.Row.Cells(6).Text = e.Row.Cells(6).Text.Substring(0, 15) + "..."
                End If

                If Session("BillingSec") IsNot Nothing Then
                    ' Position 3 of the billing security string allows creating a transaction.
                    ' Cell 0 supplies the project ID for the popup URL, and Exit Sub skips the
                    ' denial handler set below.
                    If Session("BillingSec")(3) = "1" Then
                        DirectCast(e.Row.FindControl("cmd_MakePayments"), Web.UI.WebControls.Image).Attributes.Add("onclick", "window.open('TransactionDetail.aspx?ProjectID=" + e.Row.Cells(0).Text + "&TransID=New" + "','TransactionDetail','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=765,width=965,left=150,top=40');")
                        Exit Sub
                    End If
                End If
                DirectCast(e.Row.FindControl("cmd_MakePayments"), Web.UI.WebControls.Image).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Create Transaction', 'Billing & Payments');return false;")
            End If

        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Filters All DDL and Changed Events"

    ''' <summary>
    ''' This and the handlers below rebind after the value changes; the fillGrid call in Page_Load
    ''' ran before these change events fired.
    ''' </summary>
    Protected Sub ddlprojects_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlprojects.SelectedIndexChanged
        fillGrid()
    End Sub

    Protected Sub ddlclients_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlclients.SelectedIndexChanged
        fillGrid()
    End Sub

    Protected Sub ddlprincipal_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlprincipal.SelectedIndexChanged
        fillGrid()
    End Sub

    Protected Sub ddlaging_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlaging.SelectedIndexChanged
        fillGrid()
    End Sub

    Protected Sub startTxt_TextChanged(sender As Object, e As EventArgs) Handles startTxt.TextChanged
        fillGrid()
    End Sub

    Protected Sub toTxt_TextChanged(sender As Object, e As EventArgs) Handles toTxt.TextChanged
        fillGrid()
    End Sub

    Protected Sub ddlinvmethod_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlinvmethod.SelectedIndexChanged
        fillGrid()
    End Sub

    ''' <summary>
    ''' Fills the principal, client and project dropdowns. Each lists only values found on this
    ''' session client's invoices where flag_fully_paid is null or 0, with single quotes doubled in
    ''' the client ID. A blank row with Guid.Empty is inserted at index 0 as the no-filter choice.
    ''' </summary>
    Private Sub fpFillFilters()

        ''Fill Principal Dropdown 
        Dim strSQL As String = " SELECT DISTINCT C.contact_name, I.principle_id " _
                              & "FROM invoice I " _
                              & "INNER JOIN user_table U ON I.principle_id = U.user_id " _
                              & " INNER JOIN contact C ON U.contact_id = C.contact_id " _
                              & "WHERE I.ol_client_id = '" & Session("gs_ol_client").ToString.Replace("'", "''") & "' AND (I.flag_fully_paid IS NULL OR I.flag_fully_paid = 0) " _
                              & " ORDER BY C.contact_name ASC"
        Dim role_dta As DataTable
        Dim row As DataRow
        role_dta = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)
        row = role_dta.NewRow
        ' row(0) and row(1) follow the SELECT column order: display text, then ID.
        row(0) = ""
        row(1) = Guid.Empty
        role_dta.Rows.InsertAt(row, 0)
        ddlprincipal.DataSource = role_dta
        ddlprincipal.DataTextField = "contact_name"
        ddlprincipal.DataValueField = "principle_id"
        ddlprincipal.DataBind()
        role_dta.Dispose()

        strSQL = " SELECT DISTINCT C.contact_name, I.contact_id " _
                              & "FROM invoice I " _
                              & "INNER JOIN contact C ON I.contact_id = C.contact_id  " _
                              & "WHERE I.ol_client_id = '" & Session("gs_ol_client").ToString.Replace("'", "''") & "' AND (I.flag_fully_paid IS NULL OR I.flag_fully_paid = 0) " _
                              & " ORDER BY C.contact_name ASC "

        role_dta = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)
        row = role_dta.NewRow
        row(0) = ""
        row(1) = Guid.Empty
        role_dta.Rows.InsertAt(row, 0)
        ddlclients.DataSource = role_dta
        ddlclients.DataTextField = "contact_name"
        ddlclients.DataValueField = "contact_id"
        ddlclients.DataBind()
        role_dta.Dispose()

        'Fill project Dropdown

        strSQL = "SELECT DISTINCT P.project_number + ' : ' + P.project_name as projectNameFull, " _
                    & " I.project_id " _
                    & "FROM invoice I " _
                    & "INNER JOIN project  P ON I.project_id = P.project_id " _
                    & "WHERE I.ol_client_id = '" & Session("gs_ol_client").ToString.Replace("'", "''") & "' " _
                    & " AND  (I.flag_fully_paid IS NULL OR I.flag_fully_paid = 0) " _
                    & "ORDER BY projectNameFull ASC "

        role_dta = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)
        row = role_dta.NewRow
        row(0) = ""
        row(1) = Guid.Empty
        role_dta.Rows.InsertAt(row, 0)
        ddlprojects.DataSource = role_dta
        ddlprojects.DataTextField = "projectNameFull"
        ddlprojects.DataValueField = "project_id"
        ddlprojects.DataBind()
        role_dta.Dispose()

    End Sub

#End Region

#Region "Billing Outstanding Click"

    ''' <summary>
    ''' Runs the invoice search with the "invoice" relation preloaded and stores the currently bound
    ''' grid table in Search.SearchedDataTable. It then sends the parent window to the invoice list,
    ''' naming this page as the return page.
    ''' </summary>
    Protected Sub lnkList_Click(sender As Object, e As EventArgs) Handles lnkList.Click
        ''Put Relations here to save overhead of Relation computation in Search functionality

        Dim mySearchObject As New Search()
        mySearchObject.ListOfRelation.Add("invoice")

        mySearchObject.SearchResultSet(Me, InvoiceList.gs_SQL, "Invoice", InvoiceList.gs_JoinClaus, String.Empty, "", "", "")
        ''save the data table so that next screen can either display it or if user does not alter data , just redisplay it 
        Search.SearchedDataTable = outstandingGrd.DataSource
        ScriptManager.RegisterStartupScript(Me, Me.GetType, "cls", "javascript: parent.window.location = '../ListForms/InvoiceList.aspx?Page=Billing&requestFromSearch=true&ReturnPage=Billing_Outstanding';", True)

    End Sub

    ''' <summary>
    ''' One handler serves both clear buttons; the sender's ID decides which date box is emptied
    ''' before the grid is rebound.
    ''' </summary>
    Protected Sub cmdcleardate_Click(sender As Object, e As ImageClickEventArgs) Handles cmdclearfromdate.Click, cmdcleartodate.Click
        Try
            If DirectCast(sender, ImageButton).ID = "cmdclearfromdate" Then
                startTxt.Text = ""
            ElseIf DirectCast(sender, ImageButton).ID = "cmdcleartodate" Then
                toTxt.Text = ""
            End If
            fillGrid()
        Catch ex As Exception

        End Try
    End Sub


#End Region

#Region "Prerender, Post Create, Validation"

    ''' <summary>
    ''' Date and two-digit number formatting is applied just before rendering, after gf_RemoveFormat
    ''' in Page_Load and the fillGrid calls have used the date text.
    ''' </summary>
    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        gf_ApplyFormat(AOCulture.Format.DateSystem, startTxt, toTxt)
        gf_ApplyFormat(AOCulture.Format.Number2Digits, lblBalanceDue, lblInvTotals, lblTotalPaid)
    End Sub

    ''' <summary>
    ''' Restores the user's saved sort from the "column|headerClass|sortBy" setting, or
    ''' "invoice_date ASC" when none exists. A malformed value or out-of-range column index is
    ''' swallowed, leaving the sort and headers as they were.
    ''' </summary>
    Private Sub fp_getGridSortOrder()

        Try
            Dim user_setting As String = ""
            Dim strSortAndOrder As String = "BillingOutstandingSortOrder|" + Session("gs_user_Id")
            Dim temp As String = gf_GetSettings(user_setting, strSortAndOrder, "", "String")
            Dim cellnum As Integer
            If temp = "" Then
                ViewState("sortBy") = "invoice_date ASC"
            Else
                ViewState("sortBy") = temp.Split("|")(2)
                cellnum = CInt(temp.Split("|")(0))
                ' A right-aligned header keeps its textalignright class alongside the restored
                ' sort class.
                If outstandingGrd.Columns(cellnum).HeaderStyle.CssClass.ToString.Contains("textalignright") Then
                    outstandingGrd.Columns(cellnum).HeaderStyle.CssClass = "textalignright " + temp.Split("|")(1)
                Else
                    outstandingGrd.Columns(cellnum).HeaderStyle.CssClass = temp.Split("|")(1)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' fillGrid reads the new page size from this dropdown.
    ''' </summary>
    Protected Sub ddlrowsno_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlrowsno.SelectedIndexChanged
        fillGrid()
    End Sub

#End Region

End Class
