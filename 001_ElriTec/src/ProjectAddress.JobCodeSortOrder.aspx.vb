' Moves a project job code one place up or down among its siblings by swapping its stored
' sort_order with the nearest neighbour's, then rebuilds the job code tree and restores the
' selection. fp_ManageSortOrder supports the move by renumbering rows that share one sort_order
' within a sibling group. Add_Project_Job_Codes links a project phase to the project's job codes
' that match a preference phase's job codes. All SQL is built as text, with fp_SqlText doubling
' quotes in string values. Each method catches and discards any exception, so a failure partway
' through stops the remaining steps without notifying the caller.
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Math
Imports System.Web.Script.Serialization
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System
Imports System.Data

Partial Public Class ProjectAddress
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a quoted SQL literal, e.g. O'Neil
    ''' becomes O''Neil; numbers placed unquoted in the queries do not pass through here.
    ''' </summary>
    Private Shared Function fp_SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' selNodeVal is the id of the row to move and _node its tree node; sortType "MoveUp" moves it
    ''' up and any other value moves it down. A node with no parent is compared with rows whose
    ''' parent_id is NULL, otherwise with rows under the parent's value. Example: siblings at 1, 4
    ''' and 7, moving 7 up finds 4, sets that row to 7 and the moved row to 4.
    ''' </summary>
    Private Sub SetJobCodeSortOrder(ByVal selNodeVal As String, ByVal _node As TreeNode, ByVal sortType As String, ByVal prjId As String)
        Try
            If _node Is Nothing Then Exit Sub
            Dim sSql, sOutput, sSortOrder, sAnotherId, nextValue, sSelectedValuePath As String
            Dim selectNodeSelected As Integer

            ' Reads the moved row's current position; later checks compare this text with "" and
            ' "1", so it is kept as a string alongside the integer copy.
            sSql = "SELECT sort_order FROM project_job_code " & _
                   "WHERE project_job_code_id = '" & fp_SqlText(selNodeVal) & "';"
            sSortOrder = mdlData.gf_ExecuteQueryScalar(sSql, Web.HttpContext.Current.Session("cnGlobal"))
            ' Captured before the tree is cleared at the end, so the same selection can be
            ' restored afterwards.
            sSelectedValuePath = treeviewJobCodes.SelectedNode.ValuePath
            Dim parentPath As String = ""
            If _node.Parent IsNot Nothing Then parentPath = _node.Parent.ValuePath
            ' CInt throws on an empty or non-numeric value, which ends the method through the
            ' Catch before any update runs.
            selectNodeSelected = CInt(sSortOrder)
            If _node.Parent Is Nothing Then

                ' The largest root-level position for client 1, used by the move-down branch to
                ' stop when the row is already last.
                nextValue = "SELECT max(sort_order) FROM project_job_code WHERE ol_client_id = 1 AND project_id='" & fp_SqlText(prjId) & "' AND parent_id IS NULL;"
                nextValue = mdlData.gf_ExecuteQueryScalar(nextValue, Web.HttpContext.Current.Session("cnGlobal"))

                ' Run before swapping so that, if other root rows share this position, they are
                ' pushed past the maximum and the swap below works on distinct values.
                fp_ManageSortOrder(prjId, selectNodeSelected, "")

                If sortType = "MoveUp" Then
                    If sSortOrder = "" Or sSortOrder = "1" Then fp_ManageSortOrder(prjId, selectNodeSelected, "") : Exit Sub

                    ' Nearest lower position, not simply one less, so gaps in numbering are
                    ' skipped.
                    sSql = " SELECT MAX(sort_order) FROM project_job_code WHERE project_id='" & fp_SqlText(prjId) & "'" & _
                        " AND sort_order <" & CType(sSortOrder, Integer) & " AND parent_id IS NULL;"
                    sSortOrder = mdlData.gf_ExecuteQueryScalar(sSql, Web.HttpContext.Current.Session("cnGlobal"))

                    If sSortOrder = "" Then fp_ManageSortOrder(prjId, selectNodeSelected, "")

                    sSql = "SELECT project_job_code_id FROM project_job_code " & _
                      "WHERE project_id='" & fp_SqlText(prjId) & "' AND sort_order=" & CType(sSortOrder, Integer) & " AND parent_id IS NULL;"
                    sAnotherId = mdlData.gf_ExecuteQueryScalar(sSql, Web.HttpContext.Current.Session("cnGlobal"))

                    ' No row at that position means there is nothing to swap with, so both rows
                    ' are left unchanged.
                    If sAnotherId = "" Then Exit Sub

                    ' The neighbour takes the old position first and the moved row takes the
                    ' neighbour's next; between the two updates both rows briefly hold the same
                    ' value.
                    sOutput = "UPDATE project_job_code SET sort_order='" & selectNodeSelected & "' WHERE project_id='" & fp_SqlText(prjId) & "'" & _
                        " AND project_job_code_id='" & fp_SqlText(sAnotherId) & "';"
                    mdlData.gf_ExecuteQuery(Web.HttpContext.Current.Session("cnGlobal"), sOutput)

                    sOutput = "UPDATE project_job_code SET sort_order=" & CType(sSortOrder, Integer) & " WHERE project_id='" & fp_SqlText(prjId) & "'" & _
                        " AND project_job_code_id='" & fp_SqlText(selNodeVal) & "';"
                    mdlData.gf_ExecuteQuery(Web.HttpContext.Current.Session("cnGlobal"), sOutput)

                Else
                    ' Compared as text with the group's maximum, so the last root row cannot move
                    ' further down.
                    If sSortOrder = "" Or sSortOrder = nextValue Then Exit Sub

                    ' Nearest higher position among root rows, again skipping gaps.
                    sSql = " SELECT MIN(sort_order) FROM project_job_code WHERE project_id='" & fp_SqlText(prjId) & "'" & _
                         " AND sort_order >" & CType(sSortOrder, Integer) & " AND parent_id IS NULL;"
                    sSortOrder = mdlData.gf_ExecuteQueryScalar(sSql, Web.HttpContext.Current.Session("cnGlobal"))

                    If sSortOrder = "" Then fp_ManageSortOrder(prjId, selectNodeSelected, "")

                    sSql = "SELECT project_job_code_id FROM project_job_code " & _
                      "WHERE project_id='" & fp_SqlText(prjId) & "' AND sort_order=" & CType(sSortOrder, Integer) & " AND parent_id IS NULL;"
                    sAnotherId = mdlData.gf_ExecuteQueryScalar(sSql, Web.HttpContext.Current.Session("cnGlobal"))

                    If sAnotherId = "" Then Exit Sub

                    sOutput = "UPDATE project_job_code SET sort_order=" & selectNodeSelected & "  WHERE project_id='" & fp_SqlText(prjId) & "'" & _
                                           " AND project_job_code_id='" & fp_SqlText(sAnotherId) & "';"
                    mdlData.gf_ExecuteQuery(Web.HttpContext.Current.Session("cnGlobal"), sOutput)

                    sOutput = "UPDATE project_job_code SET sort_order=" & CType(sSortOrder, Integer) & _
                    " WHERE project_id='" & fp_SqlText(prjId) & "'" & _
                                            " AND project_job_code_id='" & fp_SqlText(selNodeVal) & "';"
                    mdlData.gf_ExecuteQuery(Web.HttpContext.Current.Session("cnGlobal"), sOutput)
                End If

            Else
                Dim sMaxSortOrderSql As String
                ' Both branches compute the largest position among siblings under the same parent
                ' for client 1, used to stop a move-down from the last place.
                If _node.ChildNodes.Count > 0 Then
                    sMaxSortOrderSql = "SELECT max(sort_order) FROM project_job_code WHERE ol_client_id = 1 AND project_id='" & fp_SqlText(prjId) & "' AND parent_id='" & fp_SqlText(_node.Parent.Value) & "';"
                    nextValue = mdlData.gf_ExecuteQueryScalar(sMaxSortOrderSql, Web.HttpContext.Current.Session("cnGlobal"))
                Else
                    sMaxSortOrderSql = "SELECT max(sort_order) FROM project_job_code WHERE ol_client_id = 1 AND project_id='" & fp_SqlText(prjId) & "' AND parent_id='" & fp_SqlText(_node.Parent.Value) & "';"
                    nextValue = mdlData.gf_ExecuteQueryScalar(sMaxSortOrderSql, Web.HttpContext.Current.Session("cnGlobal"))
                End If

                If sortType = "MoveUp" Then
                    ' Position 1 or no value means the child is already first.
                    If sSortOrder = "" Or sSortOrder = "1" Then Exit Sub

                    sSql = " SELECT MAX(sort_order) FROM project_job_code WHERE project_id='" & fp_SqlText(prjId) & "'" & _
                           " AND sort_order <" & CType(sSortOrder, Integer) & " AND parent_id='" & fp_SqlText(_node.Parent.Value) & "';"
                    sSortOrder = mdlData.gf_ExecuteQueryScalar(sSql, Web.HttpContext.Current.Session("cnGlobal"))

                    ' With no lower sibling, duplicates at the current position are spread out
                    ' instead and no swap takes place.
                    If sSortOrder = "" Then fp_ManageSortOrder(prjId, selectNodeSelected, _node.Parent.Value) : Exit Sub
                    sSql = "SELECT project_job_code_id FROM project_job_code " & _
                      "WHERE project_id='" & fp_SqlText(prjId) & "' AND sort_order=" & CType(sSortOrder, Integer) & " AND parent_id='" & fp_SqlText(_node.Parent.Value) & "';"
                    sAnotherId = mdlData.gf_ExecuteQueryScalar(sSql, Web.HttpContext.Current.Session("cnGlobal"))

                    sOutput = "UPDATE project_job_code SET sort_order=" & selectNodeSelected & " WHERE project_id='" & fp_SqlText(prjId) & "'" & _
                      " AND project_job_code_id='" & fp_SqlText(sAnotherId) & "';"
                    mdlData.gf_ExecuteQuery(Web.HttpContext.Current.Session("cnGlobal"), sOutput)

                    sOutput = "UPDATE project_job_code SET sort_order=" & CType(sSortOrder, Integer) & " WHERE project_id='" & fp_SqlText(prjId) & "'" & _
                          " AND project_job_code_id='" & fp_SqlText(selNodeVal) & "';"
                    mdlData.gf_ExecuteQuery(Web.HttpContext.Current.Session("cnGlobal"), sOutput)

                Else
                    ' Unlike the root branch there is no empty check here; an empty value fails at
                    ' the integer conversion below and ends in the Catch.
                    If sSortOrder = nextValue Then Exit Sub

                    sSql = " SELECT MIN(sort_order) FROM project_job_code WHERE project_id='" & fp_SqlText(prjId) & "'" & _
                           " AND sort_order >" & CType(sSortOrder, Integer) & " AND parent_id='" & fp_SqlText(_node.Parent.Value) & "';"
                    sSortOrder = mdlData.gf_ExecuteQueryScalar(sSql, Web.HttpContext.Current.Session("cnGlobal"))

                    ' With no higher sibling, duplicates at the current position are spread out
                    ' and the method stops without a swap.
                    If sSortOrder = "" Then fp_ManageSortOrder(prjId, selectNodeSelected, _node.Parent.Value) : Exit Sub
                    sSql = "SELECT project_job_code_id FROM project_job_code " & _
                      "WHERE project_id='" & fp_SqlText(prjId) & "' AND sort_order=" & CType(sSortOrder, Integer) & " AND parent_id='" & fp_SqlText(_node.Parent.Value) & "';"
                    sAnotherId = mdlData.gf_ExecuteQueryScalar(sSql, Web.HttpContext.Current.Session("cnGlobal"))

                    ' Same two-step swap as the move-up case: neighbour to the old position, then
                    ' the moved row to the neighbour's position.
                    sOutput = "UPDATE project_job_code SET sort_order=" & selectNodeSelected & " WHERE project_id='" & fp_SqlText(prjId) & "'" & _
                                           " AND project_job_code_id='" & fp_SqlText(sAnotherId) & "';"
                    mdlData.gf_ExecuteQuery(Web.HttpContext.Current.Session("cnGlobal"), sOutput)

                    sOutput = "UPDATE project_job_code SET sort_order=" & CType(sSortOrder, Integer) & " WHERE project_id='" & fp_SqlText(prjId) & "'" & _
                                            " AND project_job_code_id='" & fp_SqlText(selNodeVal) & "';"
                    mdlData.gf_ExecuteQuery(Web.HttpContext.Current.Session("cnGlobal"), sOutput)
                End If

            End If

            ' The tree is rebuilt from the database so the displayed order matches the new stored
            ' positions.
            treeviewJobCodes.Nodes.Clear()
            PopulateJobCodeRootLevel()
            Dim _n As New TreeNode()
            If _node.Parent Is Nothing Then
                ' A root node has no parent, so its value path is just its value and FindNode can
                ' locate it by value.
                _n = treeviewJobCodes.FindNode(_node.Value)

                If _n IsNot Nothing Then
                    _n.Selected = True
                End If
            Else
                ' The children of the parent are reloaded so the moved child appears in its new
                ' place.
                PopulateJobCodeSubLevel(_node.Parent.Value, _node.Parent)

                ' The parent's value path was captured before the tree was cleared.
                Dim tempN As TreeNode = treeviewJobCodes.FindNode(parentPath)
                ' The parent is expanded and its child with the moved row's value is selected,
                ' matching by value because the rebuilt nodes are new objects.
                If Not IsNothing(tempN) Then
                    tempN.Expand()

                    For Each _n1 As TreeNode In tempN.ChildNodes

                        If _n1.Value = _node.Value Then
                            _n1.Selected = True
                            Exit For
                        End If
                    Next
                End If
            End If

            ' Reselects by the value path taken before the rebuild, then calls the selection
            ' handler directly with Nothing arguments, as if the user had made the selection.
            fp_SelectJobCodeNode(sSelectedValuePath, False)
            treeviewJobCodes_SelectedNodeChanged(Nothing, Nothing)

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Passes the literal "InActive" to fp_ActiveInactiveTeam.
    ''' </summary>
    Protected Sub btniInactive_Click(sender As Object, e As EventArgs) Handles btniInactive.Click
        fp_ActiveInactiveTeam("InActive")
    End Sub

    ''' <summary>
    ''' For each job code linked to preference phase sPrefPhaseId for the session's client, looks up
    ''' the matching project job code in the current project and links it to project phase sPhID.
    ''' Only an exact single match is linked; zero or several matches are skipped.
    ''' </summary>
    Private Sub Add_Project_Job_Codes(ByVal sPrefPhaseId As String, ByVal sPhID As String)
        Try
            Dim objPRJPhJobCode As project_phase_job_code
            Dim dtPrefPhJC As DataTable
            Dim dtPrjPhJC As DataTable
            Dim sSql As String
            ' Session "pid" must hold GUID text; Guid.Parse throws otherwise and nothing is
            ' inserted.
            Dim sProjectID As Guid = Guid.Parse(CType(Session("pid"), String))
            Dim rowCount_ As Integer
            sSql = "SELECT PPJC.pref_job_code_id, PJC.description " &
            "FROM pref_phases_job_codes PPJC " &
            "INNER JOIN pref_job_codes PJC ON PPJC.pref_job_code_id = PJC.pref_job_code_id " &
            "WHERE PPJC.ol_client_id = '" & fp_SqlText(Session("gs_ol_client").ToString) & "'" &
            " AND PPJC.pref_phase_id = '" & fp_SqlText(sPrefPhaseId) & "';"

            dtPrefPhJC = New DataTable
            dtPrjPhJC = New DataTable

            dtPrefPhJC = mdlData.gf_GetDataTable2(CType(Web.HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection), sSql)

            ' One lookup query runs per preference job code, keyed by pref_job_code_id within the
            ' current project and client.
            For rowCount_ = 0 To dtPrefPhJC.Rows.Count - 1

                sSql = "SELECT PJC.project_job_code_id " &
                "FROM project_job_code PJC " &
                "WHERE PJC.ol_client_id =  '" & fp_SqlText(Session("gs_ol_client").ToString) & "'" &
                " AND PJC.pref_job_code_id = '" & fp_SqlText(dtPrefPhJC.Rows(rowCount_)("pref_job_code_id").ToString) & "'" &
                " AND PJC.project_id = '" & sProjectID.ToString & "';"

                dtPrjPhJC = mdlData.gf_GetDataTable2(CType(Web.HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection), sSql)

                ' The count must be exactly one, so ambiguous matches never produce a link.
                If Not dtPrjPhJC Is Nothing AndAlso dtPrjPhJC.Rows.Count = 1 Then

                    objPRJPhJobCode = New project_phase_job_code
                    ' Each link row gets a freshly generated id, so calling this twice for the
                    ' same phase inserts the links again.
                    objPRJPhJobCode.project_phase_job_code_id = Guid.NewGuid
                    objPRJPhJobCode.project_phase_id = Guid.Parse(sPhID)
                    objPRJPhJobCode.ol_client_id = Session("gs_ol_client").ToString
                    objPRJPhJobCode.project_job_code_id = dtPrjPhJC.Rows(0)(0)
                    objPRJPhJobCode.Insert_project_phase_job_code()

                End If
            Next

            ' Disposal is reached only when the loop finishes; dtPrjPhJC then refers to the last
            ' lookup result, or to the empty table created above if there were no rows.
            dtPrefPhJC.Dispose()
            dtPrjPhJC.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Finds rows in one sibling group (root when parentId is empty, else that parent) sharing
    ''' curSortOrder; if more than one, each gets the next number past the group's maximum in query
    ''' order. Example: maximum 5 and two rows at 3 become 6 and 7, leaving 3 unused.
    ''' </summary>
    Private Sub fp_ManageSortOrder(ByVal prjId As String, ByVal curSortOrder As Integer, Optional ByVal parentId As String = "")
        Dim nextValue As String
        Dim i, j As Integer
        Dim sSql As String
        Try
            If parentId <> "" Then
                sSql = "SELECT project_job_code_id FROM project_job_code WHERE project_id='" & fp_SqlText(prjId) & "' AND sort_order=" & curSortOrder & " AND parent_id ='" & fp_SqlText(parentId) & "';"
            Else
                sSql = "SELECT project_job_code_id FROM project_job_code WHERE project_id='" & fp_SqlText(prjId) & "' AND sort_order=" & curSortOrder & " AND parent_id IS NULL;"
            End If

            Dim dt_sOrder As New DataTable
            dt_sOrder = mdlData.gf_GetDataTable2(CType(Web.HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection), sSql)

            ' A single row or none means the position is already unique and nothing changes.
            If Not dt_sOrder Is Nothing AndAlso dt_sOrder.Rows.Count > 1 Then

                If parentId <> "" Then
                    ' The maximum counts the same rows as the lookup above, with no client filter.
                    sSql = "SELECT max(sort_order) FROM project_job_code WHERE project_id='" & fp_SqlText(prjId) & "'  AND parent_id ='" & fp_SqlText(parentId) & "';"
                Else
                    sSql = "SELECT max(sort_order) FROM project_job_code WHERE project_id='" & fp_SqlText(prjId) & "' AND parent_id IS NULL;"
                End If

                nextValue = mdlData.gf_ExecuteQueryScalar(sSql, Web.HttpContext.Current.Session("cnGlobal"))
                ' The maximum is not NULL here because matching rows exist, so the conversion
                ' succeeds for numeric values.
                j = CType(nextValue, Integer)

                For i = 0 To dt_sOrder.Rows.Count - 1

                    ' Every duplicate, including the row being moved, is renumbered, so the
                    ' caller's stored position no longer matches that row afterwards.
                    sSql = "UPDATE project_job_code SET sort_order=" & (j + 1) & " WHERE project_id='" & fp_SqlText(prjId) & "'" & _
                                        " AND project_job_code_id='" & fp_SqlText(dt_sOrder.Rows(i).Item("project_job_code_id").ToString) & "';"

                    mdlData.gf_ExecuteQuery(Web.HttpContext.Current.Session("cnGlobal"), sSql)
                    j = j + 1

                Next i

            End If

        Catch ex As Exception

        End Try
    End Sub

End Class
