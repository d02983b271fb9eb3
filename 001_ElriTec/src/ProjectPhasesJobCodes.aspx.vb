Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Partial Class ProjectPhasesJobCodes
    Inherits System.Web.UI.Page

#Region "Events "

    ''' <summary>
    ''' Runs on every request. A stale or foreign session ends the response with the timeout
    ''' message. Otherwise the hidden fields are registered, and on the first request only both
    ''' trees are built and their first nodes loaded. Exceptions are swallowed, and the Finally
    ''' block still adds the date and currency info, also when Response.End stops the request.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' The session counts as valid only when Session("ID") equals the current SessionID; a
            ' missing value or one from another session takes the timeout path.
            If Session("ID") <> Session.SessionID Then 'Check validity of user session.
                MaintainScrollPositionOnPostBack = False 'UserLogin.aspx will be displayed as master page has a control with same id(same click event would have been performed).
                gp_DisplaySessionTimeOutMessage()
                Response.Write(gs_SessionExpireMessageRoot)
                ' Response.End aborts the request thread, so nothing after it in this Try runs for
                ' an expired session; only the Finally block does.
                Response.End()
            End If

            'User session is valid so, load the page
            JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
            JS.RegisterHiddenField("hdnMode", gs_ProductMode)

            ' Everything in this block builds page state once. On postbacks the tree nodes and the
            ' project type come back from view state, and the control event handlers do the work
            ' instead.
            If Not Page.IsPostBack Then
                ' The decimal separator for client script is set here on first load and again in
                ' Page_PreRender on every request.
                hdnDecimalSeparator.Value = gf_getDecimalSeparator()


                ' A query-string ID of 1 picks the billable project type from the session, and any
                ' other value picks the RFP type. The type is kept in ViewState because every root
                ' query, root insert, default load and root sort below filters on ViewState("ID"),
                ' so it must survive postbacks.
                If Request.QueryString("ID") = 1 Then
                    ViewState("ID") = Session("constant_projectTypeBillable")
                Else
                    ViewState("ID") = Session("constant_projectTypeRFP")
                End If


                LoadTemplatePhases()

                ' The phases tree is built and its first root selected before the job-code tree
                ' exists, because PopulateJobCodeNodes asks fp_GetCheckState, which reads
                ' treeviewPhases.SelectedNode. The first job codes therefore start with the check
                ' marks of that first phase.
                fp_PopulateRootLevel()
                If treeviewPhases.Nodes.Count > 0 Then
                    treeviewPhases.Nodes(0).Selected = True
                End If

                ' Calling the handler directly with Nothing arguments fills the phase detail
                ' fields and sets job-code tree visibility. With an empty tree it returns at once
                ' because SelectedValue is empty.
                treeviewPhases_SelectedNodeChanged(Nothing, Nothing)


                LoadTemplateJobcodes()
                PopulateJobCodeRootLevel()
                ' The job-code detail handler dereferences SelectedNode, so it is called only when
                ' a first node exists to select.
                If treeviewJobCodes.Nodes.Count > 0 Then
                    treeviewJobCodes.Nodes(0).Selected = True
                    treeviewJobCodes_SelectedNodeChanged(Nothing, Nothing)
                End If


                ' TreeView check boxes do not post back by themselves, and TreeNodeCheckChanged is
                ' raised only on the next postback. This onclick attribute on the whole tree calls
                ' the page's client function _TreeCheckBoxPostBack on any click in it.
                treeviewJobCodes.Attributes.Add("onclick", "_TreeCheckBoxPostBack()")

            End If

            ' The page view is recorded once per visit, not on each postback.
            If IsPostBack = False Then gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Phases:ProjectPhasesJobCodes", "") 'add page security info

        Catch ex As Exception
            'do nothing

        Finally
            'This block will be executed even if the Return statement is used in the Catch block.
            gf_AddDateFormatAndCurrencyInfo(Me)
        End Try

    End Sub

#End Region


#Region "Phases Section"

    Private Sub LoadTemplatePhases()
    End Sub

    Private Sub LoadTemplateJobcodes()
    End Sub

    ''' <summary>
    ''' Builds the top level of the phases tree for the project type in ViewState. Each row carries
    ''' a correlated child count, so fp_PopulateNodes can mark expandable nodes without loading
    ''' their children. This only adds nodes, so callers clear treeviewPhases.Nodes before calling
    ''' it.
    ''' </summary>
    Private Sub fp_PopulateRootLevel()
        'Create sql string to fetch root level tasks ie. pref_tasks whose parent_id=null
        Dim lsSql As String = "SELECT pref_phase_id,description,(SELECT COUNT(*) FROM pref_phases WHERE parent_id=PP.pref_phase_id) childnodecount"
        lsSql &= " FROM pref_phases PP WHERE "
        ' Root phases are rows whose parent_id is NULL or equal to the alternate root value in the
        ' OR. Ordering by sort_order gives the sibling order that SetPhaseSortOrder changes by
        ' swapping values.
        lsSql &= "(parent_id IS NULL OR parent_id='00000000-0000-0000-0000-000000000000') AND pref_project_types_id ='" & ViewState("ID").ToString & "' ORDER BY sort_order ASC"

        ' Every query on the page runs on the connection held in Session("cnGlobal").
        Dim ldtTree As DataTable = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsSql)

        fp_PopulateNodes(ldtTree, treeviewPhases.Nodes)
    End Sub

    ''' <summary>
    ''' Shared by the root and sub-level phase loaders. Node Value is the phase id, so a ValuePath
    ''' is a slash-joined chain of ids, which fp_SelectNode and FindNode depend on. Example: a row
    ''' with childnodecount 2 gets PopulateOnDemand True and shows an expander; a row with 0 becomes
    ''' a leaf.
    ''' </summary>
    Private Sub fp_PopulateNodes(dt As DataTable, nodes As TreeNodeCollection)
        For Each dr As DataRow In dt.Rows
            Dim tn As New TreeNode()
            tn.Text = dr("description").ToString()
            tn.Value = dr("pref_phase_id").ToString()
            ' SelectExpand makes a click both select and expand the node, raising
            ' SelectedNodeChanged and, for a node not yet loaded, TreeNodePopulate.
            tn.SelectAction = TreeNodeSelectAction.SelectExpand
            nodes.Add(tn)
            'If node has child nodes, then enable on-demand populating
            tn.PopulateOnDemand = (CInt(dr("childnodecount")) > 0)
        Next
    End Sub

    ''' <summary>
    ''' Raised when an on-demand phase node is first expanded, whether by the user or by server-side
    ''' Expand/ExpandAll calls. It loads only that node's direct children, and each child is
    ''' on-demand again if it has children of its own.
    ''' </summary>
    Private Sub TreeView1_TreeNodePopulate(sender As Object, e As TreeNodeEventArgs) Handles treeviewPhases.TreeNodePopulate
        fp_PopulateSubLevel(e.Node.Value, e.Node)
    End Sub

    ''' <summary>
    ''' Loads the direct children of one phase ordered by sort_order. A node value that is not a
    ''' GUID adds nothing, and only the parsed GUID's canonical string reaches the SQL text.
    ''' </summary>
    Private Sub fp_PopulateSubLevel(pParent_id As String, pParentNode As TreeNode)
        Dim lgParentId As Guid
        If Not Guid.TryParse(pParent_id, lgParentId) Then
            Exit Sub
        End If

        Dim strSQL As String = "SELECT pref_phase_id,description,(SELECT COUNT(*) FROM pref_phases WHERE parent_id=PP.pref_phase_id) childnodecount"
        strSQL &= " FROM pref_phases PP where parent_id='" & lgParentId.ToString() & "' "
        strSQL &= " ORDER BY sort_order ASC;"

        Dim ldtTree As DataTable = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), strSQL)
        fp_PopulateNodes(ldtTree, pParentNode.ChildNodes)
    End Sub

    ''' <summary>
    ''' Syncs the job-code check boxes with the link rows of the selected phase. The LEFT JOIN
    ''' returns every job code of the client in Session("gs_ol_client"), with assigned_flag 1 where
    ''' a pref_phases_job_codes row ties it to the phase and 0 otherwise. Unlinked codes are
    ''' therefore actively unchecked rather than left as they were.
    ''' </summary>
    Protected Sub fp_fillCheckList()

        If treeviewPhases.SelectedNode Is Nothing Then
            'if no node is selected, then exit
            Exit Sub
        End If

        Dim lsSQL As String = " SELECT (CASE WHEN [pref_phases_job_codes].pref_phase_id IS NULL THEN 0 ELSE 1 END) AS assigned_flag, "
        lsSQL &= " pref_job_codes.pref_job_code_id, pref_job_codes.description, [pref_phases_job_codes].pref_phase_job_code_id"
        lsSQL &= " FROM pref_job_codes"
        lsSQL &= " LEFT JOIN (SELECT * FROM pref_phases_job_codes WHERE pref_phases_job_codes.pref_phase_id = '" & treeviewPhases.SelectedNode.Value & "') AS pref_phases_job_codes"
        lsSQL &= " ON pref_job_codes.pref_job_code_id=pref_phases_job_codes.pref_job_code_id"
        lsSQL &= " WHERE  pref_job_codes.ol_client_id = " & Session("gs_ol_client") & "  ORDER BY sort_order ASC"


        Dim ldtAssigned As New DataTable
        ldtAssigned = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsSQL)

        Dim dbRow As DataRow
        Dim tn As TreeNode

        For Each dbRow In ldtAssigned.Rows
            ' FindNode matches a value path, and a root node's path equals its value, so this
            ' finds root codes. A child's path is "parentId/childId", so child rows return Nothing
            ' here; they are set through fp_SetChildCheck when their root's row is processed.
            ' Example: for root A with child B, A's row checks A and walks on to B, while B's own
            ' row is skipped.
            tn = treeviewJobCodes.FindNode(dbRow("pref_job_code_id").ToString()) 'Get the node object
            If tn Is Nothing Then
                Continue For
            End If

            If dbRow("assigned_flag") = 1 Then
                tn.Checked = True
            Else
                tn.Checked = False
            End If

            'call the procedure recursively to lookup for child node
            If tn.ChildNodes.Count > 0 Then
                ' Only children already in ChildNodes are visited. Children of an unexpanded
                ' on-demand node get their state from fp_GetCheckState when they are populated
                ' later.
                fp_SetChildCheck(tn, ldtAssigned)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Depth-first walk under one job-code node. Each child's row is looked up in the table already
    ''' fetched by fp_fillCheckList, filtered on pref_job_code_id, so no query runs per node; the
    ''' same table is passed down at every level.
    ''' </summary>
    Private Sub fp_SetChildCheck(pNode As TreeNode, _dt As DataTable)

        Dim dbRow As DataRow
        Dim tn As TreeNode

        For Each tn In pNode.ChildNodes

            dbRow = _dt.Select("pref_job_code_id = '" & tn.Value & "'")(0)
            If dbRow Is Nothing Then
                Continue For
            End If

            If dbRow("assigned_flag") = 1 Then
                tn.Checked = True
            Else
                tn.Checked = False
            End If


            'call the procedure recursively to lookup for child node
            If tn.ChildNodes.Count > 0 Then

                fp_SetChildCheck(tn, _dt)
                Continue For
            End If


        Next
    End Sub

    Private Function fp_GetChildNote(pValue As String) As TreeNode

        Dim tnProj As TreeNode
        Dim tn As TreeNode
        For Each tnProj In treeviewJobCodes.Nodes

            If tnProj.ChildNodes.Count > 0 Then
                For Each tn In tnProj.ChildNodes
                    If tn.Value = pValue Then
                        Return tn
                    End If
                Next
            End If
        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' Same role as fp_PopulateRootLevel, for job codes. AND binds tighter than OR, and each side
    ''' of the OR repeats the project-type test, so both NULL-parent and alternate-root rows are
    ''' limited to the current type.
    ''' </summary>
    Private Sub PopulateJobCodeRootLevel()
        'Create sql string to fetch root level tasks ie. pref_tasks whose parent_id=null
        Dim lsSql As String = "SELECT pref_job_code_id,description,(SELECT COUNT(*) FROM pref_job_codes WHERE parent_id=PJC.pref_job_code_id) childnodecount FROM pref_job_codes PJC WHERE pref_project_types_id = '" & ViewState("ID").ToString & "' AND parent_ID IS NULL OR parent_id='00000000-0000-0000-0000-000000000000'" & " AND  pref_project_types_id='" & ViewState("ID").ToString & "'  ORDER BY sort_order ASC"
        Dim ldtTree As DataTable = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsSql)
        PopulateJobCodeNodes(ldtTree, treeviewJobCodes.Nodes)
    End Sub

    ''' <summary>
    ''' Works like fp_PopulateNodes, and also sets each node's Checked from fp_GetCheckState, which
    ''' runs one scalar query per node. Check marks describe the phase selected in treeviewPhases at
    ''' the moment the node is built, and that holds for nodes added later on demand too.
    ''' </summary>
    Private Sub PopulateJobCodeNodes(dt As DataTable, nodes As TreeNodeCollection)
        For Each dr As DataRow In dt.Rows
            Dim tn As New TreeNode()
            tn.Text = dr("description").ToString()
            tn.Value = dr("pref_job_code_id").ToString()
            tn.SelectAction = TreeNodeSelectAction.SelectExpand
            tn.Checked = fp_GetCheckState(tn.Value)
            nodes.Add(tn)
            'If node has child nodes, then enable on-demand populating
            tn.PopulateOnDemand = (CInt(dr("childnodecount")) > 0)
        Next
    End Sub

    ''' <summary>
    ''' Returns True when at least one pref_phases_job_codes row links the job code to the selected
    ''' phase: a count of 1 or 2 gives True, 0 gives False. With no phase selected it returns False
    ''' without querying. The return type is undeclared, so the Boolean travels back as Object.
    ''' </summary>
    Private Function fp_GetCheckState(pValue As String)

        If treeviewPhases.SelectedNode Is Nothing Then
            Return False
        End If

        Dim lsSQL As String = "SELECT COUNT(pref_phase_job_code_id) FROM pref_phases_job_codes WHERE pref_job_code_id='" & pValue & "' AND pref_phase_id='" & treeviewPhases.SelectedNode.Value & "'"

        ' The scalar count is stored back into the same String variable and converted with CInt
        ' below.
        lsSQL = gf_ExecuteQueryScalar(lsSQL, HttpContext.Current.Session("cnGlobal"))


        If CInt(lsSQL) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Job-code counterpart of fp_PopulateSubLevel. A non-GUID value adds nothing, and new children
    ''' take their check state from the currently selected phase.
    ''' </summary>
    Private Sub PopulateJobCodeSubLevel(pParent_id As String, pParentNode As TreeNode)
        Dim lgParentId As Guid
        If Not Guid.TryParse(pParent_id, lgParentId) Then
            Exit Sub
        End If

        Dim strSQL As String = "SELECT pref_job_code_id,description,(SELECT COUNT(*) FROM pref_job_codes WHERE parent_id=PJC.pref_job_code_id) childnodecount"
        strSQL &= " FROM pref_job_codes PJC where parent_id='" & lgParentId.ToString() & "' "
        strSQL &= " ORDER BY sort_order ASC;"

        Dim ldtTree As DataTable = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), strSQL)
        PopulateJobCodeNodes(ldtTree, pParentNode.ChildNodes)
    End Sub


    ''' <summary>
    ''' Loads the selected job code into the edit controls. It is also called directly with Nothing
    ''' arguments after adds, saves, moves and check changes, and it needs
    ''' treeviewJobCodes.SelectedNode to be set. Flags are compared as strings, so any value other
    ''' than "0", including the empty string from a NULL column, counts as set.
    ''' </summary>
    Protected Sub treeviewJobCodes_SelectedNodeChanged(sender As Object, e As EventArgs) Handles treeviewJobCodes.SelectedNodeChanged

        Dim dbRow As DataRow

        'This section only loads values when an existing node is selected
        Dim ID As String = treeviewJobCodes.SelectedNode.Value 'Get the value of the selected node

        Dim lsSQL As String = "SELECT * FROM pref_job_codes WHERE pref_job_code_id = '" & ID & "';"

        'query the database for the specified tasks id
        Dim dt As DataTable = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsSQL)

        If dt.Rows.Count > 0 Then
            dbRow = dt.Rows(0)

            'load the phases details
            txtJobCodeDetails.Text = dbRow("description") & ""

            ' A NULL or empty bill rate shows 0. Otherwise the stored value is parsed and written
            ' back as text, and the currency format is applied at the end of this handler.
            If dbRow("bill_rate").ToString() <> String.Empty Then
                txtBillRate.Text = Decimal.Parse(dbRow("bill_rate"))
            Else
                txtBillRate.Text = 0
            End If

            If dt.Rows(0)("active_flag").ToString <> "0" Then
                chkJovcodeActive.Checked = True
            Else
                chkJovcodeActive.Checked = False
            End If

            ' cap_flag picks one radio button: "1" checks Basic and clears Additional, "0" does
            ' the reverse, so exactly one is checked after a load.
            If dt.Rows(0)("cap_flag").ToString <> "0" Then
                radBasic.Checked = True
                radAdditional.Checked = False
            Else
                radBasic.Checked = False
                radAdditional.Checked = True
            End If

            If dt.Rows(0)("add_flag").ToString <> "0" Then
                chkJobAdd.Checked = True
            Else
                chkJobAdd.Checked = False
            End If

        End If

        ' Only root codes may switch between Basic and Additional. Child codes have both radios
        ' disabled and show their parent's description, and the parent id goes into
        ' hdnParentJojcodeId.
        If treeviewJobCodes.SelectedNode.Parent IsNot Nothing Then

            radBasic.Enabled = False
            radAdditional.Enabled = False
            txtJobcodeParent.Text = treeviewJobCodes.SelectedNode.Parent.Text
            hdnParentJojcodeId.Value = dt.Rows(0)("parent_id").ToString

        Else
            txtJobcodeParent.Text = ""
            radBasic.Enabled = True
            radAdditional.Enabled = True

        End If

        dt.Dispose() : dbRow = Nothing


        ' Selecting a job code also re-reads the link rows of the current phase, so after
        ' TreeNodeCheckChanged the check boxes show what the database now holds.
        fp_fillCheckList()


        ' Formatting comes last because txtBillRate was filled with a plain number above.
        gf_ApplyFormat(AOCulture.Format.Currency, txtBillRate)

    End Sub

    ''' <summary>
    ''' Keeps the links between the selected phase and the job codes consistent with the tree.
    ''' Checking a code links it, all its ancestors and all its descendants; unchecking unlinks it
    ''' and its descendants while ancestors stay checked and linked. Example: checking C under B
    ''' under A inserts rows for A and B if missing, then for C's subtree, then for C.
    ''' </summary>
    Private Sub treeviewJobCodes_TreeNodeCheckChanged(sender As Object, e As TreeNodeEventArgs) Handles treeviewJobCodes.TreeNodeCheckChanged


        ' Selecting the changed node makes the detail refresh at the end of this handler show that
        ' code.
        e.Node.Selected = True


        If treeviewPhases.SelectedNode Is Nothing Then
            'if no node is selected, then exit
            Exit Sub
        End If

        'call the procedure recursively to lookup for parent node

        AssignParents(e.Node.Checked, e.Node.Value, e.Node)
        ' ExpandAll populates any on-demand children first, so CheckUncheckNodes below sees the
        ' whole subtree and not only the loaded nodes.
        e.Node.ExpandAll()
        CheckUncheckNodes(e.Node.Checked, e.Node.Value, e.Node)



        Dim lsPhaseVal As String = treeviewPhases.SelectedNode.Value 'Get the task phase id
        Dim lObjsJobCode As New pref_phases_job_codes

        ' The clicked node's own row is inserted or deleted after its ancestors and descendants
        ' have been handled. Both ids come from parsing node values.
        If e.Node.Checked = True Then

            'insert the record

            lObjsJobCode.ol_client_id = Session("gs_ol_client").ToString
            lObjsJobCode.pref_phase_job_code_id = Guid.NewGuid
            lObjsJobCode.pref_phase_id = Guid.Parse(lsPhaseVal)
            lObjsJobCode.pref_job_code_id = Guid.Parse(e.Node.Value)
            lObjsJobCode.Insert_pref_phases_job_codes()

        Else

            ' Deleting by the phase and job-code id pair removes the link without needing the link
            ' row's own id.
            lObjsJobCode.Delete_pref_phase_job_code_By_PhaseID(Guid.Parse(lsPhaseVal), Guid.Parse(e.Node.Value))

        End If

        ' Reloads the code's details and re-syncs all check boxes from the database.
        treeviewJobCodes_SelectedNodeChanged(sender, Nothing)

    End Sub

    ''' <summary>
    ''' Climbs from the node's parent up to the root. When pChecked is True, each ancestor is
    ''' checked and linked to the selected phase unless fp_GetCheckState already finds a link, so
    ''' repeated checks add no duplicate rows. When False, the walk only climbs and changes nothing.
    ''' Recursion stops at a root, whose Parent is Nothing.
    ''' </summary>
    Private Sub AssignParents(pChecked As Boolean, pValue As String, pnode As TreeNode)

        If pnode.Parent Is Nothing Then
            Exit Sub
        Else
            ' The parameters are reassigned to the parent, so the recursive call below continues
            ' one level higher.
            pnode = pnode.Parent
            pValue = pnode.Value
        End If


        Dim lsPhaseVal As String = treeviewPhases.SelectedNode.Value 'Get the task phase id
        Dim lObjsJobCode As New pref_phases_job_codes

        If pChecked = True Then


            pnode.Checked = True

            lObjsJobCode.ol_client_id = Session("gs_ol_client").ToString
            lObjsJobCode.pref_phase_job_code_id = Guid.NewGuid
            lObjsJobCode.pref_phase_id = Guid.Parse(lsPhaseVal)
            lObjsJobCode.pref_job_code_id = Guid.Parse(pValue)
            If Not fp_GetCheckState(pValue) Then lObjsJobCode.Insert_pref_phases_job_codes()

        End If


        'call the procedure recursively to lookup for parent node
        AssignParents(pChecked, pValue, pnode)

    End Sub

    ''' <summary>
    ''' Applies pChecked to every loaded descendant, depth-first. Each child is checked or unchecked
    ''' and linked if missing or unlinked, and then its own children are processed. One
    ''' pref_phases_job_codes object is reused, with a fresh GUID for each insert. The caller's
    ''' ExpandAll is what brings unloaded descendants into ChildNodes.
    ''' </summary>
    Private Sub CheckUncheckNodes(pChecked As Boolean, pValue As String, pnode As TreeNode)

        Dim lsPhaseVal As String = treeviewPhases.SelectedNode.Value 'Get the task phase id
        Dim lObjsJobCode As New pref_phases_job_codes

        Dim tn As TreeNode
        For Each tn In pnode.ChildNodes
            pnode = tn
            pValue = tn.Value
            tn.Checked = pChecked

            If pChecked = True Then

                'insert the record

                lObjsJobCode.ol_client_id = Session("gs_ol_client").ToString
                lObjsJobCode.pref_phase_job_code_id = Guid.NewGuid
                lObjsJobCode.pref_phase_id = Guid.Parse(lsPhaseVal)
                lObjsJobCode.pref_job_code_id = Guid.Parse(pValue)
                If Not fp_GetCheckState(pValue) Then lObjsJobCode.Insert_pref_phases_job_codes()

            Else
                'delete the record
                lObjsJobCode.Delete_pref_phase_job_code_By_PhaseID(Guid.Parse(lsPhaseVal), Guid.Parse(pValue))
            End If


            'call the procedure recursively to lookup for child node
            CheckUncheckNodes(pChecked, pValue, pnode)

        Next

    End Sub


    ''' <summary>
    ''' Job-code counterpart of the phases TreeNodePopulate handler, raised on first expansion of an
    ''' on-demand code.
    ''' </summary>
    Private Sub treeviewJobCodes_TreeNodePopulate(sender As Object, e As TreeNodeEventArgs) Handles treeviewJobCodes.TreeNodePopulate
        PopulateJobCodeSubLevel(e.Node.Value, e.Node)
    End Sub

    Protected Sub imgbtnDeletePhases_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles imgbtnDeletePhases.Click
        delete_Phases()
    End Sub


    ''' <summary>
    ''' Deletes the selected phase and its whole subtree from the database, with each phase's tasks,
    ''' task types and job-code links, then removes the node from the tree. Tree nodes stay in place
    ''' until the end, so the walk can still read their values after the rows are gone.
    ''' </summary>
    Private Sub delete_Phases()

        If treeviewPhases.SelectedNode Is Nothing Then
            'if no node is selected, then exit
            Exit Sub
        End If

        Dim obj_pref_phases As New pref_phases


        obj_pref_phases.Delete_pref_phases(Guid.Parse(treeviewPhases.SelectedNode.Value))


        fp_DeletPhaseTasks(treeviewPhases.SelectedNode.Value)
        fp_DeletPhaseJobCodes(treeviewPhases.SelectedNode.Value)

        Dim objNode As TreeNode
        Dim lsSelNode As TreeNode = treeviewPhases.SelectedNode

        treeviewPhases.SelectedNode.ExpandAll() 'loads the sub-phases not populated yet, so that the walk below reaches them
        If treeviewPhases.SelectedNode.ChildNodes.Count > 0 Then  'if the phase has sub-phases, whether it is a root phase or not
            ' Each child is made the selected node before fp_FindChildren runs, because
            ' fp_FindChildren walks treeviewPhases.SelectedNode rather than taking a parameter.
            ' Example: for A→B→C, B is deleted here, fp_FindChildren deletes C, and then it
            ' recurses on C, which has no children.
            For Each objNode In treeviewPhases.SelectedNode.ChildNodes
                objNode.Selected = True
                fp_DeletePhase(objNode.Value)
                fp_DeletPhaseJobCodes(objNode.Value)
                fp_DeletPhaseTasks(objNode.Value)
                fp_FindChildren()
            Next
        End If

        ' The walk moved the selection, so the original node is reselected. It is then removed
        ' from Nodes when it is a root, otherwise from its parent's ChildNodes.
        lsSelNode.Selected = True
        objNode = treeviewPhases.SelectedNode

        If objNode.Depth = 0 Then
            treeviewPhases.Nodes.Remove(objNode)
        Else
            objNode.Parent.ChildNodes.Remove(objNode)

        End If

        fp_ClearControls()
        LoadTemplatePhases()

    End Sub

    ''' <summary>
    ''' Recursive half of the phase delete. It selects each child of the current selection, deletes
    ''' its row, links and tasks, and recurses so the next level is read from the new SelectedNode.
    ''' The loop variable is Object, so its members are late-bound.
    ''' </summary>
    Private Sub fp_FindChildren()
        Dim objNode As Object
        For Each objNode In treeviewPhases.SelectedNode.ChildNodes


            objNode.Selected = True
            fp_DeletePhase(objNode.Value)
            fp_DeletPhaseJobCodes(objNode.Value)
            fp_DeletPhaseTasks(objNode.value)
            fp_FindChildren()
        Next
    End Sub

    ''' <summary>
    ''' Deletes one phase row by id. A value that is not a GUID throws in Guid.Parse.
    ''' </summary>
    Private Sub fp_DeletePhase(pPhaseId As String)

        Dim obj_pref_phases As New pref_phases
        obj_pref_phases.Delete_pref_phases(Guid.Parse(pPhaseId))

    End Sub

    ''' <summary>
    ''' Resets the phase detail controls after a delete, leaving the tree itself unchanged.
    ''' </summary>
    Public Sub fp_ClearControls()

        txtPhaseDetails.Text = ""

        txtBudgetHrs.Text = ""

        chkActive.Checked = False
        chkCap.Checked = False
        chkHourly.Checked = False

        txtParentPhase.Text = ""

    End Sub

    ''' <summary>
    ''' Adds a placeholder child phase (description "Edit Description", inactive, not hourly) under
    ''' the selected phase. It then rebuilds the tree, selects the new node and loads its details;
    ''' with no selection nothing happens.
    ''' </summary>
    Protected Sub cmdAddChild_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles cmdAddChild.Click
        If treeviewPhases.SelectedNode Is Nothing Then
            'if no node is selected, then this code is not executed for root addition
        Else

            Dim obj_pref_phases As pref_phases 'declare object of pref_phases class

            Dim lsParentId As String = treeviewPhases.SelectedNode.Value
            Dim lsParentPath As String = treeviewPhases.SelectedNode.ValuePath

            obj_pref_phases = New pref_phases

            'object and id holding value for newly creating task
            obj_pref_phases.pref_phase_id = Guid.NewGuid
            obj_pref_phases.ol_client_id = Session("gs_ol_client").ToString

            'generating the sort order here
            Dim lsSortOrder As String, lsMaxSortOrder As String = "SELECT max(sort_order) FROM pref_phases WHERE ol_client_id = 1;"
            ' The new sort order is one above the scalar's result, or 1 when the result comes back
            ' empty; for example, a result of 7 gives 8.
            lsSortOrder = gf_ExecuteQueryScalar(lsMaxSortOrder, HttpContext.Current.Session("cnGlobal"))

            If lsSortOrder = "" Then
                obj_pref_phases.sort_order = 1
            Else
                obj_pref_phases.sort_order = CInt(lsSortOrder) + 1

            End If

            obj_pref_phases.description = "Edit Description"
            obj_pref_phases.active_flag = 0
            obj_pref_phases.hourly_flag = 0
            obj_pref_phases.parent_id = Guid.Parse(lsParentId)
            obj_pref_phases.Insert_pref_phases()

            'Since saving to database changes the node content, so reload the nodes to get the latest values

            treeviewPhases.Nodes.Clear() 'Empty the root nodes

            'fills the root levels
            fp_PopulateRootLevel()

            ' Example: parent path "A/B" becomes "A/B/N" for new id N. Passing False makes
            ' fp_SelectNode expand A and A/B so that N exists in the rebuilt tree before FindNode
            ' looks for it.
            lsParentPath &= "/" & obj_pref_phases.pref_phase_id.ToString

            'select the child node
            fp_SelectNode(lsParentPath, False)

            'So that textbox gets updated
            treeviewPhases_SelectedNodeChanged(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' pIsParent = By default set to true and it means that the path contains Parent node only
    ''' </summary>
    ''' <param name="lsValuePath"></param>
    ''' <param name="pIsParent"></param>
    ''' <remarks></remarks>
    Public Sub fp_SelectNode(ByVal lsValuePath As String, Optional ByVal pIsParent As Boolean = True)
        ' With pIsParent True the path is a root value and only the final FindNode runs. With
        ' False each ancestor prefix is expanded, which populates on-demand children. Trace for
        ' "A/B/C": lsArr is {A,B,C}; i=0 expands "A" and makes lsArr(0) "A/B"; i=1 expands "A/B"
        ' and makes it "A/B/C"; the loop stops at Length-2 = 1, and FindNode("A/B/C") finds C.
        Dim tn As TreeNode 'declare an object of the node
        Dim lsArr() As String

        'Expand all the parent first and then select the node
        If pIsParent = False Then

            'to do this split the path as the strings and then expand them one by one and then select the last node
            lsArr = lsValuePath.Split("/")
            For i As Integer = 0 To lsArr.Length() - 2
                treeviewPhases.FindNode(lsArr(0)).Expand()
                lsArr(0) &= "/" & lsArr(i + 1)
            Next

        End If

        'To select the root node here findnode accepts the path as a value to find.
        'Since only ROOT level node is be selected so parent path will be its value.
        tn = treeviewPhases.FindNode(lsValuePath)

        ' If the final node is not found, the current selection stays as it is.
        If Not tn Is Nothing Then

            tn.Selected = True
        End If
    End Sub

    ''' <summary>
    ''' Adds a placeholder root phase for the current project type and rebuilds the tree. It selects
    ''' the new root by its id, which works because a root's value path is its id, and then loads
    ''' its details. The sort order is computed the same way as for child adds.
    ''' </summary>
    Protected Sub cmdAddRoot_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles cmdAddRoot.Click
        Dim lsNewNodeValue As String
        Dim tn As TreeNode 'declare empty object

        Dim obj_pref_phases As New pref_phases

        With obj_pref_phases

            .pref_phase_id = Guid.NewGuid
            .ol_client_id = Session("gs_ol_client").ToString

            'generating the sort order here
            Dim lsMaxSortOrder = "SELECT max(sort_order) FROM pref_phases WHERE ol_client_id = 1;", lsSortOrder As String

            lsSortOrder = gf_ExecuteQueryScalar(lsMaxSortOrder, HttpContext.Current.Session("cnGlobal"))

            If lsSortOrder = "" Then
                obj_pref_phases.sort_order = 1
            Else
                obj_pref_phases.sort_order = CInt(lsSortOrder) + 1

            End If

            .description = "Edit Description"
            .active_flag = 0
            .hourly_flag = 0
            .pref_project_types_id = ViewState("ID")
            .Insert_pref_phases()


        End With

        'Since saving to database changes the node content, so reload the nodes to get the latest values

        treeviewPhases.Nodes.Clear() 'Empty the root nodes

        'fills the root levels
        fp_PopulateRootLevel()

        'we need to bring the newly added task selected so populate the value of newly added task
        lsNewNodeValue = obj_pref_phases.pref_phase_id.ToString
        'so search the newly added top level node to add sub tasks
        tn = treeviewPhases.FindNode(lsNewNodeValue)

        tn.Selected = True

        treeviewPhases_SelectedNodeChanged(Nothing, Nothing)

    End Sub

    Protected Sub imgbtnSavePhases_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles imgbtnSavePhases.Click
        update_Phases()
    End Sub

    ''' <summary>
    ''' Writes the edit fields to the selected phase and cascades the active flag to every
    ''' descendant. It deletes job-code links that are unchecked in gridCheckList, then rebuilds the
    ''' tree and reselects the same node by its saved value path.
    ''' </summary>
    Private Sub update_Phases()

        If treeviewPhases.SelectedNode Is Nothing Then
            'if no node is selected, then exit
            Exit Sub
        End If

        Dim lsVal As String = treeviewPhases.SelectedNode.ValuePath() 'on postback selected node resets, so preserve the data

        ' lbRoot tells fp_SelectNode how to find the node again: a root's path is just its id,
        ' while a child needs its ancestors expanded first.
        Dim lbRoot As Boolean = (treeviewPhases.SelectedNode.Depth = 0)
        Dim lsPhaseId As String = treeviewPhases.SelectedNode.Value

        'create an object
        Dim obj_pref_phases As New pref_phases

        With obj_pref_phases

            .pref_phase_id = Guid.Parse(lsPhaseId)

            If txtPhaseDetails.Text.Trim <> "" Then 'if non blank values then assign
                .description = txtPhaseDetails.Text
            End If

            ' Budget hours are written only when the text is numeric. CInt rounds to the nearest
            ' integer with ties to even, so "7.5" stores 8 and "6.5" stores 6.
            If IsNumeric(txtBudgetHrs.Text.Trim()) Then
                .allocated = CInt(txtBudgetHrs.Text.Trim())
            End If
            ' In VB, CInt(True) is -1 and CInt(False) is 0, so Math.Abs stores 1 or 0.
            .active_flag = Math.Abs(CInt(chkActive.Checked))

            .hourly_flag = Math.Abs(CInt(chkHourly.Checked))

            .add_flag = Math.Abs(CInt(chkPhaseAdd.Checked))

            .Update_pref_phases(Guid.Parse(lsPhaseId))

        End With


        Dim lsTemp As String = ""


        ' The CTE pairs every phase with each of its ancestors. The anchor lists each phase with
        ' its own id in pref_phase_id_all, and the recursive part climbs to the parent while
        ' keeping that original id. Filtering on the selected id therefore yields the selected
        ' phase and all its descendants. Example for A→B→C: C produces rows at C, B and A;
        ' filtering on B returns B from its own anchor and C from the climb.
        lsTemp &= "WITH DirectReports ([pref_phase_id], [parent_id], pref_phase_id_all) AS"

        lsTemp &= " ( SELECT a.[pref_phase_id], a.[parent_id], a.[pref_phase_id] AS pref_phase_id_all"
        ' The LEFT JOIN repeats a phase's anchor row once per child, so ids can repeat; the
        ' DISTINCT below collapses them.
        lsTemp &= " FROM pref_phases a LEFT JOIN pref_phases b	ON a.pref_phase_id=b.parent_id"
        lsTemp &= ""
        lsTemp &= " UNION ALL"
        lsTemp &= ""
        lsTemp &= " SELECT e.[pref_phase_id], e.[parent_id], pref_phase_id_all "
        lsTemp &= " FROM [pref_phases] AS e INNER JOIN DirectReports AS d ON e.[pref_phase_id] = d.[parent_id] )"
        lsTemp &= ""


        ' The same 0/1 active value saved above is written to the selected phase and its whole
        ' subtree in one UPDATE.
        lsTemp &= " UPDATE pref_phases SET active_flag = " & Math.Abs(CInt(chkActive.Checked)) & ""
        lsTemp &= " WHERE pref_phase_id IN ("
        lsTemp &= " SELECT DISTINCT pref_phase_id_all"
        lsTemp &= " FROM DirectReports"
        lsTemp &= " WHERE [pref_phase_id] = '" & lsPhaseId & "'"
        lsTemp &= " );"


        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsTemp)


        Dim lOpref_phases_job_codes As New pref_phases_job_codes
        Dim lint As Integer
        ' Each grid row carries a link row id in its first cell. Empty cells render as "&nbsp;"
        ' and are skipped. A row whose chkAssignedFlag is unchecked has its link deleted by that
        ' id, and checked rows are left as they are.
        For lint = 0 To gridCheckList.Items.Count - 1
            If String.Concat(gridCheckList.Items(lint).Cells(0).Text, "") <> "&nbsp;" And String.Concat(gridCheckList.Items(lint).Cells(0).Text, "") <> "" Then
                If CInt(CType(gridCheckList.Items(lint).FindControl("chkAssignedFlag"), CheckBox).Checked) = 0 Then
                    lOpref_phases_job_codes.Delete_pref_phases_job_codes(Guid.Parse(String.Concat(gridCheckList.Items(lint).Cells(0).Text, "")))
                End If
            End If
        Next lint

        'Since saving to database changes the node content, so reload the nodes to get the latest values

        treeviewPhases.Nodes.Clear() 'Empty the root nodes

        'fills the root levels
        fp_PopulateRootLevel()


        'select the newly created node
        fp_SelectNode(lsVal, lbRoot)

        'So that textbox gets updated
        treeviewPhases_SelectedNodeChanged(Nothing, Nothing)

        ' The script block is keyed by the ContactEdit type and "Alert Message"; a second
        ' registration under the same key in the same request is ignored.
        Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Project phase updated successfully.','MID'); </script>")
    End Sub

    ''' <summary>
    ''' Detaches the selected phase from its parent by setting parent_id to NULL, so it appears as a
    ''' root after the rebuild. It needs a parent shown in txtParentPhase and a selected node, and
    ''' it does not restore the selection afterwards.
    ''' </summary>
    Private Sub clear_Phase_Parent()
        If txtParentPhase.Text = "" Then
            Exit Sub
        End If

        If treeviewPhases.SelectedNode Is Nothing Then
            Exit Sub
        End If

        Dim objpref_phases As New pref_phases
        Dim lsPhaseId As String = treeviewPhases.SelectedNode.Value

        objpref_phases.pref_phase_id = Guid.Parse(lsPhaseId)
        objpref_phases.description = txtPhaseDetails.Text
        objpref_phases.parent_id = Nothing
        Dim lsquery As String = "UPDATE pref_phases SET parent_id= NULL  WHERE pref_phase_id = '" & lsPhaseId & "';"
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsquery)

        treeviewPhases.Nodes.Clear() 'Empty the root nodes
        fp_PopulateRootLevel() 'fills the root levels
        txtParentPhase.Text = ""
    End Sub

#End Region

#Region "Job Codes Section"

    ''' <summary>
    ''' Adds a placeholder child job code under the selected code. Unlike the phase version, the
    ''' next sort order is computed among that parent's children: children at 1 and 2 give 3, and
    ''' none gives 1. cap_flag follows the radio buttons, and the new code is inactive and takes the
    ''' current project type.
    ''' </summary>
    Protected Sub cmdAddChildJobcode_Click()

        If treeviewJobCodes.SelectedNode Is Nothing Then
            'if no node is selected, then this code is not executed for root addition
        Else

            Dim lsParentId As String = treeviewJobCodes.SelectedNode.Value
            Dim lsParentPath As String = treeviewJobCodes.SelectedNode.ValuePath

            Dim obj_pref_job_codes As New pref_job_codes 'declare object of pref_job_codes class

            'object and id holding value for newly creating task
            With obj_pref_job_codes
                .pref_job_code_id = Guid.NewGuid
                .ol_client_id = Session("gs_ol_client").ToString
                'generating the sort order here
                Dim lsSortOrder As String, lsMaxSortOrder As String = "SELECT max(sort_order) FROM pref_job_codes WHERE ol_client_id = " & .ol_client_id & "  AND parent_id='" & lsParentId.ToString & "';"
                lsSortOrder = gf_ExecuteQueryScalar(lsMaxSortOrder, HttpContext.Current.Session("cnGlobal"))
                If lsSortOrder = "" Then
                    .sort_order = 1
                Else
                    .sort_order = CInt(lsSortOrder) + 1
                End If
                .description = "Edit Description"
                If radBasic.Checked Then
                    .cap_flag = 1
                ElseIf radAdditional.Checked Then
                    .cap_flag = 0
                End If

                .active_flag = 0
                .parent_id = Guid.Parse(lsParentId)
                .pref_project_types_id = ViewState("ID")
                .Insert_pref_job_codes()
            End With

            'Since saving to database changes the node content, so reload the nodes to get the latest values

            treeviewJobCodes.Nodes.Clear() 'Empty the root nodes
            'fills the root levels
            PopulateJobCodeRootLevel()

            ' The parent's value path extended with the new id lets fp_SelectJobCodeNode expand
            ' every ancestor of the rebuilt tree before selecting the new code.
            lsParentPath &= "/" & obj_pref_job_codes.pref_job_code_id.ToString

            'select the child node
            fp_SelectJobCodeNode(lsParentPath, False)

            treeviewJobCodes_SelectedNodeChanged(Nothing, Nothing)

        End If


    End Sub


    ''' <summary>
    ''' pIsParent = By default set to true and it means that the path contains Parent node only
    ''' </summary>
    ''' <param name="lsValuePath"></param>
    ''' <param name="pIsParent"></param>
    ''' <remarks></remarks>
    Public Sub fp_SelectJobCodeNode(ByVal lsValuePath As String, Optional ByVal pIsParent As Boolean = True)
        ' Same expand-then-find walk as fp_SelectNode, applied to treeviewJobCodes. Example: "A/B"
        ' with False expands "A" and then selects FindNode("A/B").
        Dim tn As TreeNode 'declare an object of the node
        Dim lsArr() As String

        'Expand all the parent first and then select the node
        If pIsParent = False Then

            'to do this split the path as the strings and then expand them one by one and then select the last node
            lsArr = lsValuePath.Split("/")
            For i As Integer = 0 To lsArr.Length() - 2
                treeviewJobCodes.FindNode(lsArr(0)).Expand()
                lsArr(0) &= "/" & lsArr(i + 1)
            Next

        End If

        'To select the root node here findnode accepts the path as a value to find.
        'Since only ROOT level node is be selected so parent path will be its value.
        tn = treeviewJobCodes.FindNode(lsValuePath)
        tn.Selected = True

    End Sub

    Protected Sub btnDeleteJobcodes_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles btnDeleteJobcodes.Click
        delete_JobCodes()
    End Sub

    ''' <summary>
    ''' Deletes the selected job code and removes its node from the tree, then clears the detail
    ''' fields. For a root code, its children are deleted first. Child codes are deleted on their
    ''' own.
    ''' </summary>
    Private Sub delete_JobCodes()

        If treeviewJobCodes.SelectedNode Is Nothing Then
            Exit Sub
        End If

        Dim lsParentPhase As String


        Dim obj_pref_job_codes As New pref_job_codes
        Dim objpref_task_types As pref_job_codes

        If treeviewJobCodes.SelectedNode.Parent Is Nothing Then  'if cat has no parent, means root level node

            ' The loop covers the children present in ChildNodes, which for an on-demand root are
            ' those loaded by an earlier expand.
            For Each tnchild As TreeNode In treeviewJobCodes.SelectedNode.ChildNodes
                obj_pref_job_codes.Delete_pref_job_codes(Guid.Parse(tnchild.Value))
            Next

        End If

        obj_pref_job_codes.Delete_pref_job_codes(Guid.Parse(treeviewJobCodes.SelectedNode.Value))


        ' For a child code, a count query on its parent's id decides whether Update_pref_job_codes
        ' runs for that parent with a new pref_job_codes object.
        If treeviewJobCodes.SelectedNode.Parent Is Nothing Then
        Else
            lsParentPhase = "SELECT COUNT(pref_phase_id) FROM pref_phases WHERE parent_id='" & treeviewJobCodes.SelectedNode.Parent.Value & "'"
            lsParentPhase = gf_ExecuteQueryScalar(lsParentPhase, HttpContext.Current.Session("cnGlobal"))
            If CInt(lsParentPhase) = 0 Then
                objpref_task_types = New pref_job_codes
                objpref_task_types.Update_pref_job_codes(Guid.Parse(treeviewJobCodes.SelectedNode.Parent.Value))
            End If
        End If


        Dim objNode As TreeNode = treeviewJobCodes.SelectedNode
        ' Depth 0 means a root, which sits in Nodes; any other node is removed from its parent's
        ' ChildNodes.
        If objNode.Depth = 0 Then
            treeviewJobCodes.Nodes.Remove(objNode)
        Else
            objNode.Parent.ChildNodes.Remove(objNode)
        End If

        fp_JobCodeClearControls()
        LoadTemplateJobcodes()

    End Sub

    ''' <summary>
    ''' Resets the job-code detail controls, leaving Basic checked as the default cap choice for the
    ''' next add.
    ''' </summary>
    Public Sub fp_JobCodeClearControls()

        txtJobCodeDetails.Text = ""
        txtBillRate.Text = ""
        chkJovcodeActive.Checked = False
        radAdditional.Checked = False
        radBasic.Checked = True

    End Sub

    Protected Sub imgbtnSaveJobcodes_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles imgbtnSaveJobcodes.Click
        update_JobCodes()
    End Sub

    ''' <summary>
    ''' Saves the edit fields to the selected job code and cascades the active flag to its
    ''' descendants. It then rebuilds the tree and reselects the code by its saved value path.
    ''' </summary>
    Private Sub update_JobCodes()

        If treeviewJobCodes.SelectedNode Is Nothing Then
            Exit Sub
        End If

        ' The bill rate text is first turned from the user's currency format into a system
        ' decimal, so that IsNumeric and CDbl below can parse it; gf_ApplyFormat restores the
        ' display format at the end.
        txtBillRate.Text = gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(txtBillRate.Text.Trim)

        Dim lsVal As String = treeviewJobCodes.SelectedNode.ValuePath() 'on postback selected node resets, so preserve the data

        Dim lbRoot As Boolean = (treeviewJobCodes.SelectedNode.Depth = 0)
        Dim lsId As String = treeviewJobCodes.SelectedNode.Value

        'create an object
        Dim obj_pref_job_codes As New pref_job_codes

        With obj_pref_job_codes
            .pref_job_code_id = Guid.Parse(lsId)
            If txtJobCodeDetails.Text.Trim <> "" Then 'if non blank values then assign
                .description = txtJobCodeDetails.Text
            End If

            ' A non-numeric bill rate leaves bill_rate unset on the object.
            If IsNumeric(txtBillRate.Text.Trim()) Then
                .bill_rate = CDbl(txtBillRate.Text.Trim())
            End If

            ' If neither radio is checked, cap_flag stays unset on the object.
            If radBasic.Checked Then
                .cap_flag = 1
            End If
            If radAdditional.Checked Then

                .cap_flag = 0
            End If

            ' Math.Abs of CInt turns True (-1) into 1 and False into 0.
            .active_flag = Math.Abs(CInt(chkJovcodeActive.Checked))

            .add_flag = Math.Abs(CInt(chkJobAdd.Checked))


            .Update_pref_job_codes(Guid.Parse(lsId))

        End With

        Dim lsTemp As String = ""
        ' Same ancestor-climbing CTE as in update_Phases, over pref_job_codes.
        ' pref_job_code_id_all filtered on the selected id gives the code and every descendant, so
        ' the active flag applies to the whole subtree.
        lsTemp &= "WITH DirectReports ([pref_job_code_id], [parent_id], pref_job_code_id_all) AS"
        lsTemp &= " ( SELECT a.[pref_job_code_id], a.[parent_id], a.[pref_job_code_id] AS pref_job_code_id_all"
        lsTemp &= " FROM pref_job_codes a LEFT JOIN pref_job_codes b	ON a.pref_job_code_id=b.parent_id"
        lsTemp &= ""
        lsTemp &= " UNION ALL"
        lsTemp &= ""
        lsTemp &= " SELECT e.[pref_job_code_id], e.[parent_id], pref_job_code_id_all "
        lsTemp &= " FROM [pref_job_codes] AS e INNER JOIN DirectReports AS d ON e.[pref_job_code_id] = d.[parent_id] )"
        lsTemp &= ""


        lsTemp &= " UPDATE pref_job_codes SET active_flag = " & Math.Abs(CInt(chkJovcodeActive.Checked)) & ""
        lsTemp &= " WHERE pref_job_code_id IN ("
        lsTemp &= " SELECT DISTINCT pref_job_code_id_all"
        lsTemp &= " FROM DirectReports"
        lsTemp &= " WHERE [pref_job_code_id] = '" & lsId & "'"
        lsTemp &= " );"

        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsTemp)

        'Since saving to database changes the node content, so reload the nodes to get the latest values
        treeviewJobCodes.Nodes.Clear() 'Empty the root nodes

        'fills the root levels
        PopulateJobCodeRootLevel()

        'select the newly created node
        fp_SelectJobCodeNode(lsVal, lbRoot)

        'So that textbox gets updated
        treeviewJobCodes_SelectedNodeChanged(Nothing, Nothing)

        ' The success message and the currency format are applied after the tree rebuild and
        ' detail reload.
        Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('Project job code updated successfully.','MID'); </script>")
        gf_ApplyFormat(AOCulture.Format.Currency, txtBillRate)

    End Sub

    Private Sub fp_AssignJobCodes(pChecked As Boolean, pValue As String)

        Dim lsPhaseVal As String = treeviewPhases.SelectedNode.Value 'Get the task phase id
        Dim lObjsJobCode As New pref_phases_job_codes

        If pChecked = False Then


            'delete the record
            lObjsJobCode.Delete_pref_phases_job_codes(Guid.Parse(pValue))

        Else

            'insert the record

            lObjsJobCode.ol_client_id = Session("gs_ol_client").ToString
            lObjsJobCode.pref_phase_job_code_id = Guid.NewGuid
            lObjsJobCode.pref_phase_id = Guid.Parse(lsPhaseVal)
            lObjsJobCode.pref_job_code_id = Guid.Parse(pValue)
            lObjsJobCode.Insert_pref_phases_job_codes()

        End If

    End Sub

#End Region

#Region "Common Section"


    ''' <summary>
    ''' Loads the selected phase into the phase controls and decides whether the job-code tree is
    ''' shown. It is called by the TreeView and directly with Nothing arguments after adds, saves,
    ''' default loads and moves. It returns at once when nothing is selected, and any exception is
    ''' swallowed, which can leave the controls partly filled.
    ''' </summary>
    Protected Sub treeviewPhases_SelectedNodeChanged(sender As Object, e As EventArgs) Handles treeviewPhases.SelectedNodeChanged

        Dim lbPhaseParent As Boolean
        Dim dbRow As DataRow

        Try

            If Convert.ToString(Me.treeviewPhases.SelectedValue) = "" Then Exit Sub

            'This section only loads values when an existing node is selected
            Dim ID As String = Me.treeviewPhases.SelectedNode.Value 'Get the value of the selected node

            Dim lsSQL As String = "SELECT * FROM pref_phases WHERE pref_phase_id = '" & ID & "';"

            'query the database for the specified tasks id
            Dim dt As DataTable = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsSQL)

            If dt.Rows.Count > 0 Then
                dbRow = dt.Rows(0)

                'load the phases details
                txtPhaseDetails.Text = dbRow("description") & ""

                Dim lsCount As String = "SELECT COUNT(*) FROM pref_phases WHERE parent_id = '" & ID & "';"

                ' A child count of 0 marks a leaf phase, whose own allocated hours are shown and
                ' can be edited.
                If 0 = String.Concat(gf_ExecuteQueryScalar(lsCount, HttpContext.Current.Session("cnGlobal")), "") Then

                    txtBudgetHrs.Text = dbRow("allocated") & ""
                    txtBudgetHrs.Enabled = True

                Else  ' if parent phasex have children then calculated and assign possible value

                    lsCount = ""
                    ' For a phase with children, budget hours are the sum of the allocated hours
                    ' of every leaf under it, shown read-only. The anchor keeps allocated only for
                    ' rows with no child (b is NULL), and the recursion carries that value up
                    ' through each ancestor. SUM on the selected id adds the leaf values and
                    ' ignores the NULLs of inner phases. Example: leaves B with 10 and C with 5
                    ' under A give 15.
                    lsCount &= "WITH DirectReports ([pref_phase_id], [parent_id], total_allocated)"
                    lsCount &= " AS"
                    lsCount &= " ("
                    lsCount &= "	SELECT a.[pref_phase_id], a.[parent_id], "
                    lsCount &= "	CASE WHEN b.[pref_phase_id] IS NULL THEN a.[allocated] END AS total_allocated"
                    lsCount &= "	FROM pref_phases a LEFT JOIN pref_phases b"
                    lsCount &= "	ON a.pref_phase_id=b.parent_id "
                    lsCount &= " "
                    lsCount &= "   UNION ALL"
                    lsCount &= " "
                    lsCount &= " "
                    lsCount &= "   SELECT e.[pref_phase_id], e.[parent_id], total_allocated"
                    lsCount &= "   FROM [pref_phases] AS e"
                    lsCount &= "   INNER JOIN DirectReports AS d"
                    lsCount &= "   ON e.[pref_phase_id] = d.[parent_id]"
                    lsCount &= " )"
                    lsCount &= " "
                    lsCount &= " SELECT SUM(total_allocated)"
                    lsCount &= " FROM DirectReports"
                    lsCount &= " WHERE [pref_phase_id] = '" & ID & "'"

                    txtBudgetHrs.Text = gf_ExecuteQueryScalar(lsCount, HttpContext.Current.Session("cnGlobal"))

                    txtBudgetHrs.Enabled = False

                End If


                ' Phase flags are compared as strings, like the job-code flags, so anything other
                ' than "0" counts as set.
                If dt.Rows(0)("active_flag").ToString <> "0" Then
                    chkActive.Checked = True
                Else
                    chkActive.Checked = False
                End If

                If dt.Rows(0)("hourly_flag").ToString <> "0" Then
                    chkHourly.Checked = True
                Else
                    chkHourly.Checked = False
                End If

                If dt.Rows(0)("add_flag").ToString <> "0" Then
                    chkPhaseAdd.Checked = True
                Else
                    chkPhaseAdd.Checked = False
                End If

                ' The parent's description and id are shown only for child phases; a root clears
                ' the parent text box.
                If Me.treeviewPhases.SelectedNode.Parent IsNot Nothing Then
                    txtParentPhase.Text = treeviewPhases.SelectedNode.Parent.Text
                    hdnParentPhaseId.Value = dbRow("parent_id").ToString
                Else
                    txtParentPhase.Text = ""
                End If

            End If

            dt.Dispose() : dbRow = Nothing

            ' hourly_flag can be edited only on root phases.
            If Me.treeviewPhases.SelectedNode.Parent IsNot Nothing Then
                chkHourly.Enabled = False
            Else
                chkHourly.Enabled = True
            End If

            ' Job codes can be assigned only to leaf phases. The job-code tree is hidden when the
            ' phase has loaded children, and also when it has children still waiting to be
            ' populated on demand. Otherwise the tree is shown and its check boxes are refreshed
            ' for this phase.
            If Me.treeviewPhases.SelectedNode.ChildNodes.Count > 0 Then
                treeviewJobCodes.Visible = False
                lbPhaseParent = True
            Else
                treeviewJobCodes.Visible = True
                fp_fillCheckList()
            End If

            If lbPhaseParent = False Then
                If Me.treeviewPhases.SelectedNode.PopulateOnDemand Then
                    treeviewJobCodes.Visible = False
                Else
                    treeviewJobCodes.Visible = True
                End If
            End If

        Catch ex As Exception
            'Do Nothing
        End Try

    End Sub

    ''' <summary>
    ''' update_Phases already registers its own client message block; this adds a startup script
    ''' with the same key through ScriptManager.
    ''' </summary>
    Protected Sub lnkbtnSavePhases_Click(sender As Object, e As EventArgs) Handles lnkbtnSavePhases.Click
        update_Phases()
        ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
    End Sub

    Protected Sub lnkbtnDeletePhases_Click(sender As Object, e As EventArgs) Handles lnkbtnDeletePhases.Click
        delete_Phases()
    End Sub

    Protected Sub lnkbtnDeleteJobcodes_Click(sender As Object, e As EventArgs) Handles lnkbtnDeleteJobcodes.Click
        delete_JobCodes()
    End Sub


    Protected Sub cmdClearPhaseParent_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles cmdClearPhaseParent.Click
        clear_Phase_Parent()
    End Sub

    Protected Sub btnPhaseOk_Click(sender As Object, e As EventArgs) Handles btnPhaseOk.Click

    End Sub

    Private Function fp_InsertPhase(dRow As DataRow) As String
        Dim lObjpref_phases As New pref_phases
        Dim lbTemp As Boolean = True
        Dim lsTemp As String = ""


        lObjpref_phases.pref_phase_id = Guid.NewGuid
        lObjpref_phases.ol_client_id = Session("gs_ol_client").ToString


        'generating the sort order here
        Dim lsSortOrder As String, lsMaxSortOrder As String = "SELECT max(sort_order) FROM pref_phases WHERE ol_client_id = 1;"
        lsSortOrder = gf_ExecuteQueryScalar(lsMaxSortOrder, HttpContext.Current.Session("cnGlobal"))
        If lsSortOrder = "" Then
            lObjpref_phases.sort_order = 1
        Else
            lObjpref_phases.sort_order = CInt(lsSortOrder) + 1

        End If


        lObjpref_phases.description = dRow("description")
        lObjpref_phases.active_flag = 1
        lObjpref_phases.hourly_flag = 0
        lObjpref_phases.pref_phase_id = dRow("pref_phase_id")

        If dRow("parent_id").ToString <> "" AndAlso dRow("parent_id").ToString <> "00000000-0000-0000-0000-000000000000" Then
            lsTemp = lObjpref_phases.pref_phase_id.ToString() & ";" & dRow("parent_id").ToString() & "'"
        End If

        lObjpref_phases.Insert_pref_phases()


        Return lsTemp
    End Function

    Private Function fp_FindPrefPhaseChildren(ByVal dtTemp As DataTable, pParentID As String, lsTemp As String) As String

        Dim listDataRow() As DataRow = dtTemp.Select("parent_id='" & pParentID & "'")
        For Each dRow As DataRow In listDataRow
            lsTemp &= fp_InsertPhase(dRow)
            fp_FindPrefPhaseChildren(dtTemp, dRow("pref_phase_id").ToString(), lsTemp)
        Next
        Return lsTemp

    End Function

    ''' <summary>
    ''' Same steps as cmdAddRoot_Click, raised by the link instead of the image button.
    ''' </summary>
    Protected Sub linkAddMainphase_Click(sender As Object, e As EventArgs) Handles linkAddMainphase.Click

        Dim lsNewNodeValue As String
        Dim tn As TreeNode 'declare empty object

        Dim obj_pref_phases As New pref_phases

        With obj_pref_phases

            .pref_phase_id = Guid.NewGuid
            .ol_client_id = Session("gs_ol_client").ToString

            'generating the sort order here
            Dim lsMaxSortOrder = "SELECT max(sort_order) FROM pref_phases WHERE ol_client_id = 1;", lsSortOrder As String

            lsSortOrder = gf_ExecuteQueryScalar(lsMaxSortOrder, HttpContext.Current.Session("cnGlobal"))

            If lsSortOrder = "" Then
                obj_pref_phases.sort_order = 1
            Else
                obj_pref_phases.sort_order = CInt(lsSortOrder) + 1

            End If

            .description = "Edit Description"
            .active_flag = 0
            .hourly_flag = 0
            .pref_project_types_id = ViewState("ID")
            .Insert_pref_phases()


        End With

        'Since saving to database changes the node content, so reload the nodes to get the latest values

        treeviewPhases.Nodes.Clear() 'Empty the root nodes

        'fills the root levels
        fp_PopulateRootLevel()

        'we need to bring the newly added task selected so populate the value of newly added task
        lsNewNodeValue = obj_pref_phases.pref_phase_id.ToString
        'so search the newly added top level node to add sub tasks
        tn = treeviewPhases.FindNode(lsNewNodeValue)

        tn.Selected = True

        treeviewPhases_SelectedNodeChanged(Nothing, Nothing)


    End Sub

    ''' <summary>
    ''' Same as cmdAddChild_Click, except the next sort order is taken only from the selected
    ''' parent's children and the new phase also gets the current project type. After the insert,
    ''' Update_pref_phases runs for the parent id on a new pref_phases object.
    ''' </summary>
    Protected Sub linkAddChildPhase_Click(sender As Object, e As EventArgs) Handles linkAddChildPhase.Click
        If treeviewPhases.SelectedNode Is Nothing Then
            'if no node is selected, then this code is not executed for root addition
        Else

            Dim obj_pref_phases As pref_phases 'declare object of pref_phases class

            Dim lsParentId As String = treeviewPhases.SelectedNode.Value
            Dim lsParentPath As String = treeviewPhases.SelectedNode.ValuePath

            obj_pref_phases = New pref_phases

            'object and id holding value for newly creating task
            obj_pref_phases.pref_phase_id = Guid.NewGuid
            obj_pref_phases.ol_client_id = Session("gs_ol_client").ToString

            'generating the sort order here
            Dim lsSortOrder As String, lsMaxSortOrder As String = "SELECT max(sort_order) FROM pref_phases WHERE ol_client_id = 1 AND parent_id='" & lsParentId & "';"
            ' Example: if the parent's children hold sort orders 1 to 4, the new child gets 5;
            ' with no children the empty result gives 1.
            lsSortOrder = gf_ExecuteQueryScalar(lsMaxSortOrder, HttpContext.Current.Session("cnGlobal"))

            If lsSortOrder = "" Then
                obj_pref_phases.sort_order = 1
            Else
                obj_pref_phases.sort_order = CInt(lsSortOrder) + 1

            End If

            obj_pref_phases.description = "Edit Description"
            obj_pref_phases.active_flag = 0
            obj_pref_phases.hourly_flag = 0
            obj_pref_phases.parent_id = Guid.Parse(lsParentId)
            obj_pref_phases.pref_project_types_id = ViewState("ID")
            obj_pref_phases.Insert_pref_phases()

            Dim obj_pref_phases_edit As New pref_phases
            obj_pref_phases_edit.Update_pref_phases(obj_pref_phases.parent_id)

            'Since saving to database changes the node content, so reload the nodes to get the latest values
            treeviewPhases.Nodes.Clear() 'Empty the root nodes

            'fills the root levels
            fp_PopulateRootLevel()

            lsParentPath &= "/" & obj_pref_phases.pref_phase_id.ToString

            'select the child node
            fp_SelectNode(lsParentPath, False)

            'So that textbox gets updated
            treeviewPhases_SelectedNodeChanged(Nothing, Nothing)
        End If
    End Sub


    ''' <summary>
    ''' Delegates to the parameterless cmdAddChildJobcode_Click, which does all the work for the
    ''' link.
    ''' </summary>
    Private Sub linkAddChildJobcode_Click(sender As Object, e As EventArgs) Handles linkAddChildJobcode.Click
        cmdAddChildJobcode_Click()
    End Sub

    ''' <summary>
    ''' Detaches the selected job code from its parent with a direct UPDATE, so it appears as a root
    ''' for the project type after the rebuild. It needs a parent shown in txtJobcodeParent and a
    ''' selected node, and the rebuild does not restore the selection.
    ''' </summary>
    Protected Sub cmdClearJobCodeParent_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles cmdClearJobCodeParent.Click
        If txtJobcodeParent.Text = "" Then
            Exit Sub
        End If

        If treeviewJobCodes.SelectedNode Is Nothing Then
            Exit Sub
        End If

        Dim lsHasSubTask As String
        Dim lsId As String = treeviewJobCodes.SelectedNode.Value

        Dim objpref_job_codes As New pref_job_codes

        objpref_job_codes.pref_job_code_id = Guid.Parse(lsId)
        objpref_job_codes.description = txtJobCodeDetails.Text


        If treeviewJobCodes.SelectedNode.ChildNodes.Count > 0 Then
            lsHasSubTask = 1
        Else
            lsHasSubTask = "NULL"
        End If

        Dim lsquery As String = "UPDATE pref_job_codes SET parent_id= NULL  WHERE  pref_job_code_id = '" & lsId & "';"
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsquery)

        treeviewJobCodes.Nodes.Clear() 'Empty the root nodes

        'fills the root levels
        PopulateJobCodeRootLevel()

        txtJobcodeParent.Text = ""

    End Sub

    Protected Sub linkAddMainJobcode_Click(sender As Object, e As EventArgs) Handles linkAddMainJobcode.Click
        AddRootJobcodes()
    End Sub


    ''' <summary>
    ''' Adds a placeholder root job code for the current project type, inactive and with cap_flag
    ''' from the radios. It then rebuilds the tree, selects the new root by its id (a root's value
    ''' path) and loads its details. The sort order is one above the scalar's result, or 1 when that
    ''' comes back empty.
    ''' </summary>
    Private Sub AddRootJobcodes()


        Dim lsNewNodeValue As String
        Dim tn As TreeNode  'declare empty object
        Dim obj_pref_job_codes As New pref_job_codes
        obj_pref_job_codes.pref_job_code_id = Guid.NewGuid
        obj_pref_job_codes.ol_client_id = Session("gs_ol_client").ToString
        'generating the sort order here
        Dim lsSortOrder As String
        Dim lsMaxSortOrder As String = "SELECT max(sort_order) FROM pref_job_codes WHERE ol_client_id = 1;"


        lsSortOrder = gf_ExecuteQueryScalar(lsMaxSortOrder, HttpContext.Current.Session("cnGlobal"))

        If lsSortOrder = "" Then
            obj_pref_job_codes.sort_order = 1
        Else
            obj_pref_job_codes.sort_order = CInt(lsSortOrder) + 1
        End If

        obj_pref_job_codes.description = "Edit Description"
        If radBasic.Checked Then
            obj_pref_job_codes.cap_flag = 1
        ElseIf radAdditional.Checked Then
            obj_pref_job_codes.cap_flag = 0
        End If

        obj_pref_job_codes.active_flag = 0
        obj_pref_job_codes.pref_project_types_id = ViewState("ID")
        obj_pref_job_codes.Insert_pref_job_codes()

        'Since saving to database changes the node content, so reload the nodes to get the latest values

        treeviewJobCodes.Nodes.Clear() 'Empty the root nodes


        'fills the root levels
        PopulateJobCodeRootLevel()


        'we need to bring the newly added task selected so populate the value of newly added task
        lsNewNodeValue = obj_pref_job_codes.pref_job_code_id.ToString


        'so search the newly added top level node to add sub tasks
        tn = treeviewJobCodes.FindNode(lsNewNodeValue)

        'Select the root node that got added
        tn.Selected = True


        treeviewJobCodes_SelectedNodeChanged(Nothing, Nothing)

    End Sub

    Protected Sub lnkbtnSaveJobcodes_Click(sender As Object, e As EventArgs) Handles lnkbtnSaveJobcodes.Click
        update_JobCodes()
        ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
    End Sub

    ''' <summary>
    ''' PreRender runs after all event handlers, so the delete confirmations match the selection
    ''' left by this request. The text warns about sub-codes or sub-phases when the selected node
    ''' has loaded children. When the user cancels, confirm returns false and the click does not
    ''' post back.
    ''' </summary>
    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender

        Try

            Dim ls_msg As String = "Are you sure you want to delete this job code?"

            If treeviewJobCodes.SelectedNode IsNot Nothing AndAlso treeviewJobCodes.SelectedNode.ChildNodes.Count > 0 Then
                ls_msg = "Are you sure you want to delete this job code and all the sub-codes?"
            End If


            btnDeleteJobcodes.Attributes.Add("OnClick", "return confirm('" & ls_msg & "');")
            lnkbtnDeleteJobcodes.Attributes.Add("OnClick", "return confirm('" & ls_msg & "');")

            ls_msg = "Are you sure you want to delete this phase?"

            If treeviewPhases.SelectedNode IsNot Nothing AndAlso treeviewPhases.SelectedNode.ChildNodes.Count > 0 Then
                ls_msg = "Are you sure you want to delete this phase and all the sub-phases?"
            End If

            imgbtnDeletePhases.Attributes.Add("OnClick", "return confirm('" & ls_msg & "');")
            lnkbtnDeletePhases.Attributes.Add("OnClick", "return confirm('" & ls_msg & "');")


            ' The decimal separator is refreshed on every request, postbacks included.
            hdnDecimalSeparator.Value = gf_getDecimalSeparator()

        Catch ex As Exception
            'DO nothing
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the job codes of the current project type with system defaults. Every row of that
    ''' type is deleted first, then gp_LoadSystemDefaults loads pref_job_codes with a filter that
    ''' wraps the type id in braces. The tree is rebuilt, and the phase handler runs again so the
    ''' check boxes match the new codes.
    ''' </summary>
    Private Sub linkLoadDefJobcodes_Click(sender As Object, e As EventArgs) Handles linkLoadDefJobcodes.Click

        Dim preferences As New preferences
        Dim lsQuery As String

        lsQuery = "DELETE FROM pref_job_codes WHERE pref_project_types_id='" & ViewState("ID").ToString & "'"
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsQuery)

        preferences.gp_LoadSystemDefaults("pref_job_codes", "WHERE pref_project_types_id={" & ViewState("ID").ToString & "}")
        treeviewJobCodes.Nodes.Clear() 'Empty the root nodes
        PopulateJobCodeRootLevel()

        treeviewPhases_SelectedNodeChanged(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Phase counterpart of the job-code default load. The first root is selected before the detail
    ''' reload, because the handler returns at once when nothing is selected.
    ''' </summary>
    Private Sub linkLoadDefPhases_Click(sender As Object, e As EventArgs) Handles linkLoadDefPhases.Click


        Dim preferences As New preferences
        Dim lsQuery As String

        lsQuery = "DELETE FROM pref_phases WHERE pref_project_types_id='" & ViewState("ID").ToString & "'"
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsQuery)

        preferences.gp_LoadSystemDefaults("pref_phases", "WHERE pref_project_types_id={" & ViewState("ID").ToString & "}")
        treeviewPhases.Nodes.Clear() 'Empty the root nodes
        fp_PopulateRootLevel()
        If treeviewPhases.Nodes.Count > 0 Then
            treeviewPhases.Nodes(0).Selected = True
        End If
        treeviewPhases_SelectedNodeChanged(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' One handler serves both move links, and the sender's ID picks the direction. A child is
    ''' reselected by its full value path with its ancestors expanded, a root by its id. Example:
    ''' "A/B" goes through fp_SelectNode("A/B", False), while root A uses fp_SelectNode("A").
    ''' </summary>
    Private Sub lnkPhaseMoveUp_Click(sender As Object, e As EventArgs) Handles lnkPhaseMoveUp.Click, lnkPhaseMoveDown.Click

        Dim lsSelValue As String = treeviewPhases.SelectedNode.Value

        Dim lsSelParent = ""

        If treeviewPhases.SelectedNode.Parent IsNot Nothing Then lsSelParent = treeviewPhases.SelectedNode.ValuePath

        If sender.ID = lnkPhaseMoveUp.ID Then

            SetPhaseSortOrder(lsSelValue, treeviewPhases.SelectedNode, "MoveUp", "pref_phases")
        Else
            SetPhaseSortOrder(lsSelValue, treeviewPhases.SelectedNode, "MoveDown", "pref_phases")
        End If


        treeviewPhases.Nodes.Clear() 'Empty the root nodes
        fp_PopulateRootLevel()

        If lsSelParent = "" Then
            fp_SelectNode(lsSelValue)
        Else
            fp_SelectNode(lsSelParent, False)
        End If

        treeviewPhases_SelectedNodeChanged(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Job-code version of the move handler. The value path is saved before the rebuild because the
    ''' rebuilt tree has new node objects and no selection.
    ''' </summary>
    Private Sub lnkJobCodeMoveUp_Click(sender As Object, e As EventArgs) Handles lnkJobCodeMoveUp.Click, lnkJobCodeMoveDown.Click

        Dim lsSelValue As String = treeviewJobCodes.SelectedNode.Value

        Dim lsSelParent = ""

        If treeviewJobCodes.SelectedNode.Parent IsNot Nothing Then lsSelParent = treeviewJobCodes.SelectedNode.ValuePath

        If sender.ID = lnkJobCodeMoveUp.ID Then

            SetJobCodeSortOrder(treeviewJobCodes.SelectedNode.Value, treeviewJobCodes.SelectedNode, "MoveUp")
        Else
            SetJobCodeSortOrder(treeviewJobCodes.SelectedNode.Value, treeviewJobCodes.SelectedNode, "MoveDown")
        End If


        treeviewJobCodes.Nodes.Clear() 'Empty the root nodes
        PopulateJobCodeRootLevel()

        If lsSelParent = "" Then
            fp_SelectJobCodeNode(lsSelValue, True)

        Else
            fp_SelectJobCodeNode(lsSelParent, False)
        End If

        treeviewJobCodes_SelectedNodeChanged(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Swaps sort_order between the node and its nearest sibling in the chosen direction. Siblings
    ''' share the node's parent; for roots they are the NULL-parent rows of the project type.
    ''' Example: siblings at 3, 5 and 9 with 5 moving up: MAX below 5 is 3, so the row at 3 gets 5
    ''' and the selected row gets 3. At either end the MAX or MIN is empty and nothing changes.
    ''' </summary>
    Private Sub SetPhaseSortOrder(selNodeVal As String, _node As TreeNode, sortType As String, pTable As String)

        If _node Is Nothing Then
            Exit Sub
        End If

        Dim lsParentCode As String, lsID As String, lsNextNodeSortOrder As String, lsSortOrder As String

        Dim lObjpref_phases As New pref_phases
        Dim lsField As String

        ' pTable picks the id column used in every query below; the callers here pass
        ' "pref_phases".
        If pTable = "pref_phases" Then
            lsField = "pref_phase_id"

        ElseIf pTable = "pref_job_codes" Then
            lsField = "pref_job_code_id"

        End If

        lsSortOrder = gf_ExecuteQueryScalar("SELECT sort_order FROM " & pTable & " WHERE " & lsField & " = '" & selNodeVal & "';", HttpContext.Current.Session("cnGlobal"))

        ' A row with no stored sort order is not moved.
        If lsSortOrder = "" Then
            Exit Sub
        End If

        If _node.Parent Is Nothing Then
            lsParentCode = " AND parent_id IS NULL AND pref_project_types_id = '" & ViewState("ID").ToString & "'"
        Else
            lsParentCode = " AND parent_id = '" & _node.Parent.Value & "'"
        End If

        If sortType = "MoveUp" Then
            lsNextNodeSortOrder = gf_ExecuteQueryScalar("SELECT MAX(sort_order) FROM " & pTable & " WHERE sort_order < " & CInt(lsSortOrder) & lsParentCode & ";", HttpContext.Current.Session("cnGlobal"))
        Else
            lsNextNodeSortOrder = gf_ExecuteQueryScalar("SELECT MIN(sort_order) FROM " & pTable & " WHERE sort_order > " & CInt(lsSortOrder) & lsParentCode & ";", HttpContext.Current.Session("cnGlobal"))
        End If

        If lsNextNodeSortOrder = "" Then
            Exit Sub
        End If

        ' The neighbour's id is looked up by its sort value within the same sibling scope; if two
        ' siblings share that value, the scalar returns just one of them.
        lsID = gf_ExecuteQueryScalar("SELECT " & lsField & " FROM " & pTable & " WHERE sort_order='" & lsNextNodeSortOrder & "'" & lsParentCode & ";", HttpContext.Current.Session("cnGlobal"))
        If lsID = "" Then
            Exit Sub
        End If

        ' The neighbour is updated first and the selected row second; between the two updates both
        ' rows hold the same value.
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE " & pTable & " SET sort_order='" & CInt(lsSortOrder) & "' WHERE " & lsField & "='" & lsID & "'" & lsParentCode & ";")
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE " & pTable & " SET sort_order='" & lsNextNodeSortOrder & "' WHERE " & lsField & "='" & selNodeVal & "'" & lsParentCode & ";")


    End Sub

    ''' <summary>
    ''' Task rows are removed before their task types because they are matched through the join on
    ''' pref_task_type, which would find nothing once the types are gone. Errors are swallowed, so a
    ''' failure here does not stop the rest of delete_Phases.
    ''' </summary>
    Private Sub fp_DeletPhaseTasks(pPhaseId As String)

        Try

            Dim lsSqlTemp As String

            lsSqlTemp = "delete pt from pref_task pt inner join pref_task_type ptt on pt.pref_task_type_id=ptt.pref_task_type_id where ptt.pref_phase_id='" & pPhaseId & "'"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSqlTemp)

            lsSqlTemp = "delete from pref_task_type WHERE pref_phase_id='" & pPhaseId & "'"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSqlTemp)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Removes every job-code link of the phase. Errors are swallowed in the same way as for the
    ''' task delete.
    ''' </summary>
    Private Sub fp_DeletPhaseJobCodes(pPhaseId As String)

        Try

            Dim lsSqlTemp As String

            lsSqlTemp = "delete from pref_phases_job_codes WHERE pref_phase_id='" & pPhaseId & "'"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSqlTemp)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Moves a job code one place up or down among its siblings by swapping sort_order with the
    ''' nearest sibling value in that direction. fp_ManageSortOrder separates rows that share a
    ''' value. Any exception ends the move silently.
    ''' </summary>
    Private Sub SetJobCodeSortOrder(selNodeVal As String, _node As TreeNode, sortType As String)

        Try
            If _node Is Nothing Then
                Exit Sub
            End If

            Dim lsID As String, lsSortOrder As String, lsQuery As String

            Dim lObjpref_job_codes As New pref_job_codes

            lsSortOrder = gf_ExecuteQueryScalar("SELECT sort_order FROM pref_job_codes WHERE pref_job_code_id = '" & selNodeVal & "';", HttpContext.Current.Session("cnGlobal"))

            Dim lsSelectedNodeValPath = Me.treeviewJobCodes.SelectedNode.ValuePath

            Dim lsSortOrderNum As Integer = CInt(lsSortOrder)
            ' Root branch: the siblings are the NULL-parent codes of the project type. Example:
            ' roots at 1, 2 and 4 with 4 moving up: MAX below 4 is 2, so that code gets 4 and the
            ' selected code gets 2.
            If _node.Parent Is Nothing Then

                ' The maximum among root codes of the type is read before any change; MoveDown
                ' stops when the selected code already holds it. fp_ManageSortOrder then runs with
                ' an empty parent to separate roots sharing the current value.
                Dim lsMaxSortOrder = gf_ExecuteQueryScalar("SELECT max(sort_order) FROM pref_job_codes WHERE ol_client_id = 1  AND parent_id IS NULL AND pref_project_types_id = '" & ViewState("ID").ToString & "';", HttpContext.Current.Session("cnGlobal"))
                'generating the sort order here
                fp_ManageSortOrder(lsSortOrderNum, "")

                If sortType = "MoveUp" Then

                    ' A root with no order, or already at 1, does not move up.
                    If lsSortOrder = "" Or lsSortOrder = "1" Then
                        fp_ManageSortOrder(lsSortOrderNum)
                        Exit Sub

                    End If

                    lsSortOrder = gf_ExecuteQueryScalar(" SELECT MAX(sort_order) FROM pref_job_codes WHERE sort_order <" & CInt(lsSortOrder) & " AND parent_id IS NULL AND pref_project_types_id = '" & ViewState("ID").ToString & "';", HttpContext.Current.Session("cnGlobal"))
                    If lsSortOrder = "" Then
                        fp_ManageSortOrder(lsSortOrderNum)

                    End If

                    lsID = gf_ExecuteQueryScalar("SELECT pref_job_code_id FROM pref_job_codes WHERE sort_order=" & CInt(lsSortOrder) & " AND parent_id IS NULL AND pref_project_types_id = '" & ViewState("ID").ToString & "';", HttpContext.Current.Session("cnGlobal"))

                    If lsID = "" Then
                        Exit Sub
                    End If

                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE pref_job_codes SET sort_order='" & lsSortOrderNum & "' WHERE pref_job_code_id='" & lsID & "';")
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE pref_job_codes SET sort_order=" & CInt(lsSortOrder) & " WHERE pref_job_code_id='" & selNodeVal & "';")

                Else

                    ' Moving down stops when the code already holds the stored maximum.
                    If lsSortOrder = "" Or lsSortOrder = lsMaxSortOrder Then
                        Exit Sub
                    End If

                    lsSortOrder = gf_ExecuteQueryScalar(" SELECT MIN(sort_order) FROM pref_job_codes WHERE sort_order >" & CInt(lsSortOrder) & " AND parent_id IS NULL AND pref_project_types_id = '" & ViewState("ID").ToString & "';", HttpContext.Current.Session("cnGlobal"))
                    If lsSortOrder = "" Then
                        fp_ManageSortOrder(lsSortOrderNum)
                    End If

                    lsID = gf_ExecuteQueryScalar("SELECT pref_job_code_id FROM pref_job_codes WHERE sort_order=" & CInt(lsSortOrder) & " AND parent_id IS NULL AND pref_project_types_id = '" & ViewState("ID").ToString & "';", HttpContext.Current.Session("cnGlobal"))
                    If lsID = "" Then
                        Exit Sub
                    End If

                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE pref_job_codes SET sort_order=" & lsSortOrderNum & "  WHERE pref_job_code_id='" & lsID & "';")
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE pref_job_codes SET sort_order=" & CInt(lsSortOrder) & " WHERE pref_job_code_id='" & selNodeVal & "';")
                End If

            Else

                ' Child branch: the siblings share the parent id. For a leaf child, lsMaxSortOrder
                ' holds the scalar maximum among its siblings, and MoveDown stops when the code
                ' already has that value.
                Dim lsMaxSortOrder As String
                If _node.ChildNodes.Count > 0 Then
                    lsMaxSortOrder = "SELECT max(sort_order) FROM pref_job_codes WHERE ol_client_id = 1  AND parent_id IS NULL;"          'Child nodes with parent
                Else
                    lsMaxSortOrder = "SELECT max(sort_order) FROM pref_job_codes WHERE ol_client_id = 1  AND parent_id='" & _node.Parent.Value & "';"          'Child nodes with parent
                    lsMaxSortOrder = gf_ExecuteQueryScalar(lsMaxSortOrder, HttpContext.Current.Session("cnGlobal"))
                End If

                If sortType = "MoveUp" Then
                    ' A child at 1, or with no order, does not move up.
                    If lsSortOrder = "" Or lsSortOrder = "1" Then
                        Exit Sub
                    End If

                    lsSortOrder = gf_ExecuteQueryScalar(" SELECT MAX(sort_order) FROM pref_job_codes WHERE sort_order <" & CInt(lsSortOrder) & " AND parent_id='" & _node.Parent.Value & "';", HttpContext.Current.Session("cnGlobal"))
                    lsQuery = "SELECT pref_job_code_id FROM pref_job_codes WHERE sort_order=" & CInt(lsSortOrder) & " AND parent_id='" & _node.Parent.Value & "';"
                    If lsSortOrder = "" Then
                        fp_ManageSortOrder(lsSortOrderNum, _node.Parent.Value)

                    End If
                    lsID = gf_ExecuteQueryScalar(lsQuery, HttpContext.Current.Session("cnGlobal"))
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE pref_job_codes SET sort_order=" & lsSortOrderNum & " WHERE pref_job_code_id='" & lsID & "';")
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE pref_job_codes SET sort_order=" & CInt(lsSortOrder) & " WHERE  pref_job_code_id='" & selNodeVal & "';")

                Else

                    If lsSortOrder = lsMaxSortOrder Then
                        Exit Sub
                    End If

                    lsSortOrder = gf_ExecuteQueryScalar(" SELECT MIN(sort_order) FROM pref_job_codes WHERE sort_order >" & CInt(lsSortOrder) & " AND parent_id='" & _node.Parent.Value & "';", HttpContext.Current.Session("cnGlobal"))
                    lsQuery = "SELECT pref_job_code_id FROM pref_job_codes WHERE sort_order=" & CInt(lsSortOrder) & " AND parent_id='" & _node.Parent.Value & "';"
                    If lsSortOrder = "" Then
                        fp_ManageSortOrder(lsSortOrderNum, _node.Parent.Value)
                    End If
                    lsID = gf_ExecuteQueryScalar(lsQuery, HttpContext.Current.Session("cnGlobal"))
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE pref_job_codes SET sort_order=" & lsSortOrderNum & " WHERE  pref_job_code_id='" & lsID & "';")
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE pref_job_codes SET sort_order=" & CInt(lsSortOrder) & " WHERE pref_job_code_id='" & selNodeVal & "';")
                End If

            End If

        Catch ex As Exception
            'do nothing
        End Try

    End Sub

    ''' <summary>
    ''' Separates job codes that share curSortOrder within one sibling scope: the given parent, or
    ''' NULL-parent rows when parentId is empty. When more than one row holds that value, each is
    ''' moved past the scope's maximum in turn. Example: two codes at 3 with a maximum of 7 become 8
    ''' and 9. A value held by a single row is left alone, and errors are swallowed.
    ''' </summary>
    Private Sub fp_ManageSortOrder(curSortOrder As Integer, Optional parentId As String = "")
        Try

            Dim ldtJobCodes As DataTable, lsJobcodeId As String, liMaxSortOrder As Integer

            'get all the other job codesthat have the same sort order
            If parentId <> "" Then
                lsJobcodeId = "SELECT pref_job_code_id FROM pref_job_codes WHERE sort_order=" & CInt(curSortOrder) & " AND parent_id ='" & parentId & "';"
            Else
                lsJobcodeId = "SELECT pref_job_code_id FROM pref_job_codes WHERE  sort_order=" & CInt(curSortOrder) & " AND parent_id IS NULL;"
            End If

            ldtJobCodes = New DataTable()
            ldtJobCodes = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), lsJobcodeId)
            ' Renumbering happens only when more than one row holds the value; a single row or no
            ' rows is left untouched.
            If ldtJobCodes IsNot Nothing AndAlso ldtJobCodes.Rows.Count > 1 Then

                ' to change the sort  order 
                If parentId <> "" Then
                    lsJobcodeId = "SELECT max(sort_order) FROM pref_job_codes WHERE ol_client_id = 1  AND parent_id ='" & parentId & "';"          'Child nodes with parent
                Else
                    lsJobcodeId = "SELECT max(sort_order) FROM pref_job_codes WHERE ol_client_id = 1 AND parent_id IS NULL;"          'Child nodes with parent
                End If
                ' The scalar maximum is converted implicitly to Integer so it can be incremented
                ' in the loop below.
                liMaxSortOrder = gf_ExecuteQueryScalar(lsJobcodeId, HttpContext.Current.Session("cnGlobal"))

                'run to change the othersort to verify 
                For i As Integer = 0 To ldtJobCodes.Rows.Count - 1
                    lsJobcodeId = "UPDATE pref_job_codes SET sort_order=" & (liMaxSortOrder + 1) & " WHERE pref_job_code_id='" & ldtJobCodes.Rows(i)("pref_job_code_id").ToString & "';"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsJobcodeId)
                    liMaxSortOrder += 1
                Next


            End If
        Catch ex As Exception
            'do nothing
        End Try
    End Sub

#End Region

End Class
