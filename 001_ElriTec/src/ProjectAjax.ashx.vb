Imports System.web
Imports System.web.SessionState

Public Class ProjectAjax
    Implements System.Web.IHttpHandler, IRequiresSessionState

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        ' Each of the three handlers has its own If, so a request that carries both a
        ' LaungFunction and a PrefTypeFunction value runs two handlers, and both write into the
        ' same response.
        If context.Request.QueryString("LaungFunction") = "CheckProjectDuplicate" Then
            CheckProjectDuplicate(context)
        End If

        If context.Request.QueryString("PrefTypeFunction") = "ChangePrefTypeImage" Then
            ChangePrefTypeImage(context)
        End If

        If context.Request.QueryString("LaungFunction") = "CheckDocIsAvailable" Then
            Dim strFileName As String = ""
            Dim strFileLocation As String = context.Request.QueryString("FileLocation")
            ' The response is "false" when the path is outside the allowed locations or no file
            ' exists at its local path. OrElse skips the existence check when the path is not
            ' allowed.
            If IsDocumentPath(context, strFileLocation) = False OrElse System.IO.File.Exists(TimeLockRegLic.ff_LocalPath(strFileLocation)) = False Then
                context.Response.Write("false")
            Else
                context.Response.Write("true")
            End If
        End If

    End Sub


    ' True when the path lies in the company's document folders (preferences), in the project's own folder, or is a
    ' document's stored path (a linked file)
    Protected Function IsDocumentPath(ByVal context As HttpContext, ByVal strPath As String) As Boolean
        Try
            ' GetFullPath resolves ".." segments before the prefix comparison. Any exception, such
            ' as invalid path characters or a failed query, reaches the Catch and yields False.
            Dim strFullPath As String = System.IO.Path.GetFullPath(TimeLockRegLic.ff_LocalPath(strPath))
            ' There are three candidate roots: the link path in preferences,
            ' Document.get_DocumentPath("", 1), and the path for the current session's pid.
            For Each strFolder As String In {gf_ExecuteQueryScalar("SELECT doc_link_path_win FROM preferences;", context.Session("cnGlobal")), Document.get_DocumentPath("", 1), Document.get_DocumentPath(context.Session("pid"), 0)}
                ' Blank entries are skipped. Each folder is switched to backslashes and given
                ' exactly one trailing backslash, so "C:/Docs/" becomes "C:\Docs\". That stops
                ' "C:\DocsOther\a.pdf" from matching. The prefix test ignores case.
                If strFolder.Trim <> "" AndAlso strFullPath.StartsWith(System.IO.Path.GetFullPath(TimeLockRegLic.ff_LocalPath(strFolder.Trim.Replace("/", "\").TrimEnd("\"c) & "\")), StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
            ' This runs only when no folder matched. The result is true only if gf_GetIdFromPath
            ' finds a non-empty id for the raw path.
            Return Document.gf_GetIdFromPath(strPath, "") <> ""
        Catch ex As Exception
            Return False
        End Try
    End Function

    Protected Sub CheckProjectDuplicate(ByVal context As HttpContext)

        Dim strSQL As String = ""
        ' The backslash is the only character the loops below test for.
        Dim arrryFilterText() As String = {"\"}
        Dim strProjectNum As String = context.Request.Form("pnum")
        Dim strProjectName As String = context.Request.Form("pname")
        Dim strResults As String = ""

        ' The literal text "undefined" is treated the same as an empty value.
        If strProjectNum <> "" AndAlso strProjectNum <> "undefined" Then
            Dim arrProjNumCharacters As Char() = strProjectNum.ToCharArray()
            For Each strChr In arrProjNumCharacters
                If arrryFilterText.Contains(strChr) Then
                    context.Response.Write("The Project Number cannot contain restricted characters\n Such as '/?*:<>\' \n or end with a space or period")
                    ' Returning here means the project name is never checked in this request.
                    Return
                End If
            Next

            ' The number is trimmed and its single quotes are doubled, so O'Brien is sent as
            ' O''Brien. A count of 1 or more means the number is taken.
            strSQL = "SELECT COUNT(project_id) FROM project WHERE project_number='" & strProjectNum.Trim().Replace("'", "''") & "'"
            strResults = gf_ExecuteQueryScalar(strSQL, Web.HttpContext.Current.Session("cnGlobal"))
            If CInt(strResults) >= 1 Then
                context.Response.Write("This Project Number already exists")
            End If

        End If

        ' Project name
        If strProjectName <> "" AndAlso strProjectName <> "undefined" Then

            Dim arrProjNameCharacters As Char() = strProjectName.ToCharArray()
            For Each strChr2 In arrProjNameCharacters
                If arrryFilterText.Contains(strChr2) Then
                    context.Response.Write("The Project Name cannot contain restricted characters\n Such as '/?*:<>\' \n or end with a space or period")
                    Return
                End If
            Next

            strSQL = "SELECT COUNT(project_id) FROM project WHERE project_name='" & strProjectName.Trim().Replace("'", "''") & "'"
            strResults = gf_ExecuteQueryScalar(strSQL, context.Session("cnGlobal"))
            If CInt(strResults) >= 1 Then
                context.Response.Write("This Project Name already exists")
            End If

        End If
    End Sub

    Protected Sub ChangePrefTypeImage(ByVal context As HttpContext)

        Dim strPrefDocID As String = context.Request.Form("prefTypeId")
        ' A blank result writes nothing, so the caller receives an empty body.
        Dim strSQL = "SELECT clc_image_scaled FROM pref_document_type WHERE pref_document_Type_id='" & strPrefDocID.Trim().Replace("'", "''") & "'"
        Dim strResults As String = gf_ExecuteQueryScalar(strSQL, Web.HttpContext.Current.Session("cnGlobal"))
        If strResults <> "" Then
            context.Response.Write(strResults)
        End If

    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            ' Returning False makes ASP.NET create a new handler instance for each request.
            Return False
        End Get
    End Property

End Class
