' The Calendar module's data work (Cal/): the calendar tab's page methods (Calendar.addEvent,
' UpdateEventTime, UpdateEvent, deleteEvent) and their EventDAO, the event feed's
' EventDAO.getEvents with the calendar filters, the event editor's clsEvents.SaveRecord and
' clsEvent_Attendees, on a new company file (CompanyDatabase) with the administrator's session open.
Public Class CalendarTests
    Implements IClassFixture(Of CompanyDatabase)

    Private Const fc_Project As String = "0000c501-0000-0000-0000-000000000000"
    Private Const fc_Appointment As String = "00000003-0000-0000-0000-000000000000"
    Private ReadOnly f_Db As CompanyDatabase

    Public Sub New(ByVal pDb As CompanyDatabase)
        f_Db = pDb
        f_Db.NewSession(CompanyDatabase.AdminID)
        If gf_ExecuteQueryScalar("SELECT COUNT(*) FROM project WHERE project_id = '" & fc_Project & "';", f_Db.Connection) = "0" Then
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project (project_id, project_number, project_name, status, ol_client_id) VALUES ('" & fc_Project & "', 'C-01', 'Harbour Hall', 'Active', 1);")
        End If
    End Sub

    ' The session as the Calendar container leaves it: the calendar privileges and an empty feed.
    Private Function fp_Session() As Web.SessionState.HttpSessionState
        Dim lo_Session = f_Db.NewSession(CompanyDatabase.AdminID)
        lo_Session("CalenderSec") = Security.gf_getSecurity(Security.SecModules.Calendar)
        lo_Session("idList") = New List(Of Integer)
        Return lo_Session
    End Function

    ' An event as the calendar's add dialog sends it (dd-MM-yyyy hh:mm:ss tt).
    Private Function fp_Add(ByVal pTitle As String, ByVal pStart As String, ByVal pEnd As String) As Integer
        Return Calendar.addEvent(New ImproperCalendarEvent With {.title = pTitle, .description = "notes", .start = pStart, .end = pEnd, _
            .project_id = fc_Project, .project_Name = "C-01 | Harbour Hall", .event_type = "Appointment", .event_type_id = fc_Appointment, _
            .alldayflag_chktype = "", .Duration = 1.5})
    End Function

    Private Function fp_Feed(ByVal pFrom As Date, ByVal pTo As Date) As List(Of CalendarEvent)
        Dim lo_Events = New EventDAO().getEvents(pFrom, pTo)
        Web.HttpContext.Current.Session("idList") = lo_Events.Select(Function(e) e.id).ToList()
        Return lo_Events
    End Function

    ' A page as it stands in its post-back: its controls made, the request's context; fp_Control gets one by its ID.
    Private Const fc_Flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
    Private Shared Function fp_Page(Of T As {Web.UI.Page, New})() As T
        Dim lo_Page As T = CompanyDatabase.NewPage(Of T)()
        GetType(Web.UI.Page).GetField("_context", fc_Flags).SetValue(lo_Page, Web.HttpContext.Current)
        Return lo_Page
    End Function

    Private Shared Function fp_Control(ByVal pPage As Web.UI.Page, ByVal pID As String) As Object
        Return pPage.GetType().GetProperty(pID, fc_Flags).GetValue(pPage)
    End Function

    <Fact>
    Public Sub AddEvent_IsInTheFeedWithItsProjectAndTheUserAsAttendee()
        fp_Session()

        Dim li_Id = fp_Add("Kick-off", "03-02-2027 09:00:00 AM", "03-02-2027 10:30:00 AM")

        Dim lo_Event = fp_Feed(#2/1/2027#, #2/7/2027#).Single(Function(e) e.id = li_Id)
        Assert.Equal("Kick-off", lo_Event.title)
        Assert.Equal(#2/3/2027 9:00:00 AM#, lo_Event.start)
        Assert.Equal(#2/3/2027 10:30:00 AM#, lo_Event.end)
        Assert.Equal("Admin", lo_Event.event_attendees)
        Assert.Equal("Harbour Hall", gf_ExecuteQueryScalar("SELECT clc_project_name FROM event WHERE event_id = " & li_Id & ";", f_Db.Connection))
        Assert.DoesNotContain(fp_Feed(#2/8/2027#, #2/14/2027#), Function(e) e.id = li_Id)
    End Sub

    <Fact>
    Public Sub MoveEvent_ChangesItsTimesOnlyWhenTheFeedShowedIt()
        fp_Session()
        Dim li_Id = fp_Add("Site walk", "10-02-2027 02:00:00 PM", "10-02-2027 03:00:00 PM")
        Dim lo_Move As New ImproperCalendarEvent With {.id = li_Id, .start = "11-02-2027 04:00:00 PM", .end = "11-02-2027 06:00:00 PM", .Duration = 2, .alldayflag_chktype = "0"}

        ' The event was added in this session, so it may be moved.
        Assert.StartsWith("updated event", Calendar.UpdateEventTime(lo_Move))
        Dim lo_Event = fp_Feed(#2/8/2027#, #2/14/2027#).Single(Function(e) e.id = li_Id)
        Assert.Equal(#2/11/2027 4:00:00 PM#, lo_Event.start)
        Assert.Equal(2.0, lo_Event.Duration)

        ' A new session whose feed has not shown it may not.
        fp_Session()
        lo_Move.start = "12-02-2027 04:00:00 PM"
        Assert.StartsWith("unable to update", Calendar.UpdateEventTime(lo_Move))
        Assert.Equal(CStr(#2/11/2027 4:00:00 PM#), CStr(CDate(gf_ExecuteQueryScalar("SELECT start_datetime FROM event WHERE event_id = " & li_Id & ";", f_Db.Connection))))
    End Sub

    <Fact>
    Public Sub EditEvent_SplitsTheProjectNumberAndName()
        fp_Session()
        Dim li_Id = fp_Add("Review", "17-02-2027 09:00:00 AM", "17-02-2027 10:00:00 AM")

        Calendar.UpdateEvent(New CalendarEvent With {.id = li_Id, .title = "Design review", .description = "with client", .Duration = 1, _
            .project_id = fc_Project, .project_Name = "C-01 | Harbour Hall east", .event_type = "Milestone", _
            .event_type_id = "00000001-0000-0000-0000-000000000000", .alldayflag_chktype = "on"})

        Dim lo_Row = gf_GetDataTable2(f_Db.Connection, "SELECT name, clc_project_number, clc_project_name, event_type, flag_all_day_event FROM event WHERE event_id = " & li_Id & ";").Rows(0)
        Assert.Equal("Design review", lo_Row("name"))
        Assert.Equal("C-01 ", lo_Row("clc_project_number"))
        Assert.Equal("Harbour Hall east", lo_Row("clc_project_name"))
        Assert.Equal("Milestone", lo_Row("event_type"))
        Assert.Equal("1", lo_Row("flag_all_day_event").ToString)
    End Sub

    <Fact>
    Public Sub DeleteSeries_RemovesEveryOccurrenceWithItsAttendees_DeleteOne_OnlyThatOne()
        fp_Session()
        Dim li_First = fp_Add("Weekly", "01-03-2027 09:00:00 AM", "01-03-2027 10:00:00 AM")
        Dim li_Second = fp_Add("Weekly", "08-03-2027 09:00:00 AM", "08-03-2027 10:00:00 AM")
        Dim li_Single = fp_Add("Once", "09-03-2027 09:00:00 AM", "09-03-2027 10:00:00 AM")
        Dim ls_Series As String = Guid.NewGuid.ToString
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO event_recurrence (event_recurrence_id, pattern, frequency) VALUES ('" & ls_Series & "', 'Weekly', '1');")
        gf_ExecuteQuery(f_Db.Connection, "UPDATE event SET event_recurrence_id = '" & ls_Series & "', flag_repeating_event = 1 WHERE event_id IN (" & li_First & ", " & li_Second & ");")

        Calendar.deleteEvent(li_First, "2")
        Calendar.deleteEvent(li_Single, "1")

        Dim ls_Ids As String = li_First & ", " & li_Second & ", " & li_Single
        Assert.Equal("0", gf_ExecuteQueryScalar("SELECT COUNT(*) FROM event WHERE event_id IN (" & ls_Ids & ");", f_Db.Connection))
        Assert.Equal("0", gf_ExecuteQueryScalar("SELECT COUNT(*) FROM event_attendee WHERE event_id IN (" & ls_Ids & ");", f_Db.Connection))
        Assert.Equal("0", gf_ExecuteQueryScalar("SELECT COUNT(*) FROM event_recurrence WHERE event_recurrence_id = '" & ls_Series & "';", f_Db.Connection))
    End Sub

    ' Calendar > Filter (Cal/CalendarFilter.aspx): the user list keeps every event the chosen user attends, also one where a
    ' colleague attends with them.
    <Fact>
    Public Sub FilterList_ByUser_ListsEveryEventTheUserAttends()
        fp_Session()
        Dim li_Alone = fp_Add("Crit alone", "05-04-2027 09:00:00 AM", "05-04-2027 10:00:00 AM")
        Dim li_Shared = fp_Add("Crit shared", "06-04-2027 09:00:00 AM", "06-04-2027 10:00:00 AM")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO event_attendee (event_attendee_id, event_id, user_id, clc_user_name, ol_client_id) VALUES (NEWID(), " & li_Shared & ", 'fff00001-0000-0000-0000-000000000000', 'Colleague', 1);")
        Dim lo_Page As CalendarFilter = fp_Page(Of CalendarFilter)()
        CType(fp_Control(lo_Page, "ddlrowsno"), Web.UI.WebControls.DropDownList).Items.Add("25")
        CType(fp_Control(lo_Page, "ddlAssignedUser"), Web.UI.WebControls.DropDownList).Items.Add(CompanyDatabase.AdminID)
        CType(fp_Control(lo_Page, "txtevent"), Web.UI.WebControls.TextBox).Text = "Crit"

        GetType(CalendarFilter).GetMethod("fpFillGrid", fc_Flags).Invoke(lo_Page, {False})

        Dim lo_Rows = CType(CType(fp_Control(lo_Page, "grdCalendar"), Web.UI.WebControls.GridView).DataSource, DataTable)
        Assert.Equal({"Crit alone", "Crit shared"}, lo_Rows.AsEnumerable().Select(Function(r) r("name").ToString()).OrderBy(Function(n) n).ToArray())
    End Sub

    <Fact>
    Public Sub Filters_LimitTheFeedToTheChosenUsersAndTypes()
        Dim lo_Session = fp_Session()
        Dim li_Mine = fp_Add("Mine", "15-03-2027 09:00:00 AM", "15-03-2027 10:00:00 AM")

        lo_Session("calUsers") = "('" & Guid.Empty.ToString & "')"
        Assert.DoesNotContain(fp_Feed(#3/14/2027#, #3/20/2027#), Function(e) e.id = li_Mine)
        lo_Session("calUsers") = "('" & CompanyDatabase.AdminID & "')"
        Assert.Contains(fp_Feed(#3/14/2027#, #3/20/2027#), Function(e) e.id = li_Mine)
        lo_Session("eventstype") = "('00000002-0000-0000-0000-000000000000')"
        Assert.DoesNotContain(fp_Feed(#3/14/2027#, #3/20/2027#), Function(e) e.id = li_Mine)
    End Sub

    <Fact>
    Public Sub SaveRecord_EndBeforeStart_EndsOnTheNextDay_AndTheTeamAttends()
        fp_Session()
        Dim lo_Event As New clsEvents
        lo_Event.Event_Title = "Night pour"
        lo_Event.EventType = "To Do"
        lo_Event.Event_Type_ID = New Guid("00000002-0000-0000-0000-000000000000")
        lo_Event.ProjectID = New Guid(fc_Project)
        lo_Event.ol_client_id = 1
        lo_Event.userid = New Guid(CompanyDatabase.AdminID)
        lo_Event.created_by_id = New Guid(CompanyDatabase.AdminID)
        lo_Event.EventDate = #3/22/2027#
        lo_Event.EventStartTime = "10:00 PM"
        lo_Event.EventEndTime = "02:00 AM"
        lo_Event.EventHrs = 4
        lo_Event.clc_eventstatus = "Pending"
        lo_Event.GUIDevent_id = Guid.NewGuid

        Assert.True(lo_Event.SaveRecord("", ""))

        Dim ls_Id As String = gf_ExecuteQueryScalar("SELECT event_id FROM event WHERE GUIDevent_id = '" & lo_Event.GUIDevent_id.ToString & "';", f_Db.Connection)
        Assert.Equal(#3/23/2027 2:00:00 AM#, CDate(gf_ExecuteQueryScalar("SELECT end_datetime FROM event WHERE event_id = " & ls_Id & ";", f_Db.Connection)))
        Dim lo_Attendee As New clsEvent_Attendees With {.Event_id_Attendee = CInt(ls_Id), .user_id_Attendee = CompanyDatabase.AdminID, .clc_user_name_Attendee = "Admin"}
        lo_Attendee.Insert_AssignProjectContactstoAsAttendee("Team")
        lo_Attendee.Insert_AssignProjectContactstoAsAttendee("Team")
        Assert.Equal("1", gf_ExecuteQueryScalar("SELECT COUNT(*) FROM event_attendee WHERE event_id = " & ls_Id & ";", f_Db.Connection))
    End Sub

    ' The event's "Create slips" window (Cal/CalendarSlips.aspx): one time slip for each attending user, on the phase and
    ' code picked, rated by the code. The slip's calculated totals are its total (1.5 hours at 120).
    <Fact>
    Public Sub CreateSlips_FromAnEvent_StoreTheSlipsTotalAsItsCalculatedTotals()
        fp_Session()
        gf_ExecuteQuery(f_Db.Connection, "IF NOT EXISTS (SELECT 1 FROM project_job_code WHERE project_job_code_id = '0000c503-0000-0000-0000-000000000000') BEGIN " &
            "INSERT INTO project_phase (project_phase_id, project_id, phase_name, ol_client_id) VALUES ('0000c502-0000-0000-0000-000000000000', '" & fc_Project & "', 'Design', 1); " &
            "INSERT INTO project_job_code (project_job_code_id, project_id, job_code_name, bill_rate, flag_cap, ol_client_id) VALUES ('0000c503-0000-0000-0000-000000000000', '" & fc_Project & "', 'Drafting', 120, 0, 1) END")
        Dim li_Id = fp_Add("Design review", "24-03-2027 09:00:00 AM", "24-03-2027 10:30:00 AM")
        Dim lo_Page As calenderslip = fp_Page(Of calenderslip)()
        CType(fp_Control(lo_Page, "ddTeamMembers"), Web.UI.WebControls.DropDownList).Style("display") = "none"
        CType(fp_Control(lo_Page, "txt_projectphase"), Web.UI.WebControls.TextBox).Text = "Design"
        CType(fp_Control(lo_Page, "Hidden_projectphase"), Web.UI.WebControls.HiddenField).Value = "0000c502-0000-0000-0000-000000000000"
        CType(fp_Control(lo_Page, "txt_jobcode"), Web.UI.WebControls.TextBox).Text = "Drafting"
        CType(fp_Control(lo_Page, "Hidden_jobcode"), Web.UI.WebControls.HiddenField).Value = "0000c503-0000-0000-0000-000000000000"
        CType(GetType(Web.UI.Control).GetProperty("ViewState", fc_Flags).GetValue(lo_Page), Web.UI.StateBag)("event_id") = li_Id.ToString

        lo_Page.fp_CreateSlip()

        Dim lo_Slip As DataRow = gf_GetDataTable2(f_Db.Connection, "SELECT total, clc_total, clc_time_total FROM time_expense WHERE job_code_id = '0000c503-0000-0000-0000-000000000000';").Rows(0)
        Assert.Equal(180.0, CDbl(lo_Slip("total")))
        Assert.Equal(180.0, CDbl(lo_Slip("clc_total")))
        Assert.Equal(180.0, CDbl(lo_Slip("clc_time_total")))
    End Sub

    ' Calendar > Delete (CalendarDetailView's dialog) by a user who may delete only their own events: a colleague's event
    ' and series stay, their own go (the page then moves on to the next event).
    <Fact>
    Public Sub DeleteEventOrSeries_OfAColleague_WithoutTheRightToDeleteOthers_KeepsThem()
        Dim lo_Session = fp_Session()
        lo_Session("CalenderSec") = {"1", "1", "0", "1", "1", "1", "1", "1", "1", "1"}
        Dim li_Id = fp_Add("Walkthrough", "12-04-2027 09:00:00 AM", "12-04-2027 10:00:00 AM")
        Dim ls_Series As String = Guid.NewGuid.ToString
        gf_ExecuteQuery(f_Db.Connection, "UPDATE event SET event_recurrence_id = '" & ls_Series & "' WHERE event_id = " & fp_Add("Weekly walk", "13-04-2027 09:00:00 AM", "13-04-2027 10:00:00 AM") & ";")
        Dim lo_Page As CalendarDetailView = fp_Page(Of CalendarDetailView)()
        Dim ls_Where As String = " WHERE event_id = " & li_Id & " OR event_recurrence_id = '" & ls_Series & "';"

        For Each ls_Creator In {"fff00001-0000-0000-0000-000000000000", CompanyDatabase.AdminID}
            gf_ExecuteQuery(f_Db.Connection, "UPDATE event SET created_by_id = '" & ls_Creator & "'" & ls_Where)
            For Each ls_Button In {"cmdPnlDeleteCurrentEvent_Click", "cmdPnlDeletewholeSeries_Click"}
                lo_Session("EventListIDs") = li_Id.ToString
                CType(fp_Control(lo_Page, "hdnEventId"), Web.UI.WebControls.HiddenField).Value = li_Id.ToString
                CType(fp_Control(lo_Page, "hdnRepeating"), Web.UI.WebControls.HiddenField).Value = ls_Series
                Try
                    GetType(CalendarDetailView).GetMethod(ls_Button, fc_Flags).Invoke(lo_Page, {Nothing, EventArgs.Empty})
                Catch ex As Reflection.TargetInvocationException When ex.InnerException.StackTrace.Contains("Page.get_Response") ' the redirect to the next event
                End Try
            Next
            Assert.Equal(If(ls_Creator = CompanyDatabase.AdminID, "0", "2"), gf_ExecuteQueryScalar("SELECT COUNT(*) FROM event" & ls_Where, f_Db.Connection))
        Next
    End Sub

    ' Calendar > Delete of an event whose id ends another id of the event list before it: that other id stays whole,
    ' and only the deleted one leaves the list.
    <Fact>
    Public Sub DeleteEvent_WhoseIdEndsAnotherIdOfTheList_KeepsThatIdWhole()
        Dim lo_Session = fp_Session()
        Dim li_Id = fp_Add("Site meeting", "16-04-2027 09:00:00 AM", "16-04-2027 10:00:00 AM")
        Dim lo_Page As CalendarDetailView = fp_Page(Of CalendarDetailView)()
        lo_Session("EventListIDs") = "1" & li_Id & "|." & li_Id & "|.99"
        CType(fp_Control(lo_Page, "hdnEventId"), Web.UI.WebControls.HiddenField).Value = li_Id.ToString
        Try
            GetType(CalendarDetailView).GetMethod("cmdPnlDeleteCurrentEvent_Click", fc_Flags).Invoke(lo_Page, {Nothing, EventArgs.Empty})
        Catch ex As Reflection.TargetInvocationException When ex.InnerException.StackTrace.Contains("Page.get_Response") ' the redirect to the next event
        End Try
        Assert.Equal("1" & li_Id & "|.99", lo_Session("EventListIDs"))
        Assert.Equal("0", gf_ExecuteQueryScalar("SELECT COUNT(*) FROM event WHERE event_id = " & li_Id & ";", f_Db.Connection))
    End Sub

    ' Calendar > Event list > Delete (the list's dialog: this event or the whole series) by a user who may delete only their
    ' own events: a colleague's event and series stay, their own go.
    <Fact>
    Public Sub EventList_DeleteEventOrSeries_OfAColleague_WithoutTheRightToDeleteOthers_KeepsThem()
        Dim lo_Session = fp_Session()
        lo_Session("CalenderSec") = {"1", "1", "0", "1", "1", "1", "1", "1", "1", "1"}
        Dim li_Id = fp_Add("Handover", "14-04-2027 09:00:00 AM", "14-04-2027 10:00:00 AM")
        Dim ls_Series As String = Guid.NewGuid.ToString
        gf_ExecuteQuery(f_Db.Connection, "UPDATE event SET event_recurrence_id = '" & ls_Series & "' WHERE event_id = " & fp_Add("Weekly handover", "15-04-2027 09:00:00 AM", "15-04-2027 10:00:00 AM") & ";")
        Dim lo_Page As EventList = fp_Page(Of EventList)()
        Dim ls_Where As String = " WHERE event_id = " & li_Id & " OR event_recurrence_id = '" & ls_Series & "';"

        For Each ls_Creator In {"fff00001-0000-0000-0000-000000000000", CompanyDatabase.AdminID}
            gf_ExecuteQuery(f_Db.Connection, "UPDATE event SET created_by_id = '" & ls_Creator & "'" & ls_Where)
            CType(fp_Control(lo_Page, "hiddenEventID"), Web.UI.WebControls.HiddenField).Value = li_Id.ToString
            CType(fp_Control(lo_Page, "hiddenEventRecurrenceID"), Web.UI.WebControls.HiddenField).Value = ls_Series
            For Each ls_Button In {"cmdPnlDeleteCurrentEvent_Click", "cmdPnlDeletewholeSeries_Click"}
                Try
                    GetType(EventList).GetMethod(ls_Button, fc_Flags).Invoke(lo_Page, {Nothing, EventArgs.Empty})
                Catch ex As Reflection.TargetInvocationException When ex.InnerException.StackTrace.Contains("Page.get_Request") ' the list's refill after the delete
                End Try
            Next
            Assert.Equal(If(ls_Creator = CompanyDatabase.AdminID, "0", "2"), gf_ExecuteQueryScalar("SELECT COUNT(*) FROM event" & ls_Where, f_Db.Connection))
        Next
    End Sub

    ' The recurrence window's "The <First..Last> <day>" choices of a month, as its combos give them (First = 0 .. Last = 4).
    ' March 2027 begins on a Monday: its Tuesdays are the 2nd, 9th, 16th, 23rd and 30th; February's third Monday is the 15th.
    <Fact>
    Public Sub Recurrence_DayOfTheMonthChoices_AreTheDaysTheyName()
        Dim lo_Page As New Recurrence
        Dim lo_Monthly = GetType(Recurrence).GetMethod("RetrieveCalc_Monthly_Date", fc_Flags)
        Dim lo_Start = GetType(Recurrence).GetMethod("getStartDay", fc_Flags)

        Assert.Equal(#3/2/2027#, lo_Monthly.Invoke(lo_Page, New Object() {"2", #3/1/2027#, 0}))
        Assert.Equal(#3/30/2027#, lo_Monthly.Invoke(lo_Page, New Object() {"2", #3/1/2027#, 4}))
        Assert.Equal(15, lo_Start.Invoke(lo_Page, New Object() {Recurrence.Start.Third, Recurrence.Type.Monday, #2/1/2027#}))
        Assert.Equal(28, lo_Start.Invoke(lo_Page, New Object() {Recurrence.Start.Last, Recurrence.Type.Day, #2/1/2027#}))
    End Sub

End Class
