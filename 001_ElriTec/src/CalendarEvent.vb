' A plain data holder for one calendar event. Each public property reads and writes its own
' private backing field with no checks or conversions, so whatever a caller assigns comes back
' unchanged. The identifiers come in mixed types: id and ol_client_id are Integer, rfi_id is a
' Guid, and the project, event type, user and creator ids are String. start and end are DateTime
' values and Duration is a Double. Nothing here ties Duration to the gap between start and end, so
' code that sets one must keep the other consistent.
Option Strict On

Imports Microsoft.VisualBasic

Public Class CalendarEvent

    ''' <summary>
    ''' The empty constructor leaves every field at its language default: Nothing for the strings, 0
    ''' for the Integer and Double fields, and DateTime.MinValue for start and end.
    ''' </summary>
    Public Sub New()

    End Sub

    Private m_id As Integer
    Public Property id() As Integer
        Get
            Return m_id
        End Get
        Set(value As Integer)
            m_id = value
        End Set
    End Property

    Private m_ol_client_id As Integer
    Public Property ol_client_id() As Integer
        Get
            Return m_ol_client_id
        End Get
        Set(value As Integer)
            m_ol_client_id = value
        End Set
    End Property
    Private m_title As String
    Public Property title() As String
        Get
            Return m_title
        End Get
        Set(value As String)
            m_title = value
        End Set
    End Property

    Private m_description As String
    Public Property description() As String
        Get
            Return m_description
        End Get
        Set(value As String)
            m_description = value
        End Set
    End Property

    Private m_start As DateTime
    Public Property start() As DateTime
        Get
            Return m_start
        End Get
        Set(value As DateTime)
            m_start = value
        End Set
    End Property

    Private m_end As DateTime
    ''' <summary>
    ''' The name is bracketed because End is a reserved word in Visual Basic. Callers inside VB code
    ''' must write it as .[end] or reach it through member access.
    ''' </summary>
    Public Property [end]() As DateTime
        Get
            Return m_end
        End Get
        Set(value As DateTime)
            m_end = value
        End Set
    End Property
    Private m_project_id As String
    Public Property project_id() As String
        Get
            Return m_project_id
        End Get
        Set(value As String)
            m_project_id = value
        End Set
    End Property

    Private m_project_no As String
    Public Property project_No() As String
        Get
            Return m_project_no
        End Get
        Set(value As String)
            m_project_no = value
        End Set
    End Property

    Private m_project_Name As String
    Public Property project_Name() As String
        Get
            Return m_project_Name
        End Get
        Set(value As String)
            m_project_Name = value
        End Set
    End Property

    Private m_event_type_id As String
    Public Property event_type_id() As String
        Get
            Return m_event_type_id
        End Get
        Set(value As String)
            m_event_type_id = value
        End Set
    End Property
    Private m_event_type As String
    Public Property event_type() As String
        Get
            Return m_event_type
        End Get
        Set(value As String)
            m_event_type = value
        End Set
    End Property
    Private m_chk_type As String
    ''' <summary>
    ''' The public name differs from its backing field m_chk_type, so a search for the property name
    ''' will not find the field. The value is kept as free text, and no format is enforced.
    ''' </summary>
    Public Property alldayflag_chktype() As String
        Get
            Return m_chk_type
        End Get
        Set(value As String)
            m_chk_type = value
        End Set
    End Property
    Private m_Duration As Double
    Public Property Duration() As Double
        Get
            Return m_Duration
        End Get
        Set(value As Double)
            m_Duration = value
        End Set
    End Property

    Private m_user_id As String
    Public Property user_id() As String
        Get
            Return m_user_id
        End Get
        Set(value As String)
            m_user_id = value
        End Set
    End Property
    Private m_flag_repeating_event As String
    ''' <summary>
    ''' This flag is held as a String rather than a Boolean, so callers must agree on the text they
    ''' store and compare.
    ''' </summary>
    Public Property flag_repeating_event() As String
        Get
            Return m_flag_repeating_event
        End Get
        Set(value As String)
            m_flag_repeating_event = value
        End Set
    End Property
    Private m_rfi_id As Guid
    ''' <summary>
    ''' Guid is a value type, so unlike the string ids this property can never be Nothing.
    ''' </summary>
    Public Property rfi_id() As Guid
        Get
            Return m_rfi_id
        End Get
        Set(value As Guid)
            m_rfi_id = value
        End Set
    End Property
    Private m_created_by_id As String
    Public Property created_by_id() As String
        Get
            Return m_created_by_id
        End Get
        Set(value As String)
            m_created_by_id = value
        End Set
    End Property

    Private m_event_attendees As String
    ''' <summary>
    ''' All attendees are held in one string. This class does no splitting or parsing.
    ''' </summary>
    Public Property event_attendees() As String
        Get
            Return m_event_attendees
        End Get
        Set(value As String)
            m_event_attendees = value
        End Set
    End Property
End Class
