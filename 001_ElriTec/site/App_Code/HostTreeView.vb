' Stand-in for the .NET Framework behaviour of System.Web.UI.WebControls.TreeView under Mono (the host).
' Mono's TreeNode.Checked setter raises TreeNodeCheckChanged at once, also when page code sets Checked,
' and raises it while post data load, before Page_Load. The .NET Framework raises it only for check
' boxes the user changed, after Page_Load. Pages whose check handlers set Checked themselves (the
' project's phase/job-code trees) would recurse without end. This TreeView keeps the events of the
' posted check boxes and raises them where the .NET Framework does; others are not raised.
' Mono's TreeNode.Selected setter likewise raises SelectedNodeChanged when page code selects a node; the
' .NET Framework raises it only for the node the user selected (the tree's post-back event).
Namespace ElriTecHost

    Public Class TreeView
        Inherits System.Web.UI.WebControls.TreeView

        Private f_LoadingPostData As Boolean
        Private f_RaisingPostBack As Boolean
        Private ReadOnly f_Changed As New System.Collections.Generic.List(Of System.Web.UI.WebControls.TreeNode)

        Protected Overrides Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean
            f_LoadingPostData = True
            Try
                Return MyBase.LoadPostData(postDataKey, postCollection) Or f_Changed.Count > 0
            Finally
                f_LoadingPostData = False
            End Try
        End Function

        Protected Overrides Sub OnTreeNodeCheckChanged(ByVal e As System.Web.UI.WebControls.TreeNodeEventArgs)
            If f_LoadingPostData Then f_Changed.Add(e.Node)
        End Sub

        Protected Overrides Sub RaisePostDataChangedEvent()
            MyBase.RaisePostDataChangedEvent()
            Dim la_Nodes = f_Changed.ToArray()
            f_Changed.Clear()
            For Each lo_Node In la_Nodes
                MyBase.OnTreeNodeCheckChanged(New System.Web.UI.WebControls.TreeNodeEventArgs(lo_Node))
            Next
        End Sub

        Protected Overrides Sub RaisePostBackEvent(ByVal eventArgument As String)
            f_RaisingPostBack = True
            Try
                MyBase.RaisePostBackEvent(eventArgument)
            Finally
                f_RaisingPostBack = False
            End Try
        End Sub

        Protected Overrides Sub OnSelectedNodeChanged(ByVal e As System.EventArgs)
            If f_RaisingPostBack Then MyBase.OnSelectedNodeChanged(e)
        End Sub

    End Class

End Namespace
