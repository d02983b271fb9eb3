Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class Billing_Drafts
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on every request. A stale session stops the request. A first load reads permissions,
    ''' the saved sort and the filter lists before binding the grid. A postback reacts here only to
    ''' the two script-raised sources "generateInvoice" and "delAll"; other postbacks go to their
    ''' control event handlers.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'ensure this page belongs to the current user instance; if not, redirect to default page
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        ' These hidden fields are registered on every request, postbacks included, so client
        ' script can always read them.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        ''If page is loaded for the first time
        If Not IsPostBack Then

            ' The security value is fetched once per session and cached there; later loads reuse
            ' it.
            If Session("ProjectSec") Is Nothing Then
                Session("ProjectSec") = Security.gf_getSecurity(Security.SecModules.Projects)
            End If
            ' Only positions 77 and 79 of the cached security value are checked. A "0" there sets
            ' the matching hidden field to "0" for client script; any other value leaves the field
            ' as the markup sets it.
            If Session("ProjectSec")(77) = "0" Then
                hdnPrintFinalizeInvoice.Value = "0"
            End If

            If Session("ProjectSec")(79) = "0" Then
                hdnViewInv.Value = "0"
            End If
            ' Order matters here: fillGrid reads ViewState("sortBy") and the filter dropdowns, so
            ' both must be set first.
            fp_getGridSortOrder()
            fpFillFilters()
            ''Get Drafts Invoices and fill the grid
            fillGrid()
        Else
            ' Postbacks raised from client script carry their source in the standard event target
            ' parameter and their data in the event argument.
            Dim post_event_source_id As String = Me.Page.Request.Params.Get(postEventSourceID)
            If post_event_source_id = "generateInvoice" Then
                Invoice.gf_PreviewInvoice(Me.Page.Request.Params.Get(postEventArgumentID))
                ' gf_PreviewInvoice can set AbortTemplateLoad. When it is set, the flag is reset
                ' and the report window is not opened for this preview.
                If Session("AbortTemplateLoad") = True Then
                    Session("AbortTemplateLoad") = False
                Else
                    Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ProjectOptions), "MyWin", "<script language=Javascript>window.open('../ReportCenter/Reportview.aspx?SessionName=""','Test','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
                End If
            ElseIf post_event_source_id = "delAll" Then
                ' Deletes every checked row, then rebinds.
                draftsGrd_RowCommand()
            End If

        End If
        ' This is paired with gf_ApplyFormat in PreRender. Handlers that run between Load and
        ' PreRender, including fillGrid's date parsing, see startTxt and toTxt as gf_RemoveFormat
        ' leaves them. The display format is put back just before rendering.
        AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)
        AOCulture.gf_RemoveFormat(AOCulture.Format.Number, startTxt, toTxt)

        ' The page view is recorded only on the first load, not on postbacks.
        If Not Page.IsPostBack Then
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.BillingPayments, "Drafts", "")
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the current filter controls and ViewState("sortBy"). Handlers that
    ''' change data, filters, paging or sort call it, since the grid's rows are rebuilt from a fresh
    ''' query each time.
    ''' </summary>
    Private Sub fillGrid()
        Try

            ' Each id stays Nothing when its dropdown is blank or holds Guid.Empty, which is the
            ' value of the blank first row added by fpFillFilters. Nothing is passed on as "no
            ' filter".
            Dim projectId As Nullable(Of Guid)
            Dim clientId As Nullable(Of Guid)
            Dim principalId As Nullable(Of Guid)
            Dim strQueryFilter As String

            If Not String.IsNullOrEmpty(ddlprojects.SelectedValue) AndAlso Guid.Parse(ddlprojects.SelectedValue) <> Guid.Empty Then
                projectId = New Guid(ddlprojects.SelectedValue)
            End If

            If Not String.IsNullOrEmpty(ddlclients.SelectedValue) AndAlso Guid.Parse(ddlclients.SelectedValue) <> Guid.Empty Then
                clientId = New Guid(ddlclients.SelectedValue)
            End If

            If Not String.IsNullOrEmpty(ddlprincipal.SelectedValue) AndAlso Guid.Parse(ddlprincipal.SelectedValue) <> Guid.Empty Then
                principalId = New Guid(ddlprincipal.SelectedValue)
            End If

            Dim strFromDate As DateTime = Nothing
            Dim strToDate As DateTime = Nothing
            ' A blank or unparsable start date sets the lower bound to 200 years before now.
            If Not String.IsNullOrEmpty(startTxt.Text) Then
                If Not DateTime.TryParse(AOCulture.gf_ConvertToSystemDate(startTxt.Text), strFromDate) Then
                    strFromDate = DateTime.Now.AddYears(-200)
                End If
            Else
                strFromDate = DateTime.Now.AddYears(-200)
            End If

            'if toDate is not defined default to 100 years from now
            If Not String.IsNullOrEmpty(toTxt.Text) Then
                ' An unparsable end date becomes DateTime.MaxValue minus 500 years, that is 31
                ' December 9499. A blank end date becomes 100 years from now.
                If Not DateTime.TryParse(AOCulture.gf_ConvertToSystemDate(toTxt.Text), strToDate) Then
                    ''get an invalid date value
                    strToDate = DateTime.MaxValue.AddYears(-500)
                End If
            Else
                strToDate = DateTime.Now.AddYears(100)
            End If

            If Not String.IsNullOrEmpty(ddlinvmethod.SelectedValue) Then
                strQueryFilter = ddlinvmethod.SelectedValue
            Else
                strQueryFilter = String.Empty
            End If
            Dim dt As DataTable = Invoice.gf_GetBillingDraftInvoices(projectId, strFromDate, strToDate, clientId, principalId, strQueryFilter)

            ''Check if the result holds invoices
            If dt IsNot Nothing Then

                ' Create a DataView using the DataTable.
                Dim View As New System.Data.DataView(dt)
                ' Sorting happens in memory through a DataView, and ToTable hands the grid a new,
                ' already sorted DataTable. draftsGrd_Sorting later reads that table back through
                ' DataSource. For example, "invoice_date DESC" puts the newest invoice_date first.
                View.Sort = CType(ViewState("sortBy"), String)
                draftsGrd.DataSource = View.ToTable
                ' The count and total below cover every row of dt, not only the visible page.
                ' Compute returns DBNull on an empty table, so the total then shows as empty text.
                draftsGrd.DataBind()
                ''Number of unfinalized invoices
                lblNo.Text = dt.Rows.Count

                ''Total draft invoices amount
                lblTotals.Text = dt.Compute("Sum(invoice_amount)", "").ToString
            End If

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Despite the name, this is not a grid event handler; Page_Load calls it for the "delAll"
    ''' postback. Each row whose chkSelect box (in cell 7) is checked is deleted using the text of
    ''' cells 9 and 10. Only rows of the current page are in draftsGrd.Rows, so checked rows on
    ''' other pages are not reached.
    ''' </summary>
    Private Sub draftsGrd_RowCommand()

        For index As Integer = 0 To draftsGrd.Rows.Count() - 1

            Dim ChkBoxRows As CheckBox = CType(draftsGrd.Rows(index).Cells(7).FindControl("chkSelect"), CheckBox)

            If (ChkBoxRows.Checked = True) Then

                Invoice.deleteAnyInvoice(draftsGrd.Rows(index).Cells(9).Text.ToString(), draftsGrd.Rows(index).Cells(10).Text.ToString, True, True)
            End If
        Next

        Call fillGrid()

    End Sub
    ''' <summary>
    ''' Sets tooltips and shortens long cell text for display only; the bound data is not changed.
    ''' </summary>
    Protected Sub draftsGrd_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles draftsGrd.RowDataBound
        ''Assign tooltips
        Dim i As Integer

        If e.Row.RowType = DataControlRowType.Header Then
            ' Header tooltips cover every column except the last two.
            For i = 0 To draftsGrd.Columns.Count - 3
                e.Row.Cells(i).ToolTip = "Sort by " & draftsGrd.Columns(i).HeaderText
            Next
        End If
        '' Tooltips is main grid cells if text is too long
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' Data-row tooltips are taken before the text is abbreviated or cut below, so they
            ' keep the full text.
            For i = 0 To draftsGrd.Columns.Count - 1
                e.Row.Cells(i).ToolTip = e.Row.Cells(i).Text
            Next

            ''prepare invoice typew in grid for user friendliness
            If e.Row.Cells(3).Text.ToUpper = "MULTIPLE OF DSE/DPE" Then
                ' Two long invoice types are replaced by short codes before the length limit is
                ' applied.
                e.Row.Cells(3).Text = "DSE/DPE"
            ElseIf e.Row.Cells(3).Text.ToUpper = "PERCENT OF CONSTRUCTION" Then
                e.Row.Cells(3).Text = "POC"
            End If

            ''Adjust the lenthg of description
            If e.Row.Cells(3).Text.Length > 15 Then
                ' Cell 3 keeps 15 characters and cells 4 to 6 keep 18, with "..." appended. A
                ' 20-character type becomes its first 15 characters plus "...", 18 in all. A value
                ' exactly at the limit is left whole.
                e.Row.Cells(3).Text = e.Row.Cells(3).Text.Substring(0, 15) + "..."
            End If
            If e.Row.Cells(4).Text.Length > 18 Then
                e.Row.Cells(4).Text = e.Row.Cells(4).Text.Substring(0, 18) + "..."
            End If
            If e.Row.Cells(5).Text.Length > 18 Then
                e.Row.Cells(5).Text = e.Row.Cells(5).Text.Substring(0, 18) + "..."
            End If
            If e.Row.Cells(6).Text.Length > 18 Then
                e.Row.Cells(6).Text = e.Row.Cells(6).Text.Substring(0, 18) + "..."
            End If
        End If

    End Sub
    ''' <summary>
    ''' PageIndex must be set before fillGrid rebinds, or the old page is shown again.
    ''' </summary>
    Protected Sub draftsGrd_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles draftsGrd.PageIndexChanging
        ''Change the page number and refilll the grid
        draftsGrd.PageIndex = e.NewPageIndex
        fillGrid()
    End Sub
    ''' <summary>
    ''' First toggles the direction from ViewState and rebinds. It then recomputes sortBy from the
    ''' header CSS classes, saves the choice as a user setting, and re-sorts the bound table with
    ''' the final sortBy.
    ''' </summary>
    Protected Sub draftsGrd_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles draftsGrd.Sorting

        'Sort the records based on column name; universal sort routine
        If ViewState("fs_LastSortField") = e.SortExpression.ToString Then
            ' Same column as last time: the direction flips. For example, clicking invoice_date
            ' twice gives "invoice_date DESC" then "invoice_date ASC".
            If ViewState("fs_LastSortOrder") = "ASC" Then 'set the sort order based on how the field was last sorted
                ViewState("sortBy") = e.SortExpression.ToString & " DESC"
                ViewState("fs_LastSortOrder") = "DESC"
            Else
                ViewState("sortBy") = e.SortExpression.ToString & " ASC"
                ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else 'sort in descending order as this is the first time the filed is being sorted
            ' A column sorted for the first time always starts descending.
            ViewState("sortBy") = e.SortExpression.ToString & " DESC"
            ViewState("fs_LastSortField") = e.SortExpression.ToString
            ViewState("fs_LastSortOrder") = "DESC"
        End If

        Call fillGrid()

        ' sortBy is reset to the bare expression. The loop below adds a direction only when the
        ' clicked column's header class names a sort state.
        ViewState("sortBy") = e.SortExpression

        Dim sortColumn As String
        Dim control_setting As String 'to be stored into user setting table
        'Change the sort arrow direqction
        For j As Integer = 1 To draftsGrd.Columns.Count - 1

            ' Column 0 and columns without a SortExpression are skipped. The clicked column's
            ' header class moves NoSort to DESC, ASC to DESC and DESC to ASC. Every other column
            ' is reset to NoSort, keeping "textalignright" where it had it.
            If draftsGrd.Columns(j).SortExpression = "" Then Continue For

            If e.SortExpression = draftsGrd.Columns(j).SortExpression Then  'sort expression is given in the column and this column is 

                If draftsGrd.Columns(j).HeaderStyle.CssClass.ToString.Contains("gridHeaderNoSort") Then

                    draftsGrd.Columns(j).HeaderStyle.CssClass = draftsGrd.Columns(j).HeaderStyle.CssClass.Replace("gridHeaderNoSort", "gridHeaderSortDESC")
                    '' adjust the code for getting the original style of  column
                    sortColumn = CStr(j) & "|" & "gridHeaderSortDESC"
                    ViewState("sortBy") = e.SortExpression.ToString & " DESC"

                ElseIf draftsGrd.Columns(j).HeaderStyle.CssClass.ToString.Contains("gridHeaderSortASC") Then

                    draftsGrd.Columns(j).HeaderStyle.CssClass = draftsGrd.Columns(j).HeaderStyle.CssClass.Replace("gridHeaderSortASC", "gridHeaderSortDESC")
                    sortColumn = CStr(j) & "|" & "gridHeaderSortDESC"

                    ViewState("sortBy") = e.SortExpression.ToString & " DESC"

                ElseIf draftsGrd.Columns(j).HeaderStyle.CssClass.ToString.Contains("gridHeaderSortDESC") Then

                    draftsGrd.Columns(j).HeaderStyle.CssClass = draftsGrd.Columns(j).HeaderStyle.CssClass.Replace("gridHeaderSortDESC", "gridHeaderSortASC")
                    sortColumn = CStr(j) & "|" & "gridHeaderSortASC"
                    ViewState("sortBy") = e.SortExpression.ToString & " ASC"

                    ''Restore the original style

                ElseIf draftsGrd.Columns(j).HeaderStyle.CssClass.ToString.Contains("textalignright") = True Then

                    draftsGrd.Columns(j).HeaderStyle.CssClass = "textalignright gridHeaderNoSort"

                Else

                    draftsGrd.Columns(j).HeaderStyle.CssClass = "gridHeaderNoSort"

                End If
            Else
                '' Restore the original style
                If draftsGrd.Columns(j).HeaderStyle.CssClass.ToString.Contains("textalignright") = True Then

                    draftsGrd.Columns(j).HeaderStyle.CssClass = "textalignright gridHeaderNoSort"

                Else

                    draftsGrd.Columns(j).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If

            End If
        Next

        ' The setting is stored as "column|class|sortBy", for example
        ' "3|gridHeaderSortDESC|invoice_date DESC". This is the layout fp_getGridSortOrder splits
        ' on "|".
        control_setting = "BillingDraftSortOrder|" & Session("gs_user_Id").ToString
        'Save sort options to db
        gf_WriteSettings("", control_setting, sortColumn & "|" & ViewState("sortBy"))

        ''If a row gets deleted, the grid is supposed to be refreshed before any deletion happens
        ''Then the datatable holding the grid table cannot be retrieved and cannot be used to sort grid elements
        ''Below is the solution;
        ''Convert the grid view to a dataview
        Dim sourceTable As DataTable = TryCast(draftsGrd.DataSource, DataTable)
        ' fillGrid leaves a DataTable in DataSource, so this normally re-sorts. If DataSource
        ' holds anything else, TryCast yields Nothing and the grid stays as fillGrid bound it.
        Dim dv As DataView = If(sourceTable Is Nothing, Nothing, New DataView(sourceTable))
        If dv Is Nothing Then
            Exit Sub
        End If
        Dim sortedTable As DataTable = dv.ToTable()
        If sortedTable IsNot Nothing Then
            '' Dataview sort can be applied to Datatables but not to Dataview
            Dim View As New System.Data.DataView(sortedTable)
            View.Sort = CType(ViewState("sortBy"), String)
            draftsGrd.DataSource = View.ToTable
            draftsGrd.DataBind()
        End If

    End Sub
    ''' <summary>
    ''' Binds the principal, client and project dropdowns from distinct values over draft invoices
    ''' (flag_draft = 1) of the session's ol_client. Each list gets a blank first row valued
    ''' Guid.Empty, which fillGrid reads as no filter.
    ''' </summary>
    Private Sub fpFillFilters()
        Dim s_SQL As String
        Dim dr_new As DataRow
        Dim dt_New As DataTable

        ''Get Principal distinct names
        s_SQL = " SELECT DISTINCT C.contact_name, I.principle_id" &
                " FROM invoice I INNER JOIN user_table U ON I.principle_id = U.user_id " &
                " INNER JOIN contact C ON U.contact_id = C.contact_id" &
                " WHERE I.ol_client_id = '" & Session("gs_ol_client").ToString().Replace("'", "''") & "' AND I.flag_draft = 1 " &
                " ORDER BY C.contact_name ASC"

        ' Single quotes in the session value are doubled, so the value stays inside the SQL string
        ' literal.
        dt_New = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), s_SQL)

        ''Add addition row containing an empty name and appropriate guid
        dr_new = dt_New.NewRow()
        ' Columns are set by position, 0 for the display text and 1 for the id, matching the
        ' SELECT order.
        dr_new(0) = ""
        dr_new(1) = Guid.Empty
        dt_New.Rows.InsertAt(dr_new, 0)

        ddlprincipal.DataSource = dt_New
        ddlprincipal.DataTextField = "contact_name"
        ddlprincipal.DataValueField = "principle_id"
        ddlprincipal.DataBind()
        ' The table is disposed only after DataBind has copied its rows into list items, so the
        ' dropdown keeps its entries.
        dt_New.Dispose()

        ''Get Client distinct names
        s_SQL = " SELECT DISTINCT C.contact_name, I.contact_id" &
                " FROM invoice I INNER JOIN contact C ON I.contact_id = C.contact_id " &
                " WHERE I.ol_client_id = '" & Session("gs_ol_client").ToString().Replace("'", "''") & "' AND I.flag_draft = 1 " &
                " ORDER BY C.contact_name ASC "

        dt_New = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), s_SQL)

        ''Add addition row containing an empty name and appropriate guid
        dr_new = dt_New.NewRow()
        dr_new(0) = ""
        dr_new(1) = Guid.Empty
        dt_New.Rows.InsertAt(dr_new, 0)


        ddlclients.DataSource = dt_New
        ddlclients.DataTextField = "contact_name"
        ddlclients.DataValueField = "contact_id"
        ddlclients.DataBind()

        dt_New.Dispose()

        ''Get Project distinct names
        s_SQL = "SELECT DISTINCT P.project_number + ' : ' + P.project_name as projectNameFull, " &
                " I.project_id" &
                " FROM invoice I INNER JOIN project  P ON I.project_id = P.project_id" &
                " WHERE I.ol_client_id = '" & Session("gs_ol_client").ToString().Replace("'", "''") & "' " &
                " AND  I.flag_draft = 1 " &
                " ORDER BY projectNameFull ASC "
        ' Project text joins number and name with " : ", and the list is ordered on that joined
        ' text.
        dt_New = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), s_SQL)

        ''Add addition row containing an empty name and appropriate guid
        dr_new = dt_New.NewRow()
        dr_new(0) = ""
        dr_new(1) = Guid.Empty
        dt_New.Rows.InsertAt(dr_new, 0)

        ddlprojects.DataSource = dt_New
        ddlprojects.DataTextField = "projectNameFull"
        ddlprojects.DataValueField = "project_id"
        ddlprojects.DataBind()

        dt_New.Dispose()

    End Sub
    ''' <summary>
    ''' One handler serves both date boxes and all four dropdowns: any filter change rebuilds the
    ''' grid.
    ''' </summary>
    Protected Sub toTxt_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles toTxt.TextChanged, ddlclients.SelectedIndexChanged, ddlprincipal.SelectedIndexChanged, ddlinvmethod.SelectedIndexChanged, ddlprojects.SelectedIndexChanged, startTxt.TextChanged
        fillGrid()
    End Sub

    Private Sub draftsGrd_RowDeleting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewDeleteEventArgs) Handles draftsGrd.RowDeleting
        ' Deletes the single row by the text of cells 9 and 10, then rebuilds the grid so the row
        ' disappears.
        Invoice.deleteAnyInvoice(draftsGrd.Rows(e.RowIndex).Cells(9).Text.ToString(), draftsGrd.Rows(e.RowIndex).Cells(10).Text.ToString, Session("gs_ol_client").ToString(), True)
        ''Refill the grid
        Call fillGrid()
    End Sub

    ''' <summary>
    ''' Shared by both clear buttons; the sender's ID picks which date box to empty. fillGrid then
    ''' uses its default bound for that side.
    ''' </summary>
    Protected Sub cmdcleardate_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdclearfromdate.Click, cmdcleartodate.Click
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

    ''' <summary>
    ''' Runs after all event handlers, so the formats apply to the final values, including the total
    ''' that fillGrid wrote to lblTotals.
    ''' </summary>
    Private Sub Billing_Drafts_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        AOCulture.gf_ApplyFormat(AOCulture.Format.Number, startTxt, toTxt)

        AOCulture.gf_ApplyFormat(AOCulture.Format.Currency, lblTotals)

    End Sub

    ''' <summary>
    ''' Loads every draft invoice of the session's ol_client and hands the table to the search list
    ''' through Search.currentTable and Search.SearchedDataTable. Client script then sends the
    ''' parent window to the invoice list page and closes this window.
    ''' </summary>
    Private Sub lnkList_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkList.Click
        Dim s_SearchPage As String = "../ListForms/InvoiceList.aspx?Page=Billing&requestFromSearch=true" &
            "&ReturnPage=Billing_Drafts"
        Dim dt_SearchedInvoices As New DataTable

        Dim s_SQL As String = InvoiceList.gs_SQL + " invoice " +
            InvoiceList.gs_JoinClaus + " WHERE invoice.flag_draft = 1" +
            " AND invoice.ol_client_id = '" & Session("gs_ol_client").ToString().Replace("'", "''") & "'"

        dt_SearchedInvoices = gf_GetDataTable2(Context.Session("cnGlobal"), s_SQL)

        If dt_SearchedInvoices IsNot Nothing Then
            Search.currentTable = "invoice"
            Search.SearchedDataTable = dt_SearchedInvoices
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "refresh", "javascript:window.parent.location='" & s_SearchPage & "'; window.close();", True)

        End If
    End Sub
    ''' <summary>
    ''' Finalizes each checked row on the current page by the text of cell 10. The grid is rebuilt
    ''' only if at least one row was finalized, so finalized invoices leave the draft list.
    ''' </summary>
    Private Sub btnFinalizeInvoice_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFinalizeInvoice.Click

        Dim myFlag As Boolean = False


        For index As Integer = 0 To draftsGrd.Rows.Count() - 1

            Dim ChkBoxRows As CheckBox = CType(draftsGrd.Rows(index).Cells(7).FindControl("chkSelect"), CheckBox)

            If ChkBoxRows.Checked = True Then
                Invoice.finalizeInvoice(draftsGrd.Rows(index).Cells(10).Text.ToString)
                myFlag = True

            End If
        Next

        If myFlag = True Then
            Call fillGrid()
        End If
    End Sub

    Private Sub lnkPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrint.Click
        Try
            Dim s_Selected_Invoices() As String
            Dim ChkBoxRows As CheckBox
            For index As Integer = 0 To draftsGrd.Rows.Count() - 1

                ' ReDim Preserve gives Rows.Count + 1 slots. A checked row stores its lblInvNo
                ' text at its own row index, and unchecked rows leave Nothing, so the array keeps
                ' row positions. For example, 3 rows with only row 1 checked gives a 4-slot array
                ' with a value in slot 1 only.
                ReDim Preserve s_Selected_Invoices(draftsGrd.Rows.Count)
                ChkBoxRows = CType(draftsGrd.Rows(index).Cells(7).FindControl("chkSelect"), CheckBox)

                If ChkBoxRows.Checked = True Then
                    s_Selected_Invoices(index) = CType(draftsGrd.Rows(index).FindControl("lblInvNo"), Label).Text
                End If
            Next
            Invoice.gf_BulkPreviewInvoice(s_Selected_Invoices)
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Finalizes each checked row by the text of cell 10, then previews them in bulk. The preview
    ''' uses each row's hdnAltInv value rather than lblInvNo, with the same slot-per-row array
    ''' layout as lnkPrint_Click.
    ''' </summary>
    Private Sub lnkPrintAndFinalize_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintAndFinalize.Click
        Dim ChkBoxRows As CheckBox
        Dim s_Selected_Invoices() As String
        Dim myFlag As Boolean = False
        Try
            For index As Integer = 0 To draftsGrd.Rows.Count() - 1

                ReDim Preserve s_Selected_Invoices(draftsGrd.Rows.Count)
                ChkBoxRows = CType(draftsGrd.Rows(index).Cells(7).FindControl("chkSelect"), CheckBox)

                If ChkBoxRows.Checked = True Then
                    Invoice.finalizeInvoice(draftsGrd.Rows(index).Cells(10).Text.ToString)
                    myFlag = True
                    s_Selected_Invoices(index) = CType(draftsGrd.Rows(index).FindControl("hdnAltInv"), HiddenField).Value
                End If
            Next

            Invoice.gf_BulkPreviewInvoice(s_Selected_Invoices)
            If myFlag = True Then
                Call fillGrid()
            End If
        Catch ex As Exception
            ' When an exception occurs, rows finalized before it are still refreshed out of the
            ' grid, and the alert tells the user not every selection went through.
            If myFlag = True Then
                Call fillGrid()
            End If
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "finalizeError", "alert('The selected invoices could not all be processed.');", True)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the sort saved by draftsGrd_Sorting for this user. Part 2 of the setting becomes
    ''' ViewState("sortBy"), and part 1 is the class put on the header of the column indexed by part
    ''' 0, keeping "textalignright" where present. For example, "3|gridHeaderSortDESC|invoice_date
    ''' DESC" sorts by invoice_date descending and marks column 3.
    ''' </summary>
    Private Sub fp_getGridSortOrder()
        Dim ls_sort_order As String
        Try


            Dim s_setting As String = ""
            ls_sort_order = gf_GetSettings(s_setting, "BillingDraftSortOrder|" + Session("gs_user_Id"),
                                           "", "String")

            If ls_sort_order = "" Then
                ViewState("sortBy") = "invoice_date ASC"
                ' No saved setting: "invoice_date ASC" is the default, and Exit Try skips the
                ' parsing below.
                Exit Try
            End If

            ViewState("sortBy") = ls_sort_order.Split("|")(2)

            Dim li_column As Integer = CInt(ls_sort_order.Split("|")(0))

            If draftsGrd.Columns.Item(li_column).HeaderStyle.CssClass.ToString.Contains("textalignright") = True Then

                draftsGrd.Columns.Item(li_column).HeaderStyle.CssClass = "textalignright " & ls_sort_order.Split("|")(1)
            Else

                draftsGrd.Columns.Item(li_column).HeaderStyle.CssClass = ls_sort_order.Split("|")(1)
            End If


        Catch ex As Exception

        End Try
    End Sub

End Class
