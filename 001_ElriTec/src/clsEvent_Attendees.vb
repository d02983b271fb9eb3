Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Web



''' <summary>
''' Adds a project contact or a team member as an attendee of one event, and skips the insert when
''' that person is already an attendee. The adapter, table and command builder are built once per
''' instance and reused by every insert.
''' </summary>
Public Class clsEvent_Attendees

    Private _da_AssignProjectConatctsAsEventAttendee As SqlDataAdapter = Nothing
    Private _dt_AssignProjectConatctsAsEventAttendee As DataTable = Nothing
    Private _cb_AssignProjectConatctsAsEventAttendee As SqlCommandBuilder = Nothing
    Private _Connection As SqlConnection = Nothing

    '2016-05-10 - initialise all private variable
    Sub New()
        _Connection = clsEvents.Connection()
        'initilise a global variable in this class
        _Connection = _Connection
        'build datatable structure.
        _dt_AssignProjectConatctsAsEventAttendee = New DataTable
        ' WHERE 1=2 matches no rows, so Fill loads only the Event_Attendee columns, and NewRow
        ' gets the right structure without reading data.
        Get_EventAttendeeTable_Schema("SELECT * FROM Event_Attendee WHERE 1=2")
    End Sub

#Region "properties"

    Private Shared cnSrc As SqlConnection
    Dim _Event_id_Attendee As Integer
    Dim _Event_User_id_Attendee As String
    Dim _contact_id_Attendee As String
    Dim _description_Attendee As String
    Dim _clc_user_name_Attendee As String
    Dim _ol_client_id_Attendee As String
    Dim _clc_event_conflict_Attendee As String


    Public Property Event_id_Attendee As Integer
        Get
            Return _Event_id_Attendee
        End Get
        Set(value As Integer)
            _Event_id_Attendee = value
        End Set
    End Property

    Public Property user_id_Attendee As String
        Get
            Return _Event_User_id_Attendee
        End Get
        Set(value As String)
            _Event_User_id_Attendee = value
        End Set
    End Property

    Public Property contact_id_Attendee As String
        Get
            Return _contact_id_Attendee
        End Get
        Set(value As String)
            _contact_id_Attendee = value
        End Set
    End Property

    Public Property description_Attendee As String
        Get
            Return _description_Attendee
        End Get
        Set(value As String)
            _description_Attendee = value
        End Set
    End Property

    Public Property clc_user_name_Attendee As String
        Get
            Return _clc_user_name_Attendee
        End Get
        Set(value As String)
            _clc_user_name_Attendee = value
        End Set
    End Property

    Public Property ol_client_id_Attendee As String
        Get
            Return _ol_client_id_Attendee
        End Get
        Set(value As String)
            _ol_client_id_Attendee = value
        End Set
    End Property
    Public Property clc_event_conflict_Attendee As String
        Get
            Return _clc_event_conflict_Attendee
        End Get
        Set(value As String)
            _clc_event_conflict_Attendee = value
        End Set
    End Property

#End Region


#Region "Data Table schema"
    'get data schema of attendee table
    Private Sub Get_EventAttendeeTable_Schema(ByVal sql As String)

        _da_AssignProjectConatctsAsEventAttendee = New SqlDataAdapter(sql, _Connection)
        _da_AssignProjectConatctsAsEventAttendee.Fill(_dt_AssignProjectConatctsAsEventAttendee)
        _cb_AssignProjectConatctsAsEventAttendee = New SqlCommandBuilder(_da_AssignProjectConatctsAsEventAttendee)
        ' With OverwriteChanges, generated UPDATE and DELETE statements match on the primary key
        ' only. Only inserts are issued here.
        _cb_AssignProjectConatctsAsEventAttendee.ConflictOption = ConflictOption.OverwriteChanges

    End Sub
#End Region


#Region "Insert EVENTS to Event_attendee "

    'insert project contact as attendee
    Function Insert_AssignProjectContactstoAsAttendee(Optional ByVal ptable As String = "") As Boolean

        ' Any ptable other than "Team", including the default empty string, is treated as a
        ' contact and checked by contact_id. "Team" is checked by user_id. A duplicate returns
        ' False, the same result as a failed insert.
        If ptable <> "Team" Then 'Insert actual hours for contact
            If CheckExisting_EventAttendee(contact_id_Attendee) = True Then Return False
        Else 'Insert actual hours for Team(user_login)
            If CheckExisting_EventAttendee(user_id_Attendee, "Team") = True Then Return False
        End If

        Dim oRow As DataRow

        oRow = _dt_AssignProjectConatctsAsEventAttendee.NewRow()

        Try
            ' Each attendee row gets a new GUID key, so two calls for one person always make two
            ' rows unless the duplicate check stops the second one.
            oRow("event_attendee_id") = Guid.NewGuid()
            oRow("Event_id") = Me.Event_id_Attendee
            If IsNothing(user_id_Attendee) = False Then oRow("user_id") = user_id_Attendee
            ' Team rows leave contact_id and description unset, so the database stores NULL or the
            ' column default.
            If ptable <> "Team" Then 'Insert actual hours for contact
                oRow("contact_id") = contact_id_Attendee
                If (IsNothing(description_Attendee) = False) Then oRow("description") = description_Attendee
            End If
            If (IsNothing(clc_user_name_Attendee) = False) Then oRow("clc_user_name") = clc_user_name_Attendee


            _dt_AssignProjectConatctsAsEventAttendee.Rows.Add(oRow)

            ' Update sends the INSERT for rows in the Added state. Rows that were already saved
            ' stay in the table but are not sent again.
            _da_AssignProjectConatctsAsEventAttendee.Update(_dt_AssignProjectConatctsAsEventAttendee)

            Return True

        Catch ex As Exception
            ' Any exception gives False, which the caller cannot tell apart from a duplicate.
            Return False
        Finally

        End Try

    End Function

    'check existing EventAttendee
    Function CheckExisting_EventAttendee(ByVal pEAID As Object, Optional ByVal ptable As String = "") As Boolean

        Try

            Dim sqlExist As String
            If ptable <> "Team" Then
                sqlExist = "SELECT COUNT(*) FROM Event_attendee LEFT JOIN contact ON Event_attendee.user_id = contact.user_id WHERE event_id = " & Event_id_Attendee & " AND (contact.contact_id = '" & pEAID.ToString.Replace("'", "''") & "' OR Event_attendee.contact_id = '" & pEAID.ToString.Replace("'", "''") & "')"
            Else
                sqlExist = "SELECT COUNT(*) FROM Event_attendee LEFT JOIN contact ON Event_attendee.contact_id = contact.contact_id WHERE event_id = " & Event_id_Attendee & " AND (contact.user_id = '" & pEAID.ToString.Replace("'", "''") & "' OR Event_attendee.user_id = '" & pEAID.ToString.Replace("'", "''") & "')"
            End If

            If gf_ExecuteQueryScalar(sqlExist, HttpContext.Current.Session("cnGlobal"), "Integer") > 0 Then Return True
            Return False

        Catch ex As Exception
            ' When the check itself fails, it reports "not existing", and the insert goes ahead.
            Return False
        End Try
    End Function


#End Region

End Class
