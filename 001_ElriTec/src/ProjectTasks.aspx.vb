Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Public Class ProjectTasks
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If (Session("ID") <> Session.SessionID) Then
            'Not Same Session 
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not Page.IsPostBack Then
            If CDbl(Request.QueryString("ID")) = 1 Then
                Me.ViewState("ID") = Session("constant_projectTypeBillable")
            Else
                Me.ViewState("ID") = Session("constant_projectTypeRFP")
            End If
            Call fp_PopulateRootLevelPhase()
            Call fp_fillddTaskType()
            Call fp_PopulateRootLevelTask()
            bindGridUser()
            pnlTaskSub.Style.Add("display", "none")
            cmdDeleteTaskType.Attributes.Add("OnClick", " return false;")

            Dim lsSql2 As String = "SELECT flag_use_tasks_for_time FROM preferences WHERE ol_client_id = '" & Session("gs_ol_client") & "';"
            Dim ldData As String = gf_ExecuteQueryScalar(lsSql2, System.Web.HttpContext.Current.Session("cnGlobal"))
            If ldData = "" Then
                ldData = "0"
            End If
            chkUse.Checked = CBool(ldData)
        End If

        If Not IsPostBack Then
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Tasks:ProjectTasks", "")
        End If
    End Sub

    Private Sub fp_PopulateRootLevelPhase()
        Dim lsSql As String, ldt As DataTable
        lsSql = "SELECT pref_phase_id,description,(SELECT COUNT(*) " & _
            "FROM pref_phases WHERE parent_id=PP.pref_phase_id) childnodecount " & _
            "FROM pref_phases PP WHERE (parent_id IS NULL OR parent_id='00000000-0000-0000-0000-000000000000') " & _
            "AND pref_project_types_id ='" + Me.ViewState("ID").ToString + "' " & _
            "ORDER BY description ASC"
        ldt = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), lsSql)
        fp_PopulateNodesPhase(ldt, tvPhase.Nodes)

    End Sub

    Private Sub fp_PopulateNodesPhase(ByVal dt As DataTable, ByVal nodes As TreeNodeCollection)
        Dim newNode As TreeNode
        Dim dr As DataRow

        For Each dr In dt.Rows
            newNode = New TreeNode()
            newNode.Text = dr("description").ToString()
            newNode.Value = dr("pref_phase_id").ToString()
            newNode.SelectAction = TreeNodeSelectAction.SelectExpand
            nodes.Add(newNode)
            newNode.PopulateOnDemand = CInt(dr("childnodecount")) > 0
        Next
    End Sub

    Private Sub fp_PopulateSubLevelPhase(ByVal pParent_id As String, ByVal pParentNode As TreeNode)
        Dim lsSql As String, ldt As DataTable
        lsSql = "SELECT pref_phase_id,description,(SELECT COUNT(*) " &
            "FROM pref_phases WHERE parent_id=PP.pref_phase_id) childnodecount " &
            "FROM pref_phases PP where parent_id='" & (pParent_id & "").Replace("'", "''") & "' " &
            " ORDER BY description ASC;"
        ldt = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), lsSql)
        fp_PopulateNodesPhase(ldt, pParentNode.ChildNodes)
    End Sub

    Private Sub tvPhase_SelectedNodeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvPhase.SelectedNodeChanged
        pnlTaskSub.Style.Add("display", "none")
        Call fp_fillddTaskType()
        Call fp_PopulateRootLevelTask()
    End Sub

    Private Sub tvPhase_TreeNodePopulate(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.TreeNodeEventArgs) Handles tvPhase.TreeNodePopulate
        fp_PopulateSubLevelPhase(e.Node.Value, e.Node)
    End Sub


#Region "Tree View Task"

    Private Sub tvTask_SelectedNodeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvTask.SelectedNodeChanged
        pnlTaskSub.Style.Add("display", "block")

        If tvTask.SelectedNode.ChildNodes.Count = 0 Then
            pnlSub.Style.Add("display", "block")
            pnlSubSub.Style.Add("display", "block")

        Else
            pnlSub.Style.Add("display", "block")
            pnlSubSub.Style.Add("display", "none")
        End If

        Dim lsValue As String = tvTask.SelectedNode.Value
        Dim lsSql As String = "SELECT * FROM pref_task WHERE pref_task_id = '" & lsValue & "';"
        Dim ldt As DataTable = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), lsSql)
        Dim ldr As DataRow

        If ldt.Rows.Count > 0 Then
            ldr = ldt.Rows(0)
            txtTask.Text = ldr("description") & ""
            txtTaskDetails.Text = ldr("task_comment") & ""
            txtHours.Text = ldr("budget_hours") & ""
        End If
        ldt.Dispose()
        ldr = Nothing
        Call bindGridUser()

    End Sub

    Private Sub tvTask_TreeNodePopulate(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.TreeNodeEventArgs) Handles tvTask.TreeNodePopulate
        fp_PopulateSubLevelTask(e.Node.Value, e.Node)
    End Sub

#End Region

#Region "Dropdown Task Type"

    Private Sub ddTaskType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddTaskType.SelectedIndexChanged
        If ddTaskType.SelectedValue Is Nothing Or ddTaskType.SelectedValue = Me.ViewState("ADD_TASK_TYPE").ToString Or ddTaskType.SelectedValue = Guid.Empty.ToString Then
            cmdDeleteTaskType.Attributes.Add("OnClick", " return false;")
        Else
            cmdDeleteTaskType.Attributes.Add("OnClick", " return confirm('Are you sure you want to delete this entire task type and all its children?');")
        End If
        Call fp_PopulateRootLevelTask()
        If tvTask.Nodes.Count > 0 Then
            tvTask.Nodes(0).ExpandAll()
            tvTask.Nodes(0).Selected = True
            tvTask_SelectedNodeChanged(Nothing, Nothing)
        Else
            pnlTaskSub.Style.Add("display", "none")
            pnlSubSub.Style.Add("display", "none")
        End If
    End Sub

    Private Sub ProjectTasks_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        If Me.ViewState("ADD_TASK_TYPE") IsNot Nothing Then
            ddTaskType.Attributes.Add("onchange", " javascript: if (this.value=='" & Me.ViewState("ADD_TASK_TYPE").ToString & "'){document.getElementById('txtTaskTypeDesc').value='' ;document.getElementById('pnlAddTaskType').style.display='block'; return false; }")
        End If
        Dim lsMsg = "Are you sure you want to delete this Task?"
        If tvTask.SelectedNode IsNot Nothing AndAlso tvTask.SelectedNode.ChildNodes.Count > 0 Then
            lsMsg = "Are you sure you want to delete this Task and all the sub-codes?"
        End If
        cmdDeleteTask.Attributes.Add("OnClick", "return confirm('" & lsMsg & "');")
        lnkDeleteTask.Attributes.Add("OnClick", "return confirm('" & lsMsg & "');")
    End Sub

#End Region

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim lrec As New pref_task_type With {
            .pref_task_type_id = Guid.NewGuid,
            .pref_project_type_id = ViewState("ID"),
            .ol_client_id = Session("gs_ol_client"),
            .pref_phase_id = Guid.Parse(tvPhase.SelectedNode.Value),
            .description = txtTaskTypeDesc.Text}
        Call lrec.Insert_pref_task_type()
        Call fp_fillddTaskType()
    End Sub

    Private Sub cmdAddRoot_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddRoot.Click
        If gs_ProdFlavorFullName.ToUpper = "BASIC" Then
            Alert.Show("This feature is not available in Basic edition.")
            Exit Sub
        End If
        Dim lblnCancel As Boolean
        If ddTaskType.SelectedValue & "" <> "" AndAlso ddTaskType.SelectedValue <> Me.ViewState("ADD_TASK_TYPE").ToString Then
            lblnCancel = False
        Else
            lblnCancel = True
        End If
        If lblnCancel Or ddTaskType.SelectedValue = Guid.Empty.ToString Then Exit Sub

        Dim lrec As New pref_task With {.pref_task_id = Guid.NewGuid,
                                        .ol_client_id = Session("gs_ol_client"),
                                        .sort_order = gf_GetSortOrder("pref_task", " WHERE pref_task_type_id = '" & ddTaskType.SelectedValue & "'", "", "sort_order") + 1,
                                        .description = "Edit Description",
                                        .pref_project_type_id = ViewState("ID"),
                                        .pref_task_type_id = Guid.Parse(ddTaskType.SelectedValue)}
        lrec.Insert_pref_task()
        tvTask.Nodes.Clear()
        fp_PopulateRootLevelTask()
        Dim lsValuePath As String = lrec.pref_task_id.ToString
        Dim newNode As TreeNode = tvTask.FindNode(lsValuePath)
        newNode.Selected = True
        tvTask_SelectedNodeChanged(Nothing, Nothing)
    End Sub

    Private Sub cmdAddChild_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddChild.Click
        If gs_ProdFlavorFullName.ToUpper = "BASIC" Then
            Alert.Show("This feature is not available in Basic edition.")
            Exit Sub
        End If
        If Not (tvTask.SelectedNode Is Nothing) Then
            Dim lsValue As String = tvTask.SelectedNode.Value
            Dim lsValuePath As String = tvTask.SelectedNode.ValuePath
            Dim lrec As New pref_task With {
                .pref_task_id = Guid.NewGuid,
                .ol_client_id = Session("gs_ol_client"),
                .sort_order = gf_GetSortOrder("pref_task", " WHERE parent_id = '" & lsValue & "'", "", "sort_order") + 1,
                .description = "Edit Description",
                .parent_id = Guid.Parse(lsValue),
                .pref_project_type_id = ViewState("ID"),
                .pref_task_type_id = Guid.Parse(ddTaskType.SelectedValue)}
            lrec.Insert_pref_task()
            tvTask.Nodes.Clear()
            fp_PopulateRootLevelTask()

            lsValuePath += "/" + lrec.pref_task_id.ToString
            fp_SelectNode(lsValuePath, False)
            tvTask_SelectedNodeChanged(Nothing, Nothing)
        End If
    End Sub

    Private Sub cmdDeleteTaskType_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDeleteTaskType.Click
        If gs_ProdFlavorFullName.ToUpper = "BASIC" Then
            Alert.Show("This feature is not available in Basic edition.")
            Exit Sub
        End If

        Dim lblnCancel As Boolean
        If ddTaskType.SelectedValue & "" <> "" AndAlso ddTaskType.SelectedValue <> Me.ViewState("ADD_TASK_TYPE").ToString Then
            lblnCancel = False
        Else
            lblnCancel = True
        End If
        If lblnCancel Or ddTaskType.SelectedValue = Guid.Empty.ToString Then Exit Sub

        Dim lrec As pref_task_type = New pref_task_type
        lrec.Delete_pref_task_type(Guid.Parse(ddTaskType.SelectedValue))
        Call fp_fillddTaskType()
        Call ddTaskType_SelectedIndexChanged(Nothing, Nothing)
        pnlTaskSub.Style.Add("display", "none")
    End Sub

    Private Sub cmdDeleteTask_Click(sender As Object, e As ImageClickEventArgs) Handles cmdDeleteTask.Click
        If (tvTask.SelectedNode Is Nothing) Then Exit Sub
        Dim newNode As TreeNode
        Dim lrec As New pref_task
        'If Root delete children
        If tvTask.SelectedNode.Parent Is Nothing Then
            For Each newNode In tvTask.SelectedNode.ChildNodes
                lrec.Delete_pref_task(Guid.Parse(newNode.Value))
            Next
        End If
        lrec.Delete_pref_task(Guid.Parse(tvTask.SelectedNode.Value))
        newNode = tvTask.SelectedNode
        If newNode.Depth = 0 Then
            tvTask.Nodes.Remove(newNode)
        Else
            newNode.Parent.ChildNodes.Remove(newNode)
        End If
        fp_ClearControls()
    End Sub

    Private Sub lnkDeleteTask_Click(sender As Object, e As EventArgs) Handles lnkDeleteTask.Click
        cmdDeleteTask_Click(Nothing, Nothing)
    End Sub

    Private Sub cmdSaveAs_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdSaveAs.Click

        Dim lblnIsRoot As Boolean
        Dim lsValue As String, lsParentValue As String, lsValuePath As String
        Dim lrec As preferences = New preferences
        lrec.flag_use_tasks_for_time = Math.Abs(CInt(chkUse.Checked))
        Dim lsSql As String = "SELECT pref_id FROM preferences WHERE ol_client_id = '" & Session("gs_ol_client") & "';"
        lsSql = gf_ExecuteQueryScalar(lsSql, System.Web.HttpContext.Current.Session("cnGlobal"))
        If lsSql = "" Then
            lrec.ol_client_id = Session("gs_ol_client")
            lrec.pref_id = Guid.NewGuid
            lrec.Insert_preferences()
        Else
            lrec.Update_preferences(Guid.Parse(lsSql))
        End If

        'We will be editing the currently selected record.
        If (tvTask.SelectedNode Is Nothing) Then Exit Sub
        lsValuePath = tvTask.SelectedNode.ValuePath
        lblnIsRoot = (tvTask.SelectedNode.Depth = 0)
        lsValue = tvTask.SelectedNode.Value

        Dim lrectask As New pref_task
        If txtTask.Text.Trim() <> "" Then
            lrectask.description = txtTask.Text
        End If

        lrectask.task_comment = txtTaskDetails.Text

        If IsNumeric(txtHours.Text.Trim()) Then
            lrectask.budget_hours = CDbl(txtHours.Text.Trim())
        End If
        lrectask.Update_pref_task(Guid.Parse(lsValue))

        If (tvTask.SelectedNode.Depth > 0) Then PreferenceBLL.fp_RecalcTasks(ddTaskType.SelectedValue)

        lsParentValue = tvTask.SelectedNode.Value

        'Task Resource User
        'Run thru the grid, delete unassigned existing records and insert newly assigned ones.
        Dim lrectaskUser As New pref_task_user
        Dim ii As Integer
        For ii = 0 To gridUser.Items.Count - 1
            If (gridUser.Items(ii).Cells(0).Text & "" <> "&nbsp;" And gridUser.Items(ii).Cells(0).Text & "" <> "") Then
                If CBool((CType(gridUser.Items(ii).FindControl("chkassigned_flag"), CheckBox).Checked)) = 0 Then
                    lrectaskUser.Delete_pref_task_user(Guid.Parse(gridUser.Items(ii).Cells(0).Text & ""))
                End If
            ElseIf (gridUser.Items(ii).Cells(0).Text & "" = "&nbsp;" Or gridUser.Items(ii).Cells(0).Text & "" = "") Then
                If CBool((CType(gridUser.Items(ii).FindControl("chkassigned_flag"), CheckBox).Checked)) <> 0 Then
                    lrectaskUser.ol_client_id = Session("gs_ol_client")
                    lrectaskUser.pref_task_user_id = Guid.NewGuid
                    lrectaskUser.pref_task_id = Guid.Parse(lsParentValue)
                    lrectaskUser.user_id = Guid.Parse(gridUser.Items(ii).Cells(1).Text)
                    lrectaskUser.Insert_pref_task_user()
                End If
            End If
        Next

        tvTask.Nodes.Clear()
        fp_PopulateRootLevelTask()
        fp_SelectNode(lsValuePath, lblnIsRoot)
        tvTask_SelectedNodeChanged(Nothing, Nothing)

    End Sub

    Private Sub lnkSave_Click(sender As Object, e As EventArgs) Handles lnkSave.Click
        cmdSaveAs_Click(Nothing, Nothing)
        ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
    End Sub

    Protected Sub fp_fillddTaskType()

        If tvPhase.SelectedNode Is Nothing Then Exit Sub
        Dim strSQL As String = "Select [pref_task_type_id], [description] " & _
            "FROM [pref_task_type] " & _
            "WHERE pref_phase_id='" + tvPhase.SelectedNode.Value + "';"
        Dim ltable As DataTable = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), strSQL)
        ddTaskType.DataTextField = "description"
        ddTaskType.DataValueField = "pref_task_type_id"
        'Insert blank row as first row
        Dim ldr As DataRow = ltable.NewRow()
        ldr(0) = Guid.Empty
        ldr(1) = ""
        ltable.Rows.InsertAt(ldr, 0)
        'Add the ADD TASK TYPE row as last row
        ldr = ltable.NewRow()
        Me.ViewState("ADD_TASK_TYPE") = Guid.NewGuid
        ldr(0) = Me.ViewState("ADD_TASK_TYPE")
        ldr(1) = "ADD TASK TYPE"
        ltable.Rows.InsertAt(ldr, ltable.Rows.Count)
        ddTaskType.DataSource = ltable
        ddTaskType.DataBind()

        If ltable.Rows.Count > 2 Then
            ddTaskType.SelectedIndex = 1
            ddTaskType_SelectedIndexChanged(Nothing, Nothing)
        End If
    End Sub

    Private Sub fp_PopulateRootLevelTask()
        Dim lsSql As String, ldt As DataTable
        tvTask.Nodes.Clear()
        If ddTaskType.SelectedItem Is Nothing Then Exit Sub
        If ddTaskType.SelectedItem.Value <> Guid.Empty.ToString Then
            lsSql = "SELECT pref_task_id,description,(SELECT COUNT(*) " & _
                "FROM pref_task WHERE parent_id=PT.pref_task_id) childnodecount " & _
                "FROM pref_task PT " & _
                "WHERE " & _
                "((parent_id IS NULL or parent_id = '00000000-0000-0000-0000-000000000000') " & _
                "AND pref_task_type_id='" & ddTaskType.SelectedItem.Value & "') " & _
                "ORDER BY sort_order"
            ldt = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), lsSql)
            fp_PopulateNodesTask(ldt, tvTask.Nodes)
        End If
    End Sub

    Private Sub fp_PopulateNodesTask(ByVal dt As DataTable, ByVal nodes As TreeNodeCollection)
        Dim newNode As TreeNode
        Dim dr As DataRow

        For Each dr In dt.Rows
            newNode = New TreeNode()
            newNode.Text = dr("description").ToString()
            newNode.Value = dr("pref_task_id").ToString()
            newNode.SelectAction = TreeNodeSelectAction.SelectExpand
            nodes.Add(newNode)
            newNode.PopulateOnDemand = CInt(dr("childnodecount")) > 0
        Next
    End Sub

    Private Sub fp_PopulateSubLevelTask(ByVal pParent_id As String, ByVal pParentNode As TreeNode)
        Dim lsSql As String, ldt As DataTable
        lsSql = "SELECT pref_task_id,description,(SELECT COUNT(*) " & _
        "FROM pref_task WHERE parent_id=PP.pref_task_id) childnodecount " & _
        "FROM pref_task PP where parent_id='" & (pParent_id & "").Replace("'", "''") & "' AND pref_task_type_id='" & ddTaskType.SelectedItem.Value & "' " & _
        "ORDER BY sort_order"
        ldt = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), lsSql)
        fp_PopulateNodesTask(ldt, pParentNode.ChildNodes)
    End Sub

    Protected Sub bindGridUser()
        If Not (tvTask.SelectedNode Is Nothing) Then
            Dim lsSql As String = ""

            lsSql = "Select (CASE WHEN pref_task_user.[pref_task_user_id] IS NULL THEN 0 ELSE 1 END) AS assigned_flag, "
            lsSql += " [user_table].[user_id], [clc_user_name], pref_task_user.pref_task_user_id"
            lsSql += " FROM [user_table] "
            lsSql += " LEFT JOIN (SELECT * FROM pref_task_user WHERE pref_task_user.pref_task_id='" & tvTask.SelectedNode.Value & "' ) AS pref_task_user "
            lsSql += " ON [user_table].user_id=pref_task_user.user_id"
            lsSql += " WHERE isnull(user_table.is_deleted,0) <> 1 AND user_table.ol_client_id = " & Session("gs_ol_client") & ";"

            gridUser.DataSource = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), lsSql)
            gridUser.DataBind()
        End If
    End Sub

    Function ff_IsNull(ByVal objParam As Object) As Boolean
        Try
            If IsDBNull(objParam) Then
                ff_IsNull = False
            Else
                ff_IsNull = CBool(objParam)
            End If

        Catch ex As Exception
            ff_IsNull = False
        End Try

    End Function

    Public Sub fp_SelectNode(ByVal lsValuePath As String, Optional ByVal pIsParent As Boolean = True)
        If pIsParent = False Then
            Dim values() As String = lsValuePath.Split(New Char() {"/"c})
            Dim newNode As TreeNode
            Dim ii As Integer
            For ii = 0 To values.Length - 2
                newNode = tvTask.FindNode(values(0))
                newNode.Expand()
                values(0) = values(0) & "/" & values(ii + 1)
            Next
        End If
        Dim selectedNode As TreeNode = tvTask.FindNode(lsValuePath)
        selectedNode.Selected = True

    End Sub

    Sub fp_ClearControls()
        txtTask.Text = ""
        txtTaskDetails.Text = ""
        txtTaskTypeDesc.Text = ""
        txtHours.Text = ""
    End Sub

    Private Sub cmdLoadDefaults_Click(sender As Object, e As EventArgs) Handles cmdLoadDefaults.Click
        Dim lrec As New preferences
        Dim lsSql As String
        lsSql = "DELETE FROM pref_task WHERE pref_project_type_id='" + Me.ViewState("ID").ToString + "'"
        gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), lsSql)
        lsSql = "DELETE FROM pref_task_type WHERE pref_project_type_id='" + Me.ViewState("ID").ToString + "'"
        gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), lsSql)
        lrec.gp_LoadSystemDefaults("pref_task_type", "WHERE pref_project_type_id={" + Me.ViewState("ID").ToString + "}")
        lrec.gp_LoadSystemDefaults("pref_task", "WHERE pref_project_type_id={" + Me.ViewState("ID").ToString + "}")
        tvTask.Nodes.Clear()
        fp_PopulateRootLevelTask()
        If tvTask.Nodes.Count > 0 Then
            tvTask.Nodes(0).Selected = True
            tvTask_SelectedNodeChanged(Nothing, Nothing)
        Else
            pnlTaskSub.Style.Add("display", "none")
        End If

    End Sub

End Class
