' Shows one project's time and expense slips summed three ways: per team member, per expense
' account code, and per phase in a nested phase tree. Each query takes the project id from
' Session("pid") and runs on the connection held in Session("cnGlobal"). bindGridHours fills the
' shared PhaseTable, rolls child totals up into parent phases, and binds the top-level rows. The
' row-bound handlers then bind each nested child grid from the same table through ff_GridSource,
' one level at a time. Selection and paging handlers store ids in hidden fields or rebind, then
' run client script to refresh a grid outside this page.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.Page
Public Class ProjectSlips
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Phase rows loaded by bindGridHours and read by ff_GridSource. As a page field it lives for
    ''' one request only, so nested grids can be bound only after bindGridHours has run in that same
    ''' request.
    ''' </summary>
    Dim PhaseTable As New DataTable()

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' A session whose stored ID differs from the current session id gets the timeout message,
        ' and Response.End stops the rest of the page from running.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' Put user code to initialize the page here
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        Try
            ' Grids are bound only on the first load. On postbacks they come back from view state,
            ' and the paging handlers rebind the grid they page.
            If Not IsPostBack Then
                bindGridEmployee()
                bindGridHours()
                bindGridExpense()

                AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)
                ' Clears any employee name left from an earlier visit, so nothing is selected
                ' until a row is chosen.
                Session("EmpName") = Nothing
                AOCulture.gf_SaveUserPageView(Me, SecModules.Projects, "ProjectSlips", Session("pid"))

            End If

            AOCulture.gf_AddSystemCurrencyInfo(Me)
            ' view values security permission by group
            If Not Security.gf_GetOneSecurity(SecModules.TimeExpense, "view_values") Then
                ' The hidden field is set only when the permission is missing; otherwise it keeps
                ' the value it has in the markup.
                hdnviewslipvalue.Value = "false"
            End If
        Catch ex As Exception

        End Try
    End Sub


    Protected Sub bindGridEmployee()
        Dim strsql As String
        Dim projid As String
        Try
            ' Single quotes are doubled so the id stays inside the quoted SQL literal built below.
            projid = Session("pid").ToString().Replace("'", "''")
            ' The inner query sums hours and totals of slip type 1 per project member, counting a
            ' slip as 0 when its completion_image contains "incomplete". The outer LEFT JOIN keeps
            ' members with no such slips, and COALESCE turns their sums into 0. MAX picks the one
            ' user name under GROUP BY user_id. Example: a member with a complete 3h slip and an
            ' incomplete 2h slip shows 3 hours.
            strsql = "SELECT PM.user_id, MAX(U.clc_user_name) As clc_user_name, COALESCE(SUM(T.hours),0) AS hours, COALESCE(SUM(T.total),0) AS total" + _
                " FROM project_member PM INNER JOIN user_table u ON PM.user_id = u.user_id LEFT JOIN" + _
                " (SELECT project_member_id, SUM(hours) As hours, SUM(total) As total" + _
                " FROM project_member PM LEFT JOIN" + _
                " (SELECT CASE WHEN completion_image NOT LIKE '%incomplete%' THEN hours ELSE 0 END AS  hours, user_id,slip_type_id, project_id,CASE WHEN completion_image NOT LIKE '%incomplete%' THEN total ELSE 0 END AS total" + _
                " FROM Time_Expense  WHERE project_id='" & projid & "')  TE ON PM.user_id = TE.user_id AND te.project_id = pm.project_id" + _
                " WHERE te.slip_type_id = 1 GROUP BY PM.project_member_id) t ON PM.project_member_id = t.project_member_id" + _
                " WHERE PM.project_id='" & projid & "' GROUP BY PM.user_id"

            gridEmployee.DataSource = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), strsql)

            gridEmployee.DataBind()

        Catch ex As Exception
        End Try
    End Sub
    Protected Sub bindGridExpense()
        Dim strsql As String
        Dim projid As String
        Try
            projid = Session("pid").ToString().Replace("'", "''")
            ' Expense slips (type 2, ol_client_id 1) grouped by account code, with incomplete
            ' slips adding 0. The LEFT OUTER JOIN keeps slips whose code has no account_code row,
            ' and their name comes back NULL.
            strsql = "SELECT AC.name as clc_slip_code, TE.account_code_id,"
            strsql += "COALESCE(SUM(CASE WHEN completion_image NOT LIKE '%incomplete%' THEN TE.hours ELSE 0 END),0) AS hours, COALESCE(SUM(CASE WHEN completion_image NOT LIKE '%incomplete%' THEN TE.total ELSE 0 END),0) AS total"
            strsql += " FROM time_expense TE"
            strsql += " LEFT OUTER JOIN account_code AC "
            strsql += "ON AC.account_code_id = TE.account_code_id"
            strsql += " where TE.slip_type_id = 2 AND TE.ol_client_id =1 AND  TE.project_id='" & projid & "' AND TE.slip_type_id = '2' "
            strsql += " GROUP BY TE.clc_slip_code, TE.account_code_id,AC.name  ORDER BY TE.clc_slip_code;"
            gridexpense.DataSource = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), strsql)
            gridexpense.DataBind()
        Catch ex As Exception

        End Try
    End Sub
    Protected Sub bindGridHours()
        Dim strsql As String

        Try
            ' Per phase: budget fees come from the hourly or the fixed column, chosen by
            ' flag_hourly_fee. Actual hours count non-expense slips whose project job code has
            ' flag_cap = 1. Actual fees also leave out reimbursable slips, and expenses are type-2
            ' totals. The INNER JOIN drops slips with no matching project_job_code. Variance is
            ' budget minus actual, with a missing actual read as 0. Example: 40 budget hours and
            ' 25 actual give 15.
            strsql = "SELECT project_phase_id, phase_name, " & _
                    "budget_hours AS clc_budget_hours, " & _
                    "CASE WHEN flag_hourly_fee = 1 THEN budget_fees_hourly ELSE  budget_fees_fixed END As clc_budget_fees_total, " & _
                    "TE.clc_expenses, " & _
                    "TE.clc_actual_hours, " & _
                    "TE.clc_actual_fees_total, " & _
                    "parent_id, " & _
                    "node_has_children, " & _
                    "budget_hours - IsNull(TE.clc_actual_hours, 0) AS clc_variance_hours, " & _
                    "CASE WHEN flag_hourly_fee = 1 THEN budget_fees_hourly - IsNull(TE.clc_actual_fees_total,0) ELSE IsNull(budget_fees_fixed,0) - IsNull(TE.clc_actual_fees_total,0) END AS clc_variance_fees_total " & _
                "FROM project_phase PP " & _
                "LEFT JOIN (SELECT phase_id, " & _
                            "SUM(TimeHrs) AS clc_actual_hours, " & _
                            "SUM(TimeTot) As clc_actual_fees_total," & _
                            "SUM(ExpenseTot) As clc_expenses " & _
                             "FROM " & _
                                "(SELECT phase_id, " & _
                                "CASE WHEN slip_type_id <> 2 AND PJC.flag_cap = 1 THEN hours ELSE 0 END As TimeHrs, " & _
                                "CASE WHEN slip_type_id = 2 THEN total ELSE 0 END As ExpenseTot, " & _
                                "CASE WHEN slip_type_id <> 2  THEN CASE WHEN  ISNULL(flag_reimbursable, 0) = 0 AND PJC.flag_cap = 1 THEN total ELSE 0 END ELSE 0 END As TimeTot " & _
                                     "FROM (SELECT hours,phase_id,slip_type_id,flag_reimbursable,total,job_code_id FROM Time_Expense  WHERE Project_ID='" + Session("pid").ToString().Replace("'", "''") + "')  TE " & _
                                     "INNER JOIN project_job_code PJC ON TE.job_code_id = PJC.project_job_code_id)time_expense GROUP BY phase_id) TE ON TE.phase_id = PP.project_phase_id " & _
                "where project_id= '" + Session("pid").ToString().Replace("'", "''") + "' ORDER BY PP.sort_order, node_level DESC;"

            PhaseTable = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), strsql)
            Dim row As DataRow
            ' Rollup: each parent row's measures are replaced by the SUM over rows whose parent_id
            ' equals its id. Example: children with 10h and 5h budget make the parent's budget 15,
            ' whatever was stored for it. The sum reads the children's current values, so a
            ' grandparent picks up a child's rollup only if that child came earlier in the table
            ' order.
            For Each row In PhaseTable.Rows

                If row("node_has_children").ToString = "1" Then
                    ' parent_id is compared as quoted text in the DataTable filter expression.
                    row("clc_budget_hours") = PhaseTable.Compute("SUM(clc_budget_hours)", "parent_id='" + row("project_phase_id").ToString() + "'")
                    row("clc_budget_fees_total") = PhaseTable.Compute("SUM(clc_budget_fees_total)", "parent_id='" + row("project_phase_id").ToString() + "'")
                    row("clc_expenses") = PhaseTable.Compute("SUM(clc_expenses)", "parent_id='" + row("project_phase_id").ToString() + "'")
                    row("clc_actual_hours") = PhaseTable.Compute("SUM(clc_actual_hours)", "parent_id='" + row("project_phase_id").ToString() + "'")
                    row("clc_variance_hours") = PhaseTable.Compute("SUM(clc_variance_hours)", "parent_id='" + row("project_phase_id").ToString() + "'")
                    row("clc_actual_fees_total") = PhaseTable.Compute("SUM(clc_actual_fees_total)", "parent_id='" + row("project_phase_id").ToString() + "'")
                    row("clc_variance_fees_total") = PhaseTable.Compute("SUM(clc_variance_fees_total)", "parent_id='" + row("project_phase_id").ToString() + "'")
                End If

            Next

            If PhaseTable IsNot Nothing Then
                ' Rows with a NULL parent_id are the top level. Both the hours grid and the
                ' phase-expense grid show these same rows from PhaseTable.
                gridHours.DataSource = ff_GridSource("parent_id IS NULL")
                gridHours.DataBind()
                gridphaseexpense.DataSource = ff_GridSource("parent_id IS NULL")
                gridphaseexpense.DataBind()
            End If

            ' flag_slip_approval: a blank or "0" result leaves the box unchecked, and any other
            ' value checks it.
            strsql = "select flag_slip_approval from project Where project_id= '" + Session("pid").ToString().Replace("'", "''") + "';"
            Dim istrue As String
            istrue = gf_ExecuteQueryScalar(strsql, CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
            If istrue = "" Or istrue = "0" Then
                chkSlipRequireApproval.Checked = False

            Else
                chkSlipRequireApproval.Checked = True
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Clone copies only the schema, then ImportRow copies each row matching the filter. Each grid
    ''' therefore gets its own table with PhaseTable's columns, and the table is empty when no row
    ''' matches.
    ''' </summary>
    Private Function ff_GridSource(pFilter As String) As DataTable

        Dim DR() As DataRow
        Dim DR1 As DataRow
        Dim gridTable As New DataTable
        gridTable = PhaseTable.Clone

        DR = PhaseTable.Select(pFilter)
        For Each DR1 In DR
            gridTable.ImportRow(DR1)
        Next

        Return gridTable

    End Function

    ''' <summary>
    ''' DataGrid version of the nested binder. The child grid's id is this grid's id with its last
    ''' character replaced by that digit plus one. VB adds "1" + 1 as numbers, so "grid1" yields
    ''' "grid2". Replace changes every occurrence of that digit in the id, not only the last.
    ''' </summary>
    Protected Sub ProjectPhaseGrdN_RowBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        Dim datari As DataGridItem
        If e.Item.ItemType = ListItemType.Header Or e.Item.ItemType = ListItemType.Footer Then
            Exit Sub
        End If
        datari = e.Item

        If datari Is Nothing Then Exit Sub
        Dim GrdId As String
        Dim grdNum As String
        GrdId = DirectCast(sender, System.Web.UI.WebControls.DataGrid).ID
        grdNum = GrdId.Substring(GrdId.Length - 1, 1)
        GrdId = GrdId.Replace(grdNum, grdNum + 1)
        ' Cell 3 holds the children flag as text; only rows showing "1" get a child grid.
        If String.Concat(datari.Cells(3).Text.Trim(), "") = "1" Then
            Dim grd2 As DataGrid
            grd2 = datari.FindControl(GrdId)
            grd2.DataSource = ff_GridSource("parent_id = '" + datari.DataItem("project_phase_id").ToString() + "'")
            grd2.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' GridView binder for nested phase-expense levels. It uses the same id derivation, so a row in
    ''' gridphaseexpense1 binds gridphaseexpense2 inside it.
    ''' </summary>
    Protected Sub gridphaseexpenseN_RowBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs)
        Dim datari As GridViewRow
        datari = e.Row

        ' Header and footer rows carry no DataItem and end the handler here.
        If datari.DataItem Is Nothing Then Exit Sub
        ' When the security lookup returns "0", the budget, actual and remaining hour labels are
        ' hidden through CSS, so they still render in the page.
        If gf_GetOneSecurity(SecModules.TimeExpense, "view_values") = "0" Then

            CType(e.Row.FindControl("lblHoursTimeBudget"), Label).Style.Add("display", "none")
            CType(e.Row.FindControl("lblHoursTimeActual"), Label).Style.Add("display", "none")
            CType(e.Row.FindControl("lblHoursTimeRem"), Label).Style.Add("display", "none")
        End If

        Dim GrdId As String
        Dim grdNum As String
        Dim grd2 As GridView
        GrdId = DirectCast(sender, System.Web.UI.WebControls.GridView).ID
        grdNum = GrdId.Substring(GrdId.Length - 1, 1)
        GrdId = GrdId.Replace(grdNum, grdNum + 1)
        If e.Row.DataItem("node_has_children") & "" = "1" Then
            grd2 = datari.FindControl(GrdId)
            grd2.DataSource = ff_GridSource("parent_id = '" + e.Row.DataItem("project_phase_id").ToString() + "'")
            grd2.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' The grid keeps no data source across postbacks, so a page change reruns the query after
    ''' setting the new index. The startup script then refreshes the client-side grid.
    ''' </summary>
    Private Sub gridEmployee_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles gridEmployee.PageIndexChanging
        gridEmployee.PageIndex = e.NewPageIndex
        bindGridEmployee()

        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "go", "RefreshbottomGrid()", True)
    End Sub
    Private Sub gridHours_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles gridHours.PageIndexChanging
        gridHours.PageIndex = e.NewPageIndex
        ' Rebinding the phase data also rebinds gridphaseexpense and rereads the slip-approval
        ' checkbox.
        bindGridHours()
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "go", "RefreshbottomGrid()", True)
    End Sub

    Protected Sub gridEmployee_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gridEmployee.SelectedIndexChanged
        ' The name comes from the row's userName link button and the user id from the text of cell
        ' 1.
        Session("EmpName") = CType(gridEmployee.SelectedRow.FindControl("userName"), LinkButton).Text
        hdnuserid.Value = gridEmployee.SelectedRow.Cells(1).Text
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "go", "RefreshbottomGrid()", True)
    End Sub

    ''' <summary>
    ''' Binds the first child level, gridphaseexpense1, before the row-type check. Deeper levels are
    ''' bound by gridphaseexpenseN_RowBound.
    ''' </summary>
    Private Sub gridphaseexpense_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridphaseexpense.RowDataBound
        Dim datari As GridViewRow
        datari = e.Row

        If datari.DataItem Is Nothing Then Exit Sub

        Dim grd2 As GridView

        If e.Row.DataItem("node_has_children") & "" = "1" Then
            grd2 = CType(datari.FindControl("gridphaseexpense1"), GridView)
            grd2.DataSource = ff_GridSource("parent_id = '" + datari.DataItem("project_phase_id").ToString() + "'")
            grd2.DataBind()
        End If

        If e.Row.RowType <> DataControlRowType.DataRow Then
            Exit Sub
        End If

        If gf_GetOneSecurity(SecModules.TimeExpense, "view_values") = "0" Then
            CType(e.Row.FindControl("lblTETotal"), Label).Style.Add("display", "none")
        End If
    End Sub
    Private Sub gridphaseexpense_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles gridphaseexpense.PageIndexChanging
        gridphaseexpense.PageIndex = e.NewPageIndex
        ' bindGridHours binds this grid along with gridHours, from the same query.
        bindGridHours()
    End Sub

    Protected Sub gridphaseexpense_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gridphaseexpense.SelectedIndexChanged
        ' The phase id is taken from the text of cell 1 of the selected row.
        hdnphaseid.Value = gridphaseexpense.SelectedRow.Cells(1).Text
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "go", "RefreshbottomGrid()", True)
    End Sub

    Protected Sub gridexpense_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles gridexpense.PageIndexChanging
        gridexpense.PageIndex = e.NewPageIndex
        bindGridExpense()
    End Sub

    Protected Sub chkSlipRequireApproval_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkSlipRequireApproval.CheckedChanged
        ' Guid.Parse throws when pid is not a GUID string.
        Dim projid As Guid = Guid.Parse(Session("pid"))
        Dim lo_Project As New Project
        lo_Project.project_id = projid
        ' CInt(True) is -1 in VB, so Abs turns the checkbox into 1 for checked and 0 for
        ' unchecked.
        lo_Project.flag_slip_approval = Math.Abs(CInt(chkSlipRequireApproval.Checked))
        lo_Project.Update_project(projid, False)
        ' The script block is keyed by the ContactEdit type and shows the update message at the
        ' top of the page.
        Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Slip updated successfully.','TOP'); </script>")
    End Sub

    Private Sub gridexpense_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gridexpense.RowDataBound
        If e.Row.RowType <> DataControlRowType.DataRow Then
            Exit Sub
        End If

        If gf_GetOneSecurity(SecModules.TimeExpense, "view_values") = "0" Then
            ' The expense amount label is hidden through CSS when the lookup returns "0".
            CType(e.Row.FindControl("lblEmployeeExpenseAmount"), Label).Style.Add("display", "none")
        End If
    End Sub

    Private Sub gridexpense_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridexpense.SelectedIndexChanged
        ' Writes cell 1 into the same hidden field the employee grid uses, so the last selection
        ' in either grid wins.
        hdnuserid.Value = gridexpense.SelectedRow.Cells(1).Text
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "go", "RefreshbottomGrid()", True)
    End Sub

    ''' <summary>
    ''' A text longer than the limit is cut to limit minus 3 characters plus " ...", which makes it
    ''' one character longer than the limit. Example: a 19-character text with limit 10 keeps 7
    ''' characters and comes out 11 long. A limit below 3 on a longer text gives Substring a
    ''' negative length, and Substring throws.
    ''' </summary>
    Public Function TruncateString(ByVal strText As String, ByVal truncteove As Integer) As String
        If strText.Length() > truncteove Then
            Return strText.Substring(0, truncteove - 3) + " ..."
        End If
        Return strText
    End Function

    Protected Sub gridEmployee_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridEmployee.RowDataBound

        If e.Row.RowType <> DataControlRowType.DataRow Then
            Exit Sub
        End If
        If gf_GetOneSecurity(SecModules.TimeExpense, "view_values") = "0" Then
            CType(e.Row.FindControl("lblEmployeeTimeAmount"), Label).Style.Add("display", "none")
        End If

    End Sub
    ''' <summary>
    ''' Top-level hours grid. It hides the value labels and binds the first child level, gridHours1,
    ''' for rows with children.
    ''' </summary>
    Protected Sub gridHours_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridHours.RowDataBound
        Dim datari As GridViewRow
        datari = e.Row
        If e.Row.RowType <> DataControlRowType.DataRow Then
            Exit Sub
        End If
        If gf_GetOneSecurity(SecModules.TimeExpense, "view_values") = "0" Then

            CType(e.Row.FindControl("lblHoursTimeBudget"), Label).Style.Add("display", "none")
            CType(e.Row.FindControl("lblHoursTimeActual"), Label).Style.Add("display", "none")
            CType(e.Row.FindControl("lblHoursTimeRem"), Label).Style.Add("display", "none")

        End If

        Dim grd2 As GridView
        If e.Row.DataItem("node_has_children") & "" = "1" Then
            grd2 = CType(datari.FindControl("gridHours1"), GridView)
            grd2.DataSource = ff_GridSource("parent_id = '" + e.Row.DataItem("project_phase_id").ToString() + "'")
            grd2.DataBind()
        End If


    End Sub


    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' The link moves the parent window to the new-slip page for this project. return false
        ' stops the link's own postback.
        lnknew.Attributes.Add("onclick", "javascript:parent.window.location = '../TimeExpense/TimeAndExpense.aspx?Page=Time&destinationpage=TEDetail&ProjectId=" & ff_ScriptUrlValue(Session("pid")) & "&slipType=TESLIP&pName=" & ff_ScriptUrlValue(Session("pname")) & "'; return false;")
    End Sub

    ''' <summary>
    ''' Values are URL-encoded first for the query string, then escaped for the single-quoted
    ''' JavaScript literal. A Nothing value becomes an empty string through Convert.ToString.
    ''' </summary>
    Private Function ff_ScriptUrlValue(ByVal pValue As Object) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Convert.ToString(pValue)))
    End Function

    Private Sub ff_Unused_Placeholder()
    End Sub


    ''' <summary>
    ''' Nested hours levels. For example, a row in gridHours1 binds gridHours2, using the same
    ''' id-increment scheme as the other nested binders.
    ''' </summary>
    Protected Sub gridHoursN_RowBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs)
        Dim datari As GridViewRow
        datari = e.Row

        If datari.DataItem Is Nothing Then Exit Sub

        If gf_GetOneSecurity(SecModules.TimeExpense, "view_values") = "0" Then
            CType(e.Row.FindControl("lblHoursTimeBudget"), Label).Style.Add("display", "none")
            CType(e.Row.FindControl("lblHoursTimeActual"), Label).Style.Add("display", "none")
            CType(e.Row.FindControl("lblHoursTimeRem"), Label).Style.Add("display", "none")
        End If


        Dim GrdId As String
        Dim grdNum As String
        Dim grd2 As GridView
        GrdId = DirectCast(sender, System.Web.UI.WebControls.GridView).ID
        grdNum = GrdId.Substring(GrdId.Length - 1, 1)
        GrdId = GrdId.Replace(grdNum, grdNum + 1)
        If e.Row.DataItem("node_has_children") & "" = "1" Then
            grd2 = datari.FindControl(GrdId)
            grd2.DataSource = ff_GridSource("parent_id = '" + e.Row.DataItem("project_phase_id").ToString() + "'")
            grd2.DataBind()
        End If
    End Sub

    Private Sub lnkclearfilterleft_Click(sender As Object, e As EventArgs) Handles lnkclearfilterleft.Click
        ' Resets the stored employee name to the all-members label and calls clearFilters('FL') on
        ' the client.
        Session("EmpName") = "All Team Members"
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "ClearLeftFilters", "javascript:clearFilters('FL');", True)

    End Sub

End Class
