Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.HttpContext
''' <summary>
''' Server-side wrappers that register client script calling jAlert, jConfirm and jPrompt, which
''' must be defined on the page.
''' </summary>
Public Class jQuery

    Private Const scriptRegistrationKeyPrefix As String = "jQuery_CustomAlert_"

    ''' <summary>
    ''' Shows an Alert (similar to javascript alert) at the client side
    ''' </summary>
    ''' <param name="pMessage">Message to Display in the Dialog</param>
    ''' <param name="pTitle">Title of the Dialog</param>
    Public Shared Sub Alert(ByVal pMessage As String,
                            Optional ByVal pTitle As String = "Alert")
        Dim script As String = String.Empty
        Dim key As String = String.Empty
        'Make sure that Single Quotes should be surplimented with backslash, otherwise functions in script won't work.
        Dim msg As String = System.Web.HttpUtility.JavaScriptStringEncode(pMessage)
        Dim title As String = System.Web.HttpUtility.JavaScriptStringEncode(pTitle)
        Dim prefix As String = scriptRegistrationKeyPrefix
        ' A new Guid on each call makes the key unique, so the registration check never blocks.
        ' Several calls in one request each show a dialog.
        Dim keyGuid As Guid = Guid.NewGuid()
        key = prefix + keyGuid.ToString()
        script = script + "jAlert('" + msg + "','" + title + "');"

        ' CType throws when the handler is not a Page, so these helpers only work from Web Forms
        ' pages.
        Dim CurrentPage As System.Web.UI.Page = (CType(Current.Handler, System.Web.UI.Page))
        If CurrentPage IsNot Nothing AndAlso Not CurrentPage.ClientScript.IsStartupScriptRegistered(key) Then
            Dim scriptMgr As ScriptManager = ScriptManager.GetCurrent(CurrentPage)
            ' With a ScriptManager, the script is registered through it so it also reaches the
            ' browser after partial postbacks. Otherwise it runs as a startup script on a full
            ' page load.
            If scriptMgr Is Nothing Then CurrentPage.ClientScript.RegisterStartupScript(CurrentPage.GetType(), key, script, True) Else ScriptManager.RegisterClientScriptBlock(CurrentPage, CurrentPage.GetType(), key, script, True)

        End If
    End Sub

    Private Const scriptRegistrationKeyPrefixConfirm As String = "jQuery_CustomConfirmDialog_"

    ''' <summary>
    ''' Shows confirm dialog (similar to javascript confirm) at the client side
    ''' </summary>
    ''' <param name="pMessage">Message to Display in the Dialog</param>
    ''' <param name="pTitle">Title of the Dialog</param>
    ''' <param name="pClientActionScript"></param>
    Public Shared Sub Confirm(ByVal pMessage As String,
                              Optional ByVal pTitle As String = "Confirm Dialog",
                              Optional ByVal pClientActionScript As String = "")
        Dim script As String = String.Empty
        Dim key As String = String.Empty
        Dim msg As String = System.Web.HttpUtility.JavaScriptStringEncode(pMessage)
        Dim title As String = System.Web.HttpUtility.JavaScriptStringEncode(pTitle)
        Dim prefix As String = scriptRegistrationKeyPrefixConfirm
        Dim keyGuid As Guid = Guid.NewGuid()
        key = prefix + keyGuid.ToString()
        ' pClientActionScript is inserted unencoded as a JavaScript expression, typically a
        ' callback function, so it must be valid script on its own.
        script = script + "jConfirm('" + msg + "','" + title + "'," + pClientActionScript + ");"

        Dim CurrentPage As System.Web.UI.Page = (CType(Current.Handler, System.Web.UI.Page))
        If CurrentPage IsNot Nothing AndAlso Not CurrentPage.ClientScript.IsStartupScriptRegistered(key) Then
            Dim scriptMgr As ScriptManager = ScriptManager.GetCurrent(CurrentPage)
            If scriptMgr Is Nothing Then CurrentPage.ClientScript.RegisterStartupScript(CurrentPage.GetType(), key, script, True) Else ScriptManager.RegisterClientScriptBlock(CurrentPage, CurrentPage.GetType(), key, script, True)

        End If
    End Sub

    Private Const scriptRegistrationKeyPrefixPrompt As String = "jQuery_CustomPromptDialog_"

    ''' <summary>
    ''' Shows prompt dialog (similar to javascript prompt) at the client side
    ''' </summary>
    ''' <param name="pMessage"></param>
    ''' <param name="pPrefilledValue"></param>
    ''' <param name="pTitle"></param>
    ''' <param name="pClientActionScript"></param>
    Public Shared Sub Prompt(ByVal pMessage As String,
                             Optional ByVal pPrefilledValue As String = "",
                             Optional ByVal pTitle As String = "Prompt Dialog",
                             Optional ByVal pClientActionScript As String = "")
        Dim script As String = String.Empty
        Dim key As String = String.Empty
        Dim msg As String = System.Web.HttpUtility.JavaScriptStringEncode(pMessage)
        Dim prefilledValue As String = System.Web.HttpUtility.JavaScriptStringEncode(pPrefilledValue)
        Dim title As String = System.Web.HttpUtility.JavaScriptStringEncode(pTitle)
        Dim prefix As String = scriptRegistrationKeyPrefixPrompt
        Dim keyGuid As Guid = Guid.NewGuid()
        key = prefix + keyGuid.ToString()
        ' As in Confirm, the message, prefilled value and title are encoded, but the action script
        ' is not.
        script = script + "jPrompt('" + msg + "','" + prefilledValue + "','" + title + "'," + pClientActionScript + ");"

        Dim CurrentPage As System.Web.UI.Page = (CType(Current.Handler, System.Web.UI.Page))
        If CurrentPage IsNot Nothing AndAlso Not CurrentPage.ClientScript.IsStartupScriptRegistered(key) Then
            Dim scriptMgr As ScriptManager = ScriptManager.GetCurrent(CurrentPage)
            If scriptMgr Is Nothing Then CurrentPage.ClientScript.RegisterStartupScript(CurrentPage.GetType(), key, script, True) Else ScriptManager.RegisterClientScriptBlock(CurrentPage, CurrentPage.GetType(), key, script, True)
        End If
    End Sub
    ''' <summary>
    ''' Surplimente Character Single Quote with Backslash to make it compatible for client side
    ''' script in Javascript
    ''' </summary>
    ''' <param name="pStringWithQuotes"></param>
    ''' <returns></returns>
    Public Shared Function RemoveSingleQuotes(ByVal pStringWithQuotes As String) As String
        ' This matches a quote that follows a word character, whitespace, one of the listed
        ' symbols or another quote, and that is itself followed by a non-quote character. For
        ' "it's", the match "t'" becomes "t\'".
        Dim sqregex As Regex = New Regex("(\w'|\s'|!'|@'|#'|\$'|%'|\^'|&'|\*'|\('|\)'|\-'|\+'|='|:'|;'|""'|,'|<'|\.'|>'|/'|\?'|\['|\]'|\{'|\}'|'')(?=[^\'])")
        Dim sQMatchs As MatchCollection = sqregex.Matches(pStringWithQuotes)
        Dim sqCount As Integer = 0

        For sqCount = 0 To sQMatchs.Count - 1
            ' Replace works on the whole string, so every occurrence of a matched text is escaped,
            ' not just the matched position. A quote at the very start or end of the string is
            ' never matched.
            pStringWithQuotes = pStringWithQuotes.Replace(sQMatchs(sqCount).Value, sQMatchs(sqCount).Value.Replace("'", "\'"))
        Next

        Return pStringWithQuotes
    End Function

End Class
