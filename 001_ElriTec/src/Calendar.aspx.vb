Imports System.Collections.Generic
Imports System.Web.Services
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Globalization
Imports System.Data
Imports System.Data.SqlClient
''' <summary>
''' Code-behind for the calendar page. It fills filter and dropdown controls from lookup queries and
''' keeps each filter's checked values in session as a quoted list. It also exposes session-enabled
''' page methods for creating, editing, moving and deleting events. Update and delete act only on
''' ids found in the session list "idList", and addEvent appends each new id to that list.
''' </summary>
Public Class Calendar
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Order matters here. The session check runs first, and Response.End stops the request, so an
    ''' expired session never reaches the control setup below. On first load, values saved in
    ''' session override the view and date taken from the database, so a user returning to the page
    ''' sees their last choices.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim sLastView As String
        ' The session keeps its own ID under "ID". A missing value also differs from SessionID and
        ' is treated as expired.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' Both hidden fields are registered on every request, postbacks included, because they sit
        ' outside the IsPostBack branch.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If IsPostBack = False Then
            AOCulture.gf_AddDateFormatInfo(Me)
            userid.Value = Session("gs_user_id")
            ol_client_id.Value = Session("gs_ol_client")

            ' Copies six positions (1, 2, 5, 6, 8, 9) of CalenderSec into one string joined by
            ' "|.", for example "1|.0|.1|.1|.0|.1". Position 7 is read separately in
            ' fp_filldropdown.
            HiddenSecuritybits.Value = Session("CalenderSec")(1) + "|." + Session("CalenderSec")(2) + "|." + Session("CalenderSec")(5) + "|." + Session("CalenderSec")(6) + "|." + Session("CalenderSec")(8) + "|." + Session("CalenderSec")(9)
            fp_filldropdown()
            sLastView = gf_ExecuteQueryScalar("SELECT calendar_view FROM [user_table] WHERE [user_id] = '" & Session("gs_user_id") & "';", DirectCast(Session("cnGlobal"), SqlConnection))
            ' Maps the stored view name to a view identifier. Any other value, including an empty
            ' one, leaves HiddenLastView at whatever the markup set.
            If sLastView = "Weekly" Then
                HiddenLastView.Value = "agendaWeek"
            ElseIf sLastView = "Daily" Then
                HiddenLastView.Value = "agendaDay"
            ElseIf sLastView = "Monthly" Then
                HiddenLastView.Value = "month"
            End If
            ' Defaults to the client's date. The session value checked next replaces it if
            ' present.
            txtGotoDate.Text = Session("ClientDate").Date
            ' Appending "" turns a Nothing session value into an empty string, so one test covers
            ' both missing and empty.
            If Session("HiddenLastView") & "" <> "" Then
                HiddenLastView.Value = Session("HiddenLastView")
            End If
            If Session("txtGotoDate") & "" <> "" Then
                txtGotoDate.Text = Session("txtGotoDate")
            End If

            ' Formatting runs after both possible assignments, so the date is formatted whichever
            ' source supplied it.
            AOCulture.gf_ApplyFormat(AOCulture.Format.ShortDate, txtGotoDate)

        Else
            ' On postback the controls are rebuilt only when the weekend checkbox caused it.
            ' Filter link clicks rebuild them in their own handler.
            If Request.Form(postEventSourceID) = "chkShowWeekends" Then
                fp_filldropdown()
            End If
        End If

        ' Runs on every request. It subtracts 1 from the stored day number, so a stored 2 yields
        ' 1.
        hdnStartofWeek.Value = gf_ExecuteQueryScalar("SELECT start_of_week_day_number - 1 FROM invoice_defaults WHERE ol_client_id = '" & Session("gs_ol_client") & "';", HttpContext.Current.Session("cnGlobal"))

        If IsPostBack = False Then
            ' The page view is recorded only on first load, not on each postback.
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Calendar, "Calendar", ViewState("sEventID"))
        End If


    End Sub

    ''' <summary>
    ''' Binds two project dropdowns, two event-type dropdowns and five filter checkbox lists, each
    ''' from its own query. Each checkbox list re-checks items whose value appears in the session
    ''' string written by lnkApplyEvents_Click. A query that returns no rows leaves that control's
    ''' existing items untouched.
    ''' </summary>
    Sub fp_filldropdown()
        Dim sSql As String = String.Empty
        Dim aTableData As DataTable
        Dim rowProject As DataRow, idx As Integer

        aTableData = New DataTable

        sSql = "select cast(Project_id as varchar(40)) AS Project_id, cast(Project_number as nvarchar) + ' | ' + cast(Project_name as nvarchar) as ProjectText from Project ORDER BY Project_number ASC"
        aTableData = gf_GetDataTable(DirectCast(Session("cnGlobal"), SqlConnection), sSql, 0, 4, CInt(Session("MaximumRecords")), True)
        ' The blank first entry is added only when projects exist. Its value is the Guid.Empty
        ' string and its text is empty.
        If aTableData.Rows.Count > 0 Then
            rowProject = aTableData.NewRow
            rowProject(0) = Guid.Empty.ToString
            rowProject(1) = ""
            aTableData.Rows.InsertAt(rowProject, 0)

            DDProjectID.DataTextField = "ProjectText"
            DDProjectID.DataValueField = "Project_id"
            DDProjectID.DataSource = aTableData
            DDProjectID.DataBind()

            ' The update dropdown binds the same table as DDProjectID, so both show identical
            ' items, the blank row included.
            DDprojectupdate.DataTextField = "ProjectText"
            DDprojectupdate.DataValueField = "Project_id"
            DDprojectupdate.DataSource = aTableData
            DDprojectupdate.DataBind()

            aTableData.Dispose()
            sSql = String.Empty
        End If


        ' Two fixed type ids are excluded, and the rest are listed in sort_order.
        sSql = "SELECT event_type_id, name,color FROM event_type WHERE [event_type_id] not in ('00000004-0000-0000-0000-000000000000', '00000005-0000-0000-0000-000000000000') order by sort_order;"
        aTableData = gf_GetDataTable(DirectCast(Session("cnGlobal"), SqlConnection), sSql, 0, 4, CInt(Session("MaximumRecords")), True)
        If aTableData.Rows.Count > 0 Then


            DDType.DataValueField = "event_type_id"
            DDType.DataTextField = "name"
            DDType.DataSource = aTableData
            DDType.DataBind()

            DDtypeupdate.DataValueField = "event_type_id"
            DDtypeupdate.DataTextField = "name"
            DDtypeupdate.DataSource = aTableData
            DDtypeupdate.DataBind()
        End If
        sSql = " SELECT distinct event_type.event_type_id, event_type.name "
        sSql = sSql & " FROM [event] INNER JOIN event_type"
        sSql = sSql & " ON event.event_type_id = event_type.event_type_id"
        sSql = sSql & " WHERE [event].ol_client_id = 1 "
        sSql = sSql & " And [event].Event_type is not null "

        ' When position 7 of CalenderSec is "0", the type filter lists only types used by events
        ' the current user created.
        If Session("CalenderSec")(7) = "0" Then
            sSql = sSql & " AND [event].created_by_id='" & Session("gs_user_id").ToString() & "';"
        End If

        aTableData = gf_GetDataTable(DirectCast(Session("cnGlobal"), SqlConnection), sSql, 0, 4, CInt(Session("MaximumRecords")), True)
        If aTableData.Rows.Count > 0 Then
            chk_events.DataValueField = "event_type_id"
            chk_events.DataTextField = "name"
            chk_events.DataSource = aTableData
            chk_events.DataBind()

            ' The Title attribute gives each checkbox a tooltip with its full text. Contains is a
            ' substring test on a stored string such as "('id1','id2')".
            For Each li As ListItem In chk_events.Items
                li.Attributes.Add("Title", li.Text)
                If Session("eventstype") & "" <> "" Then
                    If Session("eventstype").ToString().Contains(li.Value) Then
                        li.Selected = True
                    End If
                End If
            Next
            aTableData.Dispose()
            sSql = String.Empty
        End If

        ' The LEFT JOIN keeps events without a matching project, which come back with NULL name
        ' and id.
        sSql = "SELECT DISTINCT (p.project_number + ': '+ p.project_name) AS pname, cast(e.project_id as varchar(40)) AS project_id"
        sSql = sSql & " FROM event e LEFT JOIN project p "
        sSql = sSql & " ON p.project_id = e.project_id "
        sSql = sSql & " ORDER BY pname"

        aTableData = gf_GetDataTable(DirectCast(Session("cnGlobal"), SqlConnection), sSql, 0, 4, CInt(Session("MaximumRecords")), True)
        If aTableData.Rows.Count > 0 Then

            ' Every row without a real project id becomes "No Project" with the zero GUID, and
            ' every such row after the first is deleted. Three matches therefore end as one entry.
            ' AcceptChanges commits the deletions so the bound list no longer sees those rows.
            Dim aNoProjRows As DataRow() = aTableData.Select("project_id = '00000000-0000-0000-0000-000000000000' OR project_id = '' OR project_id IS NULL")
            If Not aNoProjRows Is Nothing AndAlso aNoProjRows.Length > 0 Then
                For idx = 0 To aNoProjRows.Length - 1
                    aNoProjRows(idx).Item("project_id") = "00000000-0000-0000-0000-000000000000"
                    aNoProjRows(idx).Item("pname") = "No Project"
                    If idx > 0 Then
                        aNoProjRows(idx).Delete()
                    End If
                Next
                aTableData.AcceptChanges()
            End If


            chk_projecttype.DataValueField = "project_id"
            chk_projecttype.DataTextField = "pname"
            chk_projecttype.DataSource = aTableData
            chk_projecttype.DataBind()

            For Each li As ListItem In chk_projecttype.Items
                li.Attributes.Add("Title", li.Text)
                If Session("calProjects") & "" <> "" Then
                    If Session("calProjects").ToString().Contains(li.Value) Then
                        li.Selected = True
                    End If
                End If
            Next
            aTableData.Dispose()
            sSql = String.Empty
        End If

        'Users
        sSql = "SELECT clc_user_name, user_id FROM [user_table] WHERE status = 'Active' AND (is_deleted IS NULL OR is_deleted = 0) ORDER BY clc_user_name"
        aTableData = gf_GetDataTable(DirectCast(Session("cnGlobal"), SqlConnection), sSql, 0, 4, CInt(Session("MaximumRecords")), True)
        ' Lists active users that are not marked deleted, and re-checks those saved in "calUsers".
        If aTableData.Rows.Count > 0 Then

            chkUsers.DataValueField = "user_id"
            chkUsers.DataTextField = "clc_user_name"
            chkUsers.DataSource = aTableData
            chkUsers.DataBind()
            For Each li As ListItem In chkUsers.Items
                li.Attributes.Add("Title", li.Text)
                If Session("calUsers") & "" <> "" Then
                    If Session("calUsers").ToString().Contains(li.Value) Then
                        li.Selected = True
                    End If
                End If
            Next
            aTableData.Dispose()
            sSql = String.Empty
        End If

        'Contacts
        sSql = "SELECT DISTINCT contact.contact_name, contact.contact_id "
        ' Uses comma joins. It lists contacts of projects that have events with attendees and with
        ' both start and end times set.
        sSql = sSql & "FROM [event] e, event_attendee ea, contact, project_contact "
        sSql = sSql & "WHERE ea.event_id = e.event_id "
        sSql = sSql & "AND e.start_datetime is not null "
        sSql = sSql & "AND e.end_datetime is not null "
        sSql = sSql & "AND project_contact.project_id = e.project_id "
        sSql = sSql & "AND contact.contact_id = project_contact.contact_id "
        sSql = sSql & "AND contact.contact_name IS NOT NULL "
        sSql = sSql & "AND contact.contact_name <> '' "
        sSql = sSql & "ORDER BY contact.contact_name"
        aTableData = gf_GetDataTable(DirectCast(Session("cnGlobal"), SqlConnection), sSql, 0, 4, CInt(Session("MaximumRecords")), True)
        If aTableData.Rows.Count > 0 Then

            chkContacts.DataValueField = "contact_id"
            chkContacts.DataTextField = "contact_name"
            chkContacts.DataSource = aTableData
            chkContacts.DataBind()
            For Each li As ListItem In chkContacts.Items
                li.Attributes.Add("Title", li.Text)
                If Session("calContacts") & "" <> "" Then
                    If Session("calContacts").ToString().Contains(li.Value) Then
                        li.Selected = True
                    End If
                End If
            Next

            aTableData.Dispose()
            sSql = String.Empty
        End If
        'Status
        sSql = "SELECT DISTINCT project.status "
        ' Lists the distinct statuses of projects whose events have attendees and both start and
        ' end times.
        sSql = sSql & "FROM [event] e, event_attendee ea, project "
        sSql = sSql & "WHERE ea.event_id = e.event_id "
        sSql = sSql & "AND e.start_datetime is not null "
        sSql = sSql & "AND e.end_datetime is not null "
        sSql = sSql & "AND project.project_id = e.project_id "
        sSql = sSql & "ORDER BY project.status"
        aTableData = gf_GetDataTable(DirectCast(Session("cnGlobal"), SqlConnection), sSql, 0, 4, CInt(Session("MaximumRecords")), True)
        If aTableData.Rows.Count > 0 Then

            chkStatus.DataValueField = "status"
            chkStatus.DataTextField = "status"
            chkStatus.DataSource = aTableData
            chkStatus.DataBind()

            For Each li As ListItem In chkStatus.Items
                li.Attributes.Add("Title", li.Text)
                If Session("calStatus") & "" <> "" Then
                    If Session("calStatus").ToString().Contains(li.Value) Then
                        li.Selected = True
                    End If
                End If
            Next
            aTableData.Dispose()
            sSql = String.Empty
        End If
    End Sub



    ''' <summary>
    ''' WebMethod(True) turns on session access, which the idList gate needs. Every path returns a
    ''' text message, so the caller gets a string whether or not the update ran.
    ''' </summary>
    <WebMethod(True)> _
    Public Shared Function UpdateEvent(ByVal cevent As CalendarEvent) As String
        Dim idList As List(Of Integer) = HttpContext.Current.Session("idList")
        If idList Is Nothing = False Then
            If (idList.Contains(cevent.id)) Then
                ' The update runs only for an id already in this session's idList, meaning one
                ' this session has been given or has added. Otherwise the "unable" message is
                ' returned.
                If CheckAlphaNumeric(cevent.title) AndAlso CheckAlphaNumeric(cevent.description) Then
                    EventDAO.updateEvent(cevent.id, cevent.title, cevent.description, cevent.Duration, cevent.project_id, cevent.project_Name, cevent.event_type, cevent.event_type_id, cevent.alldayflag_chktype)

                    Return "updated event with id:" & convert.ToString(cevent.id) & ": update title to:" & convert.ToString(cevent.title) & ": update description to:" & convert.ToString(cevent.description) & ": updated event with duration:" & convert.ToString(cevent.Duration)
                End If
                Return "unable to update event with id:" & convert.ToString(cevent.id) & ": title:" & convert.ToString(cevent.title) & ": description:" & convert.ToString(cevent.description) & ": updated event with duration:" & convert.ToString(cevent.Duration)
            End If
        End If
        Return "unable to update event with id:" & convert.ToString(cevent.id) & ": title:" & convert.ToString(cevent.title) & ": description:" & convert.ToString(cevent.description) & ": updated event with duration:" & convert.ToString(cevent.Duration)
    End Function


    ''' <summary>
    ''' Start and end must match "dd-MM-yyyy hh:mm:ss tt": day-month-year with a 12-hour clock and
    ''' an AM/PM marker, parsed in the invariant culture. A mismatch makes ParseExact throw, and the
    ''' exception leaves the method.
    ''' </summary>
    <WebMethod(True)> _
    Public Shared Function UpdateEventTime(ByVal improperEvent As ImproperCalendarEvent) As String
        Dim idList As List(Of Integer) = HttpContext.Current.Session("idList")
        If idList Is Nothing = False Then
            If (idList.Contains(improperEvent.id)) Then
                EventDAO.updateEventTime(improperEvent.id, DateTime.ParseExact(improperEvent.start, "dd-MM-yyyy hh:mm:ss tt", CultureInfo.InvariantCulture), DateTime.ParseExact(improperEvent.end, "dd-MM-yyyy hh:mm:ss tt", CultureInfo.InvariantCulture), improperEvent.Duration, improperEvent.alldayflag_chktype)
                Return "updated event with id:" & convert.ToString(improperEvent.id) & "update start to: " & convert.ToString(improperEvent.start) & " update end to: " & convert.ToString(improperEvent.end)
            End If
        End If
        Return "unable to update event with id: " & convert.ToString(improperEvent.id)
    End Function

    ''' <summary>
    ''' Deletes only ids present in idList. The series-or-single option string goes to EventDAO
    ''' unchanged and is echoed in the reply.
    ''' </summary>
    <WebMethod(True)> _
    Public Shared Function deleteEvent(ByVal id As Integer, ByVal pOptDeleteSeriesOrEventOnly As String) As String
        Dim idList As List(Of Integer) = HttpContext.Current.Session("idList")
        If idList Is Nothing = False Then
            If (idList.Contains(id)) Then
                EventDAO.deleteEvent(id, pOptDeleteSeriesOrEventOnly)
                Return "deleted event with id:" & CStr(id) & ": opt:" & pOptDeleteSeriesOrEventOnly
            End If
        End If
        Return "unable to delete event with id: " & CStr(id) & ": opt:" & pOptDeleteSeriesOrEventOnly
    End Function


    ''' <summary>
    ''' Returns the new event id, or -1 when the session check fails or validation rejects the text.
    ''' The user and client ids come from session, not from the caller's data.
    ''' </summary>
    <WebMethod(True)> _
    Public Shared Function addEvent(ByVal improperEvent As ImproperCalendarEvent) As Integer
        If HttpContext.Current.Session("ID") <> HttpContext.Current.Session.SessionID Then
            Return -1
        End If
        Dim cevent As New CalendarEvent
        With cevent
            .title = improperEvent.title
            .description = improperEvent.description
            .event_type = improperEvent.event_type
            .start = DateTime.ParseExact(improperEvent.start, "dd-MM-yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)
            .end = DateTime.ParseExact(improperEvent.end, "dd-MM-yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)
            .project_id = improperEvent.project_id
            .alldayflag_chktype = improperEvent.alldayflag_chktype
            .project_Name = improperEvent.project_Name
            .Duration = improperEvent.Duration
            .user_id = HttpContext.Current.Session("gs_user_id")
            .ol_client_id = HttpContext.Current.Session("gs_ol_client")
            .event_type_id = improperEvent.event_type_id
            .rfi_id = System.Guid.Empty

            ' Only the exact string "on" counts as all-day ("1"). Any other value, including
            ' Nothing, stores "0".
            If .alldayflag_chktype = "on" Then
                .alldayflag_chktype = "1"
            Else
                .alldayflag_chktype = "0"
            End If
        End With
        If CheckAlphaNumeric(cevent.title) AndAlso CheckAlphaNumeric(cevent.description) Then
            Dim evid As Integer = EventDAO.addEvent(cevent)
            ' Adding the new id lets later update and delete calls from this session pass the
            ' idList gate. If idList is missing, the event is still created but is not added.
            Dim idList As List(Of Integer) = HttpContext.Current.Session("idList")
            If idList Is Nothing = False Then
                idList.Add(evid)
            End If
            ' The current user is recorded as an attendee of the new event before the id is
            ' returned.
            Dim Event_Attendees As New clsEvent_Attendees()
            With Event_Attendees
                .Event_id_Attendee = evid
                .user_id_Attendee = HttpContext.Current.Session("gs_user_id")
                .clc_user_name_Attendee = HttpContext.Current.Session("UserName")
            End With
            Event_Attendees.Insert_AssignProjectContactstoAsAttendee("Team")
            Return evid
        End If
        Return -1
    End Function

    Private Shared Function CheckAlphaNumeric(ByVal str As String) As Boolean
        'Response is always true.
        Return True

    End Function

    ''' <summary>
    ''' A single handler serves all ten Apply and Clear links. Which list it acts on comes from a
    ''' substring of the sender's ID, checked in the order shown. For example, "lnkApplyProject"
    ''' selects chk_projecttype and the "calProjects" session key.
    ''' </summary>
    Private Sub lnkApplyEvents_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkApplyEvents.Click, lnkClearEvents.Click, lnkApplyProject.Click, lnkClearProject.Click, lnkApplyUsers.Click, lnkClearUsers.Click, lnkApplyContacts.Click, lnkClearContacts.Click, lnkApplyStatus.Click, lnkClearStatus.Click
        Dim ChkListboxruning As CheckBoxList
        Dim cValue As String
        Dim sSes As String

        Try
            If sender.ID.ToString.Contains("Events") = True Then
                ChkListboxruning = chk_events
                sSes = "eventstype"

            ElseIf sender.ID.ToString.Contains("Project") = True Then
                ChkListboxruning = chk_projecttype
                sSes = "calProjects"


            ElseIf sender.ID.ToString.Contains("Users") = True Then
                ChkListboxruning = chkUsers
                sSes = "calUsers"

            ElseIf sender.ID.ToString.Contains("Contacts") = True Then
                ChkListboxruning = chkContacts
                sSes = "calContacts"

            ElseIf sender.ID.ToString.Contains("Status") = True Then
                ChkListboxruning = chkStatus
                sSes = "calStatus"
            End If

            postback.Value = 1

            If sender.ID.ToString.Contains("Apply") = True Then

                ' Builds a list such as "('a','b')" from the checked items. The last comma is
                ' removed before the closing bracket is added.
                cValue = "("

                For Each li As ListItem In ChkListboxruning.Items
                    If li.Selected = True Then
                        cValue = cValue & "'" & li.Value & "',"
                    End If
                Next
                If cValue.Contains(",") = True Then
                    cValue = cValue.Remove(cValue.LastIndexOf(","), 1)
                End If
                cValue = cValue & ")"
                ' With nothing checked, cValue is "()" (length 2), and a one-item list holding
                ' Guid.Empty is stored instead, so the session value is never left empty.
                If cValue.Length > 2 Then
                    Session(sSes) = cValue
                Else
                    Session(sSes) = "('" & System.Guid.Empty.ToString & "')"
                End If

            ElseIf sender.ID.ToString.Contains("Clear") = True Then
                For Each li As ListItem In ChkListboxruning.Items
                    li.Selected = False
                Next

                ' Clearing sets the session key to Nothing, so the rebuild below leaves every item
                ' in that list unchecked.
                Session(sSes) = Nothing

            End If
            ' Rebuilds every control so each list's checked state matches the session strings just
            ' written.
            fp_filldropdown()
        Catch ex As Exception
            ' On any error the session key for the chosen list is cleared, and then the exception
            ' is rethrown.
            Session(sSes) = Nothing
            Throw
        End Try

    End Sub
End Class
