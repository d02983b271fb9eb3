' Serves session-aware AJAX calls for reports. For operation SAVEREPORTDESCRIPTION it stores the
' posted txtDescription as the description of the report whose id is in
' Session("Reports_report_id"). It answers with plain text "true" or "false"; any other operation
' gets an empty response.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.SessionState
Imports System.Data.SqlClient

Public Class ReportAjax
    Implements System.Web.IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Public Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest

        ' ToUpper makes the operation match regardless of case, e.g. "saveReportDescription".
        If context.Request.QueryString("operation").ToUpper = "SAVEREPORTDESCRIPTION" Then
            saveReportDescription(context)
        End If


    End Sub

    Protected Sub saveReportDescription(ByVal context As System.Web.HttpContext)
        Try
            context.Response.ContentType = "text/plain"
            Dim currentReport As New report
            currentReport.description = context.Request.Form("txtDescription")
            ' A missing or non-GUID report id in the session makes Guid.Parse throw, which answers
            ' "false".
            If currentReport.Update_report(System.Guid.Parse(context.Session("Reports_report_id"))) Then
                context.Response.Write("true")
            Else
                context.Response.Write("false")
            End If

        Catch ex As Exception
            context.Response.Write("false")
        End Try
    End Sub

    Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            ' False means ASP.NET creates a new handler instance for each request instead of
            ' reusing one.
            Return False
        End Get
    End Property

End Class
