' Stand-in for the .NET Framework behaviour of HttpResponse.End under Mono (the host).
' Response.End (also inside Server.Transfer and Response.Redirect(url, True)) ends the page with a
' ThreadAbortException, which the .NET Framework raises again at the end of every Catch that catches it, so a
' hand-over inside the pages' Try/Catch still ends the page. Mono raises it again only when the Catch lies above
' the highest frame at which the thread has caught any exception since its last Thread.ResetAbort. A pool thread
' keeps that mark from earlier work (exceptions caught while a page was compiled, in an earlier request), the
' Catch then ends the abort, and the page goes on rendering after the page it handed over to.
' This module clears the mark before each request's handler and at the page's stages below; where an abort was
' ended that way all the same (the thread still shows AbortRequested), it ends the page at its next stage.
Namespace ElriTecHost

    Public Class EndModule
        Implements System.Web.IHttpModule

        Public Sub Init(ByVal context As System.Web.HttpApplication) Implements System.Web.IHttpModule.Init
            AddHandler context.PreRequestHandlerExecute, AddressOf OnPreRequestHandlerExecute
        End Sub

        Public Sub Dispose() Implements System.Web.IHttpModule.Dispose
        End Sub

        Private Sub OnPreRequestHandlerExecute(ByVal sender As Object, ByVal e As System.EventArgs)
            ' An abort left from an earlier request of this thread is dropped; ResetAbort clears the mark as well.
            If AbortPending() Then System.Threading.Thread.ResetAbort() Else ClearAbortMark()
            Dim lo_Page = TryCast(CType(sender, System.Web.HttpApplication).Context.Handler, System.Web.UI.Page)
            If lo_Page Is Nothing Then Return
            AddHandler lo_Page.Load, AddressOf OnPageStage
            AddHandler lo_Page.LoadComplete, AddressOf OnPageStage
            AddHandler lo_Page.PreRenderComplete, AddressOf OnPageStage
        End Sub

        Private Sub OnPageStage(ByVal sender As Object, ByVal e As System.EventArgs)
            If AbortPending() Then
                System.Threading.Thread.ResetAbort()
                CType(sender, System.Web.UI.Page).Response.End()
            Else
                ClearAbortMark()
            End If
        End Sub

        Private Shared Function AbortPending() As Boolean
            Return (System.Threading.Thread.CurrentThread.ThreadState And System.Threading.ThreadState.AbortRequested) <> 0
        End Function

        Private Shared Sub ClearAbortMark()
            Try
                System.Threading.Thread.CurrentThread.Abort()
            Catch ex As System.Threading.ThreadAbortException
                System.Threading.Thread.ResetAbort()
            End Try
        End Sub

    End Class

End Namespace
