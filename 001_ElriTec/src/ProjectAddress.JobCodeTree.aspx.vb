Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Linq
Partial Public Class ProjectAddress
    Inherits System.Web.UI.Page
#Region "Phase Data Members"

#End Region

    Private Shared Function fp_SqlText(ByVal pValue As Object) As String
        Return Replace(CStr(pValue), "'", "''")
    End Function

    Private Function phase_HasInvoice(ByVal id As String) As Boolean
        Try
            Dim lsSQL As String = "SELECT SUM(amount)as amount FROM invoice_lineitems WHERE project_phase_id='" & fp_SqlText(id) & "'  " _
                       & "AND project_id='" & fp_SqlText(Session("pid")) & "' GROUP BY project_phase_id"
            Dim lscount As String = gf_ExecuteQueryScalar(lsSQL, HttpContext.Current.Session("cnGlobal"))

            If lscount = "" Then
                lscount = "0"
            End If

            If CInt(lscount) > 0 Then
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub fp_ClearControls()
        Me.txtPhaseDetails.Text = ""
        Me.txtBudgetHrs.Text = ""
        Me.chkActive.Checked = False
        Me.chkCap.Checked = False
        Me.chkHourly.Checked = False
        Me.txtParentPhase.Text = ""
    End Sub


#Region "JobCode Tree"
    Private Sub PopulateJobCodeRootLevel()
        Try
            Dim lsProjectID As String
            lsProjectID = Session("pid")
            Dim lsSql As String
            lsSql = "SELECT project_job_code_id,Job_code_name,(SELECT COUNT(*) FROM project_job_code WHERE parent_id=PJC.project_job_code_id) childnodecount " _
                  + "FROM project_job_code PJC WHERE parent_ID IS NULL And PJC.project_id='" & fp_SqlText(lsProjectID) & "' order by sort_order asc"
            Dim dt As DataTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), lsSql)
            PopulateJobCodeNodes(dt, Me.treeviewJobCodes.Nodes)

        Catch ex As Exception

        End Try
    End Sub
    Private Sub PopulateJobCodeNodes(ByVal dt As DataTable, ByVal nodes As TreeNodeCollection)
        Try
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                hdn_jobcode.Value = dt.Rows(0)("project_job_code_id").ToString()
            End If
            For Each dr As DataRow In dt.Rows
                Dim tn As New TreeNode()
                tn.Text = dr("job_code_name").ToString()
                tn.Value = dr("project_job_code_id").ToString()
                tn.SelectAction = TreeNodeSelectAction.SelectExpand
                tn.Checked = fp_GetCheckState(tn.Value)
                nodes.Add(tn)

                'If node has child nodes, then enable on-demand populating
                tn.PopulateOnDemand = (CType(dr("childnodecount"), Integer) > 0)
            Next
        Catch ex As Exception

        End Try
    End Sub
    Private Function fp_GetCheckState(ByVal pValue As String)
        Try
            If Me.treeviewPhases.SelectedNode Is Nothing Then
                Return False
            End If
            Dim lsSQL As String = "SELECT COUNT(project_phase_job_code_id) FROM project_phase_job_code WHERE project_job_code_id='" & fp_SqlText(pValue) & "' AND project_phase_id='" & fp_SqlText(Me.treeviewPhases.SelectedNode.Value) & "'"
            lsSQL = gf_ExecuteQueryScalar(lsSQL, HttpContext.Current.Session("cnGlobal"))
            If CInt(lsSQL) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception

        End Try

    End Function

    Private Sub PopulateJobCodeSubLevel(ByVal pParent_id As String, ByVal pParentNode As TreeNode)
        Try
            Dim lsSql As String
            lsSql = "SELECT project_job_code_id,job_code_name,(SELECT COUNT(*) FROM project_job_code WHERE parent_id=PJC.project_job_code_id) childnodecount " _
            + "FROM project_job_code PJC where parent_id='" & fp_SqlText(pParent_id) & "' order by sort_order asc;"
            Dim dt As DataTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), lsSql)

            PopulateJobCodeNodes(dt, pParentNode.ChildNodes)
        Catch ex As Exception

        End Try

    End Sub

    Protected Sub treeviewJobCodes_SelectedNodeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles treeviewJobCodes.SelectedNodeChanged
        Try
            Dim dr As DataRow
            Dim NodeSelected As String = treeviewJobCodes.SelectedNode.Value
            Me.hdnSelectedJobNodeSortOrder.Value = NodeSelected
            Me.hdn_jobcode.Value = NodeSelected
            Dim lssql As String
            lssql = "SELECT * FROM project_job_code WHERE project_job_code_id = '" & fp_SqlText(NodeSelected) & "';"
            Dim dt As DataTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), lssql)
            If dt.Rows.Count > 0 Then
                dr = dt.Rows(0)
                Me.txtJobCodeDetails.Text = dr("job_code_name") & ""
                If dr("bill_rate").ToString <> String.Empty Then
                    Me.txtBillRate.Text = dr("bill_rate")
                Else
                    Me.txtBillRate.Text = 0
                End If
                If dt.Rows(0)("flag_active").ToString <> "0" And dt.Rows(0)("flag_active").ToString <> "" Then
                    chkJovcodeActive.Checked = True
                Else
                    chkJovcodeActive.Checked = False
                End If
                If dt.Rows(0)("flag_cap").ToString <> "0" And dt.Rows(0)("flag_cap").ToString <> "" Then
                    Me.radBasic.Checked = True
                    Me.radAdditional.Checked = False

                Else
                    Me.radBasic.Checked = False
                    Me.radAdditional.Checked = True
                End If
            End If
            If treeviewJobCodes.SelectedNode.Parent IsNot Nothing Then
                radBasic.Enabled = False
                radAdditional.Enabled = False
                txtJobcodeParent.Text = treeviewJobCodes.SelectedNode.Parent.Text
                hdnParentJojcodeId.Value = dt.Rows(0)("parent_id").ToString
            Else
                txtJobcodeParent.Text = ""
                If Session("ProjectSec")(18) = "1" Then
                    radBasic.Enabled = True
                    radAdditional.Enabled = True
                End If
            End If
            dt.Dispose()
            dr = Nothing
            fp_fillCheckList()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub treeviewJobCodes_TreeNodeCheckChanged(ByVal sender As Object, ByVal e As TreeNodeEventArgs) Handles treeviewJobCodes.TreeNodeCheckChanged
        Try
            If Request.Form(postEventSourceID).Trim() = "treeviewPhases" Then
                Exit Sub
            End If

            If Session("ProjectSec")(20) = "0" Then
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "cls", "javascript: ShowSecurityMessage('Edit Phase','Projects')", True)
                e.Node.Checked = Not e.Node.Checked
                Exit Sub
            End If
            e.Node.Selected = True
            If Me.treeviewPhases.SelectedNode Is Nothing Then
                Exit Sub
            End If
            AssignParents(e.Node.Checked, e.Node.Value, e.Node)
            e.Node.ExpandAll()
            CheckUncheckNodes(e.Node.Checked, e.Node.Value, e.Node)
            Dim lsPhaseId As String
            lsPhaseId = Me.treeviewPhases.SelectedNode.Value
            Dim project_phase_job_code As New project_phase_job_code
            If e.Node.Checked = True Then
                project_phase_job_code.ol_client_id = Session("gs_ol_client").ToString
                project_phase_job_code.project_phase_job_code_id = Guid.NewGuid
                project_phase_job_code.project_phase_id = Guid.Parse(lsPhaseId)
                project_phase_job_code.project_job_code_id = Guid.Parse(e.Node.Value)
                project_phase_job_code.Insert_project_phase_job_code()
            Else
                project_phase_job_code.Delete_project_phase_job_code_By_PhaseID(Guid.Parse(lsPhaseId), Guid.Parse(e.Node.Value), True)
            End If
            treeviewJobCodes_SelectedNodeChanged(sender, Nothing)
        Catch ex As Exception

        End Try
    End Sub
    Private Sub AssignParents(ByVal pChecked As Boolean, ByVal pValue As String, ByVal pnode As TreeNode)
        Try

            If pnode.Parent IsNot Nothing Then
                pnode = pnode.Parent
                pValue = pnode.Value
                Dim lsPhaseId As String
                lsPhaseId = Me.treeviewPhases.SelectedNode.Value
                Dim project_phase_job_code As New project_phase_job_code
                If pChecked Then
                    pnode.Checked = True
                    project_phase_job_code.ol_client_id = Session("gs_ol_client").ToString
                    project_phase_job_code.project_phase_job_code_id = Guid.NewGuid
                    project_phase_job_code.project_phase_id = Guid.Parse(lsPhaseId)
                    project_phase_job_code.project_job_code_id = Guid.Parse(pValue)
                    If Not fp_GetCheckState(pValue) Then project_phase_job_code.Insert_project_phase_job_code()

                End If

                AssignParents(pChecked, pValue, pnode)
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub CheckUncheckNodes(ByVal pChecked As Boolean, ByVal pValue As String, ByVal pnode As TreeNode)
        Try
            Dim lsPhaseId As String = Me.treeviewPhases.SelectedNode.Value
            Dim project_phase_job_code As New project_phase_job_code
            For Each tn As TreeNode In pnode.ChildNodes
                pnode = tn
                pValue = tn.Value
                tn.Checked = pChecked

                If pChecked Then
                    project_phase_job_code.ol_client_id = Session("gs_ol_client").ToString
                    project_phase_job_code.project_phase_job_code_id = Guid.NewGuid
                    project_phase_job_code.project_phase_id = Guid.Parse(lsPhaseId)
                    project_phase_job_code.project_job_code_id = Guid.Parse(pValue)
                    If Not fp_GetCheckState(pValue) Then project_phase_job_code.Insert_project_phase_job_code()
                Else
                    project_phase_job_code.Delete_project_phase_job_code_By_PhaseID(Guid.Parse(lsPhaseId), Guid.Parse(pValue), True)
                End If
                CheckUncheckNodes(pChecked, pValue, pnode)
            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Sub fp_AssignJobCodes(ByVal pChecked As Boolean, ByVal pValue As String, ByVal pnode As TreeNode)
        Try
            Dim lsPhaseId As String
            lsPhaseId = Me.treeviewPhases.SelectedNode.Value

            Dim project_phase_job_code As New project_phase_job_code

            If pChecked = False Then
                project_phase_job_code.Delete_project_phase_job_code_By_PhaseID(Guid.Parse(lsPhaseId), Guid.Parse(pValue), True)
            Else
                project_phase_job_code.ol_client_id = Session("gs_ol_client").ToString
                project_phase_job_code.project_phase_job_code_id = Guid.NewGuid
                project_phase_job_code.project_phase_id = Guid.Parse(lsPhaseId)
                project_phase_job_code.project_job_code_id = Guid.Parse(pValue)
                project_phase_job_code.Insert_project_phase_job_code()
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub treeviewJobCodes_TreeNodePopulate(ByVal sender As Object, ByVal e As TreeNodeEventArgs) Handles treeviewJobCodes.TreeNodePopulate
        PopulateJobCodeSubLevel(e.Node.Value, e.Node)
    End Sub
    Protected Sub cmdAddRootJobcode_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdAddRootJobcode.Click
    End Sub

    Protected Sub cmdAddChildJobcode_Click()
        Try
            If Me.treeviewJobCodes.SelectedNode IsNot Nothing Then
                Dim lsValue As String = treeviewJobCodes.SelectedNode.Value
                Dim lsValuePath As String = treeviewJobCodes.SelectedNode.ValuePath


                Dim project_job_code As New project_job_code
                project_job_code.project_job_code_id = Guid.NewGuid
                project_job_code.project_id = Guid.Parse(Session("pid"))
                project_job_code.ol_client_id = Session("gs_ol_client").ToString
                project_job_code.job_code_name = "Edit Description"
                project_job_code.flag_active = 0
                project_job_code.parent_id = Guid.Parse(lsValue)

                If lsValue <> "" Then
                    Dim ReadValue As String
                    ReadValue = treeviewJobCodes.SelectedNode.Value
                    Dim value As String = "SELECT flag_cap FROM project_job_code where project_job_code_id='" & fp_SqlText(ReadValue) & "';"
                    value = gf_ExecuteQueryScalar(value, HttpContext.Current.Session("cnGlobal"))
                    project_job_code.flag_cap = If(value = "", 0, CInt(value))
                Else
                    project_job_code.flag_cap = 1
                End If

                Dim lsMaxSortOrderSql = "SELECT max(sort_order) FROM project_job_code WHERE ol_client_id = 1 AND project_id='" & project_job_code.project_id.ToString & "' AND parent_id='" & project_job_code.parent_id.ToString & "';"
                Dim result As String = gf_ExecuteQueryScalar(lsMaxSortOrderSql, HttpContext.Current.Session("cnGlobal"))
                If result = "" Then
                    project_job_code.sort_order = 1
                Else
                    project_job_code.sort_order = CInt(result) + 1
                End If

                project_job_code.Insert_project_job_code()
                Dim parentJobCode As New project_job_code
                parentJobCode.node_has_children = 1
                parentJobCode.project_job_code_id = Guid.Parse(lsValue)
                parentJobCode.Update_project_job_code(Guid.Parse(lsValue))

                treeviewJobCodes.Nodes.Clear()
                PopulateJobCodeRootLevel()
                lsValuePath = lsValuePath & "/" & project_job_code.project_job_code_id.ToString()
                fp_SelectJobCodeNode(lsValuePath, False)
                treeviewJobCodes_SelectedNodeChanged(Nothing, Nothing)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub fp_SelectJobCodeNode(ByVal lsValuePath As String, Optional ByVal pIsParent As Boolean = True)
        Try

            If pIsParent = False Then
                Dim split = lsValuePath.Split("/")
                For index As Integer = 0 To split.Length - 2
                    treeviewJobCodes.FindNode(split(0)).Expand()
                    split(0) = split(0) & "/" & split(index + 1)
                Next
            End If

            Dim lsJobCodeNode As TreeNode = treeviewJobCodes.FindNode(lsValuePath)
            If lsJobCodeNode IsNot Nothing Then
                lsJobCodeNode.Selected = True
            End If
        Catch ex As Exception

        End Try
    End Sub
    Protected Sub btnDeleteJobcodes_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnDeleteJobcodes.Click
        delete_JobCodes()
    End Sub
    Private Sub delete_JobCodes()

        Try
            If treeviewJobCodes.SelectedNode Is Nothing Then
                Exit Sub
            End If

            Dim project_job_code As New project_job_code
            project_job_code.Delete_project_job_code(Guid.Parse(treeviewJobCodes.SelectedNode.Value), "")

            Dim project_phase_job_code As New project_phase_job_code
            If treeviewPhases.SelectedNode IsNot Nothing Then project_phase_job_code.Delete_project_phase_job_code_By_PhaseID(Guid.Parse(treeviewPhases.SelectedNode.Value), Guid.Parse(treeviewJobCodes.SelectedNode.Value), True)
            Dim JobCodeTreeNode As TreeNode = treeviewJobCodes.SelectedNode

            For Each childNode As TreeNode In treeviewJobCodes.SelectedNode.ChildNodes
                childNode.Selected = True
                childNode.Expanded = True
                fp_DeleteJobCode(childNode.Value)
                If treeviewPhases.SelectedNode IsNot Nothing Then project_phase_job_code.Delete_project_phase_job_code_By_PhaseID(Guid.Parse(treeviewPhases.SelectedNode.Value), Guid.Parse(childNode.Value), True)
                fp_FindJobcodeChildren()
            Next
            JobCodeTreeNode.Selected = True
            If treeviewJobCodes.SelectedNode.Parent IsNot Nothing Then

                Dim lsParentSQL As String = "SELECT COUNT(project_job_code_id) FROM project_job_code WHERE parent_id='" & fp_SqlText(treeviewJobCodes.SelectedNode.Parent.Value) & "'"
                lsParentSQL = gf_ExecuteQueryScalar(lsParentSQL, HttpContext.Current.Session("cnGlobal"))
                If CInt(lsParentSQL) = 0 Then
                    Dim parentJobCode As New project_job_code
                    parentJobCode.node_has_children = 0
                    parentJobCode.Update_project_job_code(Guid.Parse(Me.treeviewJobCodes.SelectedNode.Parent.Value))

                End If

            End If


            Dim selectedJobCodeNode As TreeNode
            selectedJobCodeNode = treeviewJobCodes.SelectedNode
            If selectedJobCodeNode.Depth = 0 Then 'Root level nodes.
                treeviewJobCodes.Nodes.Remove(selectedJobCodeNode)
            Else 'Child level nodes.
                selectedJobCodeNode.Parent.ChildNodes.Remove(selectedJobCodeNode)
            End If
            fp_JobCodeClearControls()

            PopulateJobCodeRootLevel()
            LoadTemplateJobcodes()
            If treeviewJobCodes.Nodes.Count > 0 Then
                treeviewJobCodes.Nodes.Item(0).Selected = True
                treeviewJobCodes_SelectedNodeChanged(Nothing, Nothing)
                fp_fillCheckList()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub fp_JobCodeClearControls()
        Me.txtJobCodeDetails.Text = ""
        Me.txtBillRate.Text = ""
        Me.chkJovcodeActive.Checked = False
        Me.radAdditional.Checked = False
        Me.radBasic.Checked = True
        treeviewJobCodes.Nodes.Clear()
    End Sub

    Protected Sub imgbtnSaveJobcodes_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles imgbtnSaveJobcodes.Click
        update_JobCodes()
    End Sub
    Private Sub update_JobCodes()

        Try
            If treeviewJobCodes.SelectedNode Is Nothing Then
                Exit Sub
            End If
            Dim lsValuePath As String = treeviewJobCodes.SelectedNode.ValuePath
            Dim IsParent As Boolean = treeviewJobCodes.SelectedNode.Depth = 0
            Dim lsJobCodeId As String = treeviewJobCodes.SelectedNode.Value

            Dim project_job_code As New project_job_code
            project_job_code.project_job_code_id = Guid.Parse(lsJobCodeId)
            project_job_code.job_code_name = txtJobCodeDetails.Text
            project_job_code.bill_rate = Convert.ToDouble(gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(txtBillRate.Text.Trim()))
            If radBasic.Checked = True Then
                project_job_code.flag_cap = 1
            End If
            If radAdditional.Checked = True Then
                project_job_code.flag_cap = 0
            End If
            If treeviewJobCodes.SelectedNode.ChildNodes.Count > 0 Then
                updateJobcodeFlagCap(treeviewJobCodes.SelectedNode, project_job_code.flag_cap)
                Dim lsquery As String = "Update project_job_code SET node_has_children = 1 WHERE project_job_code_id ='" & project_job_code.project_job_code_id.ToString & "'"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsquery)
            End If
            project_job_code.flag_active = Math.Abs(CInt(chkJovcodeActive.Checked))
            project_job_code.Update_project_job_code(Guid.Parse(lsJobCodeId))

            treeviewJobCodes.Nodes.Clear()
            PopulateJobCodeRootLevel()
            fp_SelectJobCodeNode(lsValuePath, IsParent)
            Me.hdn_jobcode.Value = lsValuePath
            fp_fillCheckList()
            Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Project job code updated successfully.','MID'); </script>")
            Exit Sub
        Catch ex As Exception
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "jobcodeSaveError", "alert('Project job code could not be updated.');", True)

        End Try
    End Sub
    Private Sub updateJobcodeFlagCap(ByVal Pnode As TreeNode, ByVal flagcap As Integer)
        Try
            Dim childnode As TreeNode
            Dim childnodevalue As String
            Dim project_job_code As New project_job_code
            For Each childnode In Pnode.ChildNodes
                childnodevalue = childnode.Value
                project_job_code.flag_cap = flagcap
                project_job_code.project_job_code_id = Guid.Parse(childnodevalue)
                project_job_code.Update_project_job_code(Guid.Parse(childnodevalue))

                updateJobcodeFlagCap(childnode, flagcap)
            Next

        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class
