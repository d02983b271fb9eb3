' Handles the postbacks of the project page's team and phase sections. Choosing a phase in
' treeviewPhases loads its project_phase row into the edit fields. The team buttons add
' project_member rows, either for one employee or for every active member of a template team, and
' can refresh their bill rates. The phase buttons copy template phases with their job codes,
' delete phases or job codes that no slip uses, and save edits. Most handlers take the project id
' from Session("pid"), query the connection held in Session("cnGlobal"), and then rebuild the grid
' or tree they changed.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports ElriTec.mdlData
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Services
Imports System.Web.Script.Services

Partial Public Class ProjectAddress
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shows the selected phase in the edit panel. A leaf phase shows its own budget_hours and the
    ''' box stays editable. A phase with children shows the sum of the hours of every leaf below it,
    ''' and the box is locked. hdnpreVal always receives the value shown. lnkbtnDeletePhases_Click
    ''' also calls this directly with Nothing arguments, so it reads only the tree and never sender
    ''' or e.
    ''' </summary>
    Protected Sub treeviewPhases_SelectedNodeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles treeviewPhases.SelectedNodeChanged
        Try
            ' With no selection the handler stops here, before Guid.Parse would throw on an empty
            ' value.
            If Convert.ToString(treeviewPhases.SelectedValue) = "" Then
                Exit Sub
            End If
            Dim PhaseId As String = treeviewPhases.SelectedNode.Value
            ' Parsing and printing the Guid puts the node value in standard hyphenated form. A
            ' value that is not a Guid throws and jumps to the Catch, so nothing is loaded.
            Dim PhaseKey As String = Guid.Parse(PhaseId).ToString()
            ' The hidden field receives the phase id string itself.
            hdnSelectedPhaseNodeSortOrder.Value = PhaseId

            Dim dRow As DataRow
            Dim dtPhase As DataTable
            Dim Sql As String = "SELECT * FROM project_phase WHERE project_phase_id = '" & PhaseKey & "';"

            dtPhase = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), Sql)
            If dtPhase.Rows.Count > 0 Then
                dRow = dtPhase.Rows(0)
                txtPhaseDetails.Text = dRow("phase_name") & ""
                ' Counts the direct children. Appending "" and comparing with 0 makes VB convert
                ' the scalar to a number, and zero children marks a leaf.
                If 0 = (gf_ExecuteQueryScalar("SELECT COUNT(*) FROM project_phase WHERE parent_id = '" & PhaseKey & "';", HttpContext.Current.Session("cnGlobal")) & "") Then
                    txtBudgetHrs.Text = dRow("budget_hours") & ""
                    hdnpreVal.Value = dRow("budget_hours") & ""
                    txtBudgetHrs.Enabled = True
                Else
                    Dim Sql1 As String
                    ' A recursive CTE. The anchor emits every phase, with budget_hours only for
                    ' rows that have no child and NULL for the rest. The recursive part walks each
                    ' row up to its parent and carries those hours along. The final SUM at the
                    ' selected id then adds every leaf below it. Example: P has leaf A (10) and
                    ' child B, and B has leaf C (5). A's 10 climbs to P. C's 5 climbs to B and
                    ' then to P. P's anchor row is NULL, so the sum for P is 15.
                    Sql1 = "WITH DirectReports ([project_phase_id], [parent_id], total_budget_hours)"
                    Sql1 &= " AS"
                    Sql1 &= " ("
                    ' The vbTab joins the fragments, which have no spaces of their own. Without
                    ' it, "total_budget_hours" and "FROM" would run together into one token.
                    Sql1 &= vbTab & "SELECT a.[project_phase_id], a.[parent_id], "
                    Sql1 &= vbTab & "CASE WHEN b.[project_phase_id] IS NULL THEN a.[budget_hours] END AS total_budget_hours"
                    Sql1 &= vbTab & "FROM project_phase a LEFT JOIN project_phase b"
                    Sql1 &= vbTab & "ON a.project_phase_id=b.parent_id "
                    Sql1 &= " "
                    Sql1 &= "   UNION ALL"
                    Sql1 &= " "
                    Sql1 &= " "
                    Sql1 &= "   SELECT e.[project_phase_id], e.[parent_id], total_budget_hours"
                    Sql1 &= "   FROM [project_phase] AS e"
                    Sql1 &= "   INNER JOIN DirectReports AS d"
                    Sql1 &= "   ON e.[project_phase_id] = d.[parent_id]"
                    Sql1 &= " )"
                    Sql1 &= " "
                    Sql1 &= " SELECT SUM(total_budget_hours)"
                    Sql1 &= " FROM DirectReports"
                    Sql1 &= " " & "WHERE [project_phase_id] = '" & PhaseKey & "'"
                    ' The value is derived from the leaves, so the box is disabled and hdnpreVal
                    ' gets the same sum.
                    txtBudgetHrs.Text = gf_ExecuteQueryScalar(Sql1, HttpContext.Current.Session("cnGlobal"))
                    hdnpreVal.Value = txtBudgetHrs.Text
                    txtBudgetHrs.Enabled = False

                End If

                ' Active flag
                If dtPhase.Rows(0)("flag_active").ToString <> "0" And dtPhase.Rows(0)("flag_active").ToString <> "" Then
                    ' A flag counts as set for any stored value except "0" or NULL. NULL gives an
                    ' empty string through ToString. The hourly and cap flags below follow the
                    ' same rule.
                    chkActive.Checked = True
                Else
                    chkActive.Checked = False
                End If

                ' Hourly Flag
                If (dtPhase.Rows(0)("flag_hourly_fee").ToString <> "0" And dtPhase.Rows(0)("flag_hourly_fee").ToString <> "") Then
                    chkHourly.Checked = True
                Else
                    chkHourly.Checked = False
                End If

                ' Cap flag
                If (dtPhase.Rows(0)("flag_hourly_cap").ToString <> "0" And dtPhase.Rows(0)("flag_hourly_cap").ToString <> "") Then
                    chkCap.Checked = True
                Else
                    chkCap.Checked = False
                End If

                ' For a sub-phase, cap and hourly cannot be edited. The parent name comes from the
                ' tree node and the parent id from the row. A root phase clears the parent text
                ' and re-enables both boxes.
                If Not treeviewPhases.SelectedNode.Parent Is Nothing Then
                    chkCap.Enabled = False
                    chkHourly.Enabled = False
                    txtParentPhase.Text = treeviewPhases.SelectedNode.Parent.Text
                    hdnParentPhaseId.Value = dRow("parent_id").ToString()

                Else
                    txtParentPhase.Text = ""
                    chkCap.Enabled = True
                    chkHourly.Enabled = True

                End If

            End If
            dtPhase.Dispose()
            dRow = Nothing

            ' The job-code tree appears only for a node with no child nodes in the phase tree, and
            ' fp_fillCheckList fills it for that node.
            If treeviewPhases.SelectedNode.ChildNodes.Count > 0 Then
                treeviewJobCodes.Visible = False
            Else
                treeviewJobCodes.Visible = True
                fp_fillCheckList()
            End If

            ' The stored node_has_children flag then decides visibility again and overrides the
            ' choice above. If the query returned no row, Rows(0) throws here and control passes
            ' to the Catch.
            If dtPhase.Rows(0)("node_has_children").ToString() = "1" Then
                treeviewJobCodes.Visible = False
            Else
                treeviewJobCodes.Visible = True
            End If

        Catch Exp As Exception

        End Try
        ' This sits outside the Try, so it runs even when loading failed. When element 20 of
        ' Session("ProjectSec") is "0", every phase edit control is disabled.
        If (Session("ProjectSec")(20) = "0") Then
            txtPhaseDetails.Enabled = False
            txtBudgetHrs.Enabled = False
            chkCap.Enabled = False
            chkActive.Enabled = False
            chkHourly.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Adds the employee whose id is in hdn_EmpId to the project. The member gets the employee's
    ''' bill rate from user_hr and a sort order one past the current highest. An employee already on
    ''' the project is skipped without a message.
    ''' </summary>
    Protected Sub btnOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Try
            ViewState("EmpId") = hdn_EmpId.Value
            ' Insert Members information in Project_member
            Dim projectMember As New Project_member
            Dim Project_id As String = Session("pid").ToString
            Dim sql As String
            sql = "SELECT ISNULL(UH.bill_rate,0) From user_hr UH"
            sql += " INNER JOIN user_table U  ON UH.user_hr_id = U.user_hr_id "
            sql += " WHERE UH.ol_client_id=1"
            sql += " AND U.user_id = '" & Replace(ViewState("EmpId"), "'", "''") & "' "
            Dim dtBillRate As New DataTable
            dtBillRate = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), sql)

            sql = ""
            sql = "SELECT count(PM.project_member_id) FROM project_member PM " & _
                    " WHERE PM.ol_client_id = 1 AND PM.project_id = '" + Project_id + "'" & _
                    " AND PM.user_id = '" + Replace(hdn_EmpId.Value, "'", "''") + "'"

            Dim maxid As String = ""
            Dim EmpInProject As String = gf_ExecuteQueryScalar(sql, HttpContext.Current.Session("cnGlobal"))

            ' An existing row for this user ends the handler, so the same user is never inserted
            ' twice.
            If CInt(EmpInProject) > 0 Then
                Exit Sub
            Else
                sql = "SELECT max(PM.sort_order) FROM project_member PM " & _
                                " WHERE PM.ol_client_id = 1 AND PM.project_id = '" + Project_id + "';"
                maxid = gf_ExecuteQueryScalar(sql, HttpContext.Current.Session("cnGlobal"))
                ' With no members yet, MAX returns NULL, which arrives as "". Setting it to 0
                ' gives the first member sort_order 1.
                If maxid = "" Then
                    maxid = 0
                End If
                projectMember.project_member_id = System.Guid.NewGuid()
                projectMember.project_id = System.Guid.Parse(Project_id)
                projectMember.user_id = System.Guid.Parse(hdn_EmpId.Value)
                projectMember.flag_active = 1
                projectMember.shuffle = 0


                ' This is the rate found by the first query. If the user has no user_hr row,
                ' Rows(0) throws and no member is inserted.
                projectMember.bill_rate = dtBillRate.Rows(0)(0)

                projectMember.ol_client_id = 1
                ' maxid is a string, so + makes VB add numerically: "4" + 1 gives 5. Both the grid
                ' and the employee dropdown are then refreshed.
                projectMember.sort_order = CInt(maxid + 1)
                projectMember.Insert_project_member()
                bindGrid()
                fp_fill_Employee_Dropdown()
            End If
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Caches lookup lists in Session for the page's autocomplete inputs. Each query folds the
    ''' display text and the id into one ID column, separated by " |. ". Example: description "X"
    ''' and id 7 become "X |. 7". Any failing query ends the caching at that point, and later lists
    ''' are left unset.
    ''' </summary>
    Protected Sub fillAjaxSessions()
        Try
            Dim sSql As String = ""

            ' Department 
            sSql = ""
            sSql = "SELECT description + ' |. ' +  CAST(vl_values_id AS VARCHAR(100))  as ID From value_lists_values WHERE vl_id='" & "24" & "';"
            Session("Project_Department_ajax") = gf_GetDataTable(Session("cnGlobal"), sSql, 0, 4, Session("MaximumRecords"), True)

            ' Country
            sSql = ""
            sSql = "SELECT description + ' |. ' +  CAST(vl_values_id AS VARCHAR(100))  as ID From value_lists_values WHERE vl_id='" & "11" & "';"
            Session("Project_Country_ajax") = gf_GetDataTable(Session("cnGlobal"), sSql, 0, 4, Session("MaximumRecords"), True)

            'Originator
            sSql = ""
            sSql = "SELECT clc_user_name + ' |. ' +  CAST(user_id AS VARCHAR(100))  as ID From user_table WHERE (is_deleted IS NULL OR is_deleted=0) ORDER BY clc_user_name;"

            Session("Project_Originator_ajax") = gf_GetDataTable(Session("cnGlobal"), sSql, 0, 4, Session("MaximumRecords"), True)

            'Principal
            sSql = ""
            sSql = "SELECT clc_user_name  + ' |. ' +  CAST(user_id AS VARCHAR(100))  as ID From user_table where principal_flag='1' AND is_active='1' AND (is_deleted IS NULL OR is_deleted=0) ORDER BY clc_user_name;"

            Session("Project_Principal_ajax") = gf_GetDataTable(Session("cnGlobal"), sSql, 0, 4, Session("MaximumRecords"), True)

            'Project Leader
            sSql = ""
            sSql = "SELECT clc_user_name  + ' |. ' +  CAST(user_id AS VARCHAR(100))  as ID From user_table WHERE is_active='1' AND (is_deleted IS NULL OR is_deleted=0) ORDER BY clc_user_name;"

            Session("Project_ProjectLeader_ajax") = gf_GetDataTable(Session("cnGlobal"), sSql, 0, 4, Session("MaximumRecords"), True)

            'Role         
            Session("ProjectTeams_Role") = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), "Select [description] + ' |. ' + CAST(vl_values_id AS VARCHAR(100)) AS ID FROM [value_lists_values] WHERE vl_id=4;")

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Copies the active members of the template team in hdn_TeamId, in their template sort_order.
    ''' Each member keeps the template's team id, user, slip-approval flag, sort order and billing
    ''' rate. The role description is looked up by role_id. Users already on the project are
    ''' skipped. One Project_member object is reused, and every field it inserts is assigned again
    ''' on each pass.
    ''' </summary>
    Protected Sub btnTeamOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTeamOk.Click
        Try
            ' Insert Members information from templates in Project_member
            Dim projectMember As New Project_member
            Dim Project_id As String = Session("pid").ToString
            Dim sql As String
            sql = "SELECT PTM.pref_project_team_id, PTM.user_id,PTM.role_id,isnull(PTM.billing_rate,0)as billing_rate,PTM.flag_active, isnull(PTM.flag_approve_slips,0)as flag_approve_slips,PTM.sort_order" & _
                  " FROM pref_project_team PT INNER JOIN pref_project_team_member PTM ON PT.pref_project_team_id = PTM.pref_project_team_id" & _
                  " WHERE PT.pref_project_team_id = '" & Replace(hdn_TeamId.Value, "'", "''") & "'" & _
                  " AND PT.ol_client_id = 1 AND PTM.flag_active = 1 ORDER BY PTM.sort_order;"
            Dim dt As New DataTable
            dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), sql)

            Dim count As Integer
            For count = 0 To dt.Rows.Count - 1
                sql = ""
                sql = "SELECT count(PM.project_member_id) FROM project_member PM " & _
                        " WHERE PM.ol_client_id = 1 AND PM.project_id = '" + Project_id + "'" & _
                        " AND PM.user_id = '" + dt.Rows(count).Item("user_id").ToString + "'"

                Dim EmpInProject As String = gf_ExecuteQueryScalar(sql, HttpContext.Current.Session("cnGlobal"))
                ' Zero means this user is not yet a member of the project.
                If CInt(EmpInProject) = 0 Then
                    projectMember.project_member_id = System.Guid.NewGuid()
                    projectMember.project_id = System.Guid.Parse(Project_id)
                    projectMember.project_team_id = dt.Rows(count).Item("pref_project_team_id")
                    projectMember.user_id = dt.Rows(count).Item("user_id")
                    projectMember.flag_active = 1
                    projectMember.flag_approve_slips = dt.Rows(count).Item("flag_approve_slips")
                    projectMember.sort_order = dt.Rows(count).Item("sort_order")
                    projectMember.shuffle = False
                    If IsDBNull(dt.Rows(count).Item("billing_rate")) Then
                        projectMember.bill_rate = 0
                    Else
                        projectMember.bill_rate = dt.Rows(count).Item("billing_rate")
                    End If
                    sql = ""
                    ' role_id is stored on the template, but the member keeps the role's
                    ' description text.
                    sql = "SELECT description FROM value_lists_values WHERE vl_values_id='" + dt.Rows(count).Item("role_id").ToString + "' ;"
                    Dim RoleName As String = gf_ExecuteQueryScalar(sql, HttpContext.Current.Session("cnGlobal"))
                    projectMember.member_role = RoleName
                    projectMember.ol_client_id = 1
                    projectMember.Insert_project_member()
                End If
            Next
            bindGrid()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the bill rate of each row in the grid source cached in
    ''' ViewState("vsGridDatasource"). A row that has a template team takes the rate from that
    ''' team's template member. Any other row takes the employee's user_hr rate. Only
    ''' project_member_id and bill_rate are set before each update, and the grid is rebound
    ''' afterward.
    ''' </summary>
    Protected Sub btnupdaterates_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnupdaterates.Click
        Try
            Dim Project_id As Guid = Guid.Parse(Session("pid").ToString)
            Dim projectMember As New Project_member
            Dim sql As String
            Dim dt As DataTable
            Dim count As Integer
            Dim rate As String
            ' Binds the rate from employees to modify rates grid
            dt = New DataTable
            dt = ViewState("vsGridDatasource")
            If Not dt Is Nothing Then
                If dt.Rows.Count > 0 Then
                    For count = 0 To dt.Rows.Count - 1
                        ' A blank pref_project_team_id marks a member that did not come from a
                        ' template. btnOk_Click adds such members without a team id.
                        If dt.Rows(count).Item("pref_project_team_id").ToString <> "" Then
                            ' Gets rate from template
                            sql = "SELECT isnull(PTM.billing_rate,0)as billing_rate FROM pref_project_team_member PTM " & _
                           " WHERE PTM.ol_client_id = 1"
                            sql = sql & " AND PTM.pref_project_team_id = '" & dt.Rows(count).Item("pref_project_team_id").ToString & "'"
                            sql = sql & " AND PTM.user_id = '" & dt.Rows(count).Item("user_id").ToString & "'"
                            rate = gf_ExecuteQueryScalar(sql, HttpContext.Current.Session("cnGlobal"))
                            ' An empty result means no template member row exists, and the rate is
                            ' left unchanged. ISNULL turns a NULL rate on an existing row into 0.
                            If rate <> "" Then
                                projectMember.project_member_id = Guid.Parse(dt.Rows(count).Item("project_member_id").ToString)
                                projectMember.bill_rate = CDbl(rate)
                                projectMember.Update_project_member(dt.Rows(count).Item("project_member_id"))
                            End If
                        Else
                            'Gets rate from Employee
                            sql = "SELECT isnull(UH.bill_rate,0) as bill_rate FROM user_hr UH"
                            sql += " INNER JOIN [user_table] U"
                            sql += " ON UH.user_hr_id = U.user_hr_id"
                            sql = sql & " WHERE UH.ol_client_id = 1" & _
                           " AND U.user_id = '" & dt.Rows(count).Item("user_id").ToString & "'"
                            rate = gf_ExecuteQueryScalar(sql, HttpContext.Current.Session("cnGlobal"))
                            ' The same rule applies here. A user with no user_hr row keeps the
                            ' current rate.
                            If rate <> "" Then
                                projectMember.project_member_id = Guid.Parse(dt.Rows(count).Item("project_member_id").ToString)
                                projectMember.bill_rate = CDbl(rate)
                                projectMember.Update_project_member(dt.Rows(count).Item("project_member_id"))
                            End If
                        End If
                    Next
                    bindGrid()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub


    Protected Sub btnBillingClient_Click(sender As Object, e As EventArgs) Handles btnBillingClient.Click
        ' this event is not implemented.
    End Sub


    Protected Sub lnkSave_Click(sender As Object, e As EventArgs) Handles lnkSave.Click
        fp_UpdateProject()
    End Sub
    ''' <summary>
    ''' Only "Active" is passed here. fp_ActiveInactiveTeam also accepts "InActive".
    ''' </summary>
    Protected Sub btnActive_Click(sender As Object, e As EventArgs) Handles btnActive.Click
        fp_ActiveInactiveTeam("Active")
    End Sub
    Protected Sub lnkbtnSaveJobcodes_Click(sender As Object, e As EventArgs) Handles lnkbtnSaveJobcodes.Click
        update_JobCodes()
    End Sub
    ''' <summary>
    ''' Sets flag_active on every project member whose id is listed in hdnActiveInactive, separated
    ''' by '^'. "Active" gives 1 and "InActive" gives 0. Any other value leaves Flag at its default
    ''' of 0.
    ''' </summary>
    Private Sub fp_ActiveInactiveTeam([Type] As String)
        Try
            Dim projectMember As New Project_member
            Dim Flag As Integer
            If [Type] = "Active" Then
                Flag = 1
            ElseIf [Type] = "InActive" Then
                Flag = 0
            End If
            ' Example: "a^b^" splits into "a", "b" and "". The empty piece is skipped below.
            Dim memberIds = hdnActiveInactive.Value.Split("^"c)
            For i As Integer = 0 To memberIds.Length - 1
                If memberIds(i) <> "" Then
                    projectMember.flag_active = Flag
                    projectMember.project_member_id = Guid.Parse(memberIds(i))
                    ' Guid.Parse throws on a malformed id. That ends the loop in the Catch, and
                    ' ids earlier in the list stay updated.
                    projectMember.Update_project_member(projectMember.project_member_id)
                End If
            Next
            If memberIds.Length <= 1 And memberIds(0) = "" Then
                bindGrid()
            Else
                bindGrid()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Protected Sub lnkbtnSavePhases_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkbtnSavePhases.Click
        update_Phases()
    End Sub

    ''' <summary>
    ''' Deletes the selected phase only when no slip of the project uses it, and otherwise shows an
    ''' alert. After a delete, it resets the fields and rebuilds both the template list and the
    ''' tree. Setting Selected in code does not raise SelectedNodeChanged, so the handler is then
    ''' called by hand to load the first node.
    ''' </summary>
    Protected Sub lnkbtnDeletePhases_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkbtnDeletePhases.Click
        Try
            ' Is there anything in the tree view to delete?
            If treeviewPhases.SelectedNode Is Nothing Then
                Exit Sub
            End If

            ' Delete the selected node and all its chidren from project_phase, project_phase_task, project_phase_code table

            Dim projPhase As project_phase = New project_phase

            If (projPhase.validateIfPhasehasSlips(treeviewPhases.SelectedNode.Value)) Then

                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "msg", "alert('This phase cannot be deleted as it is in use by the slips for this project.');", True)
            Else
                projPhase.delete_PhasesTasksCodes(treeviewPhases.SelectedNode.Value)
                ' This runs after the delete but before the tree is rebuilt, so SelectedNode still
                ' points at the removed phase and its parent node.
                fp_updateParentBudgetedHRS(treeviewPhases.SelectedNode)
                fp_ClearControls() 'when phase delete all fields will reset

                ' Reload templates according to project type
                LoadTemplatePhases()
                ' Rebuild the phases treeview by clearing it and caling the populate code
                If treeviewPhases.Nodes.Count > 0 Then
                    treeviewPhases.Nodes.Clear()
                    fp_PopulateRootLevel()

                    ' Select the first node
                    treeviewPhases.Nodes(0).Selected = True
                    treeviewPhases_SelectedNodeChanged(Nothing, Nothing)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Deletes the selected job code only when no slip uses it or one of its direct children. The
    ''' children are checked first, and the loop stops at the first one with a slip. The selected
    ''' node itself is checked only when no child has one. A slip found anywhere shows an alert
    ''' instead of deleting.
    ''' </summary>
    Protected Sub lnkbtnDeleteJobcodes_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkbtnDeleteJobcodes.Click
        Try
            If treeviewJobCodes.SelectedNode Is Nothing Then
                Exit Sub
            End If
            ' If it is parent node do validation to check its children nodes are having Slips
            Dim _isChildrenHavingSlips As Boolean
            Dim _isSlipFoundInChildren As Boolean = False
            If Not treeviewJobCodes.SelectedNode.Parent Is Nothing Then
                _isChildrenHavingSlips = phase_JobcodeHasSlip(treeviewJobCodes.SelectedNode.Value, "Jobcode", treeviewJobCodes.SelectedNode)
                If _isChildrenHavingSlips = True Then
                    _isChildrenHavingSlips = True
                Else
                    _isChildrenHavingSlips = False
                End If
            End If
            For Each node As TreeNode In treeviewJobCodes.SelectedNode.ChildNodes
                _isChildrenHavingSlips = phase_JobcodeHasSlip(node.Value, "Jobcode", node)
                If _isChildrenHavingSlips = True Then
                    _isChildrenHavingSlips = True
                    _isSlipFoundInChildren = True
                    Exit For
                Else
                    _isChildrenHavingSlips = False
                End If
            Next
            ' A slip found in a child already leaves the flag True, so the selected node's own
            ' check is skipped.
            If Not _isSlipFoundInChildren Then
                ' Do validations for selected nodes
                _isChildrenHavingSlips = phase_JobcodeHasSlip(treeviewJobCodes.SelectedNode.Value, "Jobcode", treeviewJobCodes.SelectedNode)
                If _isChildrenHavingSlips = True Then
                    _isChildrenHavingSlips = True
                Else
                    _isChildrenHavingSlips = False
                End If
            End If
            If Not (_isChildrenHavingSlips) = True Then

                delete_JobCodes()

            Else
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "msg", "alert('This Job code cannot be deleted as it is in use by the slips for this project.');", True)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Protected Sub cmdClearPhaseParent_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdClearPhaseParent.Click
        clear_Phase_Parent()
    End Sub

    ''' <summary>
    ''' OK of the template-phase picker: copies the phase picked in ddlprojectPhase ("All", Guid.Empty:
    ''' every unused root phase of the project type) with its sub-phases and their job codes.
    ''' </summary>
    Protected Sub btnPhaseOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPhaseOk.Click
        Try
            ' SqlDataAdapter.Fill opens a closed connection by itself. The ExecuteNonQuery below,
            ' however, needs the Session("cnGlobal") connection to be open already.
            Dim lo_Cn As SqlConnection = CType(Session("cnGlobal"), SqlConnection)
            Dim dt As New DataTable
            ' Template phases already copied into this project are left out through their stored
            ' pref_phase_id. Pressing OK again therefore never copies the same template phase
            ' twice, and their children are not reached either.
            Using lo_Cmd As New SqlCommand("SELECT description, pref_phase_id, parent_id, active_flag, hourly_flag, allocated FROM pref_phases WHERE pref_phase_id NOT IN " & _
                                           "(SELECT pref_phase_id FROM project_phase WHERE project_id = @project_id AND pref_phase_id IS NOT NULL) AND pref_project_types_id = @type_id ORDER BY parent_id, sort_order ASC;", lo_Cn)
                lo_Cmd.Parameters.AddWithValue("@project_id", Session("pid").ToString)
                lo_Cmd.Parameters.AddWithValue("@type_id", hdnProjectTypeId.Value)
                Using lo_DA As New SqlDataAdapter(lo_Cmd)
                    lo_DA.Fill(dt)
                End Using
            End Using

            Dim lsParents As String = ""
            For Each dRow As DataRow In dt.Select()
                ' A template row counts as a root when parent_id is NULL, empty or Guid.Empty.
                Dim lbRoot As Boolean = dRow("parent_id").ToString = "" OrElse dRow("parent_id").ToString = Guid.Empty.ToString
                ' With "All" chosen, each root is copied. Otherwise only the row whose id matches
                ' the picked value is copied. Either way, its descendants follow through
                ' fp_FindPrefPhaseChildren.
                If (ddlprojectPhase.SelectedValue = Guid.Empty.ToString AndAlso lbRoot) OrElse dRow("pref_phase_id").ToString = ddlprojectPhase.SelectedValue Then
                    lsParents &= fp_InsertPhase(dRow)
                    lsParents &= fp_FindPrefPhaseChildren(dt, dRow("pref_phase_id").ToString, "")
                End If
            Next

            ' Each "new id;template parent id'" pair points the new sub-phase at the project phase made from its template parent.
            For Each lsItem As String In lsParents.Split("'"c)
                ' The pair list ends with "'", so splitting leaves an empty last piece. Example:
                ' "n1;p1'n2;p2'" gives "n1;p1", "n2;p2" and "".
                If lsItem = "" Then Continue For
                ' The first UPDATE finds the project phase copied from the template parent. If
                ' that parent was never copied into the project, the subquery finds no row and
                ' parent_id becomes NULL. The second UPDATE sets node_has_children on the parent,
                ' which the selection handler reads to hide job codes.
                Using lo_Cmd As New SqlCommand("UPDATE project_phase SET parent_id = (SELECT project_phase_id FROM project_phase WHERE pref_phase_id = @pref_parent AND project_id = @project_id) WHERE project_phase_id = @phase_id; " & _
                                               "UPDATE project_phase SET node_has_children = 1 WHERE pref_phase_id = @pref_parent AND project_id = @project_id;", lo_Cn)
                    lo_Cmd.Parameters.AddWithValue("@pref_parent", lsItem.Split(";"c)(1))
                    lo_Cmd.Parameters.AddWithValue("@project_id", Session("pid").ToString)
                    lo_Cmd.Parameters.AddWithValue("@phase_id", lsItem.Split(";"c)(0))
                    lo_Cmd.ExecuteNonQuery()
                End Using
            Next

            ' Rebuilds the phase tree and the template picker from the database after the copy.
            treeviewPhases.Nodes.Clear()
            fp_PopulateRootLevel()
            LoadTemplatePhases()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts one project_phase built from a template row. It gets a new id, copies the template's
    ''' name, flags and allocated hours, and copies the job codes of that template phase. For a
    ''' non-root row, it returns "new id;template parent id'" so that btnPhaseOk_Click can link the
    ''' parent later. A root row returns "".
    ''' </summary>
    Private Function fp_InsertPhase(ByVal dRow As DataRow) As String
        Try
            Dim projPhase As New project_phase
            Dim flgActive As Boolean = True
            Dim _strConditon As String = ""
            projPhase.project_id = System.Guid.Parse(Session("pid"))
            projPhase.project_phase_id = System.Guid.NewGuid()
            projPhase.ol_client_id = Session("gs_ol_client").ToString
            Dim maxOrderSql As String = "SELECT max(sort_order) FROM project_phase WHERE ol_client_id = 1 AND project_id='" & projPhase.project_id.ToString & "';"
            Dim maxOrderVal As String = gf_ExecuteQueryScalar(maxOrderSql, HttpContext.Current.Session("cnGlobal"))
            ' Sort order goes one past the project's highest. Example: a highest of 7 gives 8, and
            ' a project with no phases yet starts at 1.
            If maxOrderVal = "" Then
                projPhase.sort_order = 1
            Else
                projPhase.sort_order = CInt(maxOrderVal) + 1
            End If
            projPhase.phase_name = dRow("description")
            projPhase.flag_active = dRow("active_flag").ToString
            projPhase.flag_hourly_cap = "0"
            projPhase.flag_hourly_fee = dRow("hourly_flag").ToString
            projPhase.budget_hours = "0"
            ' VB passes the property ByRef by copying the value back. TryParse writes 0 when
            ' allocated is empty or not a number, so the budget is either the template's value or
            ' 0.
            Double.TryParse(dRow("allocated").ToString, projPhase.budget_hours)
            projPhase.flag_show_on_invoice = "1"

            projPhase.pref_phase_id = dRow("pref_phase_id")

            ' This is overwritten on each insert, so after a batch it holds the last phase
            ' inserted.
            ViewState("NodetoSelect") = projPhase.project_phase_id
            If (dRow("parent_id").ToString <> "") AndAlso (dRow("parent_id").ToString <> "00000000-0000-0000-0000-000000000000") Then
                _strConditon = projPhase.project_phase_id.ToString & ";" & dRow("parent_id").ToString & "'"
            End If

            projPhase.Insert_project_phase(True)

            ' Job codes are copied only when the row carries a template phase id.
            If Not IsDBNull(dRow("pref_phase_id")) Then
                Add_Project_Job_Codes(dRow("pref_phase_id").ToString, projPhase.project_phase_id.ToString)
            End If
            Return _strConditon
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Walks the template table depth first from pParentID. For each child, it inserts the child
    ''' and then the child's own descendants, adding their link pairs to lsTemp. A parent is always
    ''' inserted before its children, so every new parent row exists when btnPhaseOk_Click applies
    ''' the links. Example: for template A with child B, and B with child C, it returns
    ''' "newB;A'newC;B'".
    ''' </summary>
    Private Function fp_FindPrefPhaseChildren(ByVal dtTemp As DataTable, ByVal pParentID As String, ByVal lsTemp As String) As String
        Try
            Dim aDataRows() As DataRow
            aDataRows = dtTemp.Select("parent_id='" & pParentID & "'")

            For Each aDataRow As DataRow In aDataRows
                lsTemp = lsTemp & fp_InsertPhase(aDataRow)
                lsTemp = fp_FindPrefPhaseChildren(dtTemp, aDataRow("pref_phase_id").ToString, lsTemp)
            Next
            Return lsTemp
        Catch ex As Exception

        End Try
    End Function

End Class
