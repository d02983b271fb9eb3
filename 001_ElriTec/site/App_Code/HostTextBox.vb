' Stand-in for the .NET Framework behaviour of System.Web.UI.WebControls.TextBox under Mono (the host).
' A multi-line box renders its text after a line break, which the browser drops. Mono writes that line
' break with HtmlTextWriter.WriteLine, so the writer's indent tabs follow it into the text: every post-back
' of the box (an event's notes, a contact's comments) saved its text with more tabs in front. The .NET
' Framework writes the line break and the text as one string. Every asp:TextBox is this one (web.config,
' tagMapping).
Namespace ElriTecHost

    Public Class TextBox
        Inherits System.Web.UI.WebControls.TextBox

        Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
            If TextMode <> System.Web.UI.WebControls.TextBoxMode.MultiLine Then
                MyBase.Render(writer)
                Return
            End If
            RenderBeginTag(writer)
            System.Web.HttpUtility.HtmlEncode(System.Environment.NewLine & Text, writer)
            RenderEndTag(writer)
        End Sub
    End Class

End Namespace
