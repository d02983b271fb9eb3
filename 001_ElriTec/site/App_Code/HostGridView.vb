' Stand-in for the .NET Framework behaviour of System.Web.UI.WebControls.GridView under Mono (the host).
' A button in a row whose command is Select, Edit, Update or Delete acts on the row it is in in the .NET Framework,
' and RowCommand gets the button's CommandArgument as written (the pages put a record id there). Mono takes a
' CommandArgument, where there is one, as the row index instead. This GridView hands Mono the index of the row the
' button is in, while RowCommand still gets the button's own arguments. Mono's DeleteRow then reads Rows and DataKeys
' at that index; where a RowCommand handler has bound the grid anew and that row is gone, it raises RowDeleting
' alone, as the .NET Framework does for a grid that is not bound through DataSourceID.
Namespace ElriTecHost

    Public Class GridView
        Inherits System.Web.UI.WebControls.GridView

        Private f_RowCommand As System.Web.UI.WebControls.GridViewCommandEventArgs

        Protected Overrides Function OnBubbleEvent(ByVal source As Object, ByVal e As System.EventArgs) As Boolean
            Dim lo_Args = TryCast(e, System.Web.UI.WebControls.GridViewCommandEventArgs)
            Dim lo_Source = If(lo_Args Is Nothing, Nothing, TryCast(lo_Args.CommandSource, System.Web.UI.Control))
            Dim lo_Row = If(lo_Source Is Nothing, Nothing, TryCast(lo_Source.NamingContainer, System.Web.UI.WebControls.GridViewRow))
            If lo_Row Is Nothing OrElse Array.IndexOf({"Select", "Edit", "Update", "Delete"}, lo_Args.CommandName) < 0 Then
                Return MyBase.OnBubbleEvent(source, e)
            End If
            f_RowCommand = lo_Args
            Try
                Return MyBase.OnBubbleEvent(source, New System.Web.UI.WebControls.GridViewCommandEventArgs(lo_Row, lo_Source,
                    New System.Web.UI.WebControls.CommandEventArgs(lo_Args.CommandName, lo_Row.RowIndex.ToString())))
            Finally
                f_RowCommand = Nothing
            End Try
        End Function

        Protected Overrides Sub OnRowCommand(ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs)
            MyBase.OnRowCommand(If(f_RowCommand, e))
        End Sub

        Public Overrides Sub DeleteRow(ByVal rowIndex As Integer)
            If IsBoundUsingDataSourceID OrElse (rowIndex < Rows.Count AndAlso rowIndex < DataKeys.Count) Then
                MyBase.DeleteRow(rowIndex)
            Else
                OnRowDeleting(New System.Web.UI.WebControls.GridViewDeleteEventArgs(rowIndex))
            End If
        End Sub

    End Class

End Namespace
