' Lets a user manage workgroups for the current client and choose which reports each group may
' run. Page_Load binds the category list and the group grid, then shows the first group's reports.
' Selecting a group or a category rebinds the report grid, using the group id in cell 0 of the
' selected group row. Saving walks both grids: changed report checkboxes are written to the group
' and its users, and group rows flagged by client script get their name and default flag written.
' Adding a group first saves pending edits, then creates the group with each eligible report and
' privilege disallowed.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class WorkGroupReports
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Carries a new group's id from btnAddRecord_Click into gridGroup_ItemDataBound. There it is
    ''' swapped for the row index of the matching row, so the click handler can select that row, and
    ''' it is emptied afterwards.
    ''' </summary>
    Private lsAddedRecord As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A session whose stored ID differs from the current session id counts as expired. The
        ' timeout message is written, and Response.End stops the page before any grid is bound.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        ' These hidden fields give client script the product flavor and mode on every request,
        ' postbacks included.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        ' Order matters here. The category list must be bound before bindReportGrid, which reads
        ' ddType.SelectedItem. A group must also be selected, because bindReportGrid reads the
        ' selected row's name box.
        If Not IsPostBack Then
            fp_fillDropDown()
            bindGridGroup()
            If gridGroup.Items.Count > 0 Then
                gridGroup.SelectedIndex = 0
                bindReportGrid(gridGroup.SelectedItem.Cells(0).Text)
            End If
        End If
        If Not IsPostBack Then
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Reports:WorkGroupReports", "")
        End If
    End Sub

    Protected Sub bindGridGroup()
        Dim lsSQL As String
        ' The LEFT JOIN fills USG_ID only for groups that still have undeleted users of this
        ' client, and gridGroup_ItemDataBound uses it to block deletion.
        lsSQL = "SELECT security_group.[security_group_id], [name], [is_default], UT.[security_group_id] AS USG_ID FROM security_group " &
            "LEFT JOIN (SELECT DISTINCT security_group_id FROM [user_table] WHERE (is_deleted IS NULL OR is_deleted = 0) AND ol_client_id = " & Session("gs_ol_client") & ") UT " &
            "ON UT.security_group_id = security_group.security_group_id " &
            "WHERE security_group.ol_client_id = @ol_client_id " &
            "ORDER BY name ASC;"
        Dim lo_SqlNative As New SQLNative
        lo_SqlNative.AddParameter("@ol_client_id", SqlDbType.Int, Session("gs_ol_client"))
        Dim ldtGroup As DataTable = lo_SqlNative.ExecuteSqlDatatable(lsSQL)
        ' A sort saved by gridGroup_SortCommand, such as "name DESC", replaces the SQL ORDER BY on
        ' the view. When none is stored, rows stay in name order.
        If ViewState("OrderBy") & "" <> "" Then
            ldtGroup.DefaultView.Sort = ViewState("OrderBy").ToString()
        End If
        gridGroup.DataSource = ldtGroup.DefaultView
        gridGroup.DataBind()
    End Sub

    ''' <summary>
    ''' Returns False for DBNull and for any value whose conversion to Boolean throws. Otherwise it
    ''' returns the value converted to Boolean, so 0 gives False and a non-zero number gives True.
    ''' </summary>
    Function ff_IsNull(ByVal objParam As Object) As Boolean
        Try
            If IsDBNull(objParam) Then
                ff_IsNull = False
            Else
                ff_IsNull = objParam
            End If
        Catch ex As Exception : ff_IsNull = False
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Loads the selected group's report rights for the category chosen in ddType, doubling single
    ''' quotes in both text values. In HOST mode, Avery and "Labels and Envelopes" reports are left
    ''' out. The heading label reads the name box of gridGroup's selected row, so a group must be
    ''' selected before this is called.
    ''' </summary>
    Protected Sub bindReportGrid(Optional ByVal pGroupID As String = "")
        Dim lsSQL As String

        lsSQL = "SELECT a.security_group_report_id, a.is_allowed, a.report_id, b.name FROM security_group_report a, report b "
        lsSQL = lsSQL & "WHERE a.report_id = b.report_id "
        lsSQL = lsSQL & "AND b.report_category_id = '" & Replace(ddType.SelectedItem.Value, "'", "''") & "' "
        lsSQL = lsSQL & "AND a.security_group_id = '" & Replace(pGroupID, "'", "''") & "' "

        If HttpContext.Current.Session("mode") = "HOST" Then
            lsSQL = lsSQL & "AND b.name NOT LIKE 'Avery%' AND b.name <> 'Labels and Envelopes'"
        End If

        lsSQL = lsSQL & "ORDER BY name ASC;"

        gridReport.DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection), lsSQL)
        gridReport.DataBind()

        lblPrivileges.Text = "Reports: " & DirectCast(gridGroup.SelectedItem.FindControl("txtname"), TextBox).Text
    End Sub

    ''' <summary>
    ''' Binds every report category with report_category_id as the value, which bindReportGrid then
    ''' uses as its filter.
    ''' </summary>
    Protected Sub fp_fillDropDown()

        Dim lsSQL As String
        lsSQL = "Select [report_category_id], [name] FROM [report_category];"

        ddType.DataTextField = "name"
        ddType.DataValueField = "report_category_id"
        ddType.DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection), lsSQL)
        ddType.DataBind()
    End Sub

    Private Sub ddType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddType.SelectedIndexChanged
        ' With no group selected (index -1), the report grid is left as it was.
        If gridGroup.SelectedIndex <> -1 Then
            bindReportGrid(gridGroup.SelectedItem.Cells(0).Text)
        End If
    End Sub


    Private Sub gridGroup_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridGroup.DeleteCommand
        Dim poSecurity_Group As New security_group
        Dim poSecurity_Group_Privilege As New security_group_privilege
        Dim poSecurity_Group_Report As New security_group_report

        ' The group row is deleted first, and its report and privilege rows are removed only when
        ' that succeeds. Afterwards the first remaining group is selected and its reports shown.
        If poSecurity_Group.Delete_security_group(Guid.Parse(e.Item.Cells(0).Text)) Then
            poSecurity_Group_Report.Delete_security_group_report_by_group_id(Guid.Parse(e.Item.Cells(0).Text))
            poSecurity_Group_Privilege.Delete_security_group_privilege_by_group_id(Guid.Parse(e.Item.Cells(0).Text))
            bindGridGroup()
            If gridGroup.Items.Count > 0 Then
                gridGroup.SelectedIndex = 0
                bindReportGrid(gridGroup.SelectedItem.Cells(0).Text)
            End If
        End If
    End Sub

    Private Sub gridGroup_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridGroup.ItemCommand

    End Sub

    Private Sub btnAddRecord_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnAddRecord.Click
        ' Pending edits in both grids are saved before the grids are rebound. Passing True
        ' suppresses the success alert.
        lnkSave_Click(lnkSave, New EventArgs, True)
        Dim lsSQL As String
        Dim loRow As DataRow
        Dim poSecurity_Group As New security_group
        Dim poSecurity_Group_Privilege As New security_group_privilege
        Dim poSecurity_Group_Report As New security_group_report
        Dim lRS2 As DataTable
        Dim lrs As DataTable
        Dim lgSecurityGroupID As New Guid
        lgSecurityGroupID = Guid.NewGuid()

        poSecurity_Group.security_group_id = lgSecurityGroupID
        poSecurity_Group.sort_order = 0
        poSecurity_Group.ol_client_id = Session("gs_ol_client")
        poSecurity_Group.is_default = 0
        ' The new group starts with an empty name and no default flag, and the user names it in
        ' the grid afterwards.
        poSecurity_Group.name = ""
        poSecurity_Group.shuffle = 0
        poSecurity_Group.Insert_security_group()

        lsSQL = ""
        ' One disallowed rights row is created for each report whose IsCustom is not 2, with null
        ' counted as 0. So the new group starts with no reports allowed.
        lsSQL = "SELECT report_id FROM report WHERE ISNULL(IsCustom,0) <> 2;"
        lRS2 = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection), lsSQL)
        For Each loRow In lRS2.Rows
            poSecurity_Group_Report.security_group_report_id = Guid.NewGuid()
            poSecurity_Group_Report.security_group_id = lgSecurityGroupID
            poSecurity_Group_Report.ol_client_id = Session("gs_ol_client")
            poSecurity_Group_Report.report_id = loRow.Item("report_id")
            poSecurity_Group_Report.is_allowed = 0
            poSecurity_Group_Report.Insert_security_group_report()
        Next

        lsSQL = ""
        ' Likewise, one disallowed row is created for each security privilege.
        lsSQL = "SELECT security_privilege_id FROM security_privilege;"
        lrs = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection), lsSQL)
        For Each loRow In lrs.Rows
            poSecurity_Group_Privilege.security_group_privilege_id = Guid.NewGuid()
            poSecurity_Group_Privilege.security_group_id = lgSecurityGroupID
            poSecurity_Group_Privilege.ol_client_id = Session("gs_ol_client")
            poSecurity_Group_Privilege.security_privilege_id = loRow.Item("security_privilege_id")
            poSecurity_Group_Privilege.is_allowed = 0
            poSecurity_Group_Privilege.Insert_security_group_privilege()
        Next

        ' Holds the new id as text. The rebind below turns it into a row index through
        ' gridGroup_ItemDataBound.
        lsAddedRecord = poSecurity_Group.security_group_id.ToString

        bindGridGroup()
        If gridGroup.Items.Count > 0 Then
            ' Example: if the new group binds as row 2, lsAddedRecord is "2" and row 2 is
            ' selected. If no row matched, the GUID text is not numeric and row 0 is chosen.
            gridGroup.SelectedIndex = If(IsNumeric(lsAddedRecord), lsAddedRecord, 0)
            bindReportGrid(gridGroup.SelectedItem.Cells(0).Text)
            gridGroup.SelectedItem.FindControl("txtname").Focus()
        End If
        lsAddedRecord = ""
    End Sub

    Private Sub gridGroup_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridGroup.ItemDataBound
        ' Header, footer and other item types get no scripts.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then
            ' Cell 6 holds USG_ID from the LEFT JOIN. It is filled only when undeleted users of
            ' this client are in the group, and null renders as "&nbsp;". In that case the delete
            ' click is cancelled in the browser.
            If (e.Item.Cells(6).Text <> "" And e.Item.Cells(6).Text <> "&nbsp;") Then
                DirectCast(e.Item.FindControl("lnkDelete"), Image).Attributes.Add("onclick", "javascript: alert('This workgroup is in use.\nYou need to assign users from this workgroup to other workgroup before attempting to delete this workgroup.'); return false;")
            Else
                DirectCast(e.Item.FindControl("lnkDelete"), Image).Attributes.Add("onclick", "javascript: return confirm('Are you sure you want to delete this item?');")
            End If
            ' Clicking cell 3 or editing the name calls fpSetRowChangedState, which marks the
            ' row's hdnRowChanged. fp_Save_security_report then writes only the marked groups.
            e.Item.Cells(3).Attributes.Add("onclick", "fpSetRowChangedState(this)")
            DirectCast(e.Item.FindControl("txtname"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")
            If (lsAddedRecord & "" <> "") Then
                ' A match happens only during the rebind in btnAddRecord_Click, and it turns the
                ' id into this row's ItemIndex.
                If lsAddedRecord = e.Item.Cells(0).Text Then
                    lsAddedRecord = e.Item.ItemIndex
                End If
            End If
        End If
    End Sub

    Private Sub gridGroup_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridGroup.SelectedIndexChanged
        Dim lsGuidGroupID As String = gridGroup.SelectedItem.Cells(0).Text
        bindReportGrid(lsGuidGroupID)
    End Sub

    Private Sub WorkGroupSecurity_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
    End Sub

    Private Sub gridGroup_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridGroup.SortCommand
        ' The last field and direction live in ViewState, so they survive postbacks. Clicking the
        ' same header toggles the direction, for example from name ASC to name DESC.
        If ViewState("fs_LastSortField") = e.SortExpression.ToString() Then
            'User clicked on the same header again, so toggle the sort order
            If ViewState("fs_LastSortOrder") = "ASC" Then
                ViewState("OrderBy") = e.SortExpression.ToString() & " DESC"
                ViewState("fs_LastSortOrder") = "DESC"
            Else
                ViewState("OrderBy") = e.SortExpression.ToString() & " ASC"
                ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            'User clicked on a new column, so sort ascending
            ViewState("OrderBy") = e.SortExpression.ToString() & " ASC"
            ViewState("fs_LastSortField") = e.SortExpression.ToString()
            ViewState("fs_LastSortOrder") = "ASC"
        End If
        ' Rebinding applies the new sort, but the report grid is not rebound.
        bindGridGroup()
    End Sub

    ''' <summary>
    ''' Called by both save buttons and also before a group is added.
    ''' </summary>
    Protected Sub fp_Save_security_report()

        Dim loSecurity_Group_Report As New security_group_report
        Dim loSecurity_Group As security_group
        Dim loUser_Security_Report As New user_security_report
        Dim i As Integer

        For i = 0 To gridReport.Items.Count - 1
            ' CInt(True) is -1 in VB, so the checkbox becomes "1" or "0" and is compared with the
            ' stored is_allowed text. For example, checked over a stored "0" gives "1" <> "0", so
            ' the row is updated. Unchanged rows are skipped, and a null value shown as "&nbsp;"
            ' always counts as changed.
            If gridReport.Items(i).Cells(1).Text & "" <> (CInt(CType(gridReport.Items(i).FindControl("chkAllowed"), CheckBox).Checked) * -1).ToString() Then
                loSecurity_Group_Report.is_allowed = If(CType(gridReport.Items(i).FindControl("chkAllowed"), CheckBox).Checked, 1, 0)
                loSecurity_Group_Report.Update_security_group_report(Guid.Parse(gridReport.Items(i).Cells(0).Text))

                loUser_Security_Report.is_allowed = If(CType(gridReport.Items(i).FindControl("chkAllowed"), CheckBox).Checked, 1, 0)
                loUser_Security_Report.is_custom = 0

                ' Applies the group value to the report rights of the selected group's users and sets
                ' is_custom to 0, so user-level custom settings are overwritten for this report.
                loUser_Security_Report.Update_by_security_report_id(Guid.Parse(gridReport.Items(i).Cells(3).Text), Guid.Parse(gridGroup.SelectedItem.Cells(0).Text))
            End If
        Next

        ' A single security_group object is reused for every flagged row, with name and is_default
        ' set afresh each time.
        loSecurity_Group = New security_group
        For i = 0 To gridGroup.Items.Count - 1
            ' The flag is cleared before writing, so a later save in the same postback does not
            ' write the row again.
            If CType(gridGroup.Items(i).FindControl("hdnRowChanged"), HiddenField).Value & "" = "RowChanged" Then
                CType(gridGroup.Items(i).FindControl("hdnRowChanged"), HiddenField).Value = ""
                loSecurity_Group.name = CType(gridGroup.Items(i).FindControl("txtname"), TextBox).Text
                loSecurity_Group.is_default = If(CType(gridGroup.Items(i).FindControl("chkDefault"), CheckBox).Checked, 1, 0)
                ' Reset_Default_Field_security_group runs before each update of a flagged row.
                loSecurity_Group.Reset_Default_Field_security_group()
                loSecurity_Group.Update_security_group(Guid.Parse(gridGroup.Items(i).Cells(0).Text))
            End If
        Next
    End Sub

    Private Sub cmdSave_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles cmdSave.Click
        ' Saves without the success message that lnkSave_Click shows.
        fp_Save_security_report()
    End Sub

    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs, Optional ByVal pFromCode As Boolean = False) Handles lnkSave.Click
        fp_Save_security_report()
        ' The success alert is registered only for a real click, since calls from code pass
        ' pFromCode as True.
        If Not pFromCode Then
            ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
        End If
    End Sub


End Class
