Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient

Partial Public Class ProjectAddress
    Inherits System.Web.UI.Page


#Region "Phase of Project"

#Region "Build tree view"

#End Region

    Private Sub SetPhaseSortOrder(ByVal selNodeVal As String, ByVal _node As TreeNode, ByVal sortType As String, ByVal prjId As String)
        Try

            If _node Is Nothing Then
                Exit Sub
            End If

            selNodeVal = Replace(selNodeVal, "'", "''")
            prjId = Replace(prjId, "'", "''")
            Dim parentVal As String = ""
            If _node.Parent IsNot Nothing Then
                parentVal = Replace(_node.Parent.Value, "'", "''")
            End If

            Dim strsql As String
            Dim strMaxSort As String
            Dim strCurValue As String
            Dim strReqValueID As String
            Dim strPhase As String
            Dim strNextValue As String
            '---- for regular sort ---------
            strsql = "SELECT sort_order FROM project_phase WHERE project_phase_id = '" + selNodeVal + "';"
            strCurValue = gf_ExecuteQueryScalar(strsql, HttpContext.Current.Session("cnGlobal"))
            If _node.Parent Is Nothing Then
                strMaxSort = "SELECT max(sort_order) FROM project_phase WHERE ol_client_id = 1 AND project_id='" & prjId & "' AND parent_id IS NULL;"
                strMaxSort = gf_ExecuteQueryScalar(strMaxSort, HttpContext.Current.Session("cnGlobal"))
                If sortType = "MoveUp" Then
                    If strCurValue = "" Or strCurValue = "1" Then Exit Sub
                    strNextValue = gf_ExecuteQueryScalar("SELECT MAX(sort_order) FROM project_phase WHERE project_id='" & prjId & "' AND sort_order < " & CInt(strCurValue) & " AND parent_id IS NULL;", HttpContext.Current.Session("cnGlobal"))
                    If strNextValue = "" Then Exit Sub
                    strsql = "SELECT project_phase_id FROM project_phase WHERE project_id='" & prjId & "' AND sort_order='" & strNextValue & "' AND parent_id IS NULL;"
                    strReqValueID = gf_ExecuteQueryScalar(strsql, HttpContext.Current.Session("cnGlobal"))
                    If strReqValueID = "" Then Exit Sub
                    strPhase = "UPDATE project_phase SET sort_order='" & CInt(strCurValue) & "' WHERE project_id='" & prjId & "' AND project_phase_id='" & strReqValueID & "';"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strPhase)
                    strPhase = "UPDATE project_phase SET sort_order='" & strNextValue & "' WHERE project_id='" & prjId & "' AND project_phase_id='" & selNodeVal & "';"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strPhase)
                Else
                    If strCurValue = "" Or strCurValue = strMaxSort Then Exit Sub
                    strNextValue = gf_ExecuteQueryScalar("SELECT MIN(sort_order) FROM project_phase WHERE project_id='" & prjId & "' AND sort_order > " & CInt(strCurValue) & " AND parent_id IS NULL;", HttpContext.Current.Session("cnGlobal"))
                    If strNextValue = "" Then Exit Sub
                    strsql = "SELECT project_phase_id FROM project_phase WHERE project_id='" & prjId & "' AND sort_order='" & strNextValue & "' AND parent_id IS NULL;"
                    strReqValueID = gf_ExecuteQueryScalar(strsql, HttpContext.Current.Session("cnGlobal"))
                    If strReqValueID = "" Then Exit Sub
                    strPhase = "UPDATE project_phase SET sort_order='" & CInt(strCurValue) & "' WHERE project_id='" & prjId & "' AND project_phase_id='" & strReqValueID & "';"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strPhase)
                    strPhase = "UPDATE project_phase SET sort_order='" & strNextValue & "' WHERE project_id='" & prjId & "' AND project_phase_id='" & selNodeVal & "';"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strPhase)
                End If
            Else
                If _node.ChildNodes.Count > 0 Then
                    strMaxSort = "SELECT max(sort_order) FROM project_phase WHERE ol_client_id = 1 AND project_id='" & prjId & "' AND parent_id='" & parentVal & "';"
                    strMaxSort = gf_ExecuteQueryScalar(strMaxSort, HttpContext.Current.Session("cnGlobal"))
                Else
                    strMaxSort = "SELECT max(sort_order) FROM project_phase WHERE ol_client_id = 1 AND project_id='" & prjId & "' AND parent_id='" & parentVal & "';"
                    strMaxSort = gf_ExecuteQueryScalar(strMaxSort, HttpContext.Current.Session("cnGlobal"))
                End If

                If sortType = "MoveUp" Then
                    If strCurValue = "" Or strCurValue = "1" Then Exit Sub

                    strNextValue = gf_ExecuteQueryScalar("SELECT MAX(sort_order) FROM project_phase WHERE project_id='" & prjId & "' AND sort_order < " & CInt(strCurValue) & " AND parent_id='" & parentVal & "';", HttpContext.Current.Session("cnGlobal"))
                    If strNextValue = "" Then Exit Sub
                    strsql = "SELECT project_phase_id FROM project_phase WHERE project_id='" & prjId & "' AND sort_order='" & strNextValue & "' AND parent_id='" & parentVal & "';"
                    strReqValueID = gf_ExecuteQueryScalar(strsql, HttpContext.Current.Session("cnGlobal"))
                    If strReqValueID = "" Then Exit Sub
                    strPhase = "UPDATE project_phase SET sort_order='" & CInt(strCurValue) & "' WHERE project_id='" & prjId & "' AND project_phase_id='" & strReqValueID & "';"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strPhase)
                    strPhase = "UPDATE project_phase SET sort_order='" & strNextValue & "' WHERE project_id='" & prjId & "' AND project_phase_id='" & selNodeVal & "';"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strPhase)
                Else
                    If strCurValue = "" Or strCurValue = strMaxSort Then Exit Sub

                    strNextValue = gf_ExecuteQueryScalar("SELECT MIN(sort_order) FROM project_phase WHERE project_id='" & prjId & "' AND sort_order > " & CInt(strCurValue) & " AND parent_id='" & parentVal & "';", HttpContext.Current.Session("cnGlobal"))
                    If strNextValue = "" Then Exit Sub
                    strsql = "SELECT project_phase_id FROM project_phase WHERE project_id='" & prjId & "' AND sort_order='" & strNextValue & "' AND parent_id='" & parentVal & "';"
                    strReqValueID = gf_ExecuteQueryScalar(strsql, HttpContext.Current.Session("cnGlobal"))
                    If strReqValueID = "" Then Exit Sub
                    strPhase = "UPDATE project_phase SET sort_order='" & CInt(strCurValue) & "' WHERE project_id='" & prjId & "' AND project_phase_id='" & strReqValueID & "';"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strPhase)
                    strPhase = "UPDATE project_phase SET sort_order='" & strNextValue & "' WHERE project_id='" & prjId & "' AND project_phase_id='" & selNodeVal & "';"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strPhase)
                End If
            End If

            '---- for invoice sort ----
            strsql = "SELECT invoice_sort_order FROM project_phase WHERE project_phase_id = '" + selNodeVal + "';"
            strCurValue = gf_ExecuteQueryScalar(strsql, HttpContext.Current.Session("cnGlobal"))
            If _node.Parent Is Nothing Then
                strMaxSort = "SELECT max(invoice_sort_order) FROM project_phase WHERE ol_client_id = 1 AND project_id='" & prjId & "' AND parent_id IS NULL;"
                strMaxSort = gf_ExecuteQueryScalar(strMaxSort, HttpContext.Current.Session("cnGlobal"))

                If sortType = "MoveUp" Then
                    If strCurValue = "" Or strCurValue = "1" Then Exit Sub
                    strNextValue = gf_ExecuteQueryScalar("SELECT MAX(invoice_sort_order) FROM project_phase WHERE project_id='" & prjId & "' AND invoice_sort_order < " & CInt(strCurValue) & " AND parent_id IS NULL;", HttpContext.Current.Session("cnGlobal"))
                    If strNextValue = "" Then Exit Sub
                    strsql = "SELECT project_phase_id FROM project_phase WHERE project_id='" & prjId & "' AND invoice_sort_order = '" & strNextValue & "' AND parent_id IS NULL;"
                    strReqValueID = gf_ExecuteQueryScalar(strsql, HttpContext.Current.Session("cnGlobal"))
                    If strReqValueID = "" Then Exit Sub
                    strPhase = "UPDATE project_phase SET invoice_sort_order = '" & CInt(strCurValue) & "' WHERE project_id='" & prjId & "' AND project_phase_id='" & strReqValueID & "';"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strPhase)
                    strPhase = "UPDATE project_phase SET invoice_sort_order = '" & strNextValue & "' WHERE project_id='" & prjId & "' AND project_phase_id='" & selNodeVal & "';"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strPhase)
                Else
                    If strCurValue = "" Or strCurValue = strMaxSort Then Exit Sub
                    strNextValue = gf_ExecuteQueryScalar("SELECT MIN(invoice_sort_order) FROM project_phase WHERE project_id='" & prjId & "' AND invoice_sort_order > " & CInt(strCurValue) & " AND parent_id IS NULL;", HttpContext.Current.Session("cnGlobal"))
                    If strNextValue = "" Then Exit Sub
                    strsql = "SELECT project_phase_id FROM project_phase WHERE project_id = '" & prjId & "' AND invoice_sort_order = '" & strNextValue & "' AND parent_id IS NULL;"
                    strReqValueID = gf_ExecuteQueryScalar(strsql, HttpContext.Current.Session("cnGlobal"))
                    If strReqValueID = "" Then Exit Sub
                    strPhase = "UPDATE project_phase SET invoice_sort_order = '" & CInt(strCurValue) & "' WHERE project_id = '" & prjId & "' AND project_phase_id = '" & strReqValueID & "';"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strPhase)
                    strPhase = "UPDATE project_phase SET invoice_sort_order = '" & strNextValue & "' WHERE project_id = '" & prjId & "' AND project_phase_id = '" & selNodeVal & "';"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strPhase)
                End If
            Else
                If _node.ChildNodes.Count > 0 Then
                    strMaxSort = "SELECT max(invoice_sort_order) FROM project_phase WHERE ol_client_id = 1 AND project_id = '" & prjId & "' AND parent_id = '" & parentVal & "';"
                    strMaxSort = gf_ExecuteQueryScalar(strMaxSort, HttpContext.Current.Session("cnGlobal"))
                Else
                    strMaxSort = "SELECT max(invoice_sort_order) FROM project_phase WHERE ol_client_id = 1 AND project_id = '" & prjId & "' AND parent_id = '" & parentVal & "';"
                    strMaxSort = gf_ExecuteQueryScalar(strMaxSort, HttpContext.Current.Session("cnGlobal"))
                End If

                If sortType = "MoveUp" Then
                    If strCurValue = "" Or strCurValue = "1" Then Exit Sub
                    strNextValue = gf_ExecuteQueryScalar("SELECT MAX(invoice_sort_order) FROM project_phase WHERE project_id='" & prjId & "' AND invoice_sort_order < " & CInt(strCurValue) & " AND parent_id = '" & parentVal & "';", HttpContext.Current.Session("cnGlobal"))
                    If strNextValue = "" Then Exit Sub
                    strsql = "SELECT project_phase_id FROM project_phase WHERE project_id='" & prjId & "' AND invoice_sort_order = '" & strNextValue & "' AND parent_id = '" & parentVal & "';"
                    strReqValueID = gf_ExecuteQueryScalar(strsql, HttpContext.Current.Session("cnGlobal"))
                    If strReqValueID = "" Then Exit Sub
                    strPhase = "UPDATE project_phase SET invoice_sort_order = '" & CInt(strCurValue) & "' WHERE project_id = '" & prjId & "' AND project_phase_id = '" & strReqValueID & "';"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strPhase)
                    strPhase = "UPDATE project_phase SET invoice_sort_order = '" & strNextValue & "' WHERE project_id = '" & prjId & "' AND project_phase_id = '" & selNodeVal & "';"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strPhase)
                Else
                    If strCurValue = "" Or strCurValue = strMaxSort Then Exit Sub
                    strNextValue = gf_ExecuteQueryScalar("SELECT MIN(invoice_sort_order) FROM project_phase WHERE project_id='" & prjId & "' AND invoice_sort_order > " & CInt(strCurValue) & " AND parent_id = '" & parentVal & "';", HttpContext.Current.Session("cnGlobal"))
                    If strNextValue = "" Then Exit Sub
                    strsql = "SELECT project_phase_id FROM project_phase WHERE project_id = '" & prjId & "' AND invoice_sort_order = '" & strNextValue & "' AND parent_id = '" & parentVal & "';"
                    strReqValueID = gf_ExecuteQueryScalar(strsql, HttpContext.Current.Session("cnGlobal"))
                    If strReqValueID = "" Then Exit Sub
                    strPhase = "UPDATE project_phase SET invoice_sort_order = '" & CInt(strCurValue) & "' WHERE project_id = '" & prjId & "' AND project_phase_id = '" & strReqValueID & "';"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strPhase)
                    strPhase = "UPDATE project_phase SET invoice_sort_order = '" & strNextValue & "' WHERE project_id = '" & prjId & "' AND project_phase_id = '" & selNodeVal & "';"
                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), strPhase)
                End If
            End If


            ' The value path is taken before the tree is cleared; fp_SelectNode expands each level down to it.
            Dim lsNodePath As String = _node.ValuePath
            treeviewPhases.Nodes.Clear()
            fp_PopulateRootLevel()
            If _node.Parent IsNot Nothing Then
                fp_SelectNode(lsNodePath, False)
            Else
                Dim node As TreeNode = treeviewPhases.FindNode(_node.Value)
                node.Selected = True
            End If

        Catch ex As Exception
        End Try
    End Sub
    Protected Sub lnkPhaseMoveup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPhaseMoveup.Click
        SetPhaseSortOrder(hdnSelectedPhaseNodeSortOrder.Value, treeviewPhases.SelectedNode, "MoveUp", Session("pid"))
    End Sub
    Protected Sub lnkPhaseMoveDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPhaseMoveDown.Click
        SetPhaseSortOrder(hdnSelectedPhaseNodeSortOrder.Value, treeviewPhases.SelectedNode, "MoveDown", Session("pid"))
    End Sub
#End Region

#Region "jobCode"

#End Region


    Protected Sub lnkJobCodeMoveup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkJobCodeMoveup.Click
        SetJobCodeSortOrder(hdnSelectedJobNodeSortOrder.Value, treeviewJobCodes.SelectedNode, "MoveUp", Session("pid"))
    End Sub
    Protected Sub lnkJobCodeMovedown_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkJobCodeMovedown.Click
        SetJobCodeSortOrder(hdnSelectedJobNodeSortOrder.Value, treeviewJobCodes.SelectedNode, "MoveDown", Session("pid"))
    End Sub
End Class
