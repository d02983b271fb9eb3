Imports System.Web

''' <summary>
''' Keeps which nodes of a TreeView are expanded across a rebuild of the tree: SaveTreeView puts
''' the text paths of the expanded nodes in Session(pKey), RestoreTreeView expands the nodes of
''' the rebuilt tree that have those paths.
''' </summary>
Public Class TreeViewState

    Public Sub SaveTreeView(ByVal pTreeView As TreeView, ByVal pKey As String)
        Dim expanded As New List(Of String)
        For Each node As TreeNode In pTreeView.Nodes
            lp_Save(node, "", expanded)
        Next
        HttpContext.Current.Session(pKey) = expanded
    End Sub

    Public Sub RestoreTreeView(ByVal pTreeView As TreeView, ByVal pKey As String)
        Dim expanded As List(Of String) = TryCast(HttpContext.Current.Session(pKey), List(Of String))
        If expanded Is Nothing Then Exit Sub
        For Each node As TreeNode In pTreeView.Nodes
            lp_Restore(node, "", expanded)
        Next
    End Sub

    Private Sub lp_Save(ByVal pNode As TreeNode, ByVal pParentPath As String, ByVal pExpanded As List(Of String))
        Dim lsPath As String = pParentPath & "/" & pNode.Text
        If pNode.Expanded.GetValueOrDefault Then pExpanded.Add(lsPath)
        For Each child As TreeNode In pNode.ChildNodes
            lp_Save(child, lsPath, pExpanded)
        Next
    End Sub

    Private Sub lp_Restore(ByVal pNode As TreeNode, ByVal pParentPath As String, ByVal pExpanded As List(Of String))
        Dim lsPath As String = pParentPath & "/" & pNode.Text
        If Not pExpanded.Contains(lsPath) Then Exit Sub
        pNode.Expand()
        For Each child As TreeNode In pNode.ChildNodes
            lp_Restore(child, lsPath, pExpanded)
        Next
    End Sub

End Class
