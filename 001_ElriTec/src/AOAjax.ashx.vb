' Declares part of an HTTP handler class that needs session state. It holds per-request filter
' flags, SQL text and data-view fields, plus helpers that turn US-style date strings into Date
' values, where ConvertToUSDateFormat relies on GetDateFormatter to choose the exact pattern.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports Jayrock.Json
Imports Jayrock.Json.Conversion
Imports Jayrock.JsonRpc

Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class AOAjax
    Implements System.Web.IHttpHandler, System.Web.SessionState.IRequiresSessionState
    Private m_ProjectControl As Boolean = False
    Private m_FiltersON As Boolean = False
    Private m_ProjectStatus As Boolean = False
    Private m_MatchbyName As Boolean = False
    Private m_InputDataString As String = String.Empty
    Private m_sql As String = String.Empty
    Private m_CurrentEmployeeID As String = String.Empty
    Private m_ProjectFilterList As String = String.Empty
    Private m_currentUserLoggedIn As String = String.Empty

    ''' <summary>
    ''' Created without a connection string, so one must be assigned before the connection is
    ''' opened.
    ''' </summary>
    Private m_cn As New System.Data.SqlClient.SqlConnection ' we will connect directly to the db here.. as we just need the data

    Private m_DV As System.Data.DataView
    Private m_DV1 As System.Data.DataView
    Private m_dt As System.Data.DataTable


    Private SnName As String = String.Empty

    Private m_MaxRecords As Int32
    Private formatterWithTimeMeridian As String = "MM/dd/yyyy h:mm:ss tt"
    Private formatterWithDateOnly As String = "MM/dd/yyyy"

    Private Function GetDateFormatter(ByVal pDateString As String) As String
        ' Only an AM or PM marker selects the time pattern, so "03/05/2020 4:15:00 PM" gets
        ' "MM/dd/yyyy h:mm:ss tt"; every other string, with or without a colon, gets the date-only
        ' pattern.
        If pDateString.Contains("AM") = True Or pDateString.Contains("PM") = True Then
            Return Me.formatterWithTimeMeridian
        ElseIf pDateString.Contains(":") = False Then
            Return Me.formatterWithDateOnly
        Else
            Return Me.formatterWithDateOnly
        End If
    End Function

    Private Function ConvertToUSDateFormat(ByVal pDateString As String) As Date
        Dim formatter As String = GetDateFormatter(pDateString)
        ' The en-US culture fixes the slash separator and the AM/PM designators whatever the
        ' server's culture is; input that doesn't match the chosen pattern makes ParseExact throw.
        Dim usa As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")
        Dim dateResult As Date = Date.ParseExact(pDateString, formatter, usa)
        Return dateResult
    End Function


    Private dsSync As New System.Data.DataSet

End Class
