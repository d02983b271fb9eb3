' Lists billable projects in a paged, sortable grid, filters them in memory, and generates
' invoices for the rows the user marks. The project table is fetched once into
' Session("Billing_Projects"). fillGrid filters and sorts that cached table through a DataView,
' binds it, and records the listed project ids. fpFillFilters uses those ids to narrow the client,
' principal and party chief lists, and lnkList_Click uses them to open the project list. During
' binding, projectsGrd_RowDataBound adds to four Decimal fields, so they are zeroed before each
' DataBind and read after it. Each user's sort order is saved as a setting and restored by
' fp_getGridSortOrder before the first bind.
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Sql
Imports mrsl.Common.Web.UI

Partial Public Class Billing_Projects
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents Label3 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlinvmethod As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label5 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlProjectStatus As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label6 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlslipStatus As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlclients As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label4 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlleader As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlprincipal As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents startTxt As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdclearfromdate As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents toTxt As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdcleartodate As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents ddlrowsno As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lnkList As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents projectsGrd As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents lblPInvTotals As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblPinvoicedTodate As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblPTotalPaid As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblPBalanceDue As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblNoPro As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblInvTotals As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblinvoicedTodate As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblTotalPaid As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblBalanceDue As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtInvoiceDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents chkPreview As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents btnGenerateInvoice As Global.System.Web.UI.WebControls.Button
    Protected WithEvents hdnConfirm As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnCanCreateInv As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdninvoicedate As Global.System.Web.UI.WebControls.HiddenField

    ''' <summary>
    ''' Ids of the projects in the last filtered list, rebuilt by each fillGrid call; fpFillFilters
    ''' reloads it from Session rather than relying on this field.
    ''' </summary>
    Dim lst_PID As List(Of Guid)
    ''' <summary>
    ''' Running sums filled by projectsGrd_RowDataBound; a paged GridView binds only the current
    ''' page's rows, so they hold page totals, unlike the Compute sums in fillGrid.
    ''' </summary>
    Dim iINvTot, iPbal, iInvd, iPaid As Decimal

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' A Session("ID") that differs from the current session id means the session was lost or
        ' replaced; Response.End stops the request before any control or session value is used.
        If Session("ID") <> Session.SessionID Then
            Page.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' Registered on every request so the hidden fields are present after each postback as
        ' well.
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' Runs on postbacks too, so an emptied invoice date box is refilled with today's date.
        If txtInvoiceDate.Text = "" Then
            txtInvoiceDate.Text = AOCulture.gf_ApplyDateFormat(Date.Now.Date.ToShortDateString)
        End If
        If Not IsPostBack Then

            ' Dropping the cache on first load makes fillGrid refetch instead of reusing a table
            ' left by an earlier visit in the same session.
            Session("Billing_Projects") = Nothing

            ' The order matters: ViewState("sortBy") must be set before fillGrid sorts, and
            ' fpFillFilters reads the Session("lst_PID") that fillGrid has just written.
            fp_getGridSortOrder()
            fillGrid()
            fpFillFilters()

            ' The permission is looked up only on first load; the hidden field carries it through
            ' later postbacks.
            hdnCanCreateInv.Value = Security.gf_GetOneSecurity(Security.SecModules.BillingPayments, "create_invoice")

        End If

        AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)
        ' Paired with gf_ApplyFormat in Page_PreRender, which runs after the event handlers, so
        ' those handlers read the date boxes between the two calls.
        AOCulture.gf_RemoveFormat(AOCulture.Format.DateFormat, startTxt, toTxt, txtInvoiceDate)

        If Not IsPostBack Then
            ' Recorded once per visit, not on every postback.
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.BillingPayments, "projectsTab", "")
        End If

    End Sub

    ''' <summary>
    ''' Sets header tooltips, then for each data row sets tooltips, shortens long text, abbreviates
    ''' the invoice method, may disable the selection checkbox, and adds the row's amounts to the
    ''' page totals.
    ''' </summary>
    Protected Sub projectsGrd_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles projectsGrd.RowDataBound

        Dim chkst As CheckBox
        If e.Row.RowType = DataControlRowType.Header Then

            'Display non-auto generated column name instead of Database column name
            For ictr As Integer = 0 To e.Row.Cells.Count - 1
                ' Assumes the header row has one cell per grid column, because the cell index is
                ' used to look up the column.
                e.Row.Cells(ictr).ToolTip = "Sort by " & projectsGrd.Columns(ictr).HeaderText
            Next

        End If

        If e.Row.RowType = DataControlRowType.DataRow Then
            ' Tooltips are taken before truncation below, so they keep the full text.
            For ictr As Integer = 0 To projectsGrd.Columns.Count - 1
                ' A GridView renders an empty bound cell as "&nbsp;", so that text is not used as
                ' a tooltip.
                If e.Row.Cells(ictr).Text <> "&nbsp;" Then
                    e.Row.Cells(ictr).ToolTip = e.Row.Cells(ictr).Text
                End If
            Next

            ' Cells 1 to 3 are cut to 20 characters plus "...": a 25-character name becomes 23
            ' characters.
            If e.Row.Cells(1).Text.Length > 20 Then
                e.Row.Cells(1).Text = e.Row.Cells(1).Text.Substring(0, 20) & "..."
            End If
            If e.Row.Cells(2).Text.Length > 20 Then
                e.Row.Cells(2).Text = e.Row.Cells(2).Text.Substring(0, 20) & "..."
            End If
            If e.Row.Cells(3).Text.Length > 20 Then
                e.Row.Cells(3).Text = e.Row.Cells(3).Text.Substring(0, 20) & "..."
            End If

            ' Compared in upper case, so any casing of these three method names is shortened;
            ' other values are left as they are.
            If e.Row.Cells(9).Text.ToUpper = "STIPULATED SUM" Then
                e.Row.Cells(9).Text = "Stipulated"
            ElseIf e.Row.Cells(9).Text.ToUpper = "PERCENT OF CONSTRUCTION" Then
                e.Row.Cells(9).Text = "POC"
            ElseIf e.Row.Cells(9).Text.ToUpper = "MULTIPLE OF DSE/DPE" Then
                e.Row.Cells(9).Text = "DSE/DPE"
            End If

            ' A row whose cell 13 reads "1" cannot be selected, because its chkSelect checkbox is
            ' disabled.
            If e.Row.Cells(13).Text.ToString = "1" Then
                chkst = e.Row.Cells(7).FindControl("chkSelect")
                chkst.Enabled = False
            End If
            ' The formatted currency text of each label is converted back to Decimal before
            ' adding: rows showing 100.00 and 50.50 add 150.50.
            iPbal = iPbal + AOCulture.gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(DirectCast(e.Row.FindControl("lblTotalPaidAmt"), Label).Text)
            iINvTot += +AOCulture.gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(DirectCast(e.Row.FindControl("lblLastInvAmt"), Label).Text)
            iInvd += AOCulture.gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(DirectCast(e.Row.FindControl("lblTotalInvAmt"), Label).Text)
            iPaid += AOCulture.gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(DirectCast(e.Row.FindControl("lblPaidAmt"), Label).Text)

            chkst = Nothing

        End If

    End Sub

    Protected Sub projectsGrd_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles projectsGrd.PageIndexChanging
        ' fillGrid filters the cached table again, so changing page does not query the database
        ' unless the cache was cleared.
        projectsGrd.PageIndex = e.NewPageIndex
        fillGrid()
    End Sub

    ''' <summary>
    ''' Rebinds, then rotates the clicked column's header class (NoSort to DESC, ASC to DESC, DESC
    ''' to ASC) and resets every other sortable column to NoSort. It then saves the choice per user
    ''' and rebinds once more with the new ViewState("sortBy").
    ''' </summary>
    Protected Sub projectsGrd_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles projectsGrd.Sorting
        'Re-bind a sorted dataview to the GridView if its data source is a DataView

        fillGrid()
        ' Finds the sort expression for the clicked column and add the asc or desc identifier to the view state

        If Me.ViewState("fs_LastSortField") = e.SortExpression.ToString Then
            ' Clicking the same field again flips the stored direction; clicking a new field
            ' starts at DESC.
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

        ' The bare expression stays as the sort only when the clicked column's class holds no sort
        ' state; the branches below append the direction taken from the header class.
        Me.ViewState("sortBy") = e.SortExpression
        Dim actsort As String

        ' Starts at 1, so column 0 never takes part in sorting; columns without a SortExpression
        ' are skipped.
        For ictr As Integer = 1 To projectsGrd.Columns.Count - 1

            If projectsGrd.Columns(ictr).SortExpression = "" Then
                Continue For
            End If

            If e.SortExpression = projectsGrd.Columns(ictr).SortExpression Then
                If projectsGrd.Columns(ictr).HeaderStyle.CssClass.ToString.Contains("gridHeaderNoSort") = True Then
                    projectsGrd.Columns(ictr).HeaderStyle.CssClass = projectsGrd.Columns(ictr).HeaderStyle.CssClass.Replace("gridHeaderNoSort", "gridHeaderSortDESC")
                    ' actsort is "column index|header class", and it is saved together with the
                    ' sort below.
                    actsort = ictr.ToString & "|gridHeaderSortDESC"

                    Me.ViewState("sortBy") = e.SortExpression.ToString & " DESC"

                ElseIf projectsGrd.Columns(ictr).HeaderStyle.CssClass.ToString.Contains("gridHeaderSortASC") = True Then
                    projectsGrd.Columns(ictr).HeaderStyle.CssClass = projectsGrd.Columns(ictr).HeaderStyle.CssClass.Replace("gridHeaderSortASC", "gridHeaderSortDESC")
                    actsort = ictr.ToString & "|gridHeaderSortDESC"

                    Me.ViewState("sortBy") = e.SortExpression.ToString & " DESC"

                ElseIf projectsGrd.Columns(ictr).HeaderStyle.CssClass.ToString.Contains("gridHeaderSortDESC") = True Then
                    projectsGrd.Columns(ictr).HeaderStyle.CssClass = projectsGrd.Columns(ictr).HeaderStyle.CssClass.Replace("gridHeaderSortDESC", "gridHeaderSortASC")
                    actsort = ictr.ToString & "|gridHeaderSortASC"
                    Me.ViewState("sortBy") = e.SortExpression.ToString & " ASC"

                ElseIf projectsGrd.Columns(ictr).HeaderStyle.CssClass.ToString.Contains("textalignright") = True Then

                    ' A clicked column with no sort class is reset to NoSort, keeping its right
                    ' alignment class; ViewState("sortBy") then stays the bare expression.
                    projectsGrd.Columns(ictr).HeaderStyle.CssClass = "textalignright gridHeaderNoSort"

                Else
                    projectsGrd.Columns(ictr).HeaderStyle.CssClass = "gridHeaderNoSort"

                End If
            Else

                If projectsGrd.Columns(ictr).HeaderStyle.CssClass.ToString.Contains("textalignright") = True Then
                    projectsGrd.Columns(ictr).HeaderStyle.CssClass = "textalignright gridHeaderNoSort"

                Else
                    projectsGrd.Columns(ictr).HeaderStyle.CssClass = "gridHeaderNoSort"

                End If
            End If
        Next

        'Save sort settings to database
        Dim stVar As String = "BillingProjectSortOrder|" & Session("gs_user_Id").ToString
        ' Stored as three "|"-separated parts, e.g. "3|gridHeaderSortASC|contact_name ASC", which
        ' fp_getGridSortOrder splits back into index, class and sort.
        Dim sVal As String = actsort & "|" & Me.ViewState("sortBy")
        gf_WriteSettings("", stVar, sVal)

        ' The grid's source is the table fillGrid bound; it is re-sorted by the sort saved above.
        Dim sourceTable As DataTable = TryCast(projectsGrd.DataSource, DataTable)
        ' DataSource is not kept across postbacks; it holds a table here only because fillGrid
        ' bound one at the start of this handler.
        Dim dataView As DataView = If(sourceTable Is Nothing, Nothing, New DataView(sourceTable))
        If dataView Is Nothing Then Return

        Dim dt As DataTable = dataView.ToTable


        If Not dt Is Nothing Then

            ' The page totals restart at zero because RowDataBound adds to them again during the
            ' DataBind below.
            iINvTot = 0
            iPbal = 0
            iInvd = 0
            iPaid = 0
            Dim dv As New System.Data.DataView(dt)
            ' fillGrid sorted with the previous ViewState("sortBy"); this rebind applies the sort
            ' chosen above.
            dv.Sort = Me.ViewState("sortBy")

            projectsGrd.DataSource = dv.ToTable
            projectsGrd.DataBind()
            ' Only the page totals change here; the all-rows totals set by fillGrid are unaffected
            ' by order.
            lblPInvTotals.Text = iINvTot
            lblPBalanceDue.Text = iPbal

            lblPinvoicedTodate.Text = iInvd
            lblPTotalPaid.Text = iPaid
        End If


    End Sub
    ''' <summary>
    ''' Binds the billable projects (kept in Session("Billing_Projects") until invoices are generated)
    ''' that pass the filters: project status, a slip count column named by the slip status (hold,
    ''' Unbilled, UnApproved, incomplete), client, party chief, principal, invoice method, and slips
    ''' dated within the from/to dates. Keeps the listed project ids for the filter lists and "List".
    ''' </summary>
    Private Sub fillGrid()
        Try
            ' The page size comes from the rows dropdown on every bind, so a new choice applies at
            ' the next fillGrid call.
            projectsGrd.PageSize = CInt(ddlrowsno.SelectedValue)
            ' The fetch passes only the project status and invoice method. The other filters run
            ' in memory on the cached table, which is reused until something sets the session
            ' entry to Nothing.
            Dim dt As DataTable = TryCast(Session("Billing_Projects"), DataTable)
            If dt Is Nothing Then
                dt = Invoice.gf_GetBillingProjects(ddlProjectStatus.SelectedValue, 0, Nothing, Nothing, Nothing, Nothing, ddlinvmethod.SelectedValue)
                Session("Billing_Projects") = dt
            End If
            Dim filter As New List(Of String)
            ' The filter is skipped for an empty value or "ALL" in any case. Quotes are doubled
            ' for the DataView literal: O'Neil becomes 'O''Neil'.
            If ddlProjectStatus.SelectedValue <> "" AndAlso ddlProjectStatus.SelectedValue.ToUpper <> "ALL" Then filter.Add("status = '" & ddlProjectStatus.SelectedValue.Replace("'", "''") & "'")
            ' The slip status value names a count column and is used only if the table has that
            ' column; "hold" adds "[hold] > 0".
            If ddlslipStatus.SelectedValue <> "" AndAlso dt.Columns.Contains(ddlslipStatus.SelectedValue) Then filter.Add("[" & ddlslipStatus.SelectedValue & "] > 0")
            If ddlinvmethod.SelectedValue <> "" Then filter.Add("invoice_method = '" & ddlinvmethod.SelectedValue.Replace("'", "''") & "'")
            ' Each dropdown is paired with the column it filters. A value that is not a Guid, or
            ' is Guid.Empty, adds no filter; the blank first item added by fpFillFilters is
            ' Guid.Empty.
            For Each ddl As KeyValuePair(Of String, DropDownList) In {New KeyValuePair(Of String, DropDownList)("contact_id", ddlclients),
                                                                     New KeyValuePair(Of String, DropDownList)("project_leader_id", ddlleader),
                                                                     New KeyValuePair(Of String, DropDownList)("principle_id", ddlprincipal)}
                Dim id As Guid
                If Guid.TryParse(ddl.Value.SelectedValue, id) AndAlso id <> Guid.Empty Then filter.Add(ddl.Key & " = '" & id.ToString & "'")
            Next
            Dim dDate As Date
            ' A project passes when its slip dates overlap the window. From 03/01 to 03/31 keeps a
            ' project with slips from 02/10 to 03/05, because its latest slip is on or after the
            ' start and its earliest is on or before the end. Dates that fail to parse add no
            ' filter.
            If startTxt.Text <> "" AndAlso Date.TryParse(AOCulture.gf_ConvertToSystemDate(startTxt.Text), dDate) Then filter.Add("max_slip_date >= #" & dDate.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) & "#")
            If toTxt.Text <> "" AndAlso Date.TryParse(AOCulture.gf_ConvertToSystemDate(toTxt.Text), dDate) Then filter.Add("min_slip_date <= #" & dDate.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) & "#")
            ' An empty filter list joins to "", which keeps every current row; a missing sort
            ' becomes "", which keeps table order.
            Dim dv As New DataView(dt, String.Join(" AND ", filter), Convert.ToString(ViewState("sortBy")), DataViewRowState.CurrentRows)
            Dim listed As DataTable = dv.ToTable
            ' Every listed row's PROJID must parse as a Guid, or the exception below skips the
            ' bind.
            lst_PID = (From r In listed.AsEnumerable() Select New Guid(r("PROJID").ToString)).ToList()
            ' Session feeds fpFillFilters, and ViewState feeds lnkList_Click on a later postback.
            Session("lst_PID") = lst_PID
            ViewState("lst_PID") = lst_PID

            iINvTot = 0 : iPbal = 0 : iInvd = 0 : iPaid = 0
            projectsGrd.DataSource = listed
            projectsGrd.DataBind()
            lblPInvTotals.Text = iINvTot
            lblPBalanceDue.Text = iPbal
            lblPinvoicedTodate.Text = iInvd
            lblPTotalPaid.Text = iPaid
            ' The count and the four sums cover all listed rows, not just the current page. Sum
            ' over no rows gives DBNull, whose empty text Val turns into 0.
            lblNoPro.Text = listed.Rows.Count
            lblInvTotals.Text = Val(listed.Compute("Sum(LASTINVAMNT)", "").ToString)
            lblinvoicedTodate.Text = Val(listed.Compute("Sum(TINV)", "").ToString)
            lblTotalPaid.Text = Val(listed.Compute("Sum(TPAID)", "").ToString)
            lblBalanceDue.Text = Val(listed.Compute("Sum(BAL)", "").ToString)
        Catch ex As Exception
            ' On failure the error is only traced, and the grid and labels keep what they showed
            ' before.
            Trace.Warn(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the client, principal and party chief dropdowns with the distinct people on the
    ''' current client's listed projects, each list led by a blank Guid.Empty item. It is called
    ''' only on first load, so later filtering does not narrow these lists.
    ''' </summary>
    Private Sub fpFillFilters()
        Try
            lst_PID = CType(Session("lst_PID"), List(Of Guid))
            ' No ids stored yet means fillGrid has not produced a list, so the dropdowns are left
            ' unbound.
            If lst_PID Is Nothing Then
                Exit Sub
            End If

            ' Each id is wrapped in single quotes so the array joins into a SQL IN list.
            Dim prjary(lst_PID.Count - 1) As String


            For i = 0 To lst_PID.Count - 1 Step 1

                prjary(i) = "'" & lst_PID(i).ToString & "'"
            Next

            'dtDistinctClients
            Dim stSQL As String = " SELECT DISTINCT C.contact_name, C.contact_id FROM project P	INNER JOIN contact C	ON P.contact_id = C.contact_id " &
            " WHERE P.ol_client_id = '" & Session("gs_ol_client").ToString.Replace("'", "''") & "'"

            ' With no listed projects the IN clause is left out, because an empty IN () is not
            ' valid SQL; the list then covers every project of the client.
            If lst_PID.Count > 0 Then
                stSQL += " AND P.project_id IN (" & String.Join(", ", prjary) + ")"
            End If
            stSQL += " ORDER BY C.contact_name ASC"
            Dim dt As DataTable = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), stSQL)
            ' The blank row is inserted at index 0 so it binds as the first, default item.
            Dim row As DataRow = dt.NewRow
            row(0) = ""
            row(1) = Guid.Empty

            dt.Rows.InsertAt(row, 0)
            ddlclients.DataSource = dt
            ddlclients.DataTextField = "contact_name"
            ddlclients.DataValueField = "contact_id"
            ddlclients.DataBind()
            ' DataBind has already created the list items, so the table is no longer needed.
            dt.Dispose()

            'Principals
            stSQL = "SELECT DISTINCT C.contact_name,	U.user_id FROM project P INNER JOIN user_table U ON P.principle_id = U.user_id" & _
            " INNER JOIN contact C ON U.contact_id = C.contact_id WHERE P.ol_client_id = '" & Session("gs_ol_client").ToString.Replace("'", "''") & "'"
            If lst_PID.Count > 0 Then
                stSQL += " AND P.project_id IN (" & String.Join(", ", prjary) + ")"
            End If
            stSQL += " ORDER BY C.contact_name ASC"
            ' Principals are reached through principle_id and user_table. The value field is
            ' user_id, which is the value fillGrid compares with principle_id.
            dt = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), stSQL)
            row = dt.NewRow
            row(0) = ""
            row(1) = Guid.Empty

            dt.Rows.InsertAt(row, 0)
            ddlprincipal.DataSource = dt
            ddlprincipal.DataTextField = "contact_name"
            ddlprincipal.DataValueField = "user_id"
            ddlprincipal.DataBind()
            dt.Dispose()

            'Party Chief (Leader)

            stSQL = "SELECT DISTINCT C.contact_name,	U.user_id FROM project P INNER JOIN user_table U ON P.project_leader_id = U.user_id" & _
                " INNER JOIN contact C ON U.contact_id = C.contact_id WHERE P.ol_client_id = '" & Session("gs_ol_client").ToString.Replace("'", "''") & "'"
            If lst_PID.Count > 0 Then
                stSQL += " AND P.project_id IN (" & String.Join(", ", prjary) + ")"
            End If
            stSQL += " ORDER BY C.contact_name ASC"
            ' Same shape as the principal query, but joined through project_leader_id; its values
            ' are compared with project_leader_id in fillGrid.
            dt = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), stSQL)
            row = dt.NewRow
            row(0) = ""
            row(1) = Guid.Empty

            dt.Rows.InsertAt(row, 0)
            ddlleader.DataSource = dt
            ddlleader.DataTextField = "contact_name"
            ddlleader.DataValueField = "user_id"
            ddlleader.DataBind()
            dt.Dispose()

        Catch ex As Exception

        End Try

    End Sub

    Protected Sub ddlProjectStatus_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlProjectStatus.SelectedIndexChanged
        ' Every filter handler only calls fillGrid; none of them refill the dropdown lists.
        fillGrid()
    End Sub

    Protected Sub ddlslipStatus_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlslipStatus.SelectedIndexChanged
        fillGrid()
    End Sub

    Protected Sub startTxt_TextChanged(sender As Object, e As EventArgs) Handles startTxt.TextChanged
        fillGrid()
    End Sub

    Protected Sub toTxt_TextChanged(sender As Object, e As EventArgs) Handles toTxt.TextChanged
        fillGrid()
    End Sub

    ''' <summary>
    ''' Also handles the leader dropdown, because both only rebind the grid.
    ''' </summary>
    Protected Sub ddlclients_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlclients.SelectedIndexChanged, ddlleader.SelectedIndexChanged
        fillGrid()
    End Sub

    Protected Sub ddlprincipal_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlprincipal.SelectedIndexChanged
        fillGrid()
    End Sub

    Protected Sub ddlinvmethod_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlinvmethod.SelectedIndexChanged
        fillGrid()
    End Sub

    ''' <summary>
    ''' Opens the currently listed projects in the project list page by running a query over their
    ''' ids, storing the result on Search, and redirecting the parent window by script.
    ''' </summary>
    Protected Sub lnkList_Click(sender As Object, e As EventArgs) Handles lnkList.Click
        Try

            Dim lst_PID As List(Of Guid) = TryCast(Me.ViewState("lst_PID"), List(Of Guid))
            ' An empty list ends here without a redirect.
            If lst_PID.Count = 0 Then Exit Sub


            Dim prjary(lst_PID.Count - 1) As String


            For i = 0 To lst_PID.Count - 1 Step 1

                prjary(i) = "'" & lst_PID(i).ToString & "'"
            Next


            Dim strSql As String
            strSql = ProjectList.sSQLALL + " Project "
            ' Results are ordered by descending project number.
            strSql += " where project_id IN (" & String.Join(", ", prjary) + ") ORDER BY project_number DESC"

            Search.SearchedDataTable = TypeHelper.gf_GetDataTable(strSql)
            Search.currentTable = "Project"
            ' The redirect runs in the browser after this response, through the parent window,
            ' since the page sets parent.window.location.
            ScriptManager.RegisterStartupScript(Me, Me.GetType, "redirct", "javascript: parent.window.location = '../Project/ProjectList.aspx?Page=Project&requestFromSearch=true';", True)

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Creates one invoice for each marked row on the current grid page, optionally previews those
    ''' created, and then refetches the projects.
    ''' </summary>
    Protected Sub btnGenerateInvoice_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGenerateInvoice.Click

        ' An exception ends the loop; rows after it are not invoiced and the grid is not rebuilt.
        Try
            Dim blnInvcreated As Boolean = False

            ' Text that is not a date falls back to today. The hidden field then carries the same
            ' date to every invoice in this batch.
            If IsDate(txtInvoiceDate.Text) = False Then
                hdninvoicedate.Value = Date.Now.Date
            Else
                hdninvoicedate.Value = txtInvoiceDate.Text
            End If

            Dim chkst As Boolean
            Dim pidStr As String
            Dim invnumStr(), tm As String, strsdate As String, strtdate As String, bci_id As String, ictr As Integer
            ictr = 0
            For inRow As Integer = 0 To projectsGrd.Rows.Count - 1
                tm = DirectCast(projectsGrd.Rows(inRow).FindControl("hdnSltd"), HiddenField).Value
                ' An empty hdnSltd means the row was never toggled; otherwise CBool reads its
                ' "True" or "False".
                If tm = "" Then Continue For
                chkst = CBool(tm)
                If chkst Then
                    pidStr = CType(projectsGrd.Rows(inRow).FindControl("hdnpid"), Label).Text
                    'Save Invoice

                    If startTxt.Text = "" Then
                        ' With no from date, 01/01/2000 is the lower bound; with no to date, the
                        ' invoice date is the upper bound.
                        strsdate = "01/01/2000"
                    Else
                        strsdate = startTxt.Text
                    End If

                    If toTxt.Text = "" Then
                        strtdate = hdninvoicedate.Value
                    Else
                        strtdate = toTxt.Text
                    End If

                    bci_id = Invoice.gf_GenerateInvoice(pidStr, Me, hdninvoicedate.Value, strsdate, strtdate, False)

                    ' Set even when no invoice id comes back, so processing any marked row clears
                    ' the cache below.
                    blnInvcreated = True

                    If bci_id <> String.Empty Then
                        ' Only non-empty invoice ids are collected, in grid order, for the
                        ' preview.
                        ictr = ictr + 1
                        ReDim Preserve invnumStr(ictr)
                        invnumStr(ictr - 1) = bci_id
                    End If
                End If

            Next

            ' Preview runs only when requested and at least one invoice id was collected.
            If chkPreview.Checked = True AndAlso invnumStr IsNot Nothing AndAlso invnumStr.Length > 0 Then
                Invoice.gf_BulkPreviewInvoice(invnumStr)
            End If

            If blnInvcreated = True Then
                ' The cache is cleared so the refetch shows the new invoiced amounts.
                Session("Billing_Projects") = Nothing

                fillGrid()
            End If


        Catch ex As Exception

        End Try
    End Sub
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        ' Runs after every event handler, so dates and the plain Decimal text in the total labels
        ' are formatted just before rendering.
        AOCulture.gf_ApplyFormat(AOCulture.Format.DateFormat, startTxt, toTxt, txtInvoiceDate)

        AOCulture.gf_ApplyFormat(AOCulture.Format.CurrencyFormat, lblBalanceDue, lblinvoicedTodate, lblInvTotals, lblTotalPaid, lblPBalanceDue, _
                                 lblPinvoicedTodate, lblPInvTotals, lblPTotalPaid)

    End Sub
    ''' <summary>
    ''' One handler serves both clear buttons; the sender's ID chooses which date box to empty
    ''' before the grid is rebound.
    ''' </summary>
    Protected Sub cmdcleardate_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdcleartodate.Click, cmdclearfromdate.Click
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
    ''' fillGrid reads the new page size from this dropdown.
    ''' </summary>
    Protected Sub ddlrowsno_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlrowsno.SelectedIndexChanged
        fillGrid()
    End Sub
    ''' <summary>
    ''' Restores the user's saved sort: a missing setting gives "contact_name ASC". Otherwise part 2
    ''' becomes ViewState("sortBy"), and part 1 becomes the header class of the column in part 0,
    ''' keeping its right alignment.
    ''' </summary>
    Private Sub fp_getGridSortOrder()

        Try
            Dim hdnSort As String = "BillingProjectSortOrder|" + Session("gs_user_Id")
            Dim val As String = ""
            Dim fsVal As String = gf_GetSettings(val, hdnSort, "", "String")
            Dim gs_GridSortExpression As Integer
            If fsVal = "" Then
                Me.ViewState("sortBy") = "contact_name ASC"
            Else
                ' "3|gridHeaderSortASC|contact_name ASC" gives the sort "contact_name ASC" and
                ' puts gridHeaderSortASC on column 3.
                Me.ViewState("sortBy") = fsVal.Split("|")(2)
                gs_GridSortExpression = fsVal.Split("|")(0)

                ' A malformed setting or an index outside the columns throws, and the catch
                ' swallows it, leaving whatever was assigned before the failure.
                If projectsGrd.Columns(gs_GridSortExpression).HeaderStyle.CssClass.ToString.Contains("textalignright") = True Then
                    projectsGrd.Columns(gs_GridSortExpression).HeaderStyle.CssClass = "textalignright " & fsVal.Split("|")(1)
                Else
                    projectsGrd.Columns(gs_GridSortExpression).HeaderStyle.CssClass = fsVal.Split("|")(1)
                End If

            End If

        Catch ex As Exception

        End Try

    End Sub

End Class
