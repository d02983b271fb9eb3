' Lets a user maintain security workgroups: list them, rename them, set a default, add or delete
' them, and grant or revoke each group's privileges one category at a time. gridGroup lists the
' groups and gridPrivilege lists the privileges of the selected group, filtered by the ddType
' category. Most methods that rebind gridGroup reselect a row and then call bindPrivilegeGrid,
' because that method reads gridGroup.SelectedItem and needs a selected row. Pending edits in both
' grids are only written by fp_Save_security_group_privilege, which compares each row with its
' bound values or a client-set change flag.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class WorkGroupSecurity
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the new group's id as a GUID string while gridGroup rebinds after an add;
    ''' ItemDataBound swaps it for the row index; it is cleared afterwards.
    ''' </summary>
    Dim lsAddedRecord As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A session whose stored ID no longer matches the current session id gets the timeout
        ' message, and Response.End stops the rest of the page from running.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.[End]()
        End If

        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName) 'TimeLockRegLic.vb
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' On first load the dropdown is filled before the privilege grid is bound, because
        ' bindPrivilegeGrid reads ddType.SelectedItem.
        If Not (IsPostBack) Then
            fp_fillDropDown()
            bindGridGroup()

            ' The first group is selected so bindPrivilegeGrid has a SelectedItem to label from;
            ' with no groups the privilege grid stays unbound.
            If gridGroup.Items.Count > 0 Then
                gridGroup.SelectedIndex = 0
                bindPrivilegeGrid(gridGroup.SelectedItem.Cells(0).Text)
            End If
        End If

        If Not (IsPostBack) Then
            gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Security:WorkGroupSecurity", "")
        End If

    End Sub

    Protected Sub bindGridGroup()
        Dim ls_sql As String
        ' The LEFT JOIN gives USG_ID a value only when at least one non-deleted user of this
        ' client belongs to the group; ItemDataBound reads it to block deleting groups in use.
        ' ORDER BY comes from SortCommand's ViewState value, or "name ASC" when none is set.
        ls_sql = "SELECT security_group.[security_group_id], [name], [is_default], UT.[security_group_id] AS USG_ID FROM security_group " & _
                        "LEFT JOIN (SELECT DISTINCT security_group_id FROM [user_table] WHERE (is_deleted IS NULL OR is_deleted = 0) AND ol_client_id = " & Session("gs_ol_client") & ") " & _
                        "UT ON UT.security_group_id = security_group.security_group_id " & _
                        "WHERE security_group.ol_client_id = @ol_client_id " & _
                        "ORDER BY " & If(ViewState("OrderBy") & "" <> "", CStr(ViewState("OrderBy")), "name ASC") & ";"

        Dim lo_SqlNative As New SQLNative
        lo_SqlNative.AddParameter("@ol_client_id", SqlDbType.Int, Session("gs_ol_client"))
        gridGroup.DataSource = lo_SqlNative.ExecuteSqlDatatable(ls_sql)
        gridGroup.DataBind()
    End Sub

    Function ff_IsNull(ByVal objParam As Object) As Boolean
        Try
            If IsDBNull(objParam) Then
                Return False
            Else
                Return objParam
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Protected Sub bindPrivilegeGrid(Optional ByVal pGroupID As String = "")
        Dim ls_sql As String

        ' Lists the privilege rows of one group that fall in the category chosen in ddType; single
        ' quotes are doubled inside the literal values.
        ls_sql = "SELECT a.security_group_privilege_id, a.is_allowed,a.security_privilege_id,b.name, a.security_group_id " & _
                    "FROM security_group_privilege a, security_privilege b "
        ls_sql += "WHERE a.security_privilege_id = b.security_privilege_id "
        ls_sql += "AND b.security_privilege_category_id = '" & Replace(Me.ddType.SelectedItem.Value, "'", "''") & "' "
        ls_sql += "AND a.security_group_id = '" & Replace(pGroupID, "'", "''") & "' "
        ' In HOST mode, document-related privileges and the accounting export privilege are left
        ' out.
        If HttpContext.Current.Session("Mode") = "HOST" Then
            ls_sql += "AND name <> 'Docs - Create New Folder' AND name NOT LIKE '%document%' AND name <> 'Access Accounting Export / QuickBooks Sync' "
        End If
        ls_sql += "ORDER BY name ASC ;"

        gridPrivilege.DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), ls_sql)
        gridPrivilege.DataBind()

        ' Assumes gridGroup has a selected row; callers select one first or check SelectedIndex.
        lblPrivileges.Text = "Privileges: " & CType(gridGroup.SelectedItem.FindControl("txtname"), TextBox).Text
    End Sub

    Protected Sub fp_fillDropDown()
        Dim ls_sql As String
        ls_sql = "Select [security_privilege_category_id], [name] FROM [security_privilege_category] "
        ' HOST mode hides the Documents category, matching the privilege filter in
        ' bindPrivilegeGrid.
        If Session("Mode") = "HOST" Then
            ls_sql += " WHERE name <> 'Documents' "
        End If
        ls_sql += " ORDER BY name ASC;"

        Me.ddType.DataTextField = "name"
        Me.ddType.DataValueField = "security_privilege_category_id"

        Me.ddType.DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), ls_sql)
        Me.ddType.DataBind()
    End Sub

    Private Sub ddType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddType.SelectedIndexChanged
        ' Without a selected group there is nothing to filter by, and bindPrivilegeGrid would fail
        ' on SelectedItem.
        If gridGroup.SelectedIndex = -1 Then Exit Sub

        bindPrivilegeGrid(gridGroup.SelectedItem.Cells(0).Text)
    End Sub

    Private Sub gridGroup_DeleteCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridGroup.DeleteCommand
        Dim lo_User As New security_group
        Dim lo_UserPrivilege As New security_group_privilege
        Dim lo_UserReport As New security_group_report

        ' The group's privilege and report rows are removed only when the group delete reports
        ' success.
        If lo_User.Delete_security_group(New Guid(CType(e.Item.Cells(0).Text, String))) Then
            lo_UserPrivilege.Delete_security_group_privilege_by_group_id(New Guid(CType(e.Item.Cells(0).Text, String)))
            lo_UserReport.Delete_security_group_report_by_group_id(New Guid(CType(e.Item.Cells(0).Text, String)))

            bindGridGroup()
            ' After a delete the first remaining group is selected; if none remain, the privilege
            ' grid keeps its old rows.
            If gridGroup.Items.Count > 0 Then
                gridGroup.SelectedIndex = 0
                bindPrivilegeGrid(gridGroup.SelectedItem.Cells(0).Text)
            End If
        End If
    End Sub

    Private Sub btnAddRecord_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnAddRecord.Click
        Dim ldr_Row As DataRow
        Dim ldr_Rows As DataRow
        Dim ldt_Table As DataTable
        Dim ldt_Tables As DataTable
        ' Saves pending edits first, with pFromCode True so no success message is shown, because
        ' the rebind below would discard unsaved changes.
        lnkSave_Click(lnkSave, New System.EventArgs, True)

        Dim lo_Group As New security_group
        Dim lo_Privilege As New security_group_privilege
        Dim lo_Report As New security_group_report
        Dim lu_id As Guid

        ' The new group starts with an empty name, not default, and is filled with a denied entry
        ' for every privilege and every report.
        lu_id = System.Guid.NewGuid()

        lo_Group.security_group_id = lu_id
        lo_Group.sort_order = 0
        lo_Group.ol_client_id = Session("gs_ol_client")
        lo_Group.is_default = 0
        lo_Group.name = ""
        lo_Group.shuffle = 0
        lo_Group.Insert_security_group()

        Dim ls_sql As String = ""
        ls_sql = "SELECT security_privilege_id FROM security_privilege;"


        ldt_Tables = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), ls_sql)
        ' One privilege row per security_privilege row, in every category, each with a fresh id
        ' and is_allowed 0; the same object is reused, with its fields reset on each pass.
        For Each ldr_Row In ldt_Tables.Rows

            lo_Privilege.security_group_privilege_id = System.Guid.NewGuid()
            lo_Privilege.security_group_id = lu_id
            lo_Privilege.ol_client_id = Session("gs_ol_client")
            lo_Privilege.security_privilege_id = ldr_Row.Item("security_privilege_id")
            lo_Privilege.is_allowed = 0

            lo_Privilege.Insert_security_group_privilege()

        Next

        'Reports
        Dim ls_sql2 As String = ""
        ls_sql2 = "SELECT report_id FROM report;"


        ldt_Table = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), ls_sql2)
        ' Same pattern for reports: one denied row per report.
        For Each ldr_Rows In ldt_Table.Rows

            lo_Report.security_group_report_id = System.Guid.NewGuid()
            lo_Report.security_group_id = lu_id
            lo_Report.ol_client_id = Session("gs_ol_client")
            lo_Report.report_id = ldr_Rows.Item("report_id")
            lo_Report.is_allowed = 0

            lo_Report.Insert_security_group_report()

        Next

        lsAddedRecord = lo_Group.security_group_id.ToString
        bindGridGroup()
        If gridGroup.Items.Count > 0 Then
            ' During the rebind, ItemDataBound replaces the GUID with the new row's index when a
            ' row's first cell matches it. A number here therefore means the new row was found,
            ' for example "3" selects the fourth row; a GUID that was never replaced is not
            ' numeric, so row 0 is selected.
            gridGroup.SelectedIndex = If(IsNumeric(lsAddedRecord), lsAddedRecord, 0)
            bindPrivilegeGrid(gridGroup.SelectedItem.Cells(0).Text)

            ' Set focus on the name textbox in the gridGroup
            gridGroup.SelectedItem.FindControl("txtname").Focus()
        End If
        ' Cleared so later bindings do not try to match the new group again.
        lsAddedRecord = ""
    End Sub

    Private Sub gridGroup_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridGroup.ItemDataBound
        ' Looping through all columns, setting tooltips in gridGroup.
        Dim li_Loop As Integer
        ' Runs for every item type, header included, giving each cell a "Sort by <header>"
        ' tooltip.
        For li_Loop = 0 To gridGroup.Columns.Count - 1

            Dim ls_Text As String = "Sort by " & gridGroup.Columns(li_Loop).HeaderText
            Dim objCell As TableCell = e.Item.Cells(li_Loop)
            objCell.ToolTip = ls_Text
        Next

        ' If one of the item rows is bound to gridGroup, attaching a javascript event
        If e.Item.ItemType = ListItemType.Item Or _
           e.Item.ItemType = ListItemType.AlternatingItem Or _
           e.Item.ItemType = ListItemType.SelectedItem Then

            ' 0 	security_group_id
            ' 1		name
            ' 2		is_default
            ' 6		USG_ID
            ' If user record exists, then do not delete the workgroup.

            If Not (e.Item.Cells(6).Text = "") And Not (e.Item.Cells(6).Text = "&nbsp;") Then
                ' DataGrid renders an empty value as "&nbsp;", so both forms count as no users; a
                ' group with users gets an alert and the click is cancelled.
                CType(e.Item.FindControl("lnkDelete"), Image).Attributes.Add("onclick", "javascript: alert('This workgroup is in use.\nYou need to assign users from this workgroup to other workgroup before attempting to delete this workgroup.'); return false;")
            Else
                CType(e.Item.FindControl("lnkDelete"), Image).Attributes.Add("onclick", "javascript: return confirm('Are you sure you want to delete this item?');")
            End If

            ' Both the checkbox and the name box call fpSetRowChangedState, which is tied to the
            ' "RowChanged" value that fp_Save_security_group_privilege checks in hdnRowChanged.
            CType(e.Item.FindControl("chkDefault"), CheckBox).Attributes.Add("onclick", "fnCheckUnCheck(this.id);fpSetRowChangedState(this);")

            ' The onchange event of the textbox is invoking javascript code
            CType(e.Item.FindControl("txtname"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")

            ' Runs only right after an add, when lsAddedRecord still holds a GUID string.
            If lsAddedRecord & "" <> "" Then 'if item was later added else javascript error occurs
                If lsAddedRecord = e.Item.Cells(0).Text Then 'if the current row is newly added one
                    lsAddedRecord = e.Item.ItemIndex
                End If

            End If
        End If
    End Sub

    Private Sub gridGroup_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridGroup.SelectedIndexChanged
        Dim ls_GroupID As String
        ls_GroupID = gridGroup.SelectedItem.Cells(0).Text
        bindPrivilegeGrid(ls_GroupID)

    End Sub

    Private Sub WorkGroupSecurity_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
    End Sub

    ''' <summary>
    ''' Clicking the same column flips its direction; a new column starts ascending. For example,
    ''' clicking name twice gives "name ASC", then "name DESC".
    ''' </summary>
    Private Sub gridGroup_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridGroup.SortCommand
        ' Setting sort order for gridGroup in ViewState
        If ViewState("fs_LastSortField") = e.SortExpression.ToString Then

            ' Sort expression exists, toggle sort direction from current view state
            If ViewState("fs_LastSortOrder") = "ASC" Then

                ' Objects sort direction is currently "Ascending"
                ' Set new sort direction to "Descending" in view state
                ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
                ViewState("fs_LastSortOrder") = "DESC"
            Else

                ' Objects sort direction is currently "Descending"
                ' Set new sort direction to "Ascending" in view state
                ViewState("OrderBy") = e.SortExpression.ToString & " ASC"
                ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else

            ' New sort expression, set new expression and set default dort direction
            ViewState("OrderBy") = e.SortExpression.ToString & " ASC"
            ViewState("fs_LastSortField") = e.SortExpression.ToString
            ViewState("fs_LastSortOrder") = "ASC"
        End If

        bindGridGroup()
    End Sub

    Protected Sub fp_Save_security_group_privilege()
        Dim lo_Privilege As New security_group_privilege
        Dim lo_PrivilegesUsers As New user_security_privilege
        Dim lo_Group As security_group
        Dim i As Integer

        For i = 0 To gridPrivilege.Items.Count - 1
            ' Cell 3 holds the stored allowed flag. The checkbox becomes a number: VB's True is
            ' -1, times -1 gives 1, and unchecked gives 0. Only rows whose checkbox differs from
            ' that stored value are written.
            If CType(gridPrivilege.Items(i).Cells(3).Text & "", Double) <> CType(gridPrivilege.Items(i).FindControl("chkAllowed"), CheckBox).Checked * -(CStr(1).ToString) Then

                lo_Privilege.is_allowed = If(CType(gridPrivilege.Items(i).FindControl("chkAllowed"), CheckBox).Checked = True, 1, 0)
                ' The row's first cell holds the security_group_privilege_id used as the update
                ' key.
                lo_Privilege.Update_security_group_privilege(New Guid(CType(gridPrivilege.Items(i).Cells(0).Text, String)))

                lo_PrivilegesUsers.is_allowed = If(CType(gridPrivilege.Items(i).FindControl("chkAllowed"), CheckBox).Checked = True, 1, 0)
                lo_PrivilegesUsers.is_custom = 0
                ' Pushes the same allowed value to the users' privilege records, keyed by the
                ' GUIDs in cells 5 and 4, with is_custom cleared to 0.
                lo_PrivilegesUsers.Update_user_security_privilege_by_security_privilege_id(New Guid(CType(gridPrivilege.Items(i).Cells(5).Text, String)), New Guid(CType(gridPrivilege.Items(i).Cells(4).Text, String)))
            End If
        Next

        Dim j As Integer
        lo_Group = New security_group

        For j = 0 To gridGroup.Items.Count - 1
            ' Only group rows flagged "RowChanged" in their hidden field are saved; the flag is
            ' cleared so the row is not saved again.
            If CType(CType(gridGroup.Items(j).FindControl("hdnRowChanged"), HiddenField).Value & "", String) = "RowChanged" Then
                CType(gridGroup.Items(j).FindControl("hdnRowChanged"), HiddenField).Value = ""
                lo_Group.name = CType(gridGroup.Items(j).FindControl("txtname"), TextBox).Text
                lo_Group.is_default = If(CType(gridGroup.Items(j).FindControl("chkDefault"), CheckBox).Checked, 1, 0)
                ' The reset runs before each changed row's update, so that row's own is_default
                ' value is written after it.
                lo_Group.Reset_Default_Field_security_group()
                lo_Group.Update_security_group(New Guid(CType(gridGroup.Items(j).Cells(0).Text, String)))
            End If
        Next

    End Sub

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdSave.Click
        fp_Save_security_group_privilege()
    End Sub

    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs, Optional ByVal pFromCode As Boolean = False) Handles lnkSave.Click

        fp_Save_security_group_privilege()
        ' Shows the success message only when the user clicked the link; calls made from code pass
        ' True to suppress it.
        If pFromCode = False Then
            ScriptManager.RegisterStartupScript(Me.Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
        End If

    End Sub
End Class
