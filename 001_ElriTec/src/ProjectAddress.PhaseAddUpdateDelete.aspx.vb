' Manages a project's phase tree on the ProjectAddress page, with Session("pid") as the current
' project and Session("cnGlobal") as the connection for every query. Buttons add root or child
' phases, save the selected phase, or delete it with all its descendants. Nearly every change is
' followed by clearing treeviewPhases, rebuilding it with fp_PopulateRootLevel and reselecting a
' node through fp_SelectNode. That reselection depends on TreeNodePopulate loading children on
' demand. The template loaders offer only template phases and job codes the project has not used
' yet. Each method catches every exception and returns without reporting it.
#Region "Imports"
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
#End Region

Partial Public Class ProjectAddress
    Inherits System.Web.UI.Page

#Region "Form Designer Variables"




#End Region
#Region "Template Load"
    ''' <summary>
    ''' Fills ddlprojectPhase with the phases of the project type in hdnProjectTypeId that the
    ''' current project has not yet used, ordered by parent_id and then sort_order. The IS NOT NULL
    ''' filter in the subquery is required: in SQL, a single NULL in a NOT IN list makes the test
    ''' unknown for every row, and the query would then return nothing.
    ''' </summary>
    Private Sub LoadTemplatePhases()
        Try
            Dim lsSQLStr As String = "SELECT description,pref_phase_id FROM pref_phases WHERE pref_phase_id NOT IN" &
                                    "(SELECT pref_phase_id FROM project_phase WHERE project_id='" & Session("pid") & "'" _
                                       & " AND pref_phase_id IS NOT NULL)  and pref_project_types_id='" & Replace(hdnProjectTypeId.Value, "'", "''") & "'  ORDER BY parent_id, sort_order asc;"


            Dim dt As New DataTable
            dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsSQLStr)

            ' The "All" entry is added only when at least one unused template phase remains, so an
            ' empty list never offers "All" by itself.
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then

                ' Column 1 is pref_phase_id and column 0 is description, matching the SELECT
                ' order, so "All" carries Guid.Empty as its value.
                Dim dr As DataRow = dt.NewRow
                dr(1) = Guid.Empty
                dr(0) = "All"

                dt.Rows.InsertAt(dr, 0)

                ddlprojectPhase.DataSource = dt
                ddlprojectPhase.DataTextField = "description"
                ddlprojectPhase.DataValueField = "pref_phase_id"
                ddlprojectPhase.DataBind()

            Else
                ddlprojectPhase.Items.Clear()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Fills listJobcodes with the top-level template job codes for the project type that the
    ''' project does not already have. A row counts as top-level when its parent_id is NULL or the
    ''' empty GUID. Client 1 is written into the query text for both the template and the project
    ''' rows.
    ''' </summary>
    Private Sub LoadTemplateJobcodes()
        Try
            Dim lsSQLStr As String = "SELECT PJC.description,PJC.pref_job_code_id FROM pref_job_codes PJC " _
           & "WHERE PJC.ol_client_id = 1 AND (PJC.parent_id IS NULL OR PJC.parent_id = '00000000-0000-0000-0000-000000000000') AND PJC.pref_project_types_id ='" & Replace(hdnProjectTypeId.Value, "'", "''") & "' AND PJC.pref_job_code_id NOT IN " &
            "(SELECT P.pref_job_code_id FROM project_job_code P WHERE P.ol_client_id = 1 " &
            "AND P.project_id = '" & Session("pid") & "'  AND  pref_job_code_id IS NOT NULL) " &
            "ORDER BY PJC.sort_order ASC;"

            Dim dt As New DataTable
            dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsSQLStr)

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then

                Dim dr As DataRow

                ' Existing items are removed before binding so that entries from an earlier load
                ' do not stay in the list.
                listJobcodes.Items.Clear()
                dr = dt.NewRow
                dr(1) = Guid.Empty
                dr(0) = "All"

                dt.Rows.InsertAt(dr, 0)

                listJobcodes.DataSource = dt
                listJobcodes.DataTextField = "description"
                listJobcodes.DataValueField = "pref_job_code_id"
                listJobcodes.DataBind()
            Else
                listJobcodes.Items.Clear()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds a child phase under the selected node, whose Value is a project_phase_id. The new row
    ''' is inactive and named "Edit Description", and it is placed after its siblings. The parent is
    ''' then flagged as having children. The tree is rebuilt, the parent (not the new child) is
    ''' reselected, and its details are reloaded.
    ''' </summary>
    Protected Sub cmdAddChild_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdAddChild.Click
        Dim lsValuePath As String

        Try
            If Not treeviewPhases.SelectedNode Is Nothing Then
                Dim lsParentId As String = treeviewPhases.SelectedNode.Value
                ' The value path is taken now because the tree is cleared later, which would
                ' discard SelectedNode.
                lsValuePath = treeviewPhases.SelectedNode.ValuePath
                Dim project_phase As New project_phase()
                project_phase.project_id = System.Guid.Parse(Session("pid"))
                project_phase.project_phase_id = System.Guid.NewGuid()
                project_phase.ol_client_id = CShort(Session("gs_ol_client").ToString)
                Dim lsMaxSortOrder As String

                ' Guid.Parse followed by ToString puts the GUID in standard form. A value that is
                ' not a GUID throws here, so nothing is inserted.
                Dim lsQuery As String = "SELECT max(sort_order) FROM project_phase " _
                    & "WHERE ol_client_id = 1 AND project_id='" & project_phase.project_id.ToString & "' " _
                    & "AND parent_id='" & System.Guid.Parse(lsParentId).ToString & "';"

                lsMaxSortOrder = gf_ExecuteQueryScalar(lsQuery, HttpContext.Current.Session("cnGlobal"))
                ' An empty scalar is treated as no siblings and starts the order at 1. Otherwise
                ' the highest order plus one is used, so siblings ordered 1, 2 and 4 give the new
                ' child 5.
                If lsMaxSortOrder = "" Then
                    project_phase.sort_order = 1
                Else
                    project_phase.sort_order = CInt(lsMaxSortOrder) + 1
                End If

                project_phase.phase_name = "Edit Description"
                project_phase.flag_active = 0
                project_phase.flag_hourly_cap = 0
                project_phase.flag_hourly_fee = 0
                project_phase.flag_show_on_invoice = 1
                project_phase.parent_id = System.Guid.Parse(lsParentId)
                project_phase.Insert_project_phase(True)

                Dim objParent As New project_phase()

                objParent.node_has_children = 1
                objParent.Update_project_phase(project_phase.parent_id)
                treeviewPhases.Nodes.Clear()
                fp_PopulateRootLevel()

                ' pIsParent is False so that fp_SelectNode expands every ancestor of the parent
                ' first. Without this, a parent below the root would not be found in the rebuilt
                ' tree.
                fp_SelectNode(lsValuePath, False)

                treeviewPhases_SelectedNodeChanged(Nothing, Nothing)

            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Selects the node at lsValuePath, splitting the path on "/". When pIsParent is False, it
    ''' first expands each ancestor prefix, which raises TreeNodePopulate so that children loaded on
    ''' demand exist before FindNode runs. For "a/b/c" the loop expands "a" and then "a/b", but not
    ''' the node itself. A path that is still not found leaves the selection unchanged.
    ''' </summary>
    Public Sub fp_SelectNode(ByVal lsValuePath As String, Optional ByVal pIsParent As Boolean = True)
        Try
            Dim lsValueParts As String()
            If Not pIsParent Then
                lsValueParts = lsValuePath.Split("/")

                Dim lnIndex As Integer

                For lnIndex = 0 To lsValueParts.Length - 2
                    treeviewPhases.FindNode(lsValueParts(0)).Expand()
                    lsValueParts(0) = lsValueParts(0) + "/" + lsValueParts(lnIndex + 1)
                Next
            End If

            Dim objSelNode As TreeNode = treeviewPhases.FindNode(lsValuePath)

            If Not objSelNode Is Nothing Then
                objSelNode.Selected = True
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Adds a top-level phase using the same next-sort-order rule and defaults as
    ''' cmdAddChild_Click, but sets no parent. It then rebuilds the tree and selects the new phase
    ''' directly by its id. This works because a root node's value path is just its value.
    ''' </summary>
    Protected Sub cmdAddRoot_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdAddRoot.Click
        Dim lsSelctedNodeVal As String
        Dim lobjSelectedNode As TreeNode
        Try
            Dim project_phase As New project_phase()
            project_phase.project_id = System.Guid.Parse(Session("pid"))
            project_phase.project_phase_id = System.Guid.NewGuid()
            project_phase.ol_client_id = CShort(Session("gs_ol_client").ToString)
            Dim lsMaxSortOrder As String

            Dim lsQuery As String = "SELECT max(sort_order) FROM project_phase " _
                & "WHERE ol_client_id = 1 AND project_id='" & project_phase.project_id.ToString & "' " _
                & "AND parent_id='" & project_phase.parent_id.ToString & "';"

            lsMaxSortOrder = gf_ExecuteQueryScalar(lsQuery, HttpContext.Current.Session("cnGlobal"))
            If lsMaxSortOrder = "" Then
                project_phase.sort_order = 1
            Else
                project_phase.sort_order = CInt(lsMaxSortOrder) + 1
            End If

            project_phase.phase_name = "Edit Description"
            project_phase.flag_active = 0
            project_phase.flag_hourly_cap = 0
            project_phase.flag_hourly_fee = 0
            project_phase.flag_show_on_invoice = 1
            project_phase.Insert_project_phase(True)
            treeviewPhases.Nodes.Clear()
            fp_PopulateRootLevel()

            lsSelctedNodeVal = project_phase.project_phase_id.ToString()
            lobjSelectedNode = treeviewPhases.FindNode(lsSelctedNodeVal)
            lobjSelectedNode.Selected = True
            treeviewPhases_SelectedNodeChanged(Nothing, Nothing)

        Catch ex As Exception

        End Try
    End Sub

    Protected Sub imgbtnSavePhases_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles imgbtnSavePhases.Click
        update_Phases()
    End Sub

    ''' <summary>
    ''' Saves the selected phase from the detail controls. It also pushes the hourly flags down to
    ''' loaded descendants, copies the name into time_expense, totals budget hours up through the
    ''' ancestors, and removes phase and job-code links that were unchecked in gridCheckList.
    ''' Finally it rebuilds and reselects the tree.
    ''' </summary>
    Private Sub update_Phases()
        Try
            If (Not treeviewPhases.SelectedNode Is Nothing) Then
                Dim lsValuePath As String = treeviewPhases.SelectedNode.ValuePath
                ' lbIsRoot becomes fp_SelectNode's pIsParent. A root can be found directly, while
                ' a deeper node needs its ancestors expanded first.
                Dim lbIsRoot As Boolean = (treeviewPhases.SelectedNode.Depth = 0)
                Dim lsPhaseid As String = treeviewPhases.SelectedNode.Value

                Dim project_phase As New project_phase()

                project_phase.project_phase_id = System.Guid.Parse(lsPhaseid)

                project_phase.phase_name = txtPhaseDetails.Text

                ' Budget hours that are not numeric are saved as 0 rather than rejected.
                If IsNumeric(txtBudgetHrs.Text.Trim) Then
                    project_phase.budget_hours = txtBudgetHrs.Text.Trim
                Else
                    project_phase.budget_hours = 0

                End If
                ' In VB, CInt(True) is -1 and CInt(False) is 0, so Math.Abs turns a checkbox into
                ' a 1 or 0 flag.
                project_phase.flag_hourly_cap = Math.Abs(CInt(chkCap.Checked))
                project_phase.flag_active = Math.Abs(CInt(chkActive.Checked))
                project_phase.flag_hourly_fee = Math.Abs(CInt(chkHourly.Checked))

                Dim lsSQL As String = ""

                ' Only descendants already loaded into ChildNodes are reached by
                ' updatePhaseFlagCap.
                If (treeviewPhases.SelectedNode.ChildNodes.Count > 0) Then
                    updatePhaseFlagCap(treeviewPhases.SelectedNode)
                    lsSQL = "Update project_phase SET node_has_children = 1 WHERE project_phase_id ='" & project_phase.project_phase_id.ToString & "'"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)
                End If
                project_phase.Update_project_phase(System.Guid.Parse(lsPhaseid))

                ' time_expense rows for this phase get the trimmed name with single quotes
                ' doubled, while phase_name above stores txtPhaseDetails.Text as typed.
                lsSQL = "Update time_expense SET clc_display_phasename = '" & Replace(txtPhaseDetails.Text.Trim(), "'", "''") & "'" _
                         & " WHERE phase_id ='" & project_phase.project_phase_id.ToString & "'"

                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)

                ' Root phases have no ancestors to total into, so the rollup runs only for nested
                ' phases.
                If Not treeviewPhases.SelectedNode.Parent Is Nothing Then
                    fp_updateParentBudgetedHRS(treeviewPhases.SelectedNode)
                End If
                Dim project_phase_job_code As New project_phase_job_code()
                Dim liIndex As Integer

                ' Column 0 holds an existing link id. A DataGrid renders an empty cell as
                ' "&nbsp;", so both blank forms are skipped. Only linked rows whose box was
                ' unchecked are deleted.
                For liIndex = 0 To gridCheckList.Items.Count - 1
                    If (gridCheckList.Items(liIndex).Cells(0).Text & "" <> "&nbsp;") And _
                    (gridCheckList.Items(liIndex).Cells(0).Text & "" <> "") Then
                        Dim lbFlag As Boolean = CType(gridCheckList.Items(liIndex).FindControl("chkAssignedFlag"), CheckBox).Checked
                        If (Math.Abs(CInt(lbFlag)) = 0) Then
                            project_phase_job_code.Delete_project_phase_job_code(System.Guid.Parse(gridCheckList.Items(liIndex).Cells(0).Text & ""), "")
                        End If

                    End If
                    If gridCheckList.Items(liIndex).Cells(0).Text & "" = "&nbsp;" Or gridCheckList.Items(liIndex).Cells(0).Text & "" = "" Then
                        Dim lbFlag As Boolean = CType(gridCheckList.Items(liIndex).FindControl("chkAssignedFlag"), CheckBox).Checked
                        If (Math.Abs(CInt(lbFlag)) = 1) Then
                        End If

                    End If
                Next

                ' The tree is rebuilt so that changed names and totals show. Selection is then
                ' restored from the path saved before the rebuild.
                treeviewPhases.Nodes.Clear()
                fp_PopulateRootLevel()

                fp_SelectNode(lsValuePath, lbIsRoot)

                ' The script block is keyed by the ContactEdit type and "Alert Message", so it is
                ' emitted at most once per request under that key.
                Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Project phase updated successfully.','MID'); </script>")
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sets the parent's budget_hours and clc_budget_hours to the sum of budget_hours over all rows
    ''' with that parent_id, then repeats for the grandparent. For example, children of 10 and 5.5
    ''' give the parent 15.5. Because each level is written before recursing, the next level's sum
    ''' already includes the new total.
    ''' </summary>
    Private Sub fp_updateParentBudgetedHRS(ByVal tv As TreeNode)
        Try
            If tv.Parent Is Nothing Then Return
            Dim lsParentID As String = System.Guid.Parse(tv.Parent.Value).ToString

            Dim lsSQLQuery As String = "SELECT SUM(budget_hours) as budget_hours FROM  project_phase " _
                                        & " WHERE parent_id = '" & lsParentID & "';"

            Dim lnBudgetHoursSum As Double = CDbl(gf_ExecuteQueryScalar(lsSQLQuery, HttpContext.Current.Session("cnGlobal")))
            lsSQLQuery = "UPDATE project_phase" _
                & " SET budget_hours=" & lnBudgetHoursSum _
                & ",clc_budget_hours=" & lnBudgetHoursSum _
                & " WHERE project_phase_id = '" & lsParentID & "';"

            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQLQuery)

            If Not tv.Parent Is Nothing Then
                fp_updateParentBudgetedHRS(tv.Parent)
            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Walks the loaded descendants of Pnode depth-first and writes the fee and cap flags from
    ''' chkHourly and chkCap onto each one. One project_phase object is reused, with only its id
    ''' changed per node. In both branches of the first If, flag_hourly_cap ends up taking the value
    ''' of chkCap.
    ''' </summary>
    Private Sub updatePhaseFlagCap(ByVal Pnode As TreeNode)
        Try
            Dim project_phase As New project_phase()
            For Each PUnode As TreeNode In Pnode.ChildNodes

                If chkHourly.Checked Then

                    project_phase.flag_hourly_fee = Math.Abs(CInt(chkHourly.Checked))

                Else
                    project_phase.flag_hourly_fee = 0
                    project_phase.flag_hourly_cap = 0

                End If
                If chkCap.Checked Then
                    project_phase.flag_hourly_cap = Math.Abs(CInt(chkCap.Checked))
                Else
                    project_phase.flag_hourly_cap = 0
                End If

                project_phase.project_phase_id = System.Guid.Parse(PUnode.Value)
                project_phase.Update_project_phase(System.Guid.Parse(PUnode.Value))
                updatePhaseFlagCap(PUnode)


            Next

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Makes the selected phase a root by setting its parent_id to NULL, but only when
    ''' txtParentPhase has text and a node is selected. The phase's own node_has_children becomes 1
    ''' if it has loaded children and NULL otherwise.
    ''' </summary>
    Private Sub clear_Phase_Parent()
        Try
            Dim lsNumberOfChildNode As String

            If (txtParentPhase.Text = "") Then Return

            If (treeviewPhases.SelectedNode Is Nothing) Then Return

            Dim lsPhaseid As String = treeviewPhases.SelectedNode.Value
            Dim project_phase As New project_phase()

            project_phase.project_phase_id = System.Guid.Parse(lsPhaseid)

            project_phase.phase_name = txtPhaseDetails.Text

            'ParentPhase Id will be reset on deletion
            project_phase.parent_id = Guid.Empty


            If treeviewPhases.SelectedNode.ChildNodes.Count > 0 Then
                lsNumberOfChildNode = 1
            Else
                lsNumberOfChildNode = "NULL"
            End If
            Dim strQuerytodeleteParent As String = "UPDATE project_phase SET parent_id= NULL,node_has_children=" & lsNumberOfChildNode & " WHERE project_phase_id = '" & project_phase.project_phase_id.ToString & "';"

            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strQuerytodeleteParent)

            If Not treeviewPhases.SelectedNode.Parent Is Nothing Then
                ' The count still includes the node being detached, so a parent whose only child
                ' this was (count 1) has node_has_children set to NULL.
                If treeviewPhases.SelectedNode.Parent.ChildNodes.Count > 1 Then
                    lsNumberOfChildNode = 1
                Else
                    lsNumberOfChildNode = "NULL"
                End If
                strQuerytodeleteParent = "UPDATE project_phase SET node_has_children=" & lsNumberOfChildNode & " WHERE project_phase_id = '" & System.Guid.Parse(treeviewPhases.SelectedNode.Parent.Value).ToString & "';"

                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strQuerytodeleteParent)
            End If
            treeviewPhases.Nodes.Clear()
            fp_PopulateRootLevel()
            txtParentPhase.Text = ""

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs when a populate-on-demand node is expanded, loading its children by phase id. Expand in
    ''' fp_SelectNode and ExpandAll in delete_Phases depend on this.
    ''' </summary>
    Private Sub TreeView1_TreeNodePopulate(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.TreeNodeEventArgs) Handles treeviewPhases.TreeNodePopulate
        fp_PopulateSubLevel(e.Node.Value, e.Node)

    End Sub

#End Region
#Region "tvPhases Delete"
    Protected Sub imgbtnDeletePhases_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles imgbtnDeletePhases.Click
        delete_Phases()
    End Sub


    ''' <summary>
    ''' Deletes the selected phase and its tasks, then every descendant through fp_DeletePhase,
    ''' which also removes phase and job-code links. It updates the parent's child flag and removes
    ''' the node from the tree without a full rebuild. Finally it reloads the template phases so a
    ''' freed template can be chosen again.
    ''' </summary>
    Private Sub delete_Phases()
        Try
            If Not treeviewPhases.SelectedNode Is Nothing Then
                Dim phaseChildNode As TreeNode
                Dim project_phase As New project_phase()
                project_phase.Delete_project_phase(Guid.Parse(treeviewPhases.SelectedNode.Value), True)

                Dim project_task As New project_task()
                project_task.Delete_project_phase_tasks(System.Guid.Parse(treeviewPhases.SelectedNode.Value))


                Dim objSelectedNode As TreeNode = treeviewPhases.SelectedNode


                treeviewPhases.SelectedNode.ExpandAll() ' loads the sub-phases not populated yet
                If treeviewPhases.SelectedNode.ChildNodes.Count > 0 Then
                    ' Only database rows are deleted inside this loop; the tree nodes stay until
                    ' the end. ExpandAll above has loaded every descendant into ChildNodes.
                    For Each phaseChildNode In treeviewPhases.SelectedNode.ChildNodes
                        ' Selecting the child makes it treeviewPhases.SelectedNode, which
                        ' fp_FindChildren reads to find that child's own children.
                        phaseChildNode.Selected = True
                        fp_DeletePhase(phaseChildNode.Value)
                        fp_FindChildren()
                    Next
                End If

                ' The deletion loop moved the selection into the subtree, so the original node is
                ' selected again before its parent is examined.
                objSelectedNode.Selected = True
                If Not treeviewPhases.SelectedNode.Parent Is Nothing Then
                    Dim strRecordsCount As String
                    Dim lsQuery As String = "SELECT COUNT(project_phase_id) FROM project_phase " _
                        & "WHERE parent_id='" & System.Guid.Parse(treeviewPhases.SelectedNode.Parent.Value).ToString & "'"

                    ' The deleted row is already gone, so a count of 0 means this was the parent's
                    ' last child and its node_has_children is set to 0.
                    strRecordsCount = gf_ExecuteQueryScalar(lsQuery, HttpContext.Current.Session("cnGlobal"))
                    If CInt(strRecordsCount) = 0 Then
                        Dim project_phase_1 As New project_phase()
                        project_phase_1.node_has_children = 0
                        project_phase_1.Update_project_phase(System.Guid.Parse(treeviewPhases.SelectedNode.Parent.Value))
                    End If
                End If

                phaseChildNode = treeviewPhases.SelectedNode
                ' A depth 0 node lives in the tree's root collection, and any other node lives in
                ' its parent's ChildNodes.
                If phaseChildNode.Depth = 0 Then
                    treeviewPhases.Nodes.Remove(phaseChildNode)
                Else
                    phaseChildNode.Parent.ChildNodes.Remove(phaseChildNode)
                End If


                fp_ClearControls()
                LoadTemplatePhases()

                ' After a deletion the first root, if one exists, becomes selected so that the
                ' detail controls show a phase again.
                If treeviewPhases.Nodes.Count > 0 Then
                    treeviewPhases.Nodes(0).Selected = True
                    treeviewPhases_SelectedNodeChanged(Nothing, Nothing)
                End If


            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Recursively deletes every loaded descendant of the selected node. Each child is selected
    ''' before recursing, which moves SelectedNode down one level. The outer For Each keeps walking
    ''' the collection it began with, because that collection is read only once at the start.
    ''' </summary>
    Private Sub fp_FindChildren()
        Dim item
        Try
            For Each item In treeviewPhases.SelectedNode.ChildNodes()
                item.Selected = True
                fp_DeletePhase(item.Value)
                fp_FindChildren()
            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Removes one phase's row, its tasks and its phase and job-code links. A failure in any step
    ''' skips the steps after it.
    ''' </summary>
    Private Sub fp_DeletePhase(ByVal pPhaseId As String)
        Try
            Dim project_phase As New project_phase()
            project_phase.Delete_project_phase(System.Guid.Parse(pPhaseId), True)
            Dim project_task As New project_task()
            project_task.Delete_project_phase_tasks(System.Guid.Parse(pPhaseId))
            Dim project_phase_job_code As New project_phase_job_code()
            project_phase_job_code.Delete_project_phase_job_code_By_PhaseID(System.Guid.Parse(pPhaseId), System.Guid.Empty, False)


        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "JobCodes Remove"

    ''' <summary>
    ''' Deletes one project job code by id, ignoring any exception.
    ''' </summary>
    Private Sub fp_DeleteJobCode(ByVal pJobcodeId As String)
        Try
            Dim project_job_code As New project_job_code()
            project_job_code.Delete_project_job_code(System.Guid.Parse(pJobcodeId), "")


        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Walks the children of the selected job code node in treeviewJobCodes, selecting and
    ''' expanding each one, deleting it and its link to the selected phase, and then recursing
    ''' through the new selection. A selected phase is required: without one, the Guid.Parse of its
    ''' value throws and the walk stops.
    ''' </summary>
    Private Sub fp_FindJobcodeChildren()
        Dim item
        Dim objPhaseJobcode As project_phase_job_code

        Try
            For Each item In treeviewJobCodes.SelectedNode.ChildNodes()
                item.Selected = True
                item.Expanded = True
                fp_DeleteJobCode(item.Value)
                'Delete phase job code options
                objPhaseJobcode = New project_phase_job_code
                objPhaseJobcode.Delete_project_phase_job_code_By_PhaseID(System.Guid.Parse(treeviewPhases.SelectedNode.Value), System.Guid.Parse(item.Value), True)
                If item.ChildNodes.Count > 0 Then
                    Dim objJobcode As New project_job_code
                    objJobcode.Delete_project_job_code(Guid.Empty, item.Value)
                End If

                fp_FindJobcodeChildren()
            Next

        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the project has at least one time_expense row for the id. Type "Phase"
    ''' matches phase_id, and any other Type matches job_code_id. An empty count is read as 0. For a
    ''' count of 0 the function ends without a Return, which gives the Boolean default False, and an
    ''' exception also gives False.
    ''' </summary>
    Private Function phase_JobcodeHasSlip(ByVal id As String, ByVal Type As String, ByVal pnode As TreeNode) As Boolean
        Try
            Dim sqlStr As String
            Dim recordcount As String

            If Type = "Phase" Then
                sqlStr = "SELECT COUNT(time_expense_id) FROM time_expense WHERE phase_id='" & Replace(id, "'", "''") & "' AND project_id='" & Session("pid") & "'"
            Else
                sqlStr = "SELECT COUNT(time_expense_id) FROM time_expense WHERE job_code_id='" & Replace(id, "'", "''") & "' AND project_id='" & Session("pid") & "'"
            End If

            recordcount = gf_ExecuteQueryScalar(sqlStr, HttpContext.Current.Session("cnGlobal"))
            If recordcount = "" Then recordcount = "0"

            If CInt(recordcount) > 0 Then
                Return True
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region


End Class
