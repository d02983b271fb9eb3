' Shows one project's time slips or expense slips in one of two paged DataGrids. The list is
' filtered by query-string keys, a date range, two status drop-downs and radio buttons on
' pjc.flag_cap. Every filter, paging and sort event ends in bindBottomGrid, which builds one SQL
' string, loads it through gf_GetDataTable2 and binds gridDetails or gridExpense according to the
' stype key. Sort choices live in the ViewState keys sortTEBy and sortELBy, are saved per user
' through gf_WriteSettings and are read back by fp_getGridSortOrder before the first bind. The
' bound slip ids are left in Session("slipsid"), and the footer methods sum hours and totals from
' the bound DataTable.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports Microsoft.VisualBasic
Imports System.Web.UI.WebControls

Partial Public Class ProjectSlipsFilters
    Inherits System.Web.UI.Page
    Dim TimeHrs As Single = 0
    ''' <summary>
    ''' The page instance is rebuilt on every request, so TimeTotal and ExpTotal hold only the
    ''' totals computed by the footer methods during the current request.
    ''' </summary>
    Dim TimeTotal As Single = 0
    Dim ExpHrs As Single = 0
    Dim ExpTotal As Single = 0

#Region " Page Events "

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim controlName As String

        ' Session("ID") must equal the live session id. When it does not, the expiry message is
        ' written and Response.End stops the request before any filtering or binding runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        ' These hidden fields are registered on every request, postback or not, so client script
        ' can always read the product flavor and mode.
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' The first load restores the saved dates and sort orders before calling bindBottomGrid,
        ' because the query reads txtFrom, txtTo and the ViewState sort keys while it is being
        ' built.
        If Not (Page.IsPostBack) Then

            ' The dates come from Session, where txtTo_TextChanged stored them. This lets the
            ' range survive when the page is opened again in the same session.
            If Not Session("dtfrom") Is Nothing Then
                txtFrom.Text = CStr(Session("dtfrom"))
            End If

            If Not Session("dtto") Is Nothing Then
                txtTo.Text = CStr(Session("dtto"))
            End If

            'fill Drop Down values
            Fill_dropdownList()

            ' get Sort Order of Time Grid 
            fp_getGridSortOrder(gridDetails, "ProjectTimeSortOrder")

            ' get Sort order of expense Grid
            fp_getGridSortOrder(gridExpense, "ProjectExpenseSortOrder")

            ' fp_getGridSortOrder has run for both grids by this point, so sortTEBy or sortELBy is
            ' already set when the ORDER BY clause is built.
            bindBottomGrid()

            If Not Session("dtfrom") Is Nothing Then
                txtFrom.Text = Session("dtfrom").ToString()
                txtTo.Text = Session("dtto").ToString()
            End If

            If Not Session("EmpName") Is Nothing Then
                lbldisplayEmpName.Text = CStr(Session("EmpName"))
            End If
        Else
            ' Get the ID of the last control to have event and id will be blank on page load
            controlName = Page.Request.Params.Get(postEventSourceID)
            ' A postback whose event source is "RefreshGrid" reuses the date-change handler. The
            ' current dates are stored in Session and the grid is rebound, the same as if a date
            ' box had changed.
            If controlName = "RefreshGrid" Then
                txtTo_TextChanged(Nothing, Nothing)
            End If
        End If

        ' gf_RemoveFormat runs on both date boxes on every request, and Page_PreRender applies
        ' gf_ApplyFormat to the same boxes afterwards. The two calls wrap the event handlers that
        ' read the dates.
        gf_AddDateFormatInfo(Me)
        gf_RemoveFormat(AOCulture.Format.Date, txtFrom, txtTo)

        ' hdnviewslipvalue is set only when the view_values right is missing. Otherwise it keeps
        ' whatever value it already has.
        If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_values") = False Then
            hdnviewslipvalue.Value = "false"
        End If

    End Sub

    ''' <summary>
    ''' The sortexpression argument does not change the query. Ordering always comes from ViewState
    ''' sortTEBy or sortELBy.
    ''' </summary>
    Protected Sub bindBottomGrid(Optional ByVal sortexpression As String = "")
        Try

            ' Both grids take their page size from ddlrowsno, and CInt converts the selected value
            ' to a row count.
            gridDetails.PageSize = CInt(ddlrowsno.SelectedValue)
            gridExpense.PageSize = CInt(ddlrowsno.SelectedValue)

            Dim selectPhase As String = String.Empty
            Dim selectPhaseParent As String = String.Empty
            Dim parentID As String = String.Empty

            'Get Project ID
            Dim selectProject As String = Session("pid").ToString()

            'Check if Phase id comes from Phase Breakdown
            If Not Request.QueryString("uid") Is Nothing AndAlso Request.QueryString("uid").ToString() <> "" Then
                selectPhase = Request.QueryString("uid").ToString()
            End If

            'Check if PhaseParentID (Breakdown moved to Detail) comes from Phase detail
            If Not Request.QueryString("parentID") Is Nothing AndAlso Request.QueryString("parentID").ToString() <> "" Then
                parentID = Request.QueryString("parentID").ToString()
            End If

            'Check if Phase id comes from Phase Detail
            If Not Request.QueryString("Pid") Is Nothing AndAlso Request.QueryString("Pid").ToString() <> "" Then
                selectPhaseParent = Request.QueryString("Pid").ToString()
                ' Besides filtering by phase, Pid also fills the phase-name label through a scalar
                ' lookup, with single quotes doubled inside the literal.
                lbldisplayPhaseName.Text = gf_ExecuteQueryScalar("select phase_name from project_phase where project_phase_id='" & Request.QueryString("Pid").ToString().Replace("'", "''") & "';", Session("cnGlobal"))
            End If

            ' Set the slip type for sorting
            Dim slipType As Integer
            ' slipType is 1 for "T" and 2 for "E". With no stype key it defaults to 1. If stype is
            ' present but is neither T nor E, slipType stays 0, and every later test that is not
            ' for 1 treats it like an expense request.
            If Not Request.QueryString("stype") Is Nothing Then
                If Not Request.QueryString("stype").ToString() = "" Then
                    If Request.QueryString("stype").ToString() = "T" Then
                        ViewState("Slip_type") = "T"
                        slipType = 1
                    End If
                    If Request.QueryString("stype").ToString() = "E" Then
                        ViewState("Slip_type") = "E"
                        slipType = 2
                    End If
                End If
            Else
                ' Set default slipType to Time is set
                slipType = 1
            End If

            ' Write the left SQL for both grids
            Dim sQuery As String = ""
            ' Both queries join project_job_code as pjc, and the flag_cap filters below rely on
            ' that alias.
            If slipType = 1 Then
                ' The time query returns the user name and the pjc.flag_cap column. It shows the
                ' task name as description when one exists and falls back to T.description when
                ' the task name is empty.
                sQuery = "SELECT T.time_expense_id, T.slip_date, T.hours, T.total, T.user_id, U.clc_user_name, T.clc_display_phasename, T.clc_display_jobcodename, "
                sQuery += " CASE WHEN ISNULL(T.clc_display_taskname, '') = '' THEN T.description ELSE T.clc_display_taskname END As description,T.Completion_Image,pjc.flag_cap FROM time_expense T"
                sQuery += " LEFT OUTER JOIN user_table U "
                sQuery += " on U.[user_id]=T.user_id"
                sQuery += " LEFT OUTER JOIN project_job_code pjc"
                sQuery += " ON T.job_code_id = pjc.project_job_code_id"
            Else
                ' The expense query joins account_code so the account name is available, and the
                ' later uid filter can match A.account_code_id.
                sQuery = "SELECT T.time_expense_id,A.name, T.slip_date as slip_date,T.hours,T.total,T.user_id,T.account_code_id,T.clc_slip_code,T.clc_display_phasename,T.clc_display_jobcodename,T.description,T.clc_display_taskname,T.Completion_Image FROM time_expense T"
                sQuery += " LEFT OUTER JOIN account_code A "
                sQuery += " on T.account_code_id=A.account_code_id"
                sQuery += " LEFT OUTER JOIN project_job_code pjc"
                sQuery += " ON T.job_code_id = pjc.project_job_code_id"
            End If
            sQuery += " where T.project_id= "
            ' The project id is always the first filter, so each condition appended later starts
            ' with AND (or with OR inside the status bracket).
            sQuery = sQuery + "'" + selectProject.Replace("'", "''") + "'"

            'Apply phase/Project filter
            If (selectPhase) <> Nothing Then
                ' The uid value filters by user for time slips and by account code for expense
                ' slips. When slipType is 0, no uid filter is added.
                If slipType = 1 Then
                    sQuery += " AND U.user_id= "
                    sQuery = sQuery + "'" + selectPhase.Replace("'", "''") + "'"
                End If
                If slipType = 2 Then
                    sQuery += " AND A.account_code_id= "    'Lookup Slip page
                    sQuery = sQuery + "'" + selectPhase.Replace("'", "''") + "'"
                End If
            End If

            ' parentID takes priority over Pid. With parentID set, every child phase of that
            ' parent is matched, and Pid is ignored for filtering.
            If parentID <> Nothing Then
                sQuery += " AND T.phase_id  in( select project_phase.project_phase_id from project_phase where parent_id= "
                sQuery = sQuery + "'" + parentID.Replace("'", "''") + "') "
            Else
                If selectPhaseParent <> Nothing Then
                    sQuery += " AND T.phase_id= "
                    sQuery = sQuery + "'" + selectPhaseParent.Replace("'", "''") + "'"
                End If
            End If

            ' radBasic keeps rows whose job code has flag_cap = 1, radAdditional keeps flag_cap =
            ' 0, and radBoth adds no condition. Because the join is a left outer join, rows
            ' without a job code drop out under either of the first two.
            If radBasic.Checked = True Then
                sQuery += " AND" & vbTab & "pjc.flag_cap =1"
            End If

            If radAdditional.Checked = True Then
                sQuery += " AND pjc.flag_cap = 0"
            End If
            ' ############################### Dates filter Start #############################
            Dim dtfrom As String
            Dim dtto As String
            ' Both dates give an inclusive BETWEEN, and a single date gives an open-ended bound.
            ' The text is passed to SQL as a literal, with quotes doubled, for the database to
            ' convert.
            If txtFrom.Text <> String.Empty AndAlso txtTo.Text <> String.Empty Then
                dtfrom = txtFrom.Text
                dtto = txtTo.Text
                sQuery += " AND T.slip_date BETWEEN '" & dtfrom.Replace("'", "''") & "' AND '" & dtto.Replace("'", "''") & "'"
            ElseIf txtFrom.Text <> String.Empty Then
                dtfrom = txtFrom.Text
                sQuery = sQuery + " AND T.slip_date >= '" + dtfrom.Replace("'", "''") + "'"
            ElseIf txtTo.Text <> String.Empty Then
                dtto = txtTo.Text
                sQuery = sQuery + " AND T.slip_date <= '" + dtto.Replace("'", "''") + "'"
            End If
            ' ############################### Dates filter End #############################

            ' ######################## required approval - Reject - class filters start ########
            If Not ddlStatus.Text = "" Then
                Select Case ddlStatus.Text
                    Case "Incomplete"
                        If Not ddInvStatus.Text = "" Then
                            sQuery += "AND ( T.completion_image LIKE '%slip_incomplete.png'"
                        Else
                            sQuery += "AND T.completion_image LIKE '%slip_incomplete.png'"
                        End If
                    Case "Complete"
                        If Not ddInvStatus.Text = "" Then
                            sQuery += "AND ( T.completion_image LIKE '%slip_complete.png'"
                        Else
                            sQuery += "AND T.completion_image LIKE '%slip_complete.png'"
                        End If
                    Case "Approved"
                        If Not ddInvStatus.Text = "" Then
                            sQuery += "AND ( T.completion_image LIKE '%slip_approved.png'"
                        Else
                            sQuery += "AND T.completion_image LIKE '%slip_approved.png'"
                        End If
                    Case "Charge"
                        If Not ddInvStatus.Text = "" Then
                            sQuery += "AND ( T.charge_status_id = 1"
                        Else
                            sQuery += "AND T.charge_status_id = 1"
                        End If
                    Case "NoCharge"
                        If Not ddInvStatus.Text = "" Then
                            sQuery += "AND ( T.charge_status_id = 0"
                        Else
                            sQuery += "AND T.charge_status_id = 0"
                        End If
                    Case "Hold"
                        If Not ddInvStatus.Text = "" Then
                            sQuery += "AND ( T.charge_status_id = -1"
                        Else
                            sQuery += "AND T.charge_status_id = -1"
                        End If
                    ' UnApproved matches the same completion image as Complete.
                    Case "UnApproved"
                        'Complete
                        If Not ddInvStatus.Text = "" Then
                            sQuery += "AND ( T.completion_image LIKE '%slip_complete.png'"
                        Else
                            sQuery += "AND T.completion_image LIKE '%slip_complete.png'"
                        End If

                End Select
            End If

            ' This block only closes the bracket opened above. For example, Approved with Billed
            ' gives "AND ( image LIKE approved OR image LIKE billed )".
            If Not ddlStatus.Text = "" And Not ddInvStatus.Text = "" Then
                Select Case ddInvStatus.Text
                    Case "Draft"
                        sQuery += " OR T.completion_image LIKE '%slip_draft.png' )"
                    Case "Billed"
                        sQuery += " OR T.completion_image LIKE '%slip_billed.png' )"
                    Case "Current"
                        ' Current matches by exact image path rather than by LIKE suffix, so it
                        ' excludes only images stored under exactly those two paths.
                        sQuery += " OR T.completion_image NOT IN ('../AO_Images/slip_draft.png', '../AO_Images/slip_billed.png') ) "
                End Select
            End If

            ' With only the invoice status chosen, its condition is appended as a plain AND, and
            ' no bracket is involved.
            If Not ddInvStatus.Text = "" And ddlStatus.Text = "" Then
                Select Case ddInvStatus.Text
                    Case "Draft"
                        sQuery += " AND T.completion_image LIKE '%slip_draft.png'"
                    Case "Billed"
                        sQuery += " AND T.completion_image LIKE '%slip_billed.png'"
                    Case "Current"
                        sQuery += " AND T.completion_image NOT IN ('../AO_Images/slip_draft.png', '../AO_Images/slip_billed.png')  "
                End Select
            End If
            ' ######################## Complete - InComplete filter Done #################################

            If slipType = 1 Then
                ' The slip type filter keeps time (1) and expense (2) rows in separate grids.
                ' ORDER BY comes from the stored sort, or from slip_date DESC when the sort is
                ' empty.
                sQuery += "AND T.slip_type_id=1"
                If Not String.IsNullOrEmpty(ViewState("sortTEBy")) Then
                    sQuery += " ORDER BY " & ViewState("sortTEBy") & ""
                Else
                    sQuery += " ORDER BY T.slip_date DESC"
                End If
            Else
                sQuery += "AND T.slip_type_id=2"
                If Not String.IsNullOrEmpty(ViewState("sortELBy")) Then
                    sQuery += " ORDER BY " & ViewState("sortELBy") & ""
                Else
                    sQuery += " ORDER BY T.slip_date DESC"
                End If
            End If

            Dim dtTE As DataTable
            If slipType = 1 Then
                'Bind Grid Time And Expense for time
                dtTE = gf_GetDataTable2(Session("cnGlobal"), sQuery)
                ' TotalSlips is the full row count across all pages. SlipTimeFooterTotals shows it
                ' in the footer label.
                ViewState("TotalSlips") = If(dtTE IsNot Nothing, dtTE.Rows.Count, 0)
                gridDetails.DataSource = dtTE
                ' If binding fails, for example because the current page index is now past the
                ' last page after a filter shrank the result, the grid goes back to page 0 and
                ' binds again.
                Try
                    gridDetails.DataBind()
                Catch ex As Exception
                    gridDetails.CurrentPageIndex = 0
                    gridDetails.DataBind()
                End Try
            Else
                ' Bind Grid To Expense
                Dim dtExpense = gf_GetDataTable2(Session("cnGlobal"), sQuery)
                ViewState("TotalExp") = If(dtExpense IsNot Nothing, dtExpense.Rows.Count, 0)
                gridExpense.DataSource = dtExpense
                Try
                    gridExpense.DataBind()
                    dtTE = dtExpense
                Catch ex As Exception
                    ' Only the page-index error is recovered, by moving to the last page. For any
                    ' other error the grid stays unbound and dtTE is never assigned, so the id
                    ' list below throws and the outer Catch ends the method.
                    If ex.Message.StartsWith("Invalid CurrentPageIndex value") Then
                        ' The page index is out of range; move to the last page and rebind
                        If gridExpense.PageCount > 0 Then
                            gridExpense.CurrentPageIndex = gridExpense.PageCount - 1
                        End If
                        gridExpense.DataBind()
                    End If
                End Try
            End If

            ' The list joins each row's id as a quoted value. For two rows it gives 'id1','id2', a
            ' form that fits an SQL IN list.
            Dim slipIDs = String.Join(",", dtTE.AsEnumerable().Select(Function(d) "'" & Convert.ToString(d.Field(Of Guid?)("time_expense_id")) & "'").ToArray)

            ' An empty result leaves the previous Session("slipsid") in place rather than clearing
            ' it.
            If Not String.IsNullOrEmpty(slipIDs) Then
                Session("slipsid") = slipIDs
            End If

        Catch ex As Exception
        End Try


    End Sub

    Private Sub gridDetails_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridDetails.PageIndexChanged
        ' The new page index has to be set before rebinding, because DataBind shows the page held
        ' in CurrentPageIndex.
        gridDetails.CurrentPageIndex = e.NewPageIndex
        bindBottomGrid()
    End Sub

    Private Sub Fill_dropdownList()
        ' The first entry of each list is blank and means no filter. The other texts must match
        ' the Case labels in bindBottomGrid exactly, because the filters are chosen by comparing
        ' those texts.
        Dim StatusValue As String() = New String(7) {"", "Approved", "UnApproved", "Complete", "Incomplete", "Charge", "NoCharge", "Hold"}
        Dim InvStatusValue As String() = New String(3) {"", "Billed", "Draft", "Current"}
        ddlStatus.DataSource = StatusValue
        ddlStatus.DataTextField = ""
        ddlStatus.DataValueField = ""
        ddlStatus.DataBind()


        ddInvStatus.DataSource = InvStatusValue
        ddInvStatus.DataTextField = ""
        ddInvStatus.DataValueField = ""
        ddInvStatus.DataBind()
    End Sub

    Protected Sub gridDetails_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gridDetails.SelectedIndexChanged
    End Sub

    Protected Sub ddlStatus_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlStatus.SelectedIndexChanged
        bindBottomGrid()
    End Sub

    Protected Sub txtTo_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtFrom.TextChanged, txtTo.TextChanged
        ' Both dates are saved to Session before rebinding, so Page_Load can restore them on a
        ' later first load. Both date boxes share this handler.
        Session("dtfrom") = txtFrom.Text
        Session("dtto") = txtTo.Text
        bindBottomGrid()
    End Sub

    Protected Sub radBasic_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles radBasic.CheckedChanged
        ' Each radio handler records a Session flag and then rebinds. The query itself reads the
        ' radio buttons' Checked state, not these flags.
        Session("radbasic") = "y"
        bindBottomGrid()
    End Sub

    Protected Sub radAdditional_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles radAdditional.CheckedChanged
        Session("radbadditional") = "Y"
        bindBottomGrid()

    End Sub

    Protected Sub radBoth_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles radBoth.CheckedChanged
        Session("radboth") = "Y"
        bindBottomGrid()
    End Sub

    Private Sub gridExpense_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles gridExpense.ItemDataBound

        ' For every row except the header and the footer, the first cell's text is taken as the
        ' slip id.
        If Not (e.Item.ItemType = ListItemType.Footer Or _
                e.Item.ItemType = ListItemType.Header) Then ' Set command argument for later retrieval

            Dim keyVal As String = e.Item.Cells(0).Text 'Expense Id
            ' The click moves the grandparent window to the time and expense detail page, and
            ' return false stops the button from posting back. Expense rows also use Page=Time in
            ' the address.
            CType(e.Item.FindControl("cmd_EditExpense"), ImageButton).Attributes.Add("onclick", "javascript:window.parent.parent.location = '../TimeExpense/TimeAndExpense.aspx?Page=Time&destinationpage=TeDetail&id=" + keyVal + "'; return false;")

        End If

        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Then
            ' When position 101 of Session("ProjectSec") is "0", the completion-status button is
            ' hidden on data rows only.
            If Session("ProjectSec")(101) = "0" Then
                CType(e.Item.FindControl("cmd_CompStatus"), ImageButton).Style.Add("display", "none")
            End If
        End If

    End Sub

    Private Sub gridExpense_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridExpense.PageIndexChanged
        ' The new page is set first and then bindBottomGrid rebinds. Its own catch handles a page
        ' index that is out of range.
        gridExpense.CurrentPageIndex = e.NewPageIndex
        bindBottomGrid()
    End Sub

    Protected Sub gridExpense_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gridExpense.SelectedIndexChanged

    End Sub

    Protected Sub gridDetails_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles gridDetails.ItemDataBound
        If Not (e.Item.ItemType = ListItemType.Footer Or _
                e.Item.ItemType = ListItemType.Header) Then ' Set command argument for later retrieval

            Dim keyVal As String = e.Item.Cells(0).Text 'Time Id
            ' This works the same way as the expense grid: the first cell holds the id used in the
            ' navigation address.
            CType(e.Item.FindControl("cmd_EditTime"), ImageButton).Attributes.Add("onclick", "javascript:window.parent.parent.location = '../TimeExpense/TimeAndExpense.aspx?Page=Time&destinationpage=TeDetail&id=" + keyVal + "'; return false;")

        End If

        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Then
            If Session("ProjectSec")(101) = "0" Then
                CType(e.Item.FindControl("cmd_CompStatus"), ImageButton).Style.Add("display", "none")
            End If
        End If

        'bind Header tooltip for sorting
        If e.Item.ItemType = ListItemType.Header Then
            Dim sortHint As String
            Dim j As Integer
            Dim hc As System.Web.UI.WebControls.TableCell
            For j = 0 To gridDetails.Columns.Count - 1
                sortHint = "Sort by " & gridDetails.Columns(j).HeaderText
                hc = e.Item.Cells(j)
                hc.ToolTip = sortHint
            Next
        End If

    End Sub

    Sub SlipTimeFooterTotals(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        Try
            ' The sums are taken from the DataTable bound as DataSource, so they cover every row,
            ' not just the visible page. If there is no DataSource, the Catch leaves the labels
            ' unchanged.
            Dim trackerDt As DataTable = CType(gridDetails.DataSource, DataTable)
            ' A blank or null hours value counts as 0. For example, hours 2.5, null and 1.5 give
            ' 4.
            lblTEHrs.Text = trackerDt.AsEnumerable().Select(Function(tbl) As Decimal
                                                                Return Convert.ToDecimal(If(String.IsNullOrEmpty(tbl("hours").ToString()), 0, tbl("hours")))
                                                            End Function).Sum()
            ' The money total is shown only when position 101 of Session("ProjectSec") is "1".
            ' Otherwise lblTETotal keeps its earlier text.
            If Session("ProjectSec")(101) = "1" Then
                TimeTotal = Convert.ToSingle(trackerDt.AsEnumerable().Select(Function(tbl) As Decimal
                                                                                 Return Convert.ToDecimal(If(String.IsNullOrEmpty(tbl("total").ToString()), 0, tbl("total")))
                                                                             End Function).Sum())

                lblTETotal.Text = gf_ApplyCurrencyFormat(TimeTotal, 2)
            End If
            lblTESlips.Text = "Total Slips: " & ViewState("TotalSlips") & ""
        Catch ex As Exception

        End Try
    End Sub

    Sub SlipExpenseFooterTotals(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        Try
            Dim trackerDt As DataTable = CType(gridExpense.DataSource, DataTable)
            ' This reuses the same labels as the time footer. Blank values count as 0, and the
            ' expense total is always shown, with no security check.
            lblTEHrs.Text = trackerDt.AsEnumerable().Select(Function(tbl) As Decimal
                                                                Return Convert.ToDecimal(If(String.IsNullOrEmpty(tbl("hours").ToString()), 0, tbl("hours")))
                                                            End Function).Sum()
            ExpTotal = Convert.ToSingle(trackerDt.AsEnumerable().Select(Function(tbl) As Decimal
                                                                            Return Convert.ToDecimal(If(String.IsNullOrEmpty(tbl("total").ToString()), 0, tbl("total")))
                                                                        End Function).Sum())
            lblTETotal.Text = gf_ApplyCurrencyFormat(ExpTotal, 2)
            ' TotalExp was stored by bindBottomGrid as the full row count of the expense result.
            lblTESlips.Text = "Total Slips: " & ViewState("TotalExp") & ""
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

        ' Apply the date format to the textbox contents
        gf_ApplyFormat(AOCulture.Format.Date, txtFrom, txtTo)

    End Sub

    Protected Sub ddInvStatus_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddInvStatus.SelectedIndexChanged
        bindBottomGrid()
    End Sub

    Private Sub gridDetails_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridDetails.SortCommand
        Try
            Dim cssTE As String
            Dim writeTE As String
            ' fs_LastSortField and fs_LastSortOrder are shared with the expense grid's sort
            ' handler. A sort on one grid can therefore change the toggle on the other.
            If ViewState("fs_LastSortField") = e.SortExpression.ToString() Then
                'Same field as the previous sort: toggle the sort order
                If ViewState("fs_LastSortOrder") = "ASC" Then
                    ViewState("sortTEBy") = e.SortExpression.ToString() & " DESC"
                    ViewState("fs_LastSortOrder") = "DESC"
                Else
                    ViewState("sortTEBy") = e.SortExpression.ToString() & " ASC"
                    ViewState("fs_LastSortOrder") = "ASC"
                End If
            Else
                ViewState("sortTEBy") = e.SortExpression.ToString() & " DESC"
                ViewState("fs_LastSortField") = e.SortExpression.ToString()
                ViewState("fs_LastSortOrder") = "DESC"
            End If

            'Bind the sort arrow.  Making sure that its gone from the other columns
            Dim i As Integer
            ' The loop starts at column 1, so column 0 is never restyled. When the clicked column
            ' matches, its header class decides the direction and replaces the toggle result
            ' above: NoSort or ASC become DESC, and DESC becomes ASC.
            For i = 1 To gridDetails.Columns.Count - 1
                If gridDetails.Columns(i).SortExpression = "" Then
                    'Do nothing
                Else
                    If e.SortExpression = gridDetails.Columns(i).SortExpression Then
                        If gridDetails.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                            gridDetails.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                            cssTE = i & "|gridHeaderSortDESC"
                            ViewState("sortTEBy") = e.SortExpression.ToString() & " DESC"
                        ElseIf gridDetails.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                            gridDetails.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                            cssTE = i & "|gridHeaderSortDESC"
                            ViewState("sortTEBy") = e.SortExpression.ToString() & " DESC"
                        ElseIf gridDetails.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                            gridDetails.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC"
                            cssTE = i & "|gridHeaderSortASC"
                            ViewState("sortTEBy") = e.SortExpression.ToString() & " ASC"
                        Else
                            gridDetails.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                        End If
                    Else
                        gridDetails.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                    End If
                End If
            Next
            Dim sGridSortOrderTEsetting As String = "ProjectTimeSortOrder|" + Session("gs_user_Id").ToString()
            ' The setting is saved as "index|cssClass|order". For example, a first click on column
            ' 3 with expression T.hours stores "3|gridHeaderSortDESC|T.hours DESC". If no column
            ' matched, cssTE is empty and the stored text starts with "|".
            writeTE = cssTE & "|" & ViewState("sortTEBy")
            'Remember the sort order/field
            gf_WriteSettings("", sGridSortOrderTEsetting, writeTE)
            ' bindBottomGrid rebuilds the query, which reads sortTEBy, so the new order takes
            ' effect in this same request.
            bindBottomGrid(ViewState("sortTEBy"))
        Catch ex As Exception

        End Try

    End Sub

    Private Sub gridExpense_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridExpense.SortCommand
        Try
            Dim cssEL As String
            Dim writeEL As String
            ' This mirrors the time grid's handler but writes sortELBy and the
            ' ProjectExpenseSortOrder setting. It shares the fs_LastSort ViewState keys.
            If ViewState("fs_LastSortField") = e.SortExpression.ToString() Then
                'Same field as the previous sort: toggle the sort order
                If ViewState("fs_LastSortOrder") = "ASC" Then
                    ViewState("sortELBy") = e.SortExpression.ToString() & " DESC"
                    ViewState("fs_LastSortOrder") = "DESC"
                Else
                    ViewState("sortELBy") = e.SortExpression.ToString() & " ASC"
                    ViewState("fs_LastSortOrder") = "ASC"
                End If
            Else
                ViewState("sortELBy") = e.SortExpression.ToString() & " DESC"
                ViewState("fs_LastSortField") = e.SortExpression.ToString()
                ViewState("fs_LastSortOrder") = "DESC"
            End If


            'Bind the sort arrow.  Making sure that its gone from the other columns
            Dim i As Integer
            ' As in the time grid, the clicked column's current header class sets the final
            ' direction, and every other sortable column is reset to gridHeaderNoSort.
            For i = 1 To gridExpense.Columns.Count - 1
                If gridExpense.Columns(i).SortExpression = "" Then
                    'Do nothing
                Else
                    If e.SortExpression = gridExpense.Columns(i).SortExpression Then
                        If gridExpense.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                            gridExpense.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                            cssEL = i & "|gridHeaderSortDESC"
                            ViewState("sortELBy") = e.SortExpression.ToString() & " DESC"
                        ElseIf gridExpense.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                            gridExpense.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                            cssEL = i & "|gridHeaderSortDESC"
                            ViewState("sortELBy") = e.SortExpression.ToString() & " DESC"
                        ElseIf gridExpense.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                            gridExpense.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC"
                            cssEL = i & "|gridHeaderSortASC"
                            ViewState("sortELBy") = e.SortExpression.ToString() & " ASC"
                        Else
                            gridExpense.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                        End If
                    Else
                        gridExpense.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                    End If
                End If
            Next

            Dim sGridSortOrderELsetting As String = "ProjectExpenseSortOrder|" + Session("gs_user_Id").ToString()
            ' The format "index|cssClass|order" is the one fp_getGridSortOrder splits apart when
            ' the page is next opened.
            writeEL = cssEL & "|" & ViewState("sortELBy")
            'Remember the sort order/field
            gf_WriteSettings("", sGridSortOrderELsetting, writeEL)
            bindBottomGrid(ViewState("sortELBy"))
        Catch ex As Exception

        End Try

    End Sub

    Private Sub fp_getGridSortOrder(ByVal grid_name As DataGrid, ByVal pParam As String)
        'Get the Grid Sort order and field
        Dim sSetting As String
        Dim pIndex As Integer
        Dim sIndex As Integer
        Try
            Dim NA_Val As String = ""
            ' The setting key is the grid's prefix followed by the user id, so each user keeps a
            ' separate saved sort for each grid.
            Dim sKey As String = pParam & "|" + Session("gs_user_Id")
            sSetting = gf_GetSettings(NA_Val, sKey, "", "String")

            Select Case pParam
                Case "ProjectTimeSortOrder"
                    ' With no saved setting, the sort falls back to T.slip_date, and no header
                    ' class is changed.
                    If sSetting = "" Then
                        ViewState("sortTEBy") = "T.slip_date"
                    Else
                        ' The order is restored before the column index is converted. If the index
                        ' part is empty, the conversion throws and is swallowed, so the order is
                        ' kept but the header class is not applied.
                        ViewState("sortTEBy") = sSetting.Split("|")(2)
                        pIndex = sSetting.Split("|")(0)
                        grid_name.Columns(pIndex).HeaderStyle.CssClass = sSetting.Split("|")(1)
                    End If
                Case "ProjectExpenseSortOrder"
                    If sSetting = "" Then
                        ViewState("sortELBy") = "T.slip_date"
                    Else
                        ViewState("sortELBy") = sSetting.Split("|")(2)
                        sIndex = sSetting.Split("|")(0)
                        grid_name.Columns(sIndex).HeaderStyle.CssClass = sSetting.Split("|")(1)
                    End If
            End Select

        Catch ex As Exception

        End Try
    End Sub

    Protected Sub ddlrowsno_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlrowsno.SelectedIndexChanged
        ' Changing the rows-per-page value rebinds. bindBottomGrid reads the new page size from
        ' ddlrowsno before querying.
        bindBottomGrid()
    End Sub
#End Region


End Class
