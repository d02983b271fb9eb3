' Reads and writes calendar event rows in the Event table and recurrence rows in Event_Recurrence
' through ADO.NET data adapters, whose command builders generate the INSERT, UPDATE and DELETE
' statements. Callers set the public properties and then call SaveRecord. SaveRecord checks
' whether the given id exists and routes to UpdateExistingEntry, UpdateEventDetails or
' InsertNewEntry, each of which copies the properties into a DataRow of _dt_Events and pushes it
' with _da_Events.Update. The constructor must run first, because it loads empty schemas so that
' NewRow has every column. Later loads replace the adapter but fill the same shared table, whose
' first row the update paths edit. Every database call goes through the SqlConnection kept in the
' web session under cnGlobal.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Web

Public Class clsEvents

    Private _ProjectID As Guid
    Private _Event_id As Integer
    Private _ol_client_id As Integer
    Private _Event_type_id As Guid
    Private _user_id As Guid
    Private _EventDescription, _EventType, _Event_Title As String
    Private _EventDate, _StartDate, _EndDate As Nullable(Of Date)
    ''' <summary>
    ''' Times are kept as text and parsed with IsDate and CDate only at save time, so they must be
    ''' in a time format the current culture accepts.
    ''' </summary>
    Private _EventStartTime, _EventEndTime As String
    Private _create_date As Nullable(Of Date)
    ''' <summary>
    ''' Written to the Duration column; UpdateExistingEntry copies it only when it is greater than
    ''' zero.
    ''' </summary>
    Private _EventHrs As Double
    ''' <summary>
    ''' Nullable so that UpdateExistingEntry can tell "not set", which leaves the column unchanged,
    ''' apart from an explicit False.
    ''' </summary>
    Private _EventAllDay As Nullable(Of Boolean)

    Private _ProjectNumber, _ProjectName As String
    ''' <summary>
    ''' _IsEventRepeating sends SaveRecord to UpdateEventDetails, and _IsUpdateWholeEventSeries
    ''' there chooses between editing the whole series and splitting off the current occurrence.
    ''' </summary>
    Private _IsEventRepeating, _IsUpdateWholeEventSeries As Boolean
    Private _flag_repeating_event As Integer
    Private _csi_id As Integer
    Private _all_day_event As Integer
    Private _name As String
    Private _flag_progress_done As Integer
    Private _comments As String
    Private _submital_id As Guid
    Private _task_id As Guid
    Private _duration As Double

    Private _clc_contact_name As String
    Private _clc_category As String
    Private _project_type_display As String
    Private _clc_eventstatus As String
    Private _clc_project_name_full As String
    Private _created_by_id As Guid
    Private _clc_project_id As Guid
    Private _clc_project_number As String
    Private _clc_project_name As String
    Private _clc_assigned_user As String
    Private _clc_assigned_contact As String
    Private _pref_milestone_id As Guid
    Private _sort_order As Double
    Private _submittal_id As Guid
    Private _rfi_id As Guid

    ''' <summary>
    ''' A plain Date whose default equals Nothing (Date.MinValue); MarkProgressDone treats both that
    ''' default and Date.MaxValue as "no date" and writes nothing.
    ''' </summary>
    Private _progress_done_date As Date
    Private _GUIDevent_id As Guid
    ''' <summary>
    ''' When True, UpdateExistingEntry writes Start_Datetime from EventDate alone, even if no start
    ''' time is set.
    ''' </summary>
    Private _update_Start_DateTime_Anyways As Boolean
    Private _clc_flag_outlook As Short

    Public Property clc_flag_outlook() As Short
        Get
            Return _clc_flag_outlook
        End Get
        Set(ByVal Value As Short)
            _clc_flag_outlook = Value
        End Set
    End Property

    ''' <summary>
    ''' Captured from the session at construction and used by every adapter and command of this
    ''' instance.
    ''' </summary>
    Private _Connection As SqlConnection = Nothing

    ''' <summary>
    ''' Public adapter set for the Event table; each Get_EventsTable_Schema call replaces the
    ''' adapter and command builder but keeps filling the same _dt_Events.
    ''' </summary>
    Public _da_Events As SqlDataAdapter = Nothing
    Public _ds_Events As DataSet = Nothing
    Public _dt_Events As DataTable = Nothing
    Public _cb_Events As SqlCommandBuilder = Nothing

    ''' <summary>
    ''' Private counterparts for Event_Recurrence, used only by InsertRecurrenceEntry.
    ''' </summary>
    Private _da_Recurrence As SqlDataAdapter = Nothing
    Private _ds_Recurrence As DataSet = Nothing
    Private _dt_Recurrence As DataTable = Nothing
    Private _cb_Recurrence As SqlCommandBuilder = Nothing

    Private Shared cnSrc As SqlConnection

    Private _modify_date As Nullable(Of DateTime)

    Public Sub New()
        _Connection = Connection()
        Me._Connection = _Connection
        _ds_Events = New DataSet()
        _dt_Events = New DataTable()
        ' WHERE 1=2 returns no rows but the full column schema, so NewRow carries every Event
        ' column and a command builder exists before the first insert.
        Get_EventsTable_Schema("SELECT * FROM Event WHERE 1=2")

        _ds_Recurrence = New DataSet()
        _dt_Recurrence = New DataTable()
        ' Same empty-schema load for the recurrence table, needed before InsertRecurrenceEntry can
        ' build a row.
        Get_RecurrenceTable_Schema("SELECT * FROM Event_Recurrence WHERE 1=2")
    End Sub

#Region "Get And set"

    Public Property ProjectID() As Guid
        Get
            Return _ProjectID
        End Get
        Set(ByVal Value As Guid)
            _ProjectID = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored in the user_ids column by InsertNewEntry.
    ''' </summary>
    Public Property userid() As Guid
        Get
            Return _user_id
        End Get
        Set(ByVal Value As Guid)
            _user_id = Value
        End Set
    End Property

    Public Property ProjectName() As String

        Get

            Return _ProjectName

        End Get

        Set(ByVal Value As String)

            _ProjectName = Value

        End Set

    End Property

    Public Property ProjectNumber() As String

        Get
            Return _ProjectNumber
        End Get
        Set(ByVal Value As String)
            _ProjectNumber = Value
        End Set

    End Property

    ''' <summary>
    ''' Copied into the Event_id column of new rows and used as the key by Delete_Event.
    ''' </summary>
    Public Property Event_id() As Integer
        Get
            Return _Event_id
        End Get
        Set(ByVal Value As Integer)
            _Event_id = Value
        End Set
    End Property

    Public Property ol_client_id() As Integer
        Get
            Return _ol_client_id
        End Get
        Set(ByVal Value As Integer)
            _ol_client_id = Value
        End Set
    End Property

    Public Property EventDescription() As String
        Get
            Return _EventDescription
        End Get
        Set(ByVal Value As String)
            _EventDescription = Value
        End Set
    End Property

    Public Property EventType() As String
        Get
            Return _EventType
        End Get
        Set(ByVal Value As String)
            _EventType = Value
        End Set
    End Property

    Public Property EventDate() As Nullable(Of Date)
        Get
            Return _EventDate
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _EventDate = Value
        End Set
    End Property

    Public Property StartDate() As Nullable(Of Date)
        Get
            Return _StartDate
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _StartDate = Value
        End Set
    End Property

    Public Property EndDate() As Nullable(Of Date)
        Get
            Return _EndDate
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _EndDate = Value
        End Set
    End Property

    Public Property EventStartTime() As String
        Get
            Return _EventStartTime
        End Get
        Set(ByVal Value As String)
            _EventStartTime = Value
        End Set
    End Property

    Public Property EventEndTime() As String
        Get
            Return _EventEndTime
        End Get
        Set(ByVal Value As String)
            _EventEndTime = Value
        End Set
    End Property

    Public Property EventHrs() As Double
        Get
            Return _EventHrs
        End Get
        Set(ByVal Value As Double)
            _EventHrs = Value
        End Set
    End Property

    Public Property EventAllDay() As Nullable(Of Boolean)
        Get
            Return _EventAllDay
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            _EventAllDay = Value
        End Set
    End Property

    Public Property IsEventRepeating() As Boolean
        Get
            Return _IsEventRepeating
        End Get
        Set(ByVal Value As Boolean)
            _IsEventRepeating = Value
        End Set
    End Property

    Public Property IsUpdateWholeEventSeries() As Boolean
        Get
            Return _IsUpdateWholeEventSeries
        End Get
        Set(ByVal Value As Boolean)
            _IsUpdateWholeEventSeries = Value
        End Set
    End Property

    Public Property Event_Type_ID() As Guid
        Get
            Return _Event_type_id
        End Get
        Set(ByVal Value As Guid)
            _Event_type_id = Value
        End Set
    End Property

    Public Property Event_Title() As String
        Get
            Return _Event_Title
        End Get
        Set(ByVal Value As String)
            _Event_Title = Value
        End Set
    End Property

    Public Property create_date() As Nullable(Of Date)
        Get
            Return _create_date
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _create_date = Value
        End Set
    End Property

    Public Property name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    Public Property duration() As Double
        Get
            Return _duration
        End Get
        Set(ByVal Value As Double)
            _duration = Value
        End Set
    End Property

    Public Property created_by_id() As Guid
        Get
            Return _created_by_id
        End Get
        Set(ByVal Value As Guid)
            _created_by_id = Value
        End Set
    End Property

    Public Property clc_project_name_full() As String
        Get
            Return _clc_project_name_full
        End Get
        Set(ByVal Value As String)
            _clc_project_name_full = Value
        End Set
    End Property
   
    Public Property clc_project_id() As Guid
        Get
            Return _clc_project_id
        End Get
        Set(ByVal Value As Guid)
            _clc_project_id = Value
        End Set
    End Property

    Public Property clc_eventstatus() As String
        Get
            Return _clc_eventstatus
        End Get
        Set(ByVal Value As String)
            _clc_eventstatus = Value
        End Set
    End Property

    Public Property clc_project_name() As String
        Get
            Return _clc_project_name
        End Get
        Set(ByVal Value As String)
            _clc_project_name = Value
        End Set
    End Property

    Public Property clc_contact_name() As String
        Get
            Return _clc_contact_name
        End Get
        Set(ByVal Value As String)
            _clc_contact_name = Value
        End Set
    End Property

    Public Property clc_category() As String
        Get
            Return _clc_category
        End Get
        Set(ByVal Value As String)
            _clc_category = Value
        End Set
    End Property

    Public Property project_type_display() As String
        Get
            Return _project_type_display
        End Get
        Set(ByVal Value As String)
            _project_type_display = Value
        End Set
    End Property

    Public Property clc_project_number() As String
        Get
            Return _clc_project_number
        End Get
        Set(ByVal Value As String)
            _clc_project_number = Value
        End Set
    End Property

    Public Property clc_assigned_user() As String
        Get
            Return _clc_assigned_user
        End Get
        Set(ByVal Value As String)
            _clc_assigned_user = Value
        End Set
    End Property
    Public Property clc_assigned_contact() As String
        Get
            Return _clc_assigned_contact
        End Get
        Set(ByVal Value As String)
            _clc_assigned_contact = Value
        End Set
    End Property

    Public Property pref_milestone_id() As Guid
        Get
            Return _pref_milestone_id
        End Get
        Set(ByVal Value As Guid)
            _pref_milestone_id = Value
        End Set
    End Property

    Public Property sort_order() As Double
        Get
            Return _sort_order
        End Get
        Set(ByVal Value As Double)
            _sort_order = Value
        End Set
    End Property
    Public Property modify_date() As Nullable(Of DateTime)
        Get
            Return _modify_date
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _modify_date = Value
        End Set
    End Property

    Public Property submittal_id() As Guid
        Get
            Return _submittal_id
        End Get
        Set(ByVal Value As Guid)
            _submittal_id = Value
        End Set
    End Property

    Public Property rfi_id() As Guid
        Get
            Return _rfi_id
        End Get
        Set(ByVal Value As Guid)
            _rfi_id = Value
        End Set
    End Property

    Public Property task_id() As Guid
        Get
            Return _task_id
        End Get
        Set(ByVal Value As Guid)
            _task_id = Value
        End Set
    End Property

    Public Property progress_done_date() As DateTime
        Get
            Return _progress_done_date
        End Get
        Set(ByVal value As DateTime)
            _progress_done_date = value
        End Set
    End Property

    Public Property flag_progress_done() As Integer
        Get
            Return _flag_progress_done
        End Get
        Set(ByVal value As Integer)
            _flag_progress_done = value
        End Set
    End Property

    Public Property GUIDevent_id() As Guid
        Get
            Return _GUIDevent_id
        End Get
        Set(ByVal value As Guid)
            _GUIDevent_id = value
        End Set
    End Property

    ''' <summary>
    ''' Set by callers that want Start_Datetime replaced by the bare EventDate during an update.
    ''' </summary>
    Public Property update_Start_DateTime_Anyways() As Boolean
        Get
            Return _update_Start_DateTime_Anyways
        End Get
        Set(ByVal value As Boolean)
            _update_Start_DateTime_Anyways = value
        End Set
    End Property

#End Region

#Region "Properties"

    ''' <summary>
    ''' Points _da_Events at the given SELECT and loads its rows, so that later Update calls write
    ''' back to the same table.
    ''' </summary>
    Public Sub Get_EventsTable_Schema(ByVal sql As String)

        _da_Events = New SqlDataAdapter(sql, _Connection)

        ' Fill appends to _dt_Events instead of clearing it, and opens and closes the connection
        ' itself if it is closed.
        _da_Events.Fill(_dt_Events)

        ' The builder derives the write statements from the SELECT; updates and deletes need the
        ' SELECT to return the table's primary key.
        _cb_Events = New SqlCommandBuilder(_da_Events)

    End Sub

    ''' <summary>
    ''' Loads one event by id and writes the progress-done date back, only when a real date has been
    ''' set.
    ''' </summary>
    Public Sub MarkProgressDone(ByVal pEveId As String)

        If _progress_done_date <> Nothing And _progress_done_date <> Date.MaxValue Then

            ' Doubling single quotes keeps the id inside the SQL string literal.
            Dim lsSql As String = "Select * From [event] Where event_id = '" & Replace(pEveId, "'", "''") & "'"

            Get_EventsTable_Schema(lsSql)

            ' Edits the first row of _dt_Events, which after the constructor's empty load is the
            ' row just fetched.
            Dim ldr As DataRow = _dt_Events.Rows(0)
            ldr.BeginEdit()
            ldr("progress_done_date") = _progress_done_date
            ldr.EndEdit()

            ' Update sends only rows whose RowState changed, here the single modified row.
            _da_Events.Update(_dt_Events)
        End If

    End Sub

    ''' <summary>
    ''' Parameterized version of the load, used by SaveRecord before an update.
    ''' </summary>
    Private Sub Get_EventsTable_Schema_ById(ByVal pEventID As Object)

        _da_Events = New SqlDataAdapter("SELECT * FROM Event where Event_id = @Event_id;", _Connection)
        _da_Events.SelectCommand.Parameters.AddWithValue("@Event_id", pEventID)

        _da_Events.Fill(_dt_Events)

        _cb_Events = New SqlCommandBuilder(_da_Events)

    End Sub

    Private Sub Get_RecurrenceTable_Schema(ByVal sql As String)

        _da_Recurrence = New SqlDataAdapter(sql, _Connection)

        _da_Recurrence.Fill(_dt_Recurrence)

        _cb_Recurrence = New SqlCommandBuilder(_da_Recurrence)
        ' OverwriteChanges makes the generated UPDATE and DELETE match on the key only, so the
        ' last writer replaces whatever the database holds.
        _cb_Recurrence.ConflictOption = ConflictOption.OverwriteChanges

    End Sub

    ''' <summary>
    ''' Returns True when the insert or update succeeded. The default empty id always leads to an
    ''' insert.
    ''' </summary>
    Public Function SaveRecord(Optional ByVal pExistingEventID As Object = "", Optional ByVal pSelectedDate As String = "") As Boolean

        ' Appending "" turns Nothing into "", so Nothing, an empty string and an id that is not
        ' found all fall through to the insert branch.
        If (pExistingEventID & "" <> "") AndAlso CheckExisting(pExistingEventID) Then

            ' Brings the stored row into _dt_Events so that the update methods can edit it at
            ' index 0.
            Get_EventsTable_Schema_ById(pExistingEventID)

            If _IsEventRepeating = True Then

                ' The repeating path reports True whatever UpdateEventDetails does.
                UpdateEventDetails(pExistingEventID, pSelectedDate)

                Return True

            Else

                If UpdateExistingEntry(pExistingEventID) = True Then

                    Return True

                Else

                    Return False

                End If

            End If

        Else

            Dim liresult As Short = 0

            ' The 1111 flag tells InsertNewEntry to derive flag_repeating_event from
            ' IsEventRepeating, and liresult = 0 means no event id is written back.
            If InsertNewEntry(String.Empty, Nothing, Nothing, Nothing, Nothing, Nothing, 1111, "1111", liresult) Then

                Return True

            Else

                Return False

            End If

        End If

    End Function

    ''' <summary>
    ''' Returns the event_id for a task as text, or an empty string when the query throws.
    ''' </summary>
    Public Function GetEventIdFromTaskId(ByVal pTaskId As String) As Object

        Dim lsSql As String = "SELECT event_id From [event] WHERE task_id = '" & Replace(pTaskId, "'", "''") & "'"

        Try

            Dim lsResult As String = gf_ExecuteQueryScalar(lsSql, HttpContext.Current.Session("cnGlobal"))

            Return lsResult

        Catch ex As Exception

            Return String.Empty

        End Try

    End Function

    ''' <summary>
    ''' Builds one new Event row from the properties and inserts it. The optional p... arguments
    ''' fill start, end and time columns only when the matching property is empty. Returns False on
    ''' any exception.
    ''' </summary>
    Public Function InsertNewEntry(ByVal pGUID As String, Optional ByVal pModifiedEvent_date As String = Nothing, Optional ByVal pModifiedStart_Datetime As String = Nothing, Optional ByVal pModifiedEnd_Datetime As String = Nothing, Optional ByVal pModifiedStart_time As String = Nothing, Optional ByVal pModifiedEnd_time As String = Nothing, Optional ByVal pModifiedFlag_repeating_event As Short = 1111, Optional ByRef pReturnedSavedGuid As Object = "1111", Optional ByRef NewEventID As Short = 0) As Boolean

        Dim dr As DataRow = _dt_Events.NewRow()

        Try

            ' The key comes from the Event_id property; nothing here generates one.
            dr("Event_id") = Event_id

            ' NewEventID works as a request flag: a nonzero value on entry means "hand back the
            ' id", and it then receives Event_id narrowed to Short.
            If NewEventID <> 0 Then

                NewEventID = dr("Event_id")

            End If

            dr("ol_client_id") = ol_client_id

            dr("user_ids") = userid

            dr("Project_id") = _ProjectID

            dr("name") = Event_Title

            dr("Event_Type") = EventType
            ' Start_Datetime is taken in priority order: EventDate plus start time, then
            ' pModifiedStart_Datetime plus start time, else NULL.
            If Not (EventDate Is Nothing) Then
                ' Short date of EventDate, a space, then the short time; an unparseable start time
                ' leaves just the date and a trailing space.
                dr("Start_Datetime") = CDate(EventDate).ToShortDateString _
& " " & If(Not IsDate(EventStartTime), "", CDate(EventStartTime).ToShortTimeString)
            ElseIf Not (pModifiedStart_Datetime Is Nothing) Then
                dr("Start_Datetime") = pModifiedStart_Datetime & " " & If(Not IsDate(EventStartTime), "", CDate(EventStartTime).ToShortTimeString)
            Else
                dr("Start_Datetime") = DBNull.Value
            End If
            If Not (EventDate Is Nothing) Then
                ' An end time earlier than the start time marks an event that ends on a later day.
                If Not (EventStartTime Is Nothing) AndAlso Not (EventEndTime Is Nothing) AndAlso CDate(EventStartTime) > CDate(EventEndTime) Then
                    Dim dif As Integer = CDate(EventStartTime).Hour - CDate(EventEndTime).Hour

                    ' Example: start 10:00 PM and end 2:00 AM gives 22 - 2 = 20, and Fix(20 / 24)
                    ' = 0, so the end is one day after EventDate at 2:00 AM. Hour differences
                    ' never reach 24, so such events always end on the following day.
                    dif = Fix(dif / 24)
                    dr("end_Datetime") = DateAdd(DateInterval.Day, dif + 1, CDate(EventDate)) & " " & EventEndTime
                Else
                    dr("End_Datetime") = CDate(EventDate).ToShortDateString _
 & " " & If(Not IsDate(EventEndTime), "", CDate(EventEndTime).ToShortTimeString)
                End If
            ElseIf Not (pModifiedEnd_Datetime Is Nothing) Then
                dr("End_Datetime") = pModifiedEnd_Datetime & " " & If(Not IsDate(EventEndTime), "", CDate(EventEndTime).ToShortTimeString)
            Else

                dr("End_Datetime") = DBNull.Value
            End If
            ' event_date receives the same value as Start_Datetime, including NULL.
            dr("event_date") = dr("Start_Datetime")

            ' Concatenating with "" turns Nothing into "", so Trim cannot throw on an unset time.
            If String.Concat(EventStartTime, "").Trim <> "" Then

                dr("Start_time") = _EventStartTime

            Else

                If Not pModifiedStart_time Is Nothing Then

                    dr("Start_time") = pModifiedStart_time

                Else

                    dr("Start_time") = DBNull.Value

                End If

            End If

            If String.Concat(EventEndTime, "").Trim <> "" Then

                dr("End_time") = _EventEndTime

            Else

                If Not pModifiedEnd_time Is Nothing Then

                    dr("End_time") = pModifiedEnd_time

                Else

                    dr("End_time") = DBNull.Value

                End If

            End If

            ' With the 1111 sentinel, CInt(True) is -1 in VB, so a repeating event stores -1 and a
            ' non-repeating one 0; any other passed value, such as 0 from UpdateEventDetails, is
            ' stored as given.
            dr("flag_repeating_event") = IIf(pModifiedFlag_repeating_event = 1111, CInt(IsEventRepeating), pModifiedFlag_repeating_event)


            dr("Duration") = _EventHrs
            dr("created_by_id") = created_by_id

            dr("clc_Project_Name") = ProjectName

            dr("clc_Project_Number") = ProjectNumber

            ' Comparing a Nullable(Of Boolean) with True yields Nothing when no value is set,
            ' which If treats as False, so unset stores 0.
            dr("flag_all_day_event") = If(EventAllDay = True, 1, 0)

            If EventAllDay.HasValue Then
                ' Math.Abs turns CInt(True) = -1 into 1.
                dr("all_day_event") = Math.Abs(CInt(EventAllDay))
            Else
                dr("all_day_event") = 0
            End If

            dr("event_type_id") = Event_Type_ID
            dr("description") = EventDescription

            dr("flag_progress_done") = flag_progress_done

            dr("task_id") = task_id

            ' A missing create_date becomes DBNull instead of Nothing, which a DataRow column
            ' would not accept.
            dr("create_date") = If(create_date Is Nothing, DBNull.Value, create_date)
            

            dr("clc_assigned_user") = clc_assigned_user
            dr("clc_assigned_contact") = clc_assigned_contact
            dr("clc_eventstatus") = clc_eventstatus
            dr("pref_milestone_id") = pref_milestone_id
            dr("submittal_id") = submittal_id
            dr("rfi_id") = rfi_id
            ' Left unassigned when unset, so the column keeps its default.
            If Not IsNothing(modify_date) Then
                dr("modify_date") = modify_date
            End If
            dr("clc_flag_outlook") = _clc_flag_outlook
            dr("GUIDevent_id") = _GUIDevent_id
            ' The row must be added to the table before Update, which inserts rows in the Added
            ' state.
            _dt_Events.Rows.Add(dr)
            _da_Events.Update(_dt_Events)

            Return True

        Catch ex As Exception
            Return False
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Creates one Event_Recurrence row with a fresh key and returns the key through
    ''' pRecurrence_Id. When pSaveOnlyIfChanged holds an existing recurrence id, it first compares
    ''' the new row with that one and may skip the insert, reporting the outcome back through
    ''' pSaveOnlyIfChanged.
    ''' </summary>
    Public Function InsertRecurrenceEntry(ByVal pPattern As String, ByVal pFrequency As String, ByVal pPatternType As String, ByVal pDays_of_week As String, ByVal pQualifier As String, ByVal pStart_datetime As String, ByVal pStop_datetime As String, ByVal pRangeType As String, ByVal pNumber_of_occurrences As String, ByVal pOccurrence_end_by As String, ByRef pRecurrence_Id As String, Optional ByVal pstart_time As String = "12:00 AM", Optional ByVal pend_time As String = "12:00 AM", Optional ByVal pDayofMonth As String = "", Optional ByVal pMonthofYear As String = "", Optional ByRef pSaveOnlyIfChanged As String = "") As Boolean

        Dim drRecurrence As DataRow = _dt_Recurrence.NewRow()

        Try

            ' A new key is made on every call, even when the row is only being compared with an
            ' existing one.
            drRecurrence("Event_recurrence_id") = Guid.NewGuid()

            drRecurrence("pattern") = pPattern
            drRecurrence("frequency") = pFrequency
            drRecurrence("pattern_type") = pPatternType
            drRecurrence("days_of_week") = pDays_of_week
            drRecurrence("qualifier") = pQualifier
            drRecurrence("start_datetime") = pStart_datetime
            drRecurrence("stop_datetime") = pStop_datetime
            drRecurrence("range_type") = pRangeType
            drRecurrence("number_of_occurrences") = pNumber_of_occurrences
            drRecurrence("occurrence_end_by") = pOccurrence_end_by

            ' DayofMonth and MonthofYear stay NULL unless a value is passed.
            If pDayofMonth <> "" Then

                drRecurrence("DayofMonth") = pDayofMonth

            End If

            If pMonthofYear <> "" Then

                drRecurrence("MonthofYear") = pMonthofYear

            End If

            '.chk - Comparing table - ultimately checks if recurrence exists
            If pSaveOnlyIfChanged <> "" Then
                Dim lsSql As String = ""
                ' Reads the existing recurrence that the new values are compared against.
                Dim ldtRecurrence As DataTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), "SELECT * FROM [event_recurrence] WHERE [event_recurrence_id] = '" & Replace(pSaveOnlyIfChanged, "'", "''") & "';")

                ' If the existing id is not found, the comparison is skipped and the new row is
                ' inserted, with pSaveOnlyIfChanged left unchanged.
                If ldtRecurrence IsNot Nothing AndAlso ldtRecurrence.Rows.Count > 0 Then

                    Dim vbIsRowSame As Boolean = True

                    ' Starts at column 1 to skip column 0, which holds the freshly generated key.
                    ' Columns are matched by position and compared as text, with DBNull becoming
                    ' "".
                    For c = 1 To drRecurrence.Table.Columns.Count - 1

                        If drRecurrence.Item(c) & "" <> ldtRecurrence.Rows(0).Item(c) & "" Then

                            vbIsRowSame = False

                            Exit For

                        End If

                    Next

                    If vbIsRowSame = False Then

                        ' Counts events in this series that have an Outlook sync id, joining
                        ' user_sync_event to event.
                        lsSql = "SELECT COUNT(*) FROM user_sync_event INNER JOIN event ON user_sync_event.event_id = event.event_id"
                        lsSql = lsSql & " WHERE event.event_recurrence_id = '" & Replace(pSaveOnlyIfChanged, "'", "''") & "' AND sync_id_outlook IS NOT NULL"

                        Dim lsResult As String = gf_ExecuteQueryScalar(lsSql, HttpContext.Current.Session("cnGlobal"))

                        If lsResult <> "" And lsResult <> "0" Then

                            ' "Ask" tells the caller that synced events exist, so nothing is
                            ' inserted until the caller decides.
                            pSaveOnlyIfChanged = "Ask"

                            Return False

                        Else

                            ' Changed and not synced: the flag is cleared and execution continues
                            ' to the insert.
                            pSaveOnlyIfChanged = ""

                        End If
                        '.chk - to avoid inserting Null recurrences
                    Else

                        ' Identical values: the flag is cleared and False returned with no insert,
                        ' and pRecurrence_Id is not touched.
                        pSaveOnlyIfChanged = ""

                        Return False

                    End If

                End If

            End If

            ' The out id is set only on the path that actually inserts.
            pRecurrence_Id = drRecurrence("Event_recurrence_id").ToString

            _dt_Recurrence.Rows.Add(drRecurrence)

            _da_Recurrence.Update(_dt_Recurrence)

            Return True

        Catch ex As Exception

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Links an event to a recurrence, then inserts pNo_of_occurrences copies of it, each shifted
    ''' by pDaillyDayFrequency days from the previous one.
    ''' </summary>
    Public Sub GenerateEventOcurrences2(ByVal pEvent_id As Integer, ByVal ls_Recurrence_Id As String, ByVal pNo_of_occurrences As Integer, ByVal pDaillyDayFrequency As Integer, ByVal pRangeType As Integer, ByVal pEvent_StarDateTime As String, ByVal pEvent_EndDateTime As String)

        ' This local hides the _Connection field; both come from the same session entry.
        Dim _Connection As SqlConnection = Connection()

        ' The recurrence id is wrapped in braces, a GUID literal form SQL Server accepts.
        gf_ExecuteQuery(_Connection, "update event set event_recurrence_id='{" & Replace(ls_Recurrence_Id, "'", "''") & "}' where event_id=" & pEvent_id & "")

        Dim ls_EventSql = "SELECT * FROM Event WHERE event_id=" & pEvent_id & ""
        ' Loads the event that serves as the template for every copy.
        Get_EventsTable_Schema(ls_EventSql)

        Dim ldRow As DataRow

        Dim lNoOfoccurreces As Integer = 0
        Dim lsStartDateTime As String = ""

        Select Case pRangeType

            Case 1 'forever

            Case 2 ' Number of occurances
                lNoOfoccurreces = pNo_of_occurrences

            Case 3
                lNoOfoccurreces = (CDate(pEvent_EndDateTime) - CDate(pEvent_StarDateTime)).Days / pDaillyDayFrequency
        End Select

        ' The loop count comes from pNo_of_occurrences; zero or a negative value adds no rows.
        For i As Integer = 0 To pNo_of_occurrences - 1

            ldRow = _dt_Events.NewRow()
            ' Copies every column value of the first row of _dt_Events into the new row.
            ldRow.ItemArray = _dt_Events.Rows(0).ItemArray

            ' Seeds the running start from the template's start_datetime on the first pass only.
            If lsStartDateTime = "" Then

                lsStartDateTime = ldRow("start_datetime")

            End If

            ' Example: template start at 9:00 on day D, frequency 2 and 3 occurrences give copies
            ' on D+2, D+4 and D+6 at 9:00; end_datetime gets the same value as start_datetime.
            ldRow("start_datetime") = CDate(lsStartDateTime).AddDays(pDaillyDayFrequency)
            ldRow("end_datetime") = CDate(lsStartDateTime).AddDays(pDaillyDayFrequency)
            ldRow("event_recurrence_id") = Guid.Parse(ls_Recurrence_Id)

            _dt_Events.Rows.Add(ldRow)

            ' The running start is kept as text, so each step converts through the current
            ' culture's date format.
            lsStartDateTime = CDate(lsStartDateTime).AddDays(pDaillyDayFrequency).ToString()

        Next
        ' A single Update inserts all the added copies.
        _da_Events.Update(_dt_Events)

    End Sub
    ''' <summary>
    ''' Copies each set property onto the row loaded at index 0 and saves it, leaving columns of
    ''' unset reference or nullable properties unchanged. The pGuid argument is not read.
    ''' </summary>
    Public Function UpdateExistingEntry( _
   ByVal pGuid As String _
   ) As Boolean

        ' Outside the Try, so an empty _dt_Events throws to the caller instead of returning False.
        Dim dr As DataRow = _dt_Events.Rows(0)


        Try

            ' IsNothing on a value type such as Guid, Integer, Double or Short is always False, so
            ' Project_id, event_type_id, flag_progress_done and clc_flag_outlook are always
            ' written, Guid.Empty included.
            If Not IsNothing(_ProjectID) Then

                dr("Project_id") = _ProjectID

            End If


            If Not IsNothing(Event_Title) Then

                dr("name") = Event_Title

            End If

            If Not IsNothing(EventDescription) Then

                dr("description") = EventDescription

            End If

            If Not IsNothing(EventType) Then

                dr("Event_Type") = EventType

            End If

            If Not IsNothing(Event_Type_ID) Then

                dr("event_type_id") = Event_Type_ID

            End If

            ' For Nullable(Of Date), IsNothing is True when no value is set, so event_date is
            ' skipped.
            If Not IsNothing(EventDate) Then

                dr("event_date") = EventDate

            End If

            ' And binds tighter than Or: the block runs when both EventDate and EventStartTime are
            ' set, or when update_Start_DateTime_Anyways is True.
            If Not IsNothing(EventDate) AndAlso Not IsNothing(EventStartTime) _
            OrElse update_Start_DateTime_Anyways Then

                Try

                    ' IIf evaluates both branches, so the concatenation is built even when only
                    ' EventDate is used.
                    dr("Start_Datetime") = IIf(update_Start_DateTime_Anyways, _
    EventDate, _
    EventDate & " " & EventStartTime)

                Catch ex As Exception

                End Try

            End If

            If Not IsNothing(EventDate) AndAlso Not IsNothing(EventEndTime) Then
                ' A conversion error in the end-time logic is swallowed, so the remaining columns
                ' are still updated.
                Try
                    ' Same next-day rule as in InsertNewEntry: an end time earlier than the start
                    ' puts the end on the following day.
                    If Not (EventStartTime Is Nothing) AndAlso Not (EventEndTime Is Nothing) AndAlso CDate(EventStartTime) > CDate(EventEndTime) Then
                        Dim dif As Integer = CDate(EventStartTime).Hour - CDate(EventEndTime).Hour

                        dif = Fix(dif / 24)
                        dr("end_Datetime") = DateAdd(DateInterval.Day, dif + 1, CDate(EventDate)) & " " & EventEndTime
                    Else
                        dr("end_Datetime") = EventDate & " " & EventEndTime
                    End If
                Catch ex As Exception
                End Try
            End If

            If Not IsNothing(EventStartTime) Then

                dr("Start_time") = _EventStartTime

            End If

            If Not IsNothing(EventEndTime) Then

                dr("End_time") = _EventEndTime

            End If

            If Not IsNothing(ProjectName) Then

                dr("clc_Project_Name") = ProjectName

            End If

            If Not IsNothing(ProjectNumber) Then

                dr("clc_Project_Number") = ProjectNumber

            End If

            If Not IsNothing(EventHrs) AndAlso EventHrs > 0 Then

                dr("Duration") = EventHrs

            End If

            ' The date is passed through AOCulture.gf_ConvertToSystemDate before it is stored.
            If Not (IsNothing(create_date)) AndAlso create_date <> CDate("#12:00:00 AM#") Then

                dr("create_date") = AOCulture.gf_ConvertToSystemDate(create_date)

            End If

            If Not IsNothing(clc_assigned_user) Then

                dr("clc_assigned_user") = clc_assigned_user

            End If

            If Not IsNothing(clc_assigned_contact) Then

                dr("clc_assigned_contact") = clc_assigned_contact

            End If

            If Not IsNothing(clc_eventstatus) Then

                dr("clc_eventstatus") = clc_eventstatus

            End If

            If Not IsNothing(EventAllDay) Then

                dr("flag_all_day_event") = If(EventAllDay = True, 1, 0)

            End If

            If Not (IsNothing(flag_progress_done)) Then

                dr("flag_progress_done") = _flag_progress_done

            End If

            If Not IsNothing(_clc_flag_outlook) Then

                dr("clc_flag_outlook") = _clc_flag_outlook

            End If

            If Not IsNothing(modify_date) Then

                dr("modify_date") = modify_date

            End If

            ' Only the changed row is sent, and a row left unchanged produces no SQL.
            _da_Events.Update(_dt_Events)


            Return True

        Catch ex As Exception

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Deletes an event's attendee rows, the event row and its sync rows, returning False if any
    ''' statement throws.
    ''' </summary>
    Public Function DeleteEntry( _
        ByVal pToDoID As Object _
        ) As Boolean

        Dim lSqlcmd As SqlCommand = Nothing
        Try

            ' ExecuteNonQuery needs an open connection and nothing here opens it, so the session
            ' connection must already be open; otherwise the call throws and False is returned.
            lSqlcmd = New SqlCommand("DELETE FROM Event_Attendee WHERE Event_id=@Event_id", _Connection)
            ' The single parameter stays on the command and is reused by the two later statements.
            lSqlcmd.Parameters.AddWithValue("@Event_id", pToDoID.ToString())
            lSqlcmd.ExecuteNonQuery()

            ' Runs after the attendee delete. Statements that already ran stay applied if a later
            ' one fails.
            lSqlcmd.CommandText = "DELETE FROM Event WHERE Event_id=@Event_id"
            lSqlcmd.ExecuteNonQuery()

            lSqlcmd.CommandText = "DELETE FROM user_sync_event WHERE Event_id=@Event_id"
            lSqlcmd.ExecuteNonQuery()

            Return True

        Catch ex As Exception

            Return False

        End Try

    End Function

    Public Sub Delete_Event()

        ' The success result of DeleteEntry is not passed on.
        DeleteEntry(Event_id)

    End Sub

    ''' <summary>
    ''' Returns True only when a row with the id exists; a failing query also returns False.
    ''' </summary>
    Public Function CheckExisting(ByVal pToDoID As Object) As Boolean

        Dim lsqlDa As SqlDataAdapter = Nothing

        lsqlDa = New SqlDataAdapter("SELECT * FROM Event WHERE Event_id= @Event_id", _Connection)
        lsqlDa.SelectCommand.Parameters.AddWithValue("@Event_id", pToDoID)

        Dim ldt As New DataTable

        Try
            lsqlDa.Fill(ldt)

            If ldt.Rows.Count <= 0 Then

                ldt = Nothing
                Return False

            Else

                ldt = Nothing
                Return True

            End If

        Catch ex As Exception

            Return False

        End Try

    End Function

    ''' <summary>
    ''' For a repeating event, either updates the loaded row in place (whole series) or replaces the
    ''' current occurrence with a standalone non-repeating event.
    ''' </summary>
    Private Sub UpdateEventDetails(Optional ByVal pExistingEventID As Object = "", Optional ByVal pSelectedDate As String = "")

        If _IsEventRepeating Then

            Dim vMode As Short

            If _IsUpdateWholeEventSeries Then

                vMode = _EnumEditMode.All

            Else

                vMode = _EnumEditMode.Current

            End If

            If vMode = _EnumEditMode.All Then

                '' alter all previous days with new start and end date

                UpdateExistingEntry(pExistingEventID)

            ElseIf vMode = _EnumEditMode.Current Then

                Dim lsSql As String

                ' Nonzero so that InsertNewEntry writes the new Event_id back into it.
                Dim piNewEventID As Short = 1

                ' The recurrence is removed first, because the join needs the event row to still
                ' exist to find it.
                lsSql = "Delete event_recurrence " & _
                         "From event E INNER JOIN event_recurrence ER ON E.event_recurrence_id = ER.event_recurrence_id " & _
                         "where E.event_id=@Event_id"

                ' Using disposes only the command; the session connection stays open for the
                ' following statements.
                Using lDelCmd As New SqlCommand(lsSql, Connection())
                    lDelCmd.Parameters.AddWithValue("@Event_id", pExistingEventID)
                    lDelCmd.ExecuteNonQuery()
                End Using


                lsSql = "Delete From event Where event_id=@Event_id"

                Using lDelCmd As New SqlCommand(lsSql, Connection())
                    lDelCmd.Parameters.AddWithValue("@Event_id", pExistingEventID)
                    lDelCmd.ExecuteNonQuery()
                End Using
                ' Flag 0 stores the new event as non-repeating. pSelectedDate supplies the dates
                ' only when EventDate is not set, and the key comes from the Event_id property.
                Call InsertNewEntry(String.Empty, pSelectedDate, pSelectedDate, pSelectedDate, Nothing, Nothing, 0, "1111", piNewEventID)

                lsSql = "UPDATE user_sync_event SET event_id = '" & piNewEventID & "' WHERE event_id = " & pExistingEventID & ""


            End If

        End If

    End Sub

#End Region

    ''' <summary>
    ''' Shared, so any caller on the same request reads the session's connection; the stored object
    ''' is converted to SqlConnection implicitly.
    ''' </summary>
    Public Shared Function Connection() As SqlConnection

        Return HttpContext.Current.Session.Item("cnGlobal")

    End Function

    Public Shared Sub CloseConnection(Optional pcnSrc As SqlConnection = Nothing)

    End Sub

    ''' <summary>
    ''' Converts the value with CDate under the current culture and returns the input unchanged if
    ''' it cannot be converted.
    ''' </summary>
    Public Function CCDatedd(ByVal ndate As Object) As Object

        Try

            Dim ci As New CultureInfo("en-US", True)

            Return CDate(ndate)

        Catch ex As Exception

            Return ndate
        End Try

    End Function

End Class
