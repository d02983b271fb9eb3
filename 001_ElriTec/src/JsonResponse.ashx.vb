Imports System.Web.SessionState
Imports System.Web.Script.Serialization

''' <summary>
''' Event feed of the Calendar tab (Cal/Calendar.aspx): the events from start to end (query string,
''' yyyy-MM-dd) as JSON, read through EventDAO.getEvents with the filters kept in the session. The ids
''' sent are kept in Session("idList"), which the page methods UpdateEvent, UpdateEventTime and
''' deleteEvent check before they change an event.
''' </summary>
Public Class JsonResponse
    Implements IHttpHandler, IRequiresSessionState

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        context.Response.ContentType = "application/json"
        If context.Session("ID") <> context.Session.SessionID Then
            context.Response.Write("[]")
            Exit Sub
        End If
        Dim ld_Start As Date = Date.ParseExact(context.Request.QueryString("start"), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        Dim ld_End As Date = Date.ParseExact(context.Request.QueryString("end"), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        Dim lo_Ids As New List(Of Integer)
        Dim lo_Rows As New List(Of Dictionary(Of String, Object))
        For Each lo_Event As CalendarEvent In New EventDAO().getEvents(ld_Start, ld_End)
            lo_Ids.Add(lo_Event.id)
            Dim lo_Row As New Dictionary(Of String, Object)
            lo_Row("id") = lo_Event.id
            lo_Row("title") = lo_Event.title
            lo_Row("description") = lo_Event.description
            lo_Row("start") = lo_Event.start.ToString("yyyy-MM-ddTHH:mm:ss")
            lo_Row("end") = lo_Event.end.ToString("yyyy-MM-ddTHH:mm:ss")
            lo_Row("allDay") = lo_Event.alldayflag_chktype = "1"
            lo_Row("project_id") = lo_Event.project_id
            lo_Row("project_Name") = lo_Event.project_No & " | " & lo_Event.project_Name
            lo_Row("event_type") = lo_Event.event_type
            lo_Row("event_type_id") = lo_Event.event_type_id
            lo_Row("Duration") = lo_Event.Duration
            lo_Row("created_by_id") = lo_Event.created_by_id
            lo_Row("event_attendees") = lo_Event.event_attendees
            lo_Row("recurring") = lo_Event.flag_repeating_event
            lo_Rows.Add(lo_Row)
        Next
        context.Session("idList") = lo_Ids
        context.Response.Write(New JavaScriptSerializer().Serialize(lo_Rows))
    End Sub

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
