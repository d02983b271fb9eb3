' Server-side helpers that emit JavaScript into the current Page: confirmation prompts, a centered
' modal window, scroll-to-element on load, and hidden fields. Each method builds script text by
' concatenation, gets the Page from HttpContext.Current.CurrentHandler and registers the text with
' it. RegisterHiddenField switches to ScriptManager when one is present. Confirm returns the
' user's answer through a hidden input and a form submit, while ConfirmWithActionScript runs
' caller-supplied script on OK. Callers must run inside a page request, since CType throws when
' the handler is not a Page.
Imports System.Text

Imports System.Web.UI

Imports System.Web.HttpUtility
Imports System.Text.RegularExpressions
Imports ElriTec.Method
Public Class JS

#Region " Methods "

    Public Shared Function Confirm(ByVal pMessage As String, ByVal hiddenField_name As String) As Boolean
        Dim message As String = RemoveSingleQuotes(pMessage)
        Dim Options As StringBuilder
        Options = New StringBuilder

        ' The hidden input starts at '0' and travels in the same startup block as the script;
        ' startup blocks render at the end of the form, so document.forms[0] can reach the input
        ' by name.
        Options.Append("<INPUT type=hidden value='0' name='" & hiddenField_name & "'/>")
        Options.Append("<script language=javascript>")
        ' The prompt is deferred by 100 ms. The VB literal replaced here is backslash, backslash,
        ' n, so a typed backslash-n, which encoding doubles, becomes a JavaScript \n again and
        ' shows as a line break; double quotes in the message are escaped by the encoding.
        Options.Append("var delay=100; setTimeout(function(){ if(confirm( """ & JavaScriptStringEncode(pMessage).Replace("\\n", "\n") & """ ))")
        Options.Append(" { ")
        ' OK sets the field to '1' and submits the first form, so the resulting postback carries 1
        ' under hiddenField_name; Cancel leaves it '0' and nothing is submitted.
        Options.Append("document.forms[0]." & hiddenField_name & ".value='1';document.forms[0].submit(); }")
        Options.Append(" else { ")
        Options.Append("document.forms[0]." & hiddenField_name & ".value='0'; }")
        Options.Append("},delay); </script>")
        Dim page As System.Web.UI.Page
        page = CType(System.Web.HttpContext.Current.CurrentHandler, System.Web.UI.Page)

        Dim key As String = "Javascript_Confirm_" & Guid.NewGuid.ToString()

        If Not page Is Nothing And Not page.ClientScript.IsStartupScriptRegistered(key) Then
            page.ClientScript.RegisterStartupScript(page.GetType(), key, Options.ToString())
        End If

    End Function

    Public Shared Function ConfirmWithActionScript(ByVal pMessage As String, ByVal actionScript As String) As Boolean
        Dim message As String = RemoveSingleQuotes(pMessage)
        Dim Options As StringBuilder
        Options = New StringBuilder

        Options.Append("<script language=javascript>")
        ' Unlike Confirm, the prompt runs as soon as the block is parsed, and actionScript is
        ' inserted verbatim, so it must already be valid JavaScript.
        Options.Append(" if(confirm( """ & JavaScriptStringEncode(pMessage).Replace("\\n", "\n") & """ ))")
        Options.Append(" { ")
        Options.Append(actionScript & "; }")
        Options.Append(" else { ")
        Options.Append(" }")
        Options.Append("</script>")
        Dim page As System.Web.UI.Page
        page = CType(System.Web.HttpContext.Current.CurrentHandler, System.Web.UI.Page)

        Dim key As String = "Javascript_Confirm_" & Guid.NewGuid.ToString()

        If Not page Is Nothing And Not page.ClientScript.IsStartupScriptRegistered(key) Then
            page.ClientScript.RegisterStartupScript(page.GetType(), key, Options.ToString())
        End If

    End Function

    Public Shared Function RemoveSingleQuotes(ByVal pStringWithQuotes As String) As String
        ' The ^ and $ alternatives also catch an apostrophe that opens or ends the string. A
        ' leading match is a lone apostrophe, so the Replace below escapes every apostrophe at
        ' once: 'hi' becomes \'hi\'.
        Dim regExpression As Regex = New Regex( _
                "(^'|\w'|\s'|!'|@'|#'|\$'|%'|\^'|&'|\*'|\('|\)'|\-'|\+'|='|:'|;'|""'|,'|<'|\.'|>'|/'|\?'|\['|\]'|\{'|\}'|'')(?=[^\']|$)")
        Dim matchs As MatchCollection = regExpression.Matches(pStringWithQuotes)

        For i As Integer = 0 To matchs.Count - 1
            pStringWithQuotes = pStringWithQuotes.Replace(matchs(i).Value, matchs(i).Value.Replace("'", "\'"))
        Next

        Return pStringWithQuotes
    End Function

    ''' <summary>
    ''' pWidth and pHeight go into the script as bare numbers, and pWidth is also passed through
    ''' CDbl, so both must be numeric text.
    ''' </summary>
    Public Shared Sub OpenModalWindow(ByVal pPage As String, ByVal pWidth As String, ByVal pHeight As String)
        Dim Options As StringBuilder = New StringBuilder
        Dim IEOptions As String
        Dim FFOptions As String
        Dim ModalOptions As String
        Dim page As System.Web.UI.Page

        Options.Append("<script type=""text/javascript"" language=""javascript"">" & vbCrLf)

        Options.Append("var pWidth  = " & pWidth & ";" & vbCrLf)
        Options.Append("var pHeight = " & pHeight & ";" & vbCrLf)
        Options.Append("var theWidth;" & vbCrLf)
        Options.Append("var theHeight;" & vbCrLf)

        Options.Append("//Client Width" & vbCrLf)
        Options.Append("if (window.innerWidth) " & vbCrLf)
        Options.Append("theWidth = window.innerWidth;" & vbCrLf)
        Options.Append("else if (document.documentElement && document.documentElement.clientWidth)" & vbCrLf)
        Options.Append("theWidth = document.documentElement.clientWidth;" & vbCrLf)
        Options.Append("else if (document.body) " & vbCrLf)
        Options.Append("theWidth = document.body.clientWidth;" & vbCrLf)

        Options.Append("//Client Height" & vbCrLf)
        Options.Append("if (window.innerHeight) " & vbCrLf)
        Options.Append("theHeight = window.innerHeight;" & vbCrLf)
        Options.Append("else if (document.documentElement && document.documentElement.clientHeight)" & vbCrLf)
        Options.Append("theHeight = document.documentElement.clientHeight;" & vbCrLf)
        Options.Append("else if (document.body) " & vbCrLf)
        Options.Append("theHeight = document.body.clientHeight;" & vbCrLf)

        ' Outer size minus inner size approximates the browser chrome, so adding it to the
        ' window's screen position gives the content area's top-left corner; screenLeft and
        ' screenTop serve browsers without innerHeight.
        Options.Append("var originX, originY;" & vbCrLf)
        Options.Append("if (window.innerHeight) {" & vbCrLf)
        Options.Append("originX = screenX + (window.outerWidth - window.innerWidth);" & vbCrLf)
        Options.Append("originY = screenY + (window.outerHeight - window.innerHeight);" & vbCrLf)
        Options.Append("}" & vbCrLf)
        Options.Append("else {" & vbCrLf)
        Options.Append("originX = screenLeft;" & vbCrLf)
        Options.Append("originY = screenTop;" & vbCrLf)
        Options.Append(" }" & vbCrLf)

        Options.Append("var X = theWidth / 2;" & vbCrLf)
        Options.Append("var Y = theHeight / 2;" & vbCrLf)

        ' Centers the dialog over the viewport: with originY 100, a viewport height of 800 and
        ' pHeight 300, calcTop is 100 + 400 - 150 = 350.
        Options.Append("var calcTop= parseInt(originY + (Y - (pHeight / 2)));" & vbCrLf)
        Options.Append("var calcLeft= parseInt(originX + (X - (pWidth / 2)));" & vbCrLf)

        IEOptions = ""
        IEOptions = "dialogHeight:" & pHeight & "px;"
        IEOptions = IEOptions & "dialogWidth:" & pWidth & "px;"
        ' The ' + calcTop + ' pieces close and reopen the single-quoted string in the emitted
        ' call, so the browser splices in the computed position at run time.
        IEOptions = IEOptions & "dialogTop:' + calcTop + 'px;"
        IEOptions = IEOptions & "dialogLeft:' + calcLeft + 'px;"

        FFOptions = ""
        FFOptions = "dialogHeight:" & pHeight & "px;"
        ' The Firefox and Chrome variant is 50 px wider, so a pWidth of 400 gives 450, and its top
        ' and left carry no px unit.
        FFOptions = FFOptions & "dialogWidth:" & (CDbl(pWidth) + 50).ToString & "px;"
        FFOptions = FFOptions & "dialogTop:' + calcTop + ';"
        FFOptions = FFOptions & "dialogLeft:' + calcLeft + ';"

        ModalOptions = ""
        ModalOptions = "height=" & pHeight & "px,"
        ModalOptions = ModalOptions & "width=" & pWidth & "px,"
        ModalOptions = ModalOptions & "top=' + calcTop + ',"
        ModalOptions = ModalOptions & "left=' + calcLeft + ',"
        ModalOptions = ModalOptions & "toolbar=no,"
        ModalOptions = ModalOptions & "directories=no,"
        ModalOptions = ModalOptions & "status=no,"
        ModalOptions = ModalOptions & "menubar=no,"
        ModalOptions = ModalOptions & "scrollbars=no,"
        ModalOptions = ModalOptions & "modal=yes"

        ' The branch order is IE, Firefox, Chrome, then window.open; browsers without
        ' showModalDialog also fall through to window.open. pPage is placed inside single quotes
        ' as given.
        Options.Append("if (window.showModalDialog) " & vbCrLf)
        Options.Append("{" & vbCrLf)

        Options.Append("if (navigator.userAgent.indexOf('MSIE') != -1) " & vbCrLf)
        Options.Append("{" & vbCrLf)
        Options.Append("window.showModalDialog('" & pPage & "',"""", '" & IEOptions & "')" & vbCrLf)
        Options.Append("}" & vbCrLf)
        Options.Append("else if (navigator.userAgent.indexOf('Firefox') != -1) " & vbCrLf)
        Options.Append("{" & vbCrLf)
        Options.Append("window.showModalDialog('" & pPage & "',"""", '" & FFOptions & "')" & vbCrLf)
        Options.Append("}" & vbCrLf)
        Options.Append("else if (navigator.userAgent.toLowerCase().indexOf('chrome') > -1) " & vbCrLf)
        Options.Append("{" & vbCrLf)
        Options.Append("window.showModalDialog('" & pPage & "',"""", '" & FFOptions & "')" & vbCrLf)
        Options.Append("}" & vbCrLf)
        Options.Append("else" & vbCrLf)
        Options.Append("{" & vbCrLf)
        Options.Append("window.open('" & pPage & "',"""",'" & ModalOptions & "')" & vbCrLf)
        Options.Append("}" & vbCrLf)
        Options.Append("}" & vbCrLf)

        Options.Append("else" & vbCrLf)
        Options.Append("{" & vbCrLf)
        Options.Append("window.open('" & pPage & "',"""",'" & ModalOptions & "')" & vbCrLf)
        Options.Append("}" & vbCrLf)

        Options.Append("</script>" & vbCrLf)


        page = CType(System.Web.HttpContext.Current.CurrentHandler, System.Web.UI.Page)

        ' RegisterStartupScript keeps only the first script under a given type and key, so with
        ' this fixed key only the first call in a request opens a window.
        If Not page Is Nothing And Not page.ClientScript.IsStartupScriptRegistered("ModalWindow") Then

            page.ClientScript.RegisterStartupScript(GetType(JS), "ModalWindow", Options.ToString)

        End If

    End Sub

    Public Shared Sub ScrollElementIntoView(ByVal pClientID As String, ByVal pPage As System.Web.UI.Page)
        Dim page As System.Web.UI.Page
        page = CType(System.Web.HttpContext.Current.CurrentHandler, System.Web.UI.Page)

        ' The fixed key means only the first pClientID in a request is used. Assigning
        ' window.onload makes the scroll and focus run after load, replacing any handler assigned
        ' the same way.
        If Not page Is Nothing And Not page.ClientScript.IsClientScriptBlockRegistered("ScrollElementIntoView") Then

            page.ClientScript.RegisterClientScriptBlock(GetType(JS), "ScrollElementIntoView", "<script> " & vbCrLf & vbCrLf &
                                                                                              " function ScrollView()" & vbCrLf & vbCrLf &
                                                                                              " {" & vbCrLf &
                                                                                              " var el = document.getElementById('" & pClientID & "')" & vbCrLf &
                                                                                              " if (el != null)" & vbCrLf &
                                                                                              " { " & vbCrLf &
                                                                                              " el.scrollIntoView();" & vbCrLf &
                                                                                              " el.focus();" & vbCrLf &
                                                                                              " }" & vbCrLf &
                                                                                              " }" & vbCrLf & vbCrLf &
                                                                                              " window.onload = ScrollView;" & vbCrLf & vbCrLf &
                                                                                              " </script>")

        End If
    End Sub

    Public Shared Sub RegisterHiddenField(ByVal pHiddenName As String, ByVal pHiddenFieldValue As String)
        Dim page As System.Web.UI.Page
        page = CType(System.Web.HttpContext.Current.CurrentHandler, System.Web.UI.Page)

        If Not page Is Nothing Then

            ' Registering through ScriptManager keeps the field in asynchronous postback
            ' responses.
            Dim objScriptManager As ScriptManager = ScriptManager.GetCurrent(page)

            If objScriptManager Is Nothing Then
                page.ClientScript.RegisterHiddenField(pHiddenName, pHiddenFieldValue)
            Else
                ScriptManager.RegisterHiddenField(page, pHiddenName, pHiddenFieldValue)
            End If

        End If

    End Sub
#End Region

End Class
