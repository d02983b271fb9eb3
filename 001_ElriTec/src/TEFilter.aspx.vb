' Lists time and expense slips filtered by employee, project, status, type and date range, and
' shows totals of hours, time amounts and expense amounts. The filters are restored from Session
' on first load and saved back on later postbacks. Almost every control event, sort, pager click
' and bulk action ends in fp_FillGrid. fp_FillGrid rebuilds a parameterized query, rebinds the
' grid and calls PopulatePager, which builds a numbered pager window with ".." items. The bulk
' actions hand an update type and an extra condition, or a full UPDATE statement, to
' Time_Expense.gf_Update. The chosen sort order is kept in ViewState("OrderBy") and stored per
' user through gf_WriteSettings and gf_GetSettings.
Imports System.Data.SqlClient
Imports System.Drawing.Color
Imports System.Data
Imports System.Globalization
Imports System.Web.UI.Control
Imports System.Web.UI.WebControls
Public Class TEFilter
    Inherits System.Web.UI.Page

#Region "Dimensions"

    ''' <summary>
    ''' Totals set by fp_FillGrid and read by Page_PreRender in the same request. A new page
    ''' instance serves each request, so they are Nothing unless a fill ran during this request.
    ''' </summary>
    Dim time_agg_time_hours As Nullable(Of Decimal)
    Dim time_agg_time_total As Nullable(Of Decimal)
    Dim time_agg_exp_total As Nullable(Of Decimal)
    ''' <summary>
    ''' Row count of the last fill, before paging. It also feeds hndslipCount and PopulatePager.
    ''' </summary>
    Dim totalSlips As Integer
    ''' <summary>
    ''' Sets how wide the pager window is: PopulatePager shows up to gPageCount + 1 numbered pages
    ''' between a leading item and a trailing item.
    ''' </summary>
    Dim gPageCount As Integer = 10
    Dim gPagerRequest As Short = PagerRequest.Other
    ''' <summary>
    ''' Position of the clicked pager button inside the repeater, parsed by Page_Changed.
    ''' PopulatePager reads it to decide where the next window starts.
    ''' </summary>
    Dim iOriginalIndex As Integer

#End Region

#Region "Enumeration"
    Enum PagerRequest As Integer
        StartPage
        EndPage
        Other
    End Enum

#End Region

#Region "Page Load"

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try

            ' A session whose stored ID no longer matches the current SessionID gets the timeout
            ' message. Response.End then stops the request by aborting the thread, and the Finally
            ' block below still runs.
            If Session.Item("ID") <> Session.SessionID Then
                Me.MaintainScrollPositionOnPostBack = False
                gp_DisplaySessionTimeOutMessage()
                Response.Write(gs_SessionExpireMessageRoot)
                Response.End()
            End If
            ' Publishes the edition and mode as hidden fields so client script on the page can
            ' read them.
            JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
            JS.RegisterHiddenField("hdnMode", gs_ProductMode)

            ' Only writes a notice; the rest of Page_Load and the page itself still run.
            If gs_ProdFlavorFullName = "BASIC" Then
                Response.Write("Feature not available in this edition")
            End If

            If Not Page.IsPostBack Then

                Try
                    ' The selections are set before the lists are bound. A ListControl keeps a
                    ' SelectedValue assigned while it has no items and applies it when the fill
                    ' methods below call DataBind.
                    If Session("TEFilter_txtFromDate") <> "" Then
                        txtFromDate.Text = CType(Session("TEFilter_txtFromDate"), System.String)
                    End If
                    If Session("TEFilter_txtdateto") <> "" Then
                        txtToDate.Text = CType(Session("TEFilter_txtdateto"), System.String)
                    End If
                    If Session("TEFilter_ddlStatus") <> "" Then
                        ddStatus.SelectedValue = CType(Session("TEFilter_ddlStatus"), System.String)
                    End If
                    If Session("TEFilter_ddEmployee") <> "" Then
                        ddEmployee.SelectedValue = CType(Session("TEFilter_ddEmployee"), System.String)
                    End If
                    If Session("TEFilter_ddlType") <> "" Then
                        ddType.SelectedValue = CType(Session("TEFilter_ddlType"), System.String)
                    End If
                    If Session("TEFilter_ddlProjectNo") <> "" Then
                        ddProject.SelectedValue = CType(Session("TEFilter_ddlProjectNo").ToString, System.String)
                        ddProjectName.SelectedValue = CType(Session("TEFilter_ddlProjectNo").ToString, System.String)
                    End If
                Catch ex As Exception
                End Try
                ' Order matters here. The saved sort order and every filter list must be in place
                ' before fp_FillGrid(0), because the fill reads ViewState("OrderBy") and the
                ' lists' selected values. On this first load the fill does not save the filters
                ' back to Session.
                fp_getGridSortOrder()
                fp_FillEmployeeDD()
                fp_FillProjectDD()
                fp_FillProjectStatus()
                fp_FillType()
                fp_FillGrid(0)
                Session("IMAGE_PATH") = "../AO_Images/"
            End If

            ' Runs on every request, so the date culture info is present whether or not the grid
            ' is refilled.
            AOCulture.gf_AddDateFormatInfo(Me)

            ' Undoes the date format that Page_PreRender applies, so the change handlers and
            ' fp_FillGrid read the boxes in the form gf_ConvertToSystemDate expects.
            AOCulture.gf_RemoveFormat(AOCulture.Format.date_numeric, txtFromDate, txtToDate)

            If Not IsPostBack Then
                ' Only the first load is recorded as a page view; postbacks are not.
                AOCulture.gf_SaveUserPageView(Me, Security.SecModules.TimeExpense, "TEFilter", "")
            End If

        Catch ex As Exception

        Finally
            ' In Finally so that page security is applied after a timeout, after an error, and on
            ' normal loads alike.
            Time_Expense.SetUserSecurity(Me)
        End Try

    End Sub

#End Region

#Region "Fill"

    Private Sub BindGrid(ByRef grid As GridView, ByRef pTable As DataTable)
        ' Clearing the source first makes the grid drop the previous table before the new one is
        ' assigned.
        grid.DataSource = Nothing
        grid.DataSource = pTable
        ' PageCount still reflects the previous binding at this point. When it is at most one and
        ' a row past the first is selected, the selection moves up one row.
        If grid.PageCount <= 1 Then
            If grid.PageCount <= grid.PageCount And grid.SelectedIndex > 0 Then
                grid.SelectedIndex = grid.SelectedIndex - 1
            End If
        End If
        ' With a Nothing table the grid keeps no source and is not rebound.
        If pTable IsNot Nothing Then
            grid.DataBind()
        End If

    End Sub
    ''' <summary>
    ''' Lists the slips that pass the filters (project, status, type, employee, dates), keeps their
    ''' ids in Session("SLISPIDLIST") for the bulk updates and, on a postback, the filters in Session
    ''' for the next visit, sums the hours and amounts, and shows page pPage (1-based; 0 keeps the grid's page).
    ''' Users without view_all and view_hours_all see only their own slips.
    ''' </summary>
    Private Sub fp_FillGrid(ByVal pPage As Integer)
        Try
            Dim nativeSql As New SQLNative
            ' The LEFT JOINs keep slips that have no project, phase, job code or user row. "WHERE
            ' 1=1" lets every filter below be appended with a plain " AND ...".
            Dim strSQL As String = "SELECT te.*, p.project_name, p.project_number, pp.phase_name, pjc.job_code_name, " &
                "user_table.clc_user_name AS user_name, user_table.initials FROM time_expense te " &
                "LEFT JOIN project p ON p.project_id = te.project_id LEFT JOIN project_phase pp ON te.phase_id = pp.project_phase_id " &
                "LEFT JOIN project_job_code pjc ON te.job_code_id = pjc.project_job_code_id LEFT JOIN user_table ON te.user_id = user_table.user_id WHERE 1=1"
            Dim id As Guid
            ' A user missing either view right is always limited to their own slips, taken from
            ' Session("gs_user_id"), and ddEmployee is ignored.
            If Not Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_all") OrElse Not Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_hours_all") Then
                strSQL &= " AND te.user_id = @user_id"
                nativeSql.AddParameter("@user_id", SqlDbType.UniqueIdentifier, Guid.Parse(Session("gs_user_id").ToString))
            ElseIf Guid.TryParse(ddEmployee.SelectedValue, id) AndAlso id <> Guid.Empty Then
                strSQL &= " AND te.user_id = @user_id"
                nativeSql.AddParameter("@user_id", SqlDbType.UniqueIdentifier, id)
            End If
            ' The blank first project item fails TryParse, which means all projects.
            If Guid.TryParse(ddProject.SelectedValue, id) Then
                strSQL &= " AND te.project_id = @project_id"
                nativeSql.AddParameter("@project_id", SqlDbType.UniqueIdentifier, id)
            End If
            ' Type values come from fp_FillType: 1 for Time, 2 for Expense. The blank item is not
            ' numeric and adds no filter.
            If IsNumeric(ddType.SelectedValue) Then
                strSQL &= " AND te.slip_type_id = @slip_type_id"
                nativeSql.AddParameter("@slip_type_id", SqlDbType.Int, CInt(ddType.SelectedValue))
            End If
            If ddStatus.SelectedValue <> "" Then
                ' Status is a substring match on the upper-cased completion_image. For example,
                ' "slip_complete" becomes "%SLIP_COMPLETE%".
                strSQL &= " AND UPPER(te.completion_image) LIKE @status"
                nativeSql.AddParameter("@status", SqlDbType.NVarChar, "%" & ddStatus.SelectedValue.ToUpper & "%")
            End If
            ' The range is half-open. The From date counts from midnight inclusive, and the To
            ' date is moved one day ahead with a strict "<". For example, To 3 May becomes "< 4
            ' May 00:00", so a slip at 17:30 on 3 May is included.
            If txtFromDate.Text.Trim <> "" Then
                strSQL &= " AND te.slip_date >= @from_date"
                nativeSql.AddParameter("@from_date", SqlDbType.DateTime, AOCulture.gf_ConvertToSystemDate(txtFromDate.Text).Date)
            End If
            If txtToDate.Text.Trim <> "" Then
                strSQL &= " AND te.slip_date < @to_date"
                nativeSql.AddParameter("@to_date", SqlDbType.DateTime, AOCulture.gf_ConvertToSystemDate(txtToDate.Text).Date.AddDays(1))
            End If
            Dim dt As DataTable = nativeSql.ExecuteSqlDatatable(strSQL)

            ' Only postbacks write the dropdown filters back, so the first load does not overwrite
            ' what it just restored. The dates are saved by the date handlers instead.
            If IsPostBack Then
                Session("TEFilter_ddlStatus") = ddStatus.SelectedValue
                Session("TEFilter_ddEmployee") = ddEmployee.SelectedValue
                Session("TEFilter_ddlType") = ddType.SelectedValue
                Session("TEFilter_ddlProjectNo") = ddProject.SelectedValue
            End If
            ' lnkBill_Click and btnUpdateProject_Click read the current project filter from here.
            ' It is "" when no project is chosen.
            hdnProjectID.Value = ddProject.SelectedValue
            ' Holds every filtered slip, not just the visible page, as quoted ids joined by
            ' commas, e.g. 'id1','id2'. An empty result gives an empty string.
            Session("SLISPIDLIST") = String.Join(",", (From r In dt.AsEnumerable() Select "'" & r("time_expense_id").ToString & "'").ToArray())
            totalSlips = dt.Rows.Count
            hndslipCount.Value = totalSlips
            ' Compute sums over the rows of one slip type. With no matching rows it returns
            ' DBNull, whose ToString is "", and Val("") gives 0. The totals then become 0 rather
            ' than Nothing.
            time_agg_time_hours = Val(dt.Compute("Sum(hours)", "slip_type_id = 1").ToString)
            time_agg_time_total = Val(dt.Compute("Sum(total)", "slip_type_id = 1").ToString)
            time_agg_exp_total = Val(dt.Compute("Sum(total)", "slip_type_id = 2").ToString)

            Dim dv As New DataView(dt)
            Try
                ' A stored sort expression that names a column not in the table throws. The Try
                ' keeps the fill going with the rows unsorted.
                dv.Sort = Convert.ToString(Me.ViewState("OrderBy"))
            Catch ex As Exception
            End Try
            ' The grid page size comes from ddlrowsno on every fill, so changing that list takes
            ' effect on the next fill.
            gridTimeExpense.PageSize = CInt(ddlrowsno.SelectedValue)
            ' pPage is 1-based (3 sets PageIndex 2). With 0 the grid keeps the PageIndex already
            ' set, for example by gridTimeExpense_PageIndexChanging.
            If pPage > 0 Then gridTimeExpense.PageIndex = pPage - 1
            ' ToTable returns the rows in the DataView's sort order, so the grid pages through
            ' sorted data.
            BindGrid(gridTimeExpense, dv.ToTable)
            ' Passing 0 makes PopulatePager start its window at page 1 and highlight no page.
            PopulatePager(totalSlips, pPage)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub fp_FillEmployeeDD()
        Try
            Dim dt As New DataTable
            Dim Str As String
            Str = "SELECT distinct User_Logon,User_Table.User_ID,Initials FROM User_Table " _
                & " INNER JOIN Project_Member ON User_Table.user_id=Project_Member.user_id " _
                & " order by User_Logon"


            ' The rows come from TEDetail.gf_GetTEEmployees for the signed-in user. The columns
            ' bound below must be User_Logon and User_ID.
            dt = TEDetail.gf_GetTEEmployees(Session("gs_user_id").ToString)

            ddEmployee.DataSource = dt
            ddEmployee.DataTextField = "User_Logon"
            ddEmployee.DataValueField = "User_ID"
            ddEmployee.DataBind()
            ' Restricted users get no blank item, and selection is cleared and then set to index
            ' 1. fp_FillGrid ignores this list for them and filters by their own id.
            If Not Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_all") OrElse Not Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_hours_all") Then

                ddEmployee.SelectedIndex = -1
                ddEmployee.SelectedIndex = 1
            Else
                ' The blank item at index 0, with value "", stands for all employees in
                ' fp_FillGrid.
                Dim litemEmp As New ListItem("", "")
                ddEmployee.Items.Insert(0, litemEmp)
            End If

        Catch ex As Exception
        End Try
    End Sub
    Private Sub fp_FillProjectDD()
        Try
            Dim dt As New DataTable
            Dim Str As String


            ' Template projects are excluded from both project lists.
            Str = "SELECT DISTINCT project_name, project_number, project.project_id " _
                & " FROM project WHERE UPPER(status) <> 'TEMPLATE' ORDER BY project_name, project_number"

            dt = TypeHelper.gf_GetDataTable(Str)
            ddProjectName.DataSource = dt
            ddProjectName.DataTextField = "project_name"
            ddProjectName.DataValueField = "project_id"
            ddProjectName.DataBind()
            Dim litname As New ListItem("", "")
            ddProjectName.Items.Insert(0, litname)

            ' The same rows are re-sorted by number for ddProject. Both lists therefore carry
            ' identical project_id values, which the two change handlers rely on to keep them in
            ' step.
            Dim myDataView As DataView = dt.DefaultView
            myDataView.Sort = "project_number asc"
            dt = myDataView.ToTable()

            ddProject.DataSource = dt.DefaultView
            ddProject.DataTextField = "project_number"
            ddProject.DataValueField = "project_id"
            ddProject.DataBind()
            Dim litem As New ListItem("", "")
            ddProject.Items.Insert(0, litem)

        Catch ex As Exception
        End Try
    End Sub
    Private Sub fp_FillProjectnameDD()
        Try
            Dim dt As New DataTable
            Dim Str As String

            ' Binds ddProjectName from every project through the Session connection, including
            ' templates, unlike fp_FillProjectDD.
            Str = "SELECT project_name,Project.Project_ID From Project;"
            dt = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), Str)
            ddProjectName.DataSource = dt
            ddProjectName.DataTextField = "project_name"
            ddProjectName.DataValueField = "Project_ID"
            ddProjectName.DataBind()
            Dim litem As New ListItem("", "")
            ddProjectName.Items.Insert(0, litem)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The IDs are the substrings that fp_FillGrid matches against the upper-cased
    ''' completion_image. Changing an ID changes which slips the status filter finds.
    ''' </summary>
    Private Sub fp_FillProjectStatus()
        Try
            Dim row As DataRow

            Dim dtType As New DataTable
            dtType.Columns.Add("ID")
            dtType.Columns.Add("Status")

            row = dtType.NewRow()
            row(0) = "slip_Approved"
            row(1) = "Approved"
            dtType.Rows.Add(row)

            row = dtType.NewRow()
            row(0) = "slip_incomplete"
            row(1) = "Incomplete"
            dtType.Rows.Add(row)

            row = dtType.NewRow()
            row(0) = "slip_complete"
            row(1) = "Complete"
            dtType.Rows.Add(row)

            row = dtType.NewRow()
            row(0) = "slip_draft"
            row(1) = "Draft"
            dtType.Rows.Add(row)

            row = dtType.NewRow()
            row(0) = "slip_billed"
            row(1) = "Billed"
            dtType.Rows.Add(row)

            row = dtType.NewRow()
            row(0) = "slip_hold"
            row(1) = "Hold"
            dtType.Rows.Add(row)

            ddStatus.DataSource = dtType
            ddStatus.DataTextField = "Status"
            ddStatus.DataValueField = "ID"
            ddStatus.DataBind()
            Dim litem As New ListItem("", "")
            ddStatus.Items.Insert(0, litem)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The IDs 1 and 2 match slip_type_id in the query filter and in the totals computed by
    ''' fp_FillGrid.
    ''' </summary>
    Private Sub fp_FillType()
        Try
            Dim row As DataRow

            Dim dtType As New DataTable
            dtType.Columns.Add("ID")
            dtType.Columns.Add("Type")

            row = dtType.NewRow()
            row(0) = 1
            row(1) = "Time"
            dtType.Rows.Add(row)

            row = dtType.NewRow()
            row(0) = 2
            row(1) = "Expense"
            dtType.Rows.Add(row)


            ddType.DataSource = dtType
            ddType.DataTextField = "Type"
            ddType.DataValueField = "ID"
            ddType.DataBind()
            Dim litem As New ListItem("", "")
            ddType.Items.Insert(0, litem)
        Catch ex As Exception
        End Try
    End Sub

#End Region


#Region "Dropdown Change"

    Private Sub ddProject_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddProject.SelectedIndexChanged
        Try
            ' Copies the project_id to the name list so the two lists show the same project.
            ' Filling with 0 keeps the grid's current page.
            ddProjectName.SelectedValue = ddProject.SelectedValue
            Call fp_FillGrid(0)

        Catch ex As Exception
        End Try
    End Sub
    Private Sub ddProjectName_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddProjectName.SelectedIndexChanged
        Try
            ddProject.SelectedValue = ddProjectName.SelectedValue
            Call fp_FillGrid(0)

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' One handler serves the type, status and employee lists, since each only needs a refill.
    ''' fp_FillGrid then saves the new values to Session.
    ''' </summary>
    Private Sub ddEmployee_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddType.SelectedIndexChanged, ddStatus.SelectedIndexChanged, ddEmployee.SelectedIndexChanged

        Try

            Call fp_FillGrid(0)

        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Pre Render"


    ''' <summary>
    ''' PreRender runs after the event handlers, so the totals here are those of the last
    ''' fp_FillGrid call in this same request. Otherwise "0.00" is shown.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Try
            If time_agg_time_hours.HasValue Then
                txthours.Text = time_agg_time_hours.Value
            Else
                txthours.Text = "0.00"
            End If

            If time_agg_time_total.HasValue Then
                txttime.Text = time_agg_time_total.Value
            Else
                txttime.Text = "0.00"
            End If

            If time_agg_exp_total.HasValue Then
                txtexpense.Text = time_agg_exp_total.Value
            Else
                txtexpense.Text = "0.00"
            End If

            ' Without view_values only the money amounts are hidden; the hours box stays visible.
            If Not Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_values") Then

                lblTime.Style.Add("display", "none")
                lblExpense.Style.Add("display", "none")

                txttime.Style.Add("display", "none")
                txtexpense.Style.Add("display", "none")
            End If

            ' Reapplies the display formats after all handlers have read the raw values. This
            ' pairs with gf_RemoveFormat in Page_Load.
            AOCulture.gf_ApplyFormat(AOCulture.Format.date_numeric, txtFromDate, txtToDate)
            AOCulture.gf_ApplyFormat(AOCulture.Format.money, txttime, txtexpense)

        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Date Events"

    ''' <summary>
    ''' Handles both date boxes. Both dates are written to Session after the fill, because
    ''' fp_FillGrid saves only the dropdown filters.
    ''' </summary>
    Private Sub txtFromDate_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFromDate.TextChanged, txtToDate.TextChanged
        Try
            Call fp_FillGrid(0)
            Session("TEFilter_txtFromDate") = txtFromDate.Text
            Session("TEFilter_txtdateto") = txtToDate.Text
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Each clear button empties one box, refills the grid, and records the empty value so the next
    ''' visit starts without that date.
    ''' </summary>
    Protected Sub cmdclearfromdate_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdclearfromdate.Click
        txtFromDate.Text = ""
        Call fp_FillGrid(0)
        Session("TEFilter_txtFromDate") = txtFromDate.Text
    End Sub
    Protected Sub cmdcleartodate_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdcleartodate.Click
        txtToDate.Text = ""
        Call fp_FillGrid(0)
        Session("TEFilter_txtdateto") = txtToDate.Text
    End Sub

#End Region

#Region "Grid Events"

    Private Sub gridTimeExpense_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles gridTimeExpense.PageIndexChanging

        Try

            ' The new index is set on the grid before filling with 0, so fp_FillGrid keeps this
            ' PageIndex instead of overriding it.
            ViewState("GridCurrentPageIndex") = e.NewPageIndex
            gridTimeExpense.PageIndex = e.NewPageIndex
            Call fp_FillGrid(0)

        Catch ex As Exception

        End Try

    End Sub
    Private Sub gridTimeExpense_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridTimeExpense.RowDataBound

        If e.Row.RowType = DataControlRowType.Header Then

            Dim sHint As String

            ' Tooltips are set per header cell by column index, which assumes every column renders
            ' one header cell.
            For i As Integer = 0 To gridTimeExpense.Columns.Count - 1
                sHint = "Sort by " & gridTimeExpense.Columns(i).HeaderText
                With e.Row.Cells(i)
                    .ToolTip = sHint
                End With
            Next
        End If

        Dim ImageFile As System.Web.UI.WebControls.Image

        Try
            If e.Row.RowType = DataControlRowType.DataRow Then
                ' ImgAttach is looked up in each data row; its URL is set or the image is hidden
                ' depending on cell 0.
                ImageFile = CType(e.Row.FindControl("ImgAttach"), System.Web.UI.WebControls.Image)
                ' An empty bound cell renders as "&nbsp;", so the attachment icon is shown only
                ' when cell 0 has content.
                If e.Row.Cells(0).Text <> "&nbsp;" Then

                    ImageFile.ImageUrl = "../AO_Images/attach16_d.gif"
                Else
                    ImageFile.Visible = False

                End If

            End If

        Catch ex As Exception

        End Try

    End Sub


    Private Sub gridTimeExpense_SelectedIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSelectEventArgs) Handles gridTimeExpense.SelectedIndexChanging

    End Sub

    Private Sub gridTimeExpense_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles gridTimeExpense.Sorting

        ' The first pass toggles direction: the same field flips between ASC and DESC, and a new
        ' field starts at DESC. The column loop below can still replace OrderBy based on the
        ' header CSS class.
        If Me.ViewState("fs_LastSortField") = e.SortExpression.ToString Then
            If Me.ViewState("fs_LastSortOrder") = "ASC" Then
                Me.ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
                Me.ViewState("fs_LastSortOrder") = "DESC"
            Else
                Me.ViewState("OrderBy") = e.SortExpression.ToString & " ASC"
                Me.ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            Me.ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
            Me.ViewState("fs_LastSortField") = e.SortExpression.ToString
            Me.ViewState("fs_LastSortOrder") = "DESC"
        End If


        Dim sIndex As String
        Dim sClass As String

        ' Column 0 and columns without a SortExpression are skipped. The clicked column cycles its
        ' header class from NoSort to DESC, DESC to ASC, and ASC to DESC, and every other sortable
        ' column is reset to NoSort.
        For i As Integer = 1 To gridTimeExpense.Columns.Count - 1
            If gridTimeExpense.Columns(i).SortExpression = "" Then Continue For
            If e.SortExpression = gridTimeExpense.Columns(i).SortExpression Then
                If gridTimeExpense.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                    gridTimeExpense.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    sIndex = i & "|gridHeaderSortDESC"
                    Me.ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
                ElseIf gridTimeExpense.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                    gridTimeExpense.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    sIndex = i & "|gridHeaderSortDESC"
                    Me.ViewState("OrderBy") = e.SortExpression.ToString & " DESC"

                ElseIf gridTimeExpense.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                    gridTimeExpense.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC"
                    sIndex = i & "|gridHeaderSortASC"
                    Me.ViewState("OrderBy") = e.SortExpression.ToString & " ASC"
                Else
                    gridTimeExpense.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If

            Else
                gridTimeExpense.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
            End If
        Next

        ' The setting key is "TEFilterSortOrder|" plus the user id. The value is
        ' "column|cssclass|orderby", e.g. "3|gridHeaderSortDESC|project_name DESC", which
        ' fp_getGridSortOrder splits back into parts 0, 1 and 2.
        Dim sSQL As String = "TEFilterSortOrder|" & Session("gs_user_Id").ToString
        Dim sValue As String = sIndex & "|" & Me.ViewState("OrderBy")
        gf_WriteSettings("", sSQL, sValue)

        ' Refills at the page stored by Page_Changed. When none is stored, the Nothing value
        ' converts to 0 and the grid keeps its current page.
        If Me.ViewState("griddatasource") Is Nothing Then
            Call fp_FillGrid(Me.ViewState("pageIndex"))
        End If

    End Sub


#End Region

#Region "Overrite events"

    Protected Sub lnkBill_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkBill.Click
        Try
            ' Invoices come from the project in the current filter. With no project chosen,
            ' hdnProjectID is "" and Guid.Parse throws, so the dialog is not opened.
            ddlInvoices.DataSource = Time_Expense.gf_GetProjectInvoicesForTEUpdate(Guid.Parse(hdnProjectID.Value))
            ddlInvoices.DataTextField = "InvoiceDtl"
            ddlInvoices.DataValueField = "Invoice_id"
            ddlInvoices.DataBind()
            ' With no invoices the dialog only shows the message, with a single "Okay" button.
            If ddlInvoices.Items.Count = 0 Then
                lbInvoiceMsg.Text = "The list of slip(s) cannot be marked as billed because the selected project has no finalized invoice."
                ddlInvoices.Visible = False
                btnMarkBilled.Visible = False
                btnCancelBilled.Text = "Okay"
            Else
                ddlInvoices.Visible = True
                btnMarkBilled.Visible = True
                btnCancelBilled.Text = "Cancel"
            End If
            ' The dialog is opened on the client by a startup script. lnkProject_Click uses the
            ' same script key.
            ClientScript.RegisterStartupScript(Page.GetType(), "close", "<script>lf_showDialog('divbilled');</script>")

        Catch ex As Exception
        End Try
    End Sub
    Protected Sub btnMarkBilled_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnMarkBilled.Click
        Try
            Dim UpdateValue As New Time_Expense.UpdateParamValue
            ' The chosen invoice id is parsed straight into UpdateValue.NewID. Without a valid id
            ' nothing is updated.
            If Guid.TryParse(ddlInvoices.SelectedValue, UpdateValue.NewID) Then
                UpdateValue.NewValue = gf_ExecuteQueryScalar("select Invoice_Number from invoice where invoice_id='" & ddlInvoices.SelectedValue.Trim & "'", CType(Session("cnGlobal"), SqlConnection))
                ' BILL is applied only to slips whose completion_image contains SLIP_COMPLETE,
                ' APPROVED or DRAFT. Here the fourth argument is a condition and the last argument
                ' is False.
                Time_Expense.gf_Update(Me, Time_Expense.UpdateType.BILL, UpdateValue, " (upper(completion_image) like '%SLIP_COMPLETE%' or upper(completion_image) like '%APPROVED%'  or upper(completion_image) like '%DRAFT%')", False)
                fp_FillGrid(0)
            End If
        Catch ex As Exception
        End Try
    End Sub
    Protected Sub lnkProject_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkProject.Click
        Try
            ' Fills the target list for the project change dialog handled by
            ' btnUpdateProject_Click.
            ddlProject.DataSource = Time_Expense.gf_GetProjectForTEUpdate
            ddlProject.DataTextField = "project_name"
            ddlProject.DataValueField = "project_id"
            ddlProject.DataBind()
            ClientScript.RegisterStartupScript(Page.GetType(), "close", "<script>lf_showDialog('divChangeProject');</script>")
        Catch ex As Exception
        End Try
    End Sub
    Protected Sub btnUpdateUpdateChrgStatus_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUpdateUpdateChrgStatus.Click
        Try
            Dim UpdateValue As New Time_Expense.UpdateParamValue
            UpdateValue.NewValue = ddlchargestatus.SelectedValue
            ' The new charge status from ddlchargestatus goes only to slips in a complete, hold,
            ' approved or charge state.
            Time_Expense.gf_Update(Me, Time_Expense.UpdateType.CHARGESTATUS, UpdateValue, " (upper(completion_image) like '%COMPLETE%' or upper(completion_image) like '%HOLD%' or upper(completion_image) like '%APPROVED%'  or upper(completion_image) like '%charge%' ) ", False)
            fp_FillGrid(0)
        Catch ex As Exception
        End Try
    End Sub
    Protected Sub btnUpdateCoseRate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUpdateCoseRate.Click
        Try
            Dim UpdateValue As New Time_Expense.UpdateParamValue
            Dim sCostRate As String = txtCostRate.Text
            Dim decCostRate As Decimal = 0.0
            ' Text that does not parse as a decimal leaves everything unchanged. The value is
            ' parsed with the current culture but written with InvariantCulture, so "12,5" entered
            ' under a comma culture reaches SQL as "12.5".
            If Decimal.TryParse(sCostRate, decCostRate) Then
                UpdateValue.NewValue = txtCostRate.Text
                Dim sSQL As String = "Update Time_Expense set Cost_Rate=" & decCostRate.ToString(CultureInfo.InvariantCulture) & " Where 1=1 "
                ' Edit rights choose the rows. Both rights cover all slips, time-cost only
                ' slip_type_id 1, and expense-cost only slip_type_id 2. With neither right the
                ' method returns before any update.
                If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "edit_time_cost") AndAlso _
                    Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "edit_expense_cost") Then
                    sSQL = "Update Time_Expense set Cost_Rate=" & decCostRate.ToString(CultureInfo.InvariantCulture) & " Where 1=1 "
                ElseIf Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "edit_time_cost") Then
                    sSQL = "Update Time_Expense set Cost_Rate=" & decCostRate.ToString(CultureInfo.InvariantCulture) & " Where slip_type_id=1 "
                ElseIf Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "edit_expense_cost") Then
                    sSQL = "Update Time_Expense set Cost_Rate=" & decCostRate.ToString(CultureInfo.InvariantCulture) & " Where slip_type_id=2 "
                Else
                    Exit Sub
                End If
                ' Here the fourth argument is a complete UPDATE statement and the last argument is
                ' True, whereas the condition-only calls pass False.
                Time_Expense.gf_Update(Me, Time_Expense.UpdateType.COSTRATE, UpdateValue, sSQL, True)
                fp_FillGrid(0)
            End If
        Catch ex As Exception
        End Try
    End Sub
    Protected Sub btnUpdatePhJb_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUpdatePhJb.Click
        Try
            ' The hidden field carries the chosen option: "0" changes phase and job code, "1" only
            ' the phase, "2" only the job code. An empty value stops the method.
            Dim choseOption As String = hdnoptionChose.Value
            If String.IsNullOrEmpty(choseOption) Then
                Exit Sub
            End If
            Dim UpdateValue As New Time_Expense.UpdateParamValue
            ' Phase and job code changes skip billed and draft slips.
            Dim sNotIn As String = " (upper(completion_image) not like '%BILLED%' and upper(completion_image) not like '%DRAFT%' ) "
            If choseOption = "0" Then
                UpdateValue.NewPhaseName = txtPhase.Text
                UpdateValue.NewJobCodeName = txtjobCode.Text
                ' Both ids must parse before anything is updated. A parse failure sets the option
                ' to "-1", so the grid is not refilled.
                If Guid.TryParse(newPhaseID.Value, UpdateValue.NewPhaseID) AndAlso Guid.TryParse(newJobCode.Value, UpdateValue.NewJobCodeID) Then
                    Time_Expense.gf_Update(Me, Time_Expense.UpdateType.BOTHPHJB, UpdateValue, sNotIn, False)
                Else
                    choseOption = "-1"
                End If
            ElseIf choseOption = "1" Then
                If Guid.TryParse(newPhaseID.Value, UpdateValue.NewPhaseID) Then
                    UpdateValue.NewPhaseName = txtPhase.Text
                    Time_Expense.gf_Update(Me, Time_Expense.UpdateType.PHASE, UpdateValue, sNotIn, False)
                Else
                    choseOption = "-1"
                End If

            ElseIf choseOption = "2" Then
                UpdateValue.NewJobCodeName = txtjobCode.Text
                If Guid.TryParse(newJobCode.Value, UpdateValue.NewJobCodeID) Then
                    Time_Expense.gf_Update(Me, Time_Expense.UpdateType.JOBCODE, UpdateValue, sNotIn, False)
                Else
                    choseOption = "-1"
                End If

            End If
            ' Refills only after one of the three updates was actually sent.
            If choseOption = "0" OrElse choseOption = "1" OrElse choseOption = "2" Then
                fp_FillGrid(0)
            End If
        Catch ex As Exception
        Finally

        End Try
    End Sub
    Protected Sub btnUpdateProject_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUpdateProject.Click
        Try
            ' Acts only when a target project is chosen and it differs from the project currently
            ' filtered on. The condition string passed is empty.
            If Not String.IsNullOrEmpty(ddlProject.SelectedValue) AndAlso hdnProjectID.Value <> ddlProject.SelectedValue Then
                Dim updateValue As New Time_Expense.UpdateParamValue
                updateValue.NewProjectID = Guid.Parse(ddlProject.SelectedValue)

                Time_Expense.gf_Update(Me, Time_Expense.UpdateType.PROJECT, updateValue, "", False)
                fp_FillGrid(0)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub lnkUpdte_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkApprove.Click, lnkUnApprove.Click, lnkBillRate.Click, lnkChrgStatus.Click, _
        lnkReimb.Click, lnkNonReimb.Click, lnkEmpReimb.Click, lnkEmpNonReimb.Click, lnkEmpPaidOut.Click, lnkEmpNotPaidOut.Click, lnkApplyMarkUP.Click, lnkRemoveMarkUp.Click, lnkCostRate.Click, lnkUnBill.Click
        Try
            Dim sender2 As LinkButton = CType(sender, LinkButton)
            Dim sqlNotIn As String = ""
            Dim typeUpdate As Time_Expense.UpdateType
            Dim newValue As New Time_Expense.UpdateParamValue
            Dim updateSql As Boolean = False
            ' The default condition ends with the token EMP_RMB_PAIDOUT. The employee cases
            ' replace it with extra OR clauses, and a later step removes it for every other case.
            sqlNotIn = " (upper(completion_image)  like '%COMPLETE%' or upper(completion_image)  like '%APPROVED%' or upper(completion_image)  like '%HOLD%'  EMP_RMB_PAIDOUT )  "
            Select Case sender2.ID
                Case "lnkUnBill"
                    typeUpdate = Time_Expense.UpdateType.UNBILL
                    ' Unbill, approve and unapprove replace the default condition entirely with
                    ' their own state test.
                    sqlNotIn = " upper(completion_image) like '%BILLED%'"
                Case "lnkApprove"
                    typeUpdate = Time_Expense.UpdateType.APPROVE
                    sqlNotIn = " (upper(completion_image) like '%SLIP_COMPLETE%' or upper(completion_image)  like '%SLIP_NOCHARGE%') "
                Case "lnkUnApprove"
                    typeUpdate = Time_Expense.UpdateType.UNAPPROVE
                    sqlNotIn = " upper(completion_image) like '%SLIP_APPROVED%'"
                Case "lnkBillRate"
                    typeUpdate = Time_Expense.UpdateType.BILLRATE
                Case "lnkChrgStatus"
                    typeUpdate = Time_Expense.UpdateType.CHARGESTATUS
                Case "lnkReimb"
                    typeUpdate = Time_Expense.UpdateType.REIMBURSABLE
                    ' For these reimbursable changes, SLIP_NOCHARGE slips take the place of
                    ' APPROVED ones, and the condition becomes the WHERE clause of a full UPDATE
                    ' on expense slips only.
                    sqlNotIn = sqlNotIn.Replace("%APPROVED%", "%SLIP_NOCHARGE%")
                    sqlNotIn = "Update Time_Expense set flag_reimbursable=0 Where slip_type_id=2 and " & sqlNotIn
                    updateSql = True
                Case "lnkNonReimb"
                    typeUpdate = Time_Expense.UpdateType.NONREIMBURSABLE
                    sqlNotIn = sqlNotIn.Replace("%APPROVED%", "%SLIP_NOCHARGE%")
                    sqlNotIn = "Update Time_Expense set flag_reimbursable=1 Where slip_type_id=2 and " & sqlNotIn
                    updateSql = True
                Case "lnkEmpReimb"
                    typeUpdate = Time_Expense.UpdateType.EMP_REIMBURSABLE
                    ' The employee cases widen the default condition with billed, draft and
                    ' no-charge slips in place of the token.
                    sqlNotIn = sqlNotIn.Replace("EMP_RMB_PAIDOUT", "or upper(completion_image)  like '%BILLED%'  " & _
                                  " or upper(completion_image)  like '%DRAFT%' " & _
                                  " or upper(completion_image)  like '%SLIP_NOCHARGE%' ")
                    sqlNotIn = "Update Time_Expense set flag_employee_reimbursable=1 Where slip_type_id=2 and " & sqlNotIn
                    updateSql = True

                Case "lnkEmpNonReimb"
                    typeUpdate = Time_Expense.UpdateType.EMP_NONRREIMBURSABLE
                    sqlNotIn = sqlNotIn.Replace("EMP_RMB_PAIDOUT", "or upper(completion_image)  like '%BILLED%'  " & _
                                  " or upper(completion_image)  like '%DRAFT%' " & _
                                  " or upper(completion_image)  like '%SLIP_NOCHARGE%' ")
                    sqlNotIn = "Update Time_Expense set flag_employee_reimbursable=0 Where slip_type_id=2 and " & sqlNotIn

                    updateSql = True
                Case "lnkEmpPaidOut"
                    typeUpdate = Time_Expense.UpdateType.EMP_PAIDOUT
                    sqlNotIn = sqlNotIn.Replace("EMP_RMB_PAIDOUT", "or upper(completion_image)  like '%BILLED%'  " & _
                               " or upper(completion_image)  like '%DRAFT%' " & _
                                     "or upper(completion_image)  like '%SLIP_NOCHARGE%' ")

                    ' Marking paid out also requires flag_employee_reimbursable = 1.
                    sqlNotIn = "Update Time_Expense set flag_employee_paid_out=1 Where slip_type_id=2 and flag_employee_reimbursable=1 and " & sqlNotIn
                    updateSql = True
                Case "lnkEmpNotPaidOut"
                    typeUpdate = Time_Expense.UpdateType.EMP_NOTPAIDOUT
                    sqlNotIn = sqlNotIn.Replace("EMP_RMB_PAIDOUT", "or upper(completion_image)  like '%BILLED%'  " & _
                                " or upper(completion_image)  like '%DRAFT%' " & _
                                " or upper(completion_image)  like '%NO_CHARGE%' ")
                    sqlNotIn = "Update Time_Expense set flag_employee_paid_out=0 Where slip_type_id=2 and " & sqlNotIn

                    updateSql = True
                Case "lnkApplyMarkUP"
                    typeUpdate = Time_Expense.UpdateType.APPLYMARKUP
                    typeUpdate = Time_Expense.UpdateType.EMP_NOTPAIDOUT
                    sqlNotIn = sqlNotIn.Replace("%APPROVED%", "%SLIP_NOCHARGE%")
                    sqlNotIn = "Update Time_Expense set flag_markup=1 Where slip_type_id=2 and " & sqlNotIn
                    updateSql = True
                Case "lnkRemoveMarkUp"
                    typeUpdate = Time_Expense.UpdateType.REMOVEMARKUP
                    typeUpdate = Time_Expense.UpdateType.EMP_NOTPAIDOUT
                    sqlNotIn = sqlNotIn.Replace("%APPROVED%", "%SLIP_NOCHARGE%")
                    sqlNotIn = "Update Time_Expense set flag_markup=0 Where slip_type_id=2 and " & sqlNotIn

                    updateSql = True

            End Select
            ' Clears the token where no case replaced it. For lnkBillRate the condition becomes
            ' the COMPLETE, APPROVED or HOLD test alone.
            sqlNotIn = sqlNotIn.Replace("EMP_RMB_PAIDOUT", "")
            ' An updateSql of True marks sqlNotIn as a full UPDATE statement; otherwise sqlNotIn
            ' is only a condition.
            Time_Expense.gf_Update(Me, typeUpdate, newValue, sqlNotIn, updateSql)
            fp_FillGrid(0)
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "DataSelection"

    Protected Sub ddlrowsno_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlrowsno.SelectedIndexChanged
        ' Page size is read inside fp_FillGrid, so a refill is enough to apply the new row count.
        Call fp_FillGrid(0)
    End Sub

    Private Sub fp_getGridSortOrder()
        Try
            Dim check As String = ""
            ' Uses the same key format that gridTimeExpense_Sorting writes.
            Dim sqlConnection As String = "TEFilterSortOrder|" + Session("gs_user_Id")
            Dim getValue As String = gf_GetSettings(check, sqlConnection, "", "String")
            ' Without a stored setting the grid sorts by project_name, and no header class is
            ' changed.
            If getValue = "" Then
                ViewState("OrderBy") = "project_name"
                Exit Sub
            End If
            ' OrderBy is set before the column index is parsed. A stored value that starts with
            ' "|" (no matching column) still restores the order, while CInt("") throws and the
            ' header class is left unchanged.
            ViewState("OrderBy") = getValue.Split("|")(2)
            Dim index As Integer = CInt(getValue.Split("|")(0))
            gridTimeExpense.Columns(index).HeaderStyle.CssClass = getValue.Split("|")(1)
        Catch ex As Exception
        End Try
    End Sub
    Protected Sub Page_Changed(ByVal sender As Object, ByVal e As EventArgs)
        ' Retrieve the pager button where the Click event was raised.
        Dim pagerRepeatBtn As System.Web.UI.WebControls.LinkButton = CType(sender, System.Web.UI.WebControls.LinkButton)

        ' CommandArgument holds "page:position", as built by PopulatePager, e.g. "14:3". The page
        ' part is 1-based and is passed to fp_FillGrid unchanged.
        Dim clickedPage As Integer = Integer.Parse(sender.CommandArgument.ToString().Split(":")(0))


        'Retrieve the original index value using ':' as a char delimiter. This is needed for the formatting of the Pager
        Me.iOriginalIndex = Integer.Parse(sender.CommandArgument.ToString().Split(":")(1))

        ' Kept so that gridTimeExpense_Sorting refills the same page.
        Me.ViewState("pageIndex") = clickedPage

        'Call assignments function to assign the new DataSource to the DataGrid
        fp_FillGrid(clickedPage)

    End Sub
    Private Sub PopulatePager(ByVal recordCount As Integer, ByVal currentPage As Integer)

        Dim startIndex As Integer, endIndex As Integer
        Dim pageCountVar As Integer = rptPager.Items.Count
        Dim iCurrentPageIndex As Integer
        Dim pageCount As Integer
        Dim pageString As String
        Dim PagerIndex As Integer
        Dim pageIndex As Integer
        Dim pagerList As New List(Of ListItem)
        Dim IsStartEllipsis As Boolean
        Dim IsEndEllipsis As Boolean

        Dim pageNumArray() As Object

        iCurrentPageIndex = currentPage

        ' A pager is built only when the rows exceed one page. Otherwise the empty list is bound,
        ' which clears the repeater.
        If (recordCount > CType(ddlrowsno.SelectedValue, Double)) Then

            ' A currentPage of 0 comes from refills outside the pager and always starts the window
            ' at page 1.
            If currentPage = 0 Then
                startIndex = 1
            Else
                ' Position gPageCount + 2 (12) is the trailing ".." item, so the window restarts
                ' at the page it points to. With 10 pages from 1, that page is 12.
                If Me.iOriginalIndex = gPageCount + 2 Then
                    startIndex = currentPage

                ElseIf Me.iOriginalIndex = 0 Then
                    ' Position 0 is the leading item, whose page is the current window start. The
                    ' window moves back gPageCount + 1 pages, e.g. from 12 to 1.
                    startIndex = currentPage - gPageCount - 1
                Else
                    ' A numbered button keeps the window where it was. Page 15 at position 4 steps
                    ' back three times, giving start 12.
                    While Me.iOriginalIndex > 1
                        currentPage = currentPage - 1
                        Me.iOriginalIndex = Me.iOriginalIndex - 1
                    End While
                    startIndex = currentPage
                End If
            End If

            If startIndex > 1 Then IsStartEllipsis = True

            Dim effectiveStartIndex As Integer = startIndex

            If IsStartEllipsis = True Then
                pagerList.Add(New ListItem("..", effectiveStartIndex & ":" & PagerIndex))
            Else
                ' The leading item always takes position 0. At page 1 it is a blank item rather
                ' than "..".
                pagerList.Add(New ListItem(" ", effectiveStartIndex & ":" & PagerIndex))
            End If

            'Calculate the pageCount for the String Function
            pageCount = gPageCount

            'Construct the loop for the Page Number List
            If recordCount < (gPageCount * CType(ddlrowsno.SelectedValue, Double)) Then
                ' With fewer rows than a full window, the window is trimmed to the pages that
                ' exist. For 45 rows and 10 per page, Ceiling(4.5) = 5 and pageCount = 4, which
                ' gives numbers start to start + 4.
                pageCount = Math.Ceiling(recordCount / CType(ddlrowsno.SelectedValue, Double)) - 1
            End If

            ' Each number gets the next position starting at 1. After a loop that runs to the end,
            ' pageIndex is one past the last number, e.g. 12 after pages 1 to 11.
            For pageIndex = startIndex To pageCount + startIndex Step 1

                PagerIndex += 1
                Dim IsVisited As New ListItem(pageIndex, pageIndex & ":" & PagerIndex)
                pagerList.Add(IsVisited)

                'With the Number of Posts and pageindex, we can find a point where we will
                'not populate the Pager Numbers. In that case, we have to show "..." option
                If pageIndex * CType(ddlrowsno.SelectedValue, Double) > recordCount Then
                    ' The loop stops at the first page whose end passes the row count. For 45 rows
                    ' and 10 per page that is page 5, since 50 > 45.
                    IsEndEllipsis = True
                    Exit For
                End If

            Next

            PagerIndex += 1

            ' The trailing item is blank when the window was trimmed or the last page was reached.
            ' Otherwise it is ".." pointing at pageIndex, the page after the window.
            If pageCount - gPageCount < 0 OrElse IsEndEllipsis = True Then
                Dim FillerIndex As New ListItem("", pageIndex & ":" & PagerIndex)
                pagerList.Add(FillerIndex)
            Else

                Dim ellipsis As New ListItem("..", pageIndex & ":" & PagerIndex)
                pagerList.Add(ellipsis)

            End If
        End If

        rptPager.DataSource = pagerList
        rptPager.DataBind()

        ' Highlight the current page
        'Capture the value of the PagerButtonControl from the Repeat Button List based on the pageIndex
        For Each itm As RepeaterItem In rptPager.Items
            Dim parsePlusIndex As String = CType(itm.FindControl("LnkPage"), System.Web.UI.WebControls.LinkButton).CommandArgument
            ' The page part is compared with the currentPage argument as passed in, before the
            ' window calculation changed it. A refill with 0 therefore highlights no button.
            If parsePlusIndex.Split(":")(0) = iCurrentPageIndex Then
                Dim currentPageBtn As System.Web.UI.WebControls.LinkButton = CType(itm.FindControl("LnkPage"), System.Web.UI.WebControls.LinkButton)
                currentPageBtn.CssClass = "VisitedLink"
                Exit For
            End If
        Next

    End Sub
#End Region


End Class
