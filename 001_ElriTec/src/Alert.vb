' Builds JavaScript on the server and attaches it to the Page serving the current request, so a
' message appears when the browser renders the response. Show emits a plain browser alert, while
' ShowDialog registers a ShowMessage function that opens a jQuery UI dialog, plus a startup call
' to that function. Both encode the text with JavaScriptStringEncode. Both register through
' ScriptManager when the page has one, otherwise through Page.ClientScript. RemoveSingleQuotes is
' a standalone helper that backslash-escapes apostrophes.
Imports System.Web
Imports System.Web.UI
Imports System.Web.HttpUtility
Imports System.Text
Imports System.Text.RegularExpressions
Imports ElriTec.Method

Public Class Alert
    Public Shared Sub Show(ByVal pMessage As String)

        Dim message As String = String.Empty
        Dim key As String = String.Empty
        pMessage = JavaScriptStringEncode(pMessage)
        ' A new GUID per call makes each key unique, so the registered check below never blocks
        ' and several alerts in one request all run.
        key = "Javascript_Alert_" & Guid.NewGuid.ToString()

        message &= "alert('" & pMessage & "');"

        Dim page As System.Web.UI.Page
        page = TryCast(System.Web.HttpContext.Current.Handler, System.Web.UI.Page)

        If page IsNot Nothing AndAlso Not page.ClientScript.IsStartupScriptRegistered(key) Then

            Dim objScriptManager As ScriptManager = ScriptManager.GetCurrent(page)

            ' When a ScriptManager is present, registering through it keeps the script in
            ' asynchronous postback responses; the final True wraps the text in script tags.
            If objScriptManager Is Nothing Then
                page.ClientScript.RegisterStartupScript(page.[GetType](), key, message, True)
            Else
                ScriptManager.RegisterClientScriptBlock(page, page.[GetType](), key, message, True)
            End If
        End If

    End Sub

    Public Shared Function RemoveSingleQuotes(ByVal pStringWithQuotes As String) As String
        ' Matches an apostrophe that follows a word character, whitespace, one of the listed
        ' symbols or another apostrophe, and that is followed by a non-apostrophe; an apostrophe
        ' that opens or ends the string is not matched.
        Dim regExpression As Regex = New Regex( _
                "(\w'|\s'|!'|@'|#'|\$'|%'|\^'|&'|\*'|\('|\)'|\-'|\+'|='|:'|;'|""'|,'|<'|\.'|>'|/'|\?'|\['|\]'|\{'|\}'|'')(?=[^\'])")
        Dim matchs As MatchCollection = regExpression.Matches(pStringWithQuotes)

        For i As Integer = 0 To matchs.Count - 1
            ' String.Replace escapes every copy of the matched pair, not only this match: it's
            ' yields the match t' and returns it\'s.
            pStringWithQuotes = pStringWithQuotes.Replace(matchs(i).Value, matchs(i).Value.Replace("'", "\'"))
        Next

        Return pStringWithQuotes
    End Function

    Public Shared Sub ShowDialog(ByVal pMessage As String, Optional ByVal AlterBlockName As String = "alertDialog")
        Dim StringOptions As New StringBuilder
        Dim ScriptText As StringBuilder = New StringBuilder
        Dim page As System.Web.UI.Page

        pMessage = JavaScriptStringEncode(pMessage)

        ' The VB literal here is backslash, backslash, n, which is what a typed backslash-n
        ' becomes after encoding, so a message like a\nb shows as a<br>b; real line breaks stay as
        ' \n escapes.
        pMessage = pMessage.Replace(New String("\\n".ToArray()), "<br>")

        StringOptions.Append("function ShowMessage(pMessage){ ")
        StringOptions.Append(" $(""<div> <br/>"" + pMessage + ""</div>"").dialog({" & vbCrLf)
        StringOptions.Append(" title: ""Alert""," & vbCrLf)
        StringOptions.Append(" modal: true," & vbCrLf)
        StringOptions.Append(" width: 450," & vbCrLf)
        StringOptions.Append(" height: 300," & vbCrLf)
        StringOptions.Append(" position: [""top"",""top""]," & vbCrLf)
        StringOptions.Append(" buttons: { OK: function () { $(this).dialog(""close""); } }" & vbCrLf)
        StringOptions.Append("});" & vbCrLf)
        StringOptions.Append("}" & vbCrLf)

        ScriptText.Append("function ShowMessage(pMessage){ ")
        ScriptText.Append("}")

        page = TryCast(HttpContext.Current.Handler, Page)

        If page IsNot Nothing Then
            Dim keyFunctionDefinition As String = "Alert_Definition_" & Guid.NewGuid.ToString()
            Dim keyFunctionCall As String = "Alert_Call_" & Guid.NewGuid.ToString()
            Dim manager As ScriptManager = ScriptManager.GetCurrent(page)

            ' With fresh GUID keys this always registers, and the definition block renders ahead
            ' of the startup call, so ShowMessage exists when it is invoked.
            If Not page.ClientScript.IsClientScriptBlockRegistered(keyFunctionDefinition) Then
                If manager Is Nothing Then
                    page.ClientScript.RegisterClientScriptBlock(page.[GetType](), keyFunctionDefinition, StringOptions.ToString(), True)
                Else
                    ScriptManager.RegisterClientScriptBlock(page, page.[GetType](), keyFunctionDefinition, StringOptions.ToString(), True)
                End If
            End If

            If Not page.ClientScript.IsStartupScriptRegistered(keyFunctionCall) Then
                If manager Is Nothing Then
                    page.ClientScript.RegisterStartupScript(page.[GetType](), keyFunctionCall, "ShowMessage('" & pMessage & "');", True)
                Else
                    ScriptManager.RegisterClientScriptBlock(page, page.[GetType](), keyFunctionCall, "ShowMessage('" & pMessage & "');", True)

                End If
            End If

        End If

    End Sub

End Class
