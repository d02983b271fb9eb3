' Stand-in for the .NET Framework behaviour of System.Web.UI.ScriptManager under Mono (the host).
' The pages register their start-up calls through ScriptManager.RegisterStartupScript, which on Mono needs a
' ScriptManager on the page. Mono writes those calls into one script block without a separator, and its own
' "Sys.Application.initialize();" right after the last one: a call written without ";" then breaks the whole
' block. This ScriptManager ends the pages' calls with ";" before its own call is added.
Namespace ElriTecHost

    Public Class ScriptManager
        Inherits System.Web.UI.ScriptManager

        Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
            MyBase.OnPreRender(e)
            Page.ClientScript.RegisterStartupScript(GetType(ScriptManager), "HostSeparator", vbLf & ";" & vbLf, True)
        End Sub

    End Class

End Namespace
