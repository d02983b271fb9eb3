Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Web.Configuration
Imports System.Web
Imports System.Web.HttpContext

''' <summary>
''' Reads, inserts, updates and deletes calendar event rows in SQL Server for the current web
''' session. getEvents builds one SELECT from its date arguments and from session values: the client
''' id, the user id, the CalenderSec setting, and the optional eventstype, calProjects, calUsers,
''' calContacts and calStatus lists. AddInList turns each list into numbered parameters, and each
''' result row is mapped into a CalendarEvent. addEvent, updateEvent and updateEventTime each open
''' their own connection and run one parameterised statement. deleteEvent instead issues several
''' deletes through mdlData.gf_ExecuteQuery.
''' </summary>
Public Class EventDAO
    ''' <summary>
    ''' Returns the session client's events that start on or after start's date and whose end date,
    ''' with its time removed, is on or before end's date. An event ending late on the end day still
    ''' qualifies because only the date part is compared.
    ''' </summary>
    Public Function getEvents(ByVal start As DateTime, ByVal [end] As DateTime) As List(Of CalendarEvent)
        Dim objCon As SqlConnection
        Dim cmd As SqlCommand
        Dim eventList As New List(Of CalendarEvent)()

        Dim constring As New Connection()

        objCon = New SqlConnection(constring.ConnectionString)

        Dim qry As String = String.Empty

        cmd = New SqlCommand()
        ' Every column is wrapped in MAX because the joins to project_contact and event_attendee
        ' can give several rows per event, and GROUP BY e.event_id folds them into one.
        ' Uniqueidentifier columns are cast to VARCHAR(40) first because SQL Server's MAX does not
        ' accept that type.
        qry = "SELECT MAX(e.event_id) AS event_id, MAX(e.event_type) AS event_type, MAX(CAST(e.event_type_id AS VARCHAR(40))) AS event_type_id, "
        qry += " MAX(e.description) AS description, MAX(e.name) AS name, MAX(e.start_dateTime) AS start_dateTime,"
        qry += " MAX(e.end_dateTime) AS end_dateTime, MAX(e.duration) AS duration, MAX(CAST(e.project_id AS VARCHAR(40))) AS project_id, "
        qry += " MAX(e.flag_repeating_event) AS flag_repeating_event, MAX(CAST(e.user_ids AS VARCHAR(40))) AS user_ids, "
        qry += " MAX(CAST(e.created_by_id AS VARCHAR(40))) AS created_by_id, MAX(e.flag_all_day_event) AS flag_all_day_event"
        qry += " ,MAX(project_name) AS project_name, MAX(project_number) AS project_number"
        qry += " FROM event e"
        ' The derived table pairs each project with each of its contacts, so a project with three
        ' contacts gives three joined rows per event before grouping. p.contact_id and p.status
        ' feed the optional contact and status filters further down.
        qry += " LEFT JOIN (SELECT project.project_id, project.project_name, project.project_number, project.status, project_contact.contact_id "
        qry += " FROM project INNER JOIN project_contact ON project.project_id = project_contact.project_id) p ON e.project_id = p.project_id"
        qry += " LEFT JOIN event_attendee ON e.event_id = event_attendee.event_id"
        ' Style 110 turns end_datetime into a mm-dd-yyyy string, and converting that back drops
        ' the time, so the end bound compares whole days while start_dateTime keeps its time.
        qry += " WHERE E.ol_client_id = @ol_client AND start_dateTime >= @start AND CONVERT(DATETIME, CONVERT(VARCHAR(10), end_datetime, 110)) <=  @end "
        cmd.Parameters.AddWithValue("@ol_client", System.Web.HttpContext.Current.Session("gs_ol_client").ToString)
        ' When the element at index 7 of the session's CalenderSec value is "0", the result is
        ' narrowed to events created by the session's gs_user_id.
        If System.Web.HttpContext.Current.Session("CalenderSec")(7) = "0" Then
            qry += " AND e.created_by_id=@created_by_user"
            cmd.Parameters.AddWithValue("@created_by_user", System.Web.HttpContext.Current.Session("gs_user_id").ToString)
        End If
        ' With an eventstype list in session, submittal-linked and RFI-linked events are each
        ' dropped unless the list holds the specific id tested for that kind, and event_type_id
        ' must also be in the list. With no list, both kinds are always dropped and every type is
        ' allowed.
        If System.Web.HttpContext.Current.Session("eventstype") IsNot Nothing Then
            If Not System.Web.HttpContext.Current.Session("eventstype").ToString.Contains("00000004-0000-0000-0000-000000000000") Then
                qry += "  AND  (E.submittal_id IS NULL OR E.submittal_id = '00000000-0000-0000-0000-000000000000') "
            End If
            If Not System.Web.HttpContext.Current.Session("eventstype").ToString.Contains("00000005-0000-0000-0000-000000000000") Then
                qry += "  AND (E.rfi_id IS NULL OR E.rfi_id = '00000000-0000-0000-0000-000000000000') "
            End If
            qry += " AND e.event_type_id IN " & AddInList(cmd, "eventstype", System.Web.HttpContext.Current.Session("eventstype"))
        Else
            qry += " AND  (E.submittal_id IS NULL OR E.submittal_id = '00000000-0000-0000-0000-000000000000') AND (E.rfi_id IS NULL OR E.rfi_id = '00000000-0000-0000-0000-000000000000')  "
        End If
        If System.Web.HttpContext.Current.Session("calProjects") IsNot Nothing Then
            ' The opening parenthesis lets the optional NULL-project test join the IN clause with
            ' OR without leaking out of the surrounding AND chain; the matching close is appended
            ' afterwards.
            qry += "  AND (e.project_id IN " & AddInList(cmd, "calProjects", System.Web.HttpContext.Current.Session("calProjects"))
            ' An all-zero id in the selected projects also admits events that have no project_id.
            If System.Web.HttpContext.Current.Session("calProjects").ToString.Contains("00000000-0000-0000-0000-000000000000") Then
                qry += "  OR e.project_id IS NULL"
            End If
            qry += " )"
        End If
        If System.Web.HttpContext.Current.Session("calUsers") IsNot Nothing Then
            ' An event is kept if any one attendee matches. Events with no attendee row drop out
            ' here because the LEFT JOIN gives them a NULL user_id.
            qry += "  AND event_attendee.user_id IN " & AddInList(cmd, "calUsers", System.Web.HttpContext.Current.Session("calUsers"))
        End If
        If System.Web.HttpContext.Current.Session("calContacts") IsNot Nothing Then
            qry += "  AND p.contact_id IN " & AddInList(cmd, "calContacts", System.Web.HttpContext.Current.Session("calContacts"))
        End If
        If System.Web.HttpContext.Current.Session("calStatus") IsNot Nothing Then
            qry += "  AND p.status IN " & AddInList(cmd, "calStatus", System.Web.HttpContext.Current.Session("calStatus"))
        End If
        qry += " GROUP BY e.event_id"
        cmd.CommandText = qry
        cmd.Connection = objCon
        ' Only the date parts are bound, so any time of day passed in start or end has no effect
        ' on the filter.
        cmd.Parameters.AddWithValue("@start", start.Date)
        cmd.Parameters.AddWithValue("@end", [end].Date)

        Using objCon

            If objCon.State = ConnectionState.Closed Then
                objCon.Open()
            End If

            Dim reader As SqlDataReader = cmd.ExecuteReader()
            While reader.Read()
                Dim e As New CalendarEvent()
                ' Concatenating with "" turns a DBNull column into an empty string instead of
                ' failing; the text fields below use the same pattern.
                e.id = CInt(reader("event_id"))
                e.title = reader("name") & ""
                e.description = reader("description") & ""
                e.start = CDate(IIf(IsDate(reader("start_dateTime") & ""), CDate(reader("start_dateTime")), ""))
                e.end = CDate(IIf(IsDate(reader("end_dateTime") & ""), CDate(reader("end_dateTime")), ""))
                e.Duration = CDbl(IIf(IsNumeric(reader("duration") & ""), reader("duration"), 0))

                e.project_id = Convert.ToString(reader("project_id") & "")
                ' A missing project id is replaced with Guid.Empty's string, so callers always
                ' receive GUID-shaped text.
                If e.project_id.Trim = "" Then
                    e.project_id = Guid.Empty.ToString
                End If
                'set project name
                e.project_Name = reader("project_name") & ""

                e.user_id = reader("user_ids") & ""
                e.created_by_id = reader("created_by_id") & ""
                e.project_No = reader("project_number") & ""
                If Not reader("event_type") Is DBNull.Value Then
                    e.event_type = reader("event_type")
                End If
                e.event_type_id = Convert.ToString(reader("event_type_id") & "")
                e.alldayflag_chktype = reader("flag_all_day_event") & ""
                e.flag_repeating_event = reader("flag_repeating_event") & ""
                ' Builds a ", "-separated list of this event's attendee clc_user_name values with
                ' the COALESCE accumulation idiom. This runs one extra query per returned row,
                ' through clsEvents.Connection, while the reader is still open.
                e.event_attendees = mdlData.gf_ExecuteQueryScalar("DECLARE @AOVar NVARCHAR(MAX) SELECT @AOVar = COALESCE(COALESCE(@AOVar + ', ', '') + clc_user_name, @AOVar) FROM event_attendee WHERE event_id = " & e.id & " SELECT @AOVar", clsEvents.Connection)
                eventList.Add(e)
            End While
        End Using

        Return eventList
    End Function

    Private Shared Function AddInList(ByVal cmd As SqlCommand, ByVal prefix As String, ByVal list As Object) As String
        Dim text As String = Convert.ToString(list).Trim()
        If text.StartsWith("(") AndAlso text.EndsWith(")") Then
            text = text.Substring(1, text.Length - 2)
        End If
        Dim names As New List(Of String)()
        For Each part As String In text.Split(","c)
            Dim value As String = part.Trim()
            If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
                value = value.Substring(1, value.Length - 2).Replace("''", "'")
            End If
            If value.Length = 0 Then
                Continue For
            End If
            Dim name As String = "@" & prefix & names.Count
            cmd.Parameters.AddWithValue(name, value)
            names.Add(name)
        Next
        ' An empty list yields "(NULL)"; because IN (NULL) is never true, the filter then matches
        ' no rows.
        If names.Count = 0 Then
            Return "(NULL)"
        End If
        Return "(" & String.Join(", ", names) & ")"
    End Function

    Sub New()
    End Sub

    ''' <summary>
    ''' Overwrites the descriptive fields of event id. Start, end and times are left untouched;
    ''' those are changed through updateEventTime.
    ''' </summary>
    Public Shared Sub updateEvent(ByVal id As Int32, ByVal title As String, ByVal description As String, ByVal duration As Double, ByVal projectid As String, ByVal projectname As String, ByVal event_type As String, ByVal event_type_id As String, ByVal alldayflag_chktype As String)
        Dim objCon As SqlConnection
        Dim cmd As SqlCommand
        Dim projectNumber As String = String.Empty, projname As String = String.Empty
        ' projectname is split on "|" and the part after the bar loses its first character, so
        ' "P-7| Tower" stores number "P-7" and name "Tower". With no bar, the whole text becomes
        ' the number and the name stays blank; a one-character name part also becomes blank.
        projectNumber = projectname.Split("|")(0)
        If projectname.Split("|").Length > 1 Then
            projname = projectname.Split("|")(1)
            If projname.Length > 1 Then
                projname = projname.Substring(1, projname.Length - 1)
            Else
                projname = ""
            End If
        End If
        Dim constring As New Connection()
        objCon = New SqlConnection(constring.ConnectionString)
        ' flag_all_day_event and all_day_event both receive the same @flag_all_day_event value.
        cmd = New SqlCommand("UPDATE event SET name=@title, description=@description,duration=@duration,project_id=@projectid,clc_project_name=@projectname,clc_project_number=@projectno,event_type=@event_type,event_type_id=@event_type_id, flag_all_day_event=@flag_all_day_event, all_day_event=@flag_all_day_event WHERE event_id=@event_id", objCon)
        cmd.Parameters.AddWithValue("@title", title)
        cmd.Parameters.AddWithValue("@description", description)
        cmd.Parameters.AddWithValue("@event_id", id)
        cmd.Parameters.AddWithValue("@duration", duration)
        cmd.Parameters.AddWithValue("@projectid", projectid)
        cmd.Parameters.AddWithValue("@projectname", projname)
        cmd.Parameters.AddWithValue("@projectno", projectNumber)
        cmd.Parameters.AddWithValue("@event_type", event_type)
        cmd.Parameters.AddWithValue("@event_type_id", event_type_id)
        ' In VB, comparing a String with Nothing via = treats Nothing as "", so both null and
        ' empty input store 0. Only "on", in any letter case, stores 1.
        If Not alldayflag_chktype = Nothing Then
            If alldayflag_chktype.ToLower = "on" Then
                cmd.Parameters.AddWithValue("@flag_all_day_event", 1)
            Else
                cmd.Parameters.AddWithValue("@flag_all_day_event", 0)
            End If
        Else
            cmd.Parameters.AddWithValue("@flag_all_day_event", 0)
        End If
        Using objCon
            objCon.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub


    ''' <summary>
    ''' Moves or resizes an event. Besides the two datetimes it rewrites the text start_time and
    ''' end_time, event_date and duration, and it resets the all-day flag, which here also accepts
    ''' "1".
    ''' </summary>
    Public Shared Sub updateEventTime(ByVal id As Int32, ByVal start As DateTime, ByVal [end] As DateTime, ByVal duration As Double, ByVal alldayflag_chktype As String)
        Dim objCon As SqlConnection
        Dim cmd As SqlCommand
        ' The "tt" designator can come out without AM or PM under some cultures. The checks below
        ' then append AM or PM depending on whether the value's default ToString contains AM.
        Dim time As String = Format(start, "hh:mm tt")
        Dim time1 As String = Format([end], "hh:mm tt")
        ' This short-date string is passed through gf_GetMeDate and then CDate before it is bound
        ' to event_date.
        Dim date1 As String = Format(start, "d")
        If time.ToUpper().Contains("AM") = False And time.ToUpper().Contains("PM") = False Then
            If start.ToString.ToUpper.Contains("AM") Then
                time = time + "AM"
            Else
                time = time + ("PM")
            End If
        End If
        If time1.ToUpper().Contains("AM") = False And time1.ToUpper().Contains("PM") = False Then
            If [end].ToString.ToUpper.Contains("AM") Then
                time1 = time1 + "AM"
            Else
                time1 = time1 + ("PM")
            End If
        End If
        date1 = gf_GetMeDate(date1)
        Dim constring As New Connection()
        objCon = New SqlConnection(constring.ConnectionString)
        cmd = New SqlCommand("UPDATE event SET start_dateTime=@start_dateTime, end_dateTime=@end_dateTime,start_time=@st_time,end_time=@end_time,event_date=@event_date,duration=@duration, all_day_event=@flag_all_day_event, flag_all_day_event=@flag_all_day_event  WHERE event_id=@event_id", objCon)
        cmd.Parameters.AddWithValue("@start_dateTime", start)
        cmd.Parameters.AddWithValue("@end_dateTime", [end])
        cmd.Parameters.AddWithValue("@event_id", id)
        cmd.Parameters.AddWithValue("@st_time", Convert.ToString(time))
        cmd.Parameters.AddWithValue("@end_time", Convert.ToString(time1))
        cmd.Parameters.AddWithValue("@event_date", CDate(date1))

        cmd.Parameters.AddWithValue("@duration", duration)
        If Not alldayflag_chktype = Nothing Then
            If alldayflag_chktype.ToLower = "on" Or alldayflag_chktype = "1" Then
                cmd.Parameters.AddWithValue("@flag_all_day_event", 1)
            Else
                cmd.Parameters.AddWithValue("@flag_all_day_event", 0)
            End If
        Else
            cmd.Parameters.AddWithValue("@flag_all_day_event", 0)
        End If
        Using objCon
            objCon.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' With pOptSel "2" and a non-empty event_recurrence_id, the whole recurring series is removed.
    ''' Any other call deletes only the row id and its child rows.
    ''' </summary>
    Public Shared Sub deleteEvent(ByVal id As Int32, Optional ByVal pOptSel As String = "1")
        Dim event_recurrence_id As String
        event_recurrence_id = mdlData.gf_ExecuteQueryScalar("select event_recurrence_id from event where event_id=" & id & "", clsEvents.Connection)
        If pOptSel = "2" And event_recurrence_id <> "" Then

            ' The sync helper is called with the series id and True before any row is deleted.
            Call gpAddIn_sync_deleted_items(event_recurrence_id, True, "", False, False)

            ' Doubling single quotes keeps the recurrence id intact inside the quoted SQL literals
            ' below.
            Dim recurrence_key As String = event_recurrence_id.Replace("'", "''")
            ' Each child delete finds its rows through a subquery on event.event_recurrence_id.
            ' The event rows must therefore be deleted last, or those subqueries would match
            ' nothing.
            mdlData.gf_ExecuteQuery(clsEvents.Connection, "DELETE FROM user_sync_event where event_id in (select event_id from event where event_recurrence_id='" & recurrence_key & "')")
            mdlData.gf_ExecuteQuery(clsEvents.Connection, "delete from event_attendee where event_id IN (select event_id from event where event_recurrence_id='" & recurrence_key & "')")
            mdlData.gf_ExecuteQuery(clsEvents.Connection, "delete from event_recurrence where event_recurrence_id = '" & recurrence_key & "'")
            mdlData.gf_ExecuteQuery(clsEvents.Connection, "delete from [event_document] where event_id IN (select event_id from event where event_recurrence_id='" & recurrence_key & "')")
            mdlData.gf_ExecuteQuery(clsEvents.Connection, "delete from event where event_recurrence_id = '" & recurrence_key & "'")
        Else
            ' On the single-event path the children are keyed directly by id, so deleting the
            ' event row first does not stop the later deletes from finding their rows.
            Call gpAddIn_sync_deleted_items(id, False, "", False, False)
            mdlData.gf_ExecuteQuery(clsEvents.Connection, "delete from event where event_id=" & id & "")
            mdlData.gf_ExecuteQuery(clsEvents.Connection, "delete from event_attendee where event_id=" & id & "")
            mdlData.gf_ExecuteQuery(clsEvents.Connection, "delete from [event_document] where [event_id]=" & id & "")
            mdlData.gf_ExecuteQuery(clsEvents.Connection, "DELETE FROM user_sync_event WHERE Event_id=" & id & "")
        End If
    End Sub
    ''' <summary>
    ''' Inserts cevent and returns its new event_id. The creator comes from the session's
    ''' gs_user_id, and several columns take fixed defaults: Pending status, zero flags, and
    ''' Guid.Empty submittal and milestone ids.
    ''' </summary>
    Public Shared Function addEvent(ByVal cevent As CalendarEvent) As Int32
        Dim objCon As SqlConnection
        Dim cmd As SqlCommand
        Dim projectNumber As String = String.Empty, projectname As String = String.Empty
        Dim event_id As Int32
        Dim event_guid As Guid

        Dim time As String

        ' Uses the same "number|name" split as updateEvent, here applied to cevent.project_Name.
        projectNumber = cevent.project_Name.Split("|")(0)
        If cevent.project_Name.Split("|").Length > 1 Then
            projectname = cevent.project_Name.Split("|")(1)
            If projectname.Length > 1 Then
                projectname = projectname.Substring(1, projectname.Length - 1)
            Else
                projectname = ""
            End If
        End If
        time = Format(cevent.start, "hh:mm tt")
        Dim time1 As String = Format(cevent.end, "hh:mm tt")
        Dim date1 As String = Format(cevent.start, "d")
        If time.ToUpper().Contains("AM") = False And time.ToUpper().Contains("PM") = False Then
            If cevent.start.ToString.ToUpper.Contains("AM") Then
                time += "AM"
            Else
                time += "PM"
            End If
        End If
        If time1.ToUpper().Contains("AM") = False And time1.ToUpper().Contains("PM") = False Then
            If cevent.end.ToString.ToUpper.Contains("AM") Then
                time1 = time1 + "AM"
            Else
                time1 = time1 + "PM"
            End If
        End If
        date1 = gf_GetMeDate(date1)
        Dim constring As New Connection()
        objCon = New SqlConnection(constring.ConnectionString)
        ' @allday_type appears twice in VALUES, so flag_all_day_event and all_day_event always get
        ' the same value.
        cmd = New SqlCommand("INSERT INTO event(name, description, start_dateTime, end_dateTime,project_id,event_type,flag_all_day_event,clc_project_name,clc_project_number,duration,user_ids,ol_client_id,event_type_id,start_time,end_time,event_date,rfi_id,create_date,submittal_id,modify_date,created_by_id,flag_repeating_event,flag_progress_done,clc_flag_outlook,clc_eventstatus,pref_milestone_id,all_day_event,GUIDevent_id) VALUES(@title, @description, @start_dateTime, @event_end, @projectid,@event_type,@allday_type,@project_name,@project_number,@duration,@userid,@olclient_id,@event_type_id,@st_time,@end_time,@event_date,@rfi_id,@create_date,@submittal_id,@modify_date,@created_by_id,@flag_repeating_event,@flag_progress_done,@clc_flag_outlook,@clc_eventstatus,@pref_milestone_id,@allday_type,@GUIDevent_id)", objCon)
        cmd.Parameters.AddWithValue("@title", cevent.title)
        cmd.Parameters.AddWithValue("@description", cevent.description)
        cmd.Parameters.AddWithValue("@start_dateTime", cevent.start)
        cmd.Parameters.AddWithValue("@event_end", cevent.end)
        ' A null or empty project_id is stored as Guid.Empty's string.
        cmd.Parameters.AddWithValue("@projectid", If(cevent.project_id & "" <> "", cevent.project_id, Guid.Empty.ToString))
        cmd.Parameters.AddWithValue("@event_type", cevent.event_type)
        ' Math.Abs maps a VB-style -1 to 1, so "-1" and "1" both store 1 and "0" stores 0.
        ' Non-numeric text makes CInt throw before anything is inserted.
        cmd.Parameters.AddWithValue("@allday_type", Math.Abs(CInt(cevent.alldayflag_chktype)))
        cmd.Parameters.AddWithValue("@project_name", projectname)
        cmd.Parameters.AddWithValue("@project_number", projectNumber)
        cmd.Parameters.AddWithValue("@duration", cevent.Duration)
        cmd.Parameters.AddWithValue("@userid", cevent.user_id)
        cmd.Parameters.AddWithValue("@olclient_id", cevent.ol_client_id)
        cmd.Parameters.AddWithValue("@event_type_id", cevent.event_type_id)
        cmd.Parameters.AddWithValue("@st_time", time)
        cmd.Parameters.AddWithValue("@end_time", time1)
        cmd.Parameters.AddWithValue("@event_date", date1)
        cmd.Parameters.AddWithValue("@rfi_id", cevent.rfi_id)
        cmd.Parameters.AddWithValue("@create_date", DateTime.Now)
        cmd.Parameters.AddWithValue("@submittal_id", Guid.Empty.ToString)
        cmd.Parameters.AddWithValue("@modify_date", DateTime.Now)
        cmd.Parameters.AddWithValue("@created_by_id", HttpContext.Current.Session("gs_user_id"))
        cmd.Parameters.AddWithValue("@flag_repeating_event", 0)
        cmd.Parameters.AddWithValue("@flag_progress_done", 0)
        cmd.Parameters.AddWithValue("@clc_flag_outlook", 0)
        cmd.Parameters.AddWithValue("@clc_eventstatus", "Pending")
        cmd.Parameters.AddWithValue("@pref_milestone_id", Guid.Empty.ToString)
        ' The fresh GUID stored in GUIDevent_id lets the follow-up SELECT on the same open
        ' connection find exactly this row and read its event_id.
        event_guid = Guid.NewGuid
        cmd.Parameters.AddWithValue("@GUIDevent_id", event_guid)
        event_id = 0
        Using objCon
            objCon.Open()
            cmd.ExecuteNonQuery()
            cmd = New SqlCommand("SELECT event_id FROM event where GUIDevent_id=@GUIDevent_id ", objCon)
            cmd.Parameters.AddWithValue("@GUIDevent_id", event_guid)
            event_id = cmd.ExecuteScalar
        End Using
        Return event_id
    End Function
End Class
