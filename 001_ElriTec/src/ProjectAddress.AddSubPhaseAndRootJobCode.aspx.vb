' Code-behind for a project page that edits two trees, one of project phases and one of job codes,
' each shown in a TreeView. Adding a sub-phase inserts a child row under the selected phase and
' moves the parent's time entries and job-code links onto it, and optionally its tasks and task
' types. It then copies the parent's settings to the child when the parent had no children yet,
' flags the parent as having children, and rebuilds and reselects the tree. Job codes can be added
' at root level or detached from their parent; each path writes to the database first, then clears
' and repopulates the job code tree so it shows the new state. Every query uses the connection
' held in Session("cnGlobal"), with the project and client taken from Session("pid") and
' Session("gs_ol_client"). Errors are caught per handler and shown as a browser alert through
' fp_ShowError.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI

Partial Public Class ProjectAddress
    Inherits System.Web.UI.Page

#Region "Project Phases/Tasks"
    ''' <summary>
    ''' Creates a new child phase named "Edit Description" under the selected phase and hands the
    ''' parent's existing data to it; the insert must come before the moves below so that the new id
    ''' exists when rows are repointed.
    ''' </summary>
    Private Sub fp_addSubPhase(Optional ByVal isOveridePhase As Boolean = False, Optional ByVal bIncludeTasks As Boolean = False)
        Try

            If treeviewPhases.SelectedNode Is Nothing Then
                Exit Sub
            End If
            ' Parsing and reformatting the node value makes a malformed id throw here, so the
            ' Catch reports it before any row is written.
            Dim ParentId As String = Guid.Parse(treeviewPhases.SelectedNode.Value).ToString
            Dim nodeRootpaths As String = treeviewPhases.SelectedNode.ValuePath

            Dim node_has_children As Boolean

            Dim objProjectPhase As project_phase = New project_phase
            Dim objProjectPhaseCheck As project_phase

            objProjectPhase.project_id = Guid.Parse(CStr(Session("pid")))
            objProjectPhase.project_phase_id = Guid.NewGuid
            objProjectPhase.ol_client_id = CShort(Session("gs_ol_client").ToString)
            objProjectPhase.phase_name = "Edit Description"
            objProjectPhase.flag_active = 0
            ' Reads the parent's hourly flags, with isnull turning missing flags into 0, and
            ' whether it already has children. If no row is found, the flags keep their defaults
            ' and node_has_children stays False.
            Dim sSQL As String = "SELECT isnull(flag_hourly_cap,0)as flag_hourly_cap,isnull(flag_hourly_fee,0)as flag_hourly_fee,node_has_children FROM project_phase WHERE project_id='" & objProjectPhase.project_id.ToString & "' AND project_phase_id='" & ParentId & "'"
            Dim dt As New DataTable
            dt = gf_GetDataTable2(CType(Context.Current.Session("cnGlobal"), SqlConnection), sSQL)
            If Not dt Is Nothing Then
                If dt.Rows.Count > 0 Then
                    objProjectPhase.flag_hourly_cap = CShort(dt.Rows(0).Item("flag_hourly_cap").ToString)
                    objProjectPhase.flag_hourly_fee = CShort(dt.Rows(0).Item("flag_hourly_fee").ToString)
                    ' Only the exact text "1" counts as having children; a NULL column becomes an
                    ' empty string and is treated as a leaf.
                    If dt.Rows(0).Item("node_has_children").ToString = "1" Then
                        node_has_children = True
                    End If
                End If
            End If

            objProjectPhase.flag_show_on_invoice = 1
            objProjectPhase.parent_id = Guid.Parse(ParentId)
            Dim sSQLStmnt As String
            Dim sMaxSortOrder As String
            sSQLStmnt = "SELECT max(sort_order) FROM project_phase WHERE ol_client_id = 1 AND project_id='" & objProjectPhase.project_id.ToString & "' AND parent_id='" & objProjectPhase.parent_id.ToString & "';"
            sMaxSortOrder = gf_ExecuteQueryScalar(sSQLStmnt, CType(Context.Current.Session("cnGlobal"), SqlConnection))
            ' The new phase goes after its siblings: with sibling sort orders up to 3 it gets 4,
            ' and with no siblings the scalar comes back empty and it gets 1.
            If sMaxSortOrder = "" Then
                objProjectPhase.sort_order = 1
            Else
                objProjectPhase.sort_order = CInt(sMaxSortOrder) + 1
            End If
            objProjectPhase.Insert_project_phase(True)

            'Update the existing time_expense records to point to the new phase
            sSQL = ("UPDATE time_expense SET phase_id='" & objProjectPhase.project_phase_id.ToString & "', clc_display_phasename ='" & objProjectPhase.phase_name & "' WHERE phase_id='" & objProjectPhase.parent_id.ToString & "' AND project_id='" & objProjectPhase.project_id.ToString & "'")
            gf_ExecuteQuery(CType(Context.Current.Session("cnGlobal"), SqlConnection), sSQL)
            'update job codes
            sSQL = ("UPDATE project_phase_job_code SET project_phase_id='" & objProjectPhase.project_phase_id.ToString & "' WHERE project_phase_id='" & objProjectPhase.parent_id.ToString & "'")
            gf_ExecuteQuery(CType(Context.Current.Session("cnGlobal"), SqlConnection), sSQL)

            ' Tasks and task types move only when asked; both have their pref_ ids cleared as they
            ' are repointed.
            If bIncludeTasks = True Then


                sSQL = ("UPDATE project_task SET phase_id='" & objProjectPhase.project_phase_id.ToString & "' ,pref_task_id=NULL WHERE phase_id='" & objProjectPhase.parent_id.ToString & "' AND project_id='" & objProjectPhase.project_id.ToString & "'")
                gf_ExecuteQuery(CType(Context.Current.Session("cnGlobal"), SqlConnection), sSQL)

                'Fix the pref_task_type
                sSQL = ("UPDATE project_task_type SET project_phase_id='" & objProjectPhase.project_phase_id.ToString & "' ,pref_task_type_id=NULL WHERE project_phase_id='" & objProjectPhase.parent_id.ToString & "';")
                gf_ExecuteQuery(CType(Context.Current.Session("cnGlobal"), SqlConnection), sSQL)
            End If

            ' The copy happens only the first time a phase gets a child. When siblings already
            ' exist, the new phase keeps just the fields set above.
            If node_has_children = False Then
                'clone.
                'Lets clone the properties of the current node over to the new node as they will now both be children.
                'Get the full parent phase fields for the cloning.

                sSQL = "SELECT * FROM project_phase WHERE project_phase_id='" & objProjectPhase.parent_id.ToString & "' AND project_id='" & objProjectPhase.project_id.ToString & "';"
                Dim dt1 As New DataTable
                dt1 = gf_GetDataTable2(CType(Context.Current.Session("cnGlobal"), SqlConnection), sSQL)
                If Not dt1 Is Nothing Then
                    If dt1.Rows.Count > 0 Then
                        objProjectPhaseCheck = New project_phase
                        ' Every column is filled from the parent row, then the identity fields are
                        ' overwritten, so the update writes the parent's other settings onto the
                        ' new row rather than onto the parent.
                        TypeHelper.gf_FillObjectProperties(objProjectPhaseCheck, dt1.Rows(0))

                        objProjectPhaseCheck.project_phase_id = objProjectPhase.project_phase_id
                        objProjectPhaseCheck.project_id = objProjectPhase.project_id
                        objProjectPhaseCheck.phase_name = objProjectPhase.phase_name
                        objProjectPhaseCheck.parent_id = Guid.Parse(ParentId)
                        objProjectPhaseCheck.node_has_children = 0

                        objProjectPhaseCheck.Update_project_phase(objProjectPhaseCheck.project_phase_id)


                    End If
                End If
                'End Clone
            End If

            Dim objProjectPhaseParent = New project_phase
            objProjectPhaseParent.node_has_children = 1
            objProjectPhaseParent.project_phase_id = Guid.Parse(ParentId)
            objProjectPhaseParent.Update_project_phase(objProjectPhase.parent_id)
            ' The tree is rebuilt so the new phase appears. The ValuePath saved before the
            ' rebuild, plus the new id, gives the path to select; for example, "A/B" becomes
            ' "A/B/<new id>".
            treeviewPhases.Nodes.Clear()

            fp_PopulateRootLevel()
            nodeRootpaths = nodeRootpaths & "/" & objProjectPhase.project_phase_id.ToString
            fp_SelectNode(nodeRootpaths, False)
            ' Calls the selection handler directly so the detail panel loads the newly selected
            ' phase.
            treeviewPhases_SelectedNodeChanged(Nothing, Nothing)

        Catch ex As Exception
            fp_ShowError("The sub-phase could not be added: " & ex.Message)
        End Try
    End Sub


#End Region
    Protected Sub btnUseBillingClient_Click(sender As Object, e As EventArgs) Handles btnUseBillingClient.Click
        fp_Billing_Client_Address()
    End Sub

#Region "JobCodes"

    ''' <summary>
    ''' Delegates to the same routine as the add-child command.
    ''' </summary>
    Private Sub linkAddChildJobcode_Click(sender As Object, e As EventArgs) Handles linkAddChildJobcode.Click

        cmdAddChildJobcode_Click()
    End Sub


    ''' <summary>
    ''' Makes the selected job code a root by clearing its parent_id, then recomputes the old
    ''' parent's child flag. It does nothing when no parent is shown or no node is selected.
    ''' </summary>
    Protected Sub cmdClearJobCodeParent_Click(sender As Object, e As ImageClickEventArgs) Handles cmdClearJobCodeParent.Click
        Try
            If txtJobcodeParent.Text = "" Then
                Exit Sub
            End If
            If treeviewJobCodes.SelectedNode Is Nothing Then
                Exit Sub
            End If
            Dim sSQL As String
            Dim NodeHasChildren As String
            Dim ParentId As String = Guid.Parse(treeviewJobCodes.SelectedNode.Value).ToString
            Dim objcode As project_job_code = New project_job_code

            objcode.project_job_code_id = Guid.Parse(ParentId)
            objcode.job_code_name = txtJobCodeDetails.Text
            ' NodeHasChildren is a String; 1 becomes "1", and "NULL" is placed into the SQL as a
            ' literal rather than as quoted text.
            If treeviewJobCodes.SelectedNode.ChildNodes.Count > 0 Then
                NodeHasChildren = 1
            Else
                NodeHasChildren = "NULL"
            End If

            sSQL = ("UPDATE project_job_code SET parent_id= NULL,node_has_children=" & NodeHasChildren & " WHERE project_job_code_id = '" & ParentId & "';")
            gf_ExecuteQuery(CType(Context.Current.Session("cnGlobal"), SqlConnection), sSQL)

            'Update parent 
            If Not treeviewJobCodes.SelectedNode.Parent Is Nothing Then
                ' The tree still lists the selected node under its old parent, so more than one
                ' child means siblings remain. A parent with two children keeps 1, and one whose
                ' only child left gets NULL.
                If treeviewJobCodes.SelectedNode.Parent.ChildNodes.Count > 1 Then
                    NodeHasChildren = 1
                Else
                    NodeHasChildren = "NULL"
                End If

                sSQL = ("UPDATE project_job_code SET node_has_children=" & NodeHasChildren & " WHERE project_job_code_id = '" & Guid.Parse(treeviewJobCodes.SelectedNode.Parent.Value).ToString & "';")
                gf_ExecuteQuery(CType(Context.Current.Session("cnGlobal"), SqlConnection), sSQL)
            End If


            ' The tree is rebuilt from the database so the detached node shows at root level, and
            ' the parent box is emptied to match.
            treeviewJobCodes.Nodes.Clear()
            PopulateJobCodeRootLevel()
            txtJobcodeParent.Text = ""

        Catch ex As Exception
            fp_ShowError("The job code parent could not be cleared: " & ex.Message)
        End Try
    End Sub

    Protected Sub linkAddMainJobcode_Click(sender As Object, e As EventArgs) Handles linkAddMainJobcode.Click
        AddRootJobcodes()
    End Sub
    ''' <summary>
    ''' Inserts an inactive, capped job code at root level and selects it. Unlike phases, its sort
    ''' order is the maximum over all of the project's job codes plus one, or 1 when there are none.
    ''' </summary>
    Private Sub AddRootJobcodes()
        Try

            Dim objproject_job_code As project_job_code = New project_job_code
            Dim sSQLStmnt As String
            Dim newNode As TreeNode
            Dim sNewJobCodeId As String

            objproject_job_code.project_job_code_id = Guid.NewGuid
            objproject_job_code.ol_client_id = CShort(Session("gs_ol_client").ToString)
            objproject_job_code.project_id = Guid.Parse(CStr(Session("pid")))
            sSQLStmnt = "SELECT max(sort_order) FROM project_job_code WHERE ol_client_id = 1 AND project_id='" & objproject_job_code.project_id.ToString & "';"
            Dim sMaxSortOrder As String = gf_ExecuteQueryScalar(sSQLStmnt, CType(Context.Current.Session("cnGlobal"), SqlConnection))
            If sMaxSortOrder = "" Then
                objproject_job_code.sort_order = 1
            Else
                objproject_job_code.sort_order = CInt(sMaxSortOrder) + 1
            End If
            objproject_job_code.job_code_name = "Edit Description"
            objproject_job_code.flag_cap = 1
            objproject_job_code.flag_active = 0
            objproject_job_code.Insert_project_job_code()
            treeviewJobCodes.Nodes.Clear()
            PopulateJobCodeRootLevel()

            sNewJobCodeId = objproject_job_code.project_job_code_id.ToString
            ' FindNode takes a value path, which for a root node is just its id. If the node is
            ' not found, setting Selected throws and the Catch reports that the job code could not
            ' be added.
            newNode = treeviewJobCodes.FindNode(sNewJobCodeId)
            newNode.Selected = True
            treeviewJobCodes_SelectedNodeChanged(Nothing, Nothing)

        Catch ex As Exception
            fp_ShowError("The job code could not be added: " & ex.Message)
        End Try

    End Sub

    Private Sub fp_ShowError(ByVal sMessage As String)
        ' JavaScriptStringEncode escapes quotes and line breaks so the message fits inside the
        ' single-quoted alert. The fixed key means a second error in the same request registers no
        ' further script.
        ClientScript.RegisterStartupScript(Me.GetType(), "fp_ShowError", "alert('" & System.Web.HttpUtility.JavaScriptStringEncode(sMessage) & "');", True)
    End Sub
#End Region

End Class
