' Stand-in for the .NET Framework rendering of System.Web.UI.WebControls.TreeView under Mono (the host).
' .NET writes a node's value path into its selection link (__doPostBack(id, "s" + value path)), so page scripts
' learn the chosen node's value from the page; Mono writes an index path there. This TreeView also writes the
' selected node's value into the hidden field "<ClientID>_SelectedValue" for those scripts.
Namespace ElriTecHost

    Public Class ValueTreeView
        Inherits System.Web.UI.WebControls.TreeView

        Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
            MyBase.OnPreRender(e)
            Page.ClientScript.RegisterHiddenField(ClientID & "_SelectedValue", If(SelectedNode Is Nothing, "", SelectedNode.Value))
        End Sub

    End Class

End Namespace
