' Holds one user's sync settings row from user_sync_options and writes it back, and also provides
' a shared helper that deletes a single record from a per-type sync table. The instance path works
' like the other table classes: set properties, then call Insert_user_sync_options or
' Update_user_sync_options. These load the schema or the target row through a SqlDataAdapter on
' the session's "cnGlobal" connection, copy the fields that hold a value, and let a
' SqlCommandBuilder produce the SQL. Update handles the three last-sync timestamps differently
' from the other fields, clearing unset ones to DBNull. gf_DeleteUserSyncRecord needs no instance:
' it opens its own connection from SQLNative and reports the rows removed, or 0 on any error.
Imports System.Web

Public Class user_sync_options
    ''' <summary>
    ''' The adapter, dataset and builder are replaced on each Insert or Update call. The builder has
    ''' to remain tied to the adapter so that Update can use its generated command.
    ''' </summary>
    Dim _ds_user_sync_options As DataSet
    Dim _da_user_sync_options As SqlClient.SqlDataAdapter
    Dim _cmdBuilder As SqlClient.SqlCommandBuilder
    Dim _user_sync_options_id As Guid
    Dim _mac_contacts_client As String
    Dim _mac_events_client As String
    Dim _mac_tasks_client As String
    ''' <summary>
    ''' The Integer settings are Nullable so "not assigned" can be told apart from 0. Assigning 0
    ''' through a property gives a value, and that value is written.
    ''' </summary>
    Dim _email_show_new_message As Nullable(Of Integer)
    Dim _email_signature As String
    Dim _email_signature_type As String
    Dim _outlook_folder As String
    Dim _personal_mail_folder As String
    Dim _sync_contacts_flag As Nullable(Of Integer)
    Dim _sync_emails_flag As Nullable(Of Integer)
    Dim _sync_events_flag As Nullable(Of Integer)
    Dim _sync_tasks_flag As Nullable(Of Integer)
    Dim _use_sync_flag As Nullable(Of Integer)
    Dim _ol_client_id As Nullable(Of Integer)
    Dim _email_default_type As String
    Dim _mac_email_client As String
    Dim _days_to_sync As Nullable(Of Integer)
    Dim _pc_client As String
    Dim _sync_folder As String
    ''' <summary>
    ''' The timestamps are Nullable DateTime. Insert skips them when they have no value, while
    ''' Update writes DBNull for them in that case.
    ''' </summary>
    Dim _last_sync_contacts As Nullable(Of DateTime)
    Dim _last_sync_events As Nullable(Of DateTime)
    Dim _last_sync_emails As Nullable(Of DateTime)
    Dim _flag_attachments_orig As Nullable(Of Integer)
    Dim _flag_attachments_encoded As Nullable(Of Integer)
    ''' <summary>
    ''' The Guid fields use Guid.Empty as the "unset" marker, so an empty Guid is never written to
    ''' user_id or the key column.
    ''' </summary>
    Dim _user_id As Guid
    Dim _qblinkid As String
    Dim _flag_upload_attachment_on_server As Nullable(Of Integer)
    Dim _flag_auto_sync_emails As Nullable(Of Integer)
    Public Sub New()
        ' All fields start unset, so a new instance only writes what the caller assigns
        ' afterwards.
        fpSetVariableToNothing()
    End Sub
    Public Property user_sync_options_id() As Guid
        Get
            Return _user_sync_options_id
        End Get
        Set(ByVal value As Guid)
            _user_sync_options_id = value
        End Set
    End Property
    Public Property mac_contacts_client() As String
        Get
            Return _mac_contacts_client
        End Get
        Set(ByVal value As String)
            _mac_contacts_client = value
        End Set
    End Property

    Public Property mac_events_client() As String
        Get
            Return _mac_events_client
        End Get
        Set(ByVal value As String)
            _mac_events_client = value
        End Set
    End Property


    Public Property mac_tasks_client() As String
        Get
            Return _mac_tasks_client
        End Get
        Set(ByVal value As String)
            _mac_tasks_client = value
        End Set
    End Property


    ''' <summary>
    ''' Converting the Nullable to Integer raises InvalidOperationException when no value has been
    ''' set. The other Integer and DateTime getters behave the same way.
    ''' </summary>
    Public Property email_show_new_message() As Integer
        Get
            Return _email_show_new_message
        End Get
        Set(ByVal value As Integer)
            _email_show_new_message = value
        End Set
    End Property

    Public Property email_signature() As String
        Get
            Return _email_signature
        End Get
        Set(ByVal value As String)
            _email_signature = value
        End Set
    End Property

    Public Property email_signature_type() As String
        Get
            Return _email_signature_type
        End Get
        Set(ByVal value As String)
            _email_signature_type = value
        End Set
    End Property

    Public Property outlook_folder() As String
        Get
            Return _outlook_folder
        End Get
        Set(ByVal value As String)
            _outlook_folder = value
        End Set
    End Property

    Public Property personal_mail_folder() As String
        Get
            Return _personal_mail_folder
        End Get
        Set(ByVal value As String)
            _personal_mail_folder = value
        End Set
    End Property


    Public Property sync_contacts_flag() As Integer
        Get
            Return _sync_contacts_flag
        End Get
        Set(ByVal value As Integer)
            _sync_contacts_flag = value
        End Set
    End Property

    Public Property sync_emails_flag() As Integer
        Get
            Return _sync_emails_flag
        End Get
        Set(ByVal value As Integer)
            _sync_emails_flag = value
        End Set
    End Property


    Public Property sync_events_flag() As Integer
        Get
            Return _sync_events_flag
        End Get
        Set(ByVal value As Integer)
            _sync_events_flag = value
        End Set
    End Property

    Public Property sync_tasks_flag() As Integer
        Get
            Return _sync_tasks_flag
        End Get
        Set(ByVal value As Integer)
            _sync_tasks_flag = value
        End Set
    End Property


    Public Property use_sync_flag() As Integer
        Get
            Return _use_sync_flag
        End Get
        Set(ByVal value As Integer)
            _use_sync_flag = value
        End Set
    End Property

    Public Property ol_client_id() As Integer
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As Integer)
            _ol_client_id = value
        End Set
    End Property


    Public Property email_default_type() As String
        Get
            Return _email_default_type
        End Get
        Set(ByVal value As String)
            _email_default_type = value
        End Set
    End Property

    Public Property mac_email_client() As String
        Get
            Return _mac_email_client
        End Get
        Set(ByVal value As String)
            _mac_email_client = value
        End Set
    End Property


    Public Property days_to_sync() As Integer
        Get
            Return _days_to_sync
        End Get
        Set(ByVal value As Integer)
            _days_to_sync = value
        End Set
    End Property

    Public Property pc_client() As String
        Get
            Return _pc_client
        End Get
        Set(ByVal value As String)
            _pc_client = value
        End Set
    End Property

    Public Property sync_folder() As String
        Get
            Return _sync_folder
        End Get
        Set(ByVal value As String)
            _sync_folder = value
        End Set
    End Property

    ''' <summary>
    ''' This getter and the other two timestamp getters throw InvalidOperationException if read
    ''' while unset, because the Nullable is converted to DateTime.
    ''' </summary>
    Public Property last_sync_contacts() As DateTime
        Get
            Return _last_sync_contacts
        End Get
        Set(ByVal value As DateTime)
            _last_sync_contacts = value
        End Set
    End Property

    Public Property last_sync_events() As DateTime
        Get
            Return _last_sync_events
        End Get
        Set(ByVal value As DateTime)
            _last_sync_events = value
        End Set
    End Property

    Public Property last_sync_emails() As DateTime
        Get
            Return _last_sync_emails
        End Get
        Set(ByVal value As DateTime)
            _last_sync_emails = value
        End Set
    End Property


    Public Property flag_attachments_orig() As Integer
        Get
            Return _flag_attachments_orig
        End Get
        Set(ByVal value As Integer)
            _flag_attachments_orig = value
        End Set
    End Property


    Public Property flag_attachments_encoded() As Integer
        Get
            Return _flag_attachments_encoded
        End Get
        Set(ByVal value As Integer)
            _flag_attachments_encoded = value
        End Set
    End Property


    Public Property user_id() As Guid
        Get
            Return _user_id
        End Get
        Set(ByVal value As Guid)
            _user_id = value
        End Set
    End Property

    Public Property qblinkid() As String
        Get
            Return _qblinkid
        End Get
        Set(ByVal value As String)
            _qblinkid = value
        End Set
    End Property


    Public Property flag_upload_attachment_on_server() As Integer
        Get
            Return _flag_upload_attachment_on_server
        End Get
        Set(ByVal value As Integer)
            _flag_upload_attachment_on_server = value
        End Set
    End Property

    Public Property flag_auto_sync_emails() As Integer
        Get
            Return _flag_auto_sync_emails
        End Get
        Set(ByVal value As Integer)
            _flag_auto_sync_emails = value
        End Set
    End Property

    ''' <summary>
    ''' Every string goes to Nothing, each Guid to Guid.Empty and each Nullable loses its value,
    ''' which are the states the write methods skip.
    ''' </summary>
    Private Sub fpSetVariableToNothing()
        _user_sync_options_id = Nothing
        _mac_contacts_client = Nothing
        _mac_events_client = Nothing
        _mac_tasks_client = Nothing
        _email_show_new_message = Nothing
        _email_signature = Nothing
        _email_signature_type = Nothing
        _outlook_folder = Nothing
        _personal_mail_folder = Nothing
        _sync_contacts_flag = Nothing
        _sync_emails_flag = Nothing
        _sync_events_flag = Nothing
        _sync_tasks_flag = Nothing
        _use_sync_flag = Nothing
        _ol_client_id = Nothing
        _email_default_type = Nothing
        _mac_email_client = Nothing
        _days_to_sync = Nothing
        _pc_client = Nothing
        _sync_folder = Nothing
        _last_sync_contacts = Nothing
        _last_sync_events = Nothing
        _last_sync_emails = Nothing
        _flag_attachments_orig = Nothing
        _flag_attachments_encoded = Nothing
        _user_id = Nothing
        _qblinkid = Nothing
        _flag_upload_attachment_on_server = Nothing
        _flag_auto_sync_emails = Nothing
    End Sub
    Public Function Insert_user_sync_options() As Boolean
        ' WHERE 1=2 returns no rows, only the columns, which is enough for NewRow and for the
        ' builder to generate an INSERT.
        _da_user_sync_options = New SqlClient.SqlDataAdapter("SELECT * FROM user_sync_options WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        _ds_user_sync_options = New DataSet
        _da_user_sync_options.Fill(_ds_user_sync_options)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_user_sync_options)

        ' The new row starts with DBNull in every column, and any field skipped below is sent to
        ' the INSERT as DBNull.
        Dim r As DataRow = _ds_user_sync_options.Tables(0).NewRow
        r.BeginEdit()
        ' Guid.Empty counts as unset, so the key column is filled only when the caller assigned an
        ' id.
        If _user_sync_options_id <> Nothing Then
            r("user_sync_options_id") = _user_sync_options_id
        End If
        ' Strings are skipped only when Nothing, so an empty string is stored as empty text and
        ' not as NULL.
        If Not _mac_contacts_client Is Nothing Then
            r("mac_contacts_client") = _mac_contacts_client
        End If
        If Not _mac_events_client Is Nothing Then
            r("mac_events_client") = _mac_events_client
        End If
        If Not _mac_tasks_client Is Nothing Then
            r("mac_tasks_client") = _mac_tasks_client
        End If
        If Not _email_show_new_message Is Nothing Then
            r("email_show_new_message") = _email_show_new_message
        End If
        If Not _email_signature Is Nothing Then
            r("email_signature") = _email_signature
        End If
        If Not _email_signature_type Is Nothing Then
            r("email_signature_type") = _email_signature_type
        End If
        If Not _outlook_folder Is Nothing Then
            r("outlook_folder") = _outlook_folder
        End If
        If Not _personal_mail_folder Is Nothing Then
            r("personal_mail_folder") = _personal_mail_folder
        End If
        If Not _sync_contacts_flag Is Nothing Then
            r("sync_contacts_flag") = _sync_contacts_flag
        End If
        If Not _sync_emails_flag Is Nothing Then
            r("sync_emails_flag") = _sync_emails_flag
        End If
        If Not _sync_events_flag Is Nothing Then
            r("sync_events_flag") = _sync_events_flag
        End If
        If Not _sync_tasks_flag Is Nothing Then
            r("sync_tasks_flag") = _sync_tasks_flag
        End If
        If Not _use_sync_flag Is Nothing Then
            r("use_sync_flag") = _use_sync_flag
        End If
        If Not _ol_client_id Is Nothing Then
            r("ol_client_id") = _ol_client_id
        End If
        If Not _email_default_type Is Nothing Then
            r("email_default_type") = _email_default_type
        End If
        If Not _mac_email_client Is Nothing Then
            r("mac_email_client") = _mac_email_client
        End If
        If Not _days_to_sync Is Nothing Then
            r("days_to_sync") = _days_to_sync
        End If
        If Not _pc_client Is Nothing Then
            r("pc_client") = _pc_client
        End If
        If Not _sync_folder Is Nothing Then
            r("sync_folder") = _sync_folder
        End If
        ' Insert copies each timestamp that has a value, which differs from Update below.
        If Not _last_sync_contacts Is Nothing Then
            r("last_sync_contacts") = _last_sync_contacts
        End If
        If Not _last_sync_events Is Nothing Then
            r("last_sync_events") = _last_sync_events
        End If
        If Not _last_sync_emails Is Nothing Then
            r("last_sync_emails") = _last_sync_emails
        End If
        If Not _flag_attachments_orig Is Nothing Then
            r("flag_attachments_orig") = _flag_attachments_orig
        End If
        If Not _flag_attachments_encoded Is Nothing Then
            r("flag_attachments_encoded") = _flag_attachments_encoded
        End If
        ' An unset user_id leaves the column DBNull in the inserted row.
        If _user_id <> Nothing Then
            r("user_id") = _user_id
        End If
        If Not _qblinkid Is Nothing Then
            r("qblinkid") = _qblinkid
        End If
        If Not _flag_upload_attachment_on_server Is Nothing Then
            r("flag_upload_attachment_on_server") = _flag_upload_attachment_on_server
        End If

        If Not _flag_auto_sync_emails Is Nothing Then
            r("flag_auto_sync_emails") = _flag_auto_sync_emails
        End If

        r.EndEdit()

        _ds_user_sync_options.Tables(0).Rows.Add(r)
        ' The one added row is sent as an INSERT. True only means no exception was raised.
        _da_user_sync_options.Update(_ds_user_sync_options)
        Return True
    End Function

    Public Function Update_user_sync_options(ByVal p_id As Guid) As Boolean
        ' The Guid's fixed ToString form fits inside the quoted literal that selects the row by
        ' key.
        _da_user_sync_options = New SqlClient.SqlDataAdapter("SELECT * FROM user_sync_options WHERE user_sync_options_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        _ds_user_sync_options = New DataSet
        _da_user_sync_options.Fill(_ds_user_sync_options)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_user_sync_options)

        ' No stored row for that key gives False and no write.
        If _ds_user_sync_options.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        ' Only the first loaded row is edited, and unassigned non-timestamp fields keep their
        ' loaded values.
        Dim r As DataRow = _ds_user_sync_options.Tables(0).Rows(0)
        r.BeginEdit()
        If _user_sync_options_id <> Nothing Then
            r("user_sync_options_id") = _user_sync_options_id
        End If
        If Not _mac_contacts_client Is Nothing Then
            r("mac_contacts_client") = _mac_contacts_client
        End If
        If Not _mac_events_client Is Nothing Then
            r("mac_events_client") = _mac_events_client
        End If
        If Not _mac_tasks_client Is Nothing Then
            r("mac_tasks_client") = _mac_tasks_client
        End If
        If Not _email_show_new_message Is Nothing Then
            r("email_show_new_message") = _email_show_new_message
        End If
        If Not _email_signature Is Nothing Then
            r("email_signature") = _email_signature
        End If
        If Not _email_signature_type Is Nothing Then
            r("email_signature_type") = _email_signature_type
        End If
        If Not _outlook_folder Is Nothing Then
            r("outlook_folder") = _outlook_folder
        End If
        If Not _personal_mail_folder Is Nothing Then
            r("personal_mail_folder") = _personal_mail_folder
        End If
        If Not _sync_contacts_flag Is Nothing Then
            r("sync_contacts_flag") = _sync_contacts_flag
        End If
        If Not _sync_emails_flag Is Nothing Then
            r("sync_emails_flag") = _sync_emails_flag
        End If
        If Not _sync_events_flag Is Nothing Then
            r("sync_events_flag") = _sync_events_flag
        End If
        If Not _sync_tasks_flag Is Nothing Then
            r("sync_tasks_flag") = _sync_tasks_flag
        End If
        If Not _use_sync_flag Is Nothing Then
            r("use_sync_flag") = _use_sync_flag
        End If
        If Not _ol_client_id Is Nothing Then
            r("ol_client_id") = _ol_client_id
        End If
        If Not _email_default_type Is Nothing Then
            r("email_default_type") = _email_default_type
        End If
        If Not _mac_email_client Is Nothing Then
            r("mac_email_client") = _mac_email_client
        End If
        If Not _days_to_sync Is Nothing Then
            r("days_to_sync") = _days_to_sync
        End If
        If Not _pc_client Is Nothing Then
            r("pc_client") = _pc_client
        End If
        If Not _sync_folder Is Nothing Then
            r("sync_folder") = _sync_folder
        End If
        ' The timestamps work the other way round from the other columns: an unset timestamp
        ' clears the stored value to DBNull, and an assigned one is not copied, so the loaded
        ' value stays. Example: a fresh instance with only use_sync_flag = 1 sets that column and
        ' nulls all three last_sync columns. As a result, an update from a fresh instance always
        ' marks the row Modified and always sends an UPDATE.
        If _last_sync_contacts Is Nothing Then
            r("last_sync_contacts") = DBNull.Value
        End If
        If _last_sync_events Is Nothing Then
            r("last_sync_events") = DBNull.Value
        End If
        If _last_sync_emails Is Nothing Then
            r("last_sync_emails") = DBNull.Value
        End If
        If Not _flag_attachments_orig Is Nothing Then
            r("flag_attachments_orig") = _flag_attachments_orig
        End If
        If Not _flag_attachments_encoded Is Nothing Then
            r("flag_attachments_encoded") = _flag_attachments_encoded
        End If
        ' The user_id column changes only when a non-empty Guid was assigned.
        If _user_id <> Nothing Then
            r("user_id") = _user_id
        End If
        If Not _qblinkid Is Nothing Then
            r("qblinkid") = _qblinkid
        End If
        If Not _flag_upload_attachment_on_server Is Nothing Then
            r("flag_upload_attachment_on_server") = _flag_upload_attachment_on_server
        End If

        If Not _flag_auto_sync_emails Is Nothing Then
            r("flag_auto_sync_emails") = _flag_auto_sync_emails
        End If

        r.EndEdit()

        ' Sends the UPDATE generated by the command builder. True means no exception occurred.
        _da_user_sync_options.Update(_ds_user_sync_options)
        Return True
    End Function
    Public Function Delete_user_sync_options(ByVal p_id As Guid) As Boolean
        Dim l_sql As String
        l_sql = "DELETE FROM user_sync_options WHERE user_sync_options_id = '" & p_id.ToString & "';"
        Dim o_sql As New SQLNative
        Dim tbl As Long = o_sql.ExecuteSql(l_sql, False)
        ' The Long from ExecuteSql becomes Boolean: 0 is False, any other value is True.
        Return tbl
    End Function

    ''' <summary>
    ''' Chooses the sync table for gf_DeleteUserSyncRecord. The values are 0, 1 and 2 in declaration
    ''' order, and Event is bracketed because it is a Visual Basic keyword.
    ''' </summary>
    Enum SyncRecordType
        Contact
        [Event]
        Email
    End Enum

    ''' <summary>
    ''' Deletes the row keyed by recordid from the sync table that matches stype and returns the
    ''' number of rows affected. Any exception, including a recordid that does not parse, is caught
    ''' and yields 0, so a 0 result does not tell a missing row apart from a failure.
    ''' </summary>
    Public Shared Function gf_DeleteUserSyncRecord(ByVal stype As SyncRecordType, userid As Guid, recordid As String, sync_id_outlook As String) As Integer
        Dim iRCount As Integer
        Try

            Dim db As New SQLNative
            ' Opens a dedicated connection from SQLNative's connection string instead of the
            ' session connection. Using closes it on every path, including when an exception is
            ' thrown.
            Using con As New SqlClient.SqlConnection(db.ConnectionString)
                If con.State = ConnectionState.Closed Then
                    con.Open()
                End If
                Dim cmd As New SqlClient.SqlCommand
                cmd = con.CreateCommand
                ' The Contact case leaves this default in place, and any value outside the enum
                ' also falls through to user_sync_contact.
                Dim ctable As String = "user_sync_contact"
                Select Case stype
                    Case user_sync_options.SyncRecordType.Contact
                    Case user_sync_options.SyncRecordType.Event
                        ctable = "user_sync_event"
                    Case user_sync_options.SyncRecordType.Email
                        ctable = "User_Sync_Email"
                End Select
                ' The key column follows from the table name: user_sync_contact gives contact_id,
                ' user_sync_event gives event_id, and any other table (User_Sync_Email) gives
                ' email_id.
                Dim idfield As String = "contact_id"
                If ctable = "user_sync_contact" Then
                    idfield = "contact_id"
                Else
                    If ctable = "user_sync_event" Then
                        idfield = "event_id"
                    Else
                        idfield = "email_id"
                    End If
                End If

                With cmd
                    ' Table and column names come only from the fixed strings above, while the key
                    ' value goes through a parameter. For example, Email produces "delete from
                    ' User_Sync_Email where email_id=@email_id".
                    .CommandText = "delete from " & ctable & " where " & idfield & "=@" & idfield
                    .CommandType = CommandType.Text
                    .Transaction = Nothing
                End With

                ' Event keys are bound as integers, and contact and email keys as GUIDs. Example:
                ' recordid "42" with Event binds Int 42. With Contact, Guid.Parse fails, the
                ' FormatException is caught, and 0 is returned.
                If stype = SyncRecordType.Event Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@" & idfield, SqlDbType.Int)).Value = Integer.Parse(recordid)
                Else
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@" & idfield, SqlDbType.UniqueIdentifier)).Value = Guid.Parse(recordid)
                End If

                ' ExecuteNonQuery returns the number of rows the DELETE removed.
                iRCount = cmd.ExecuteNonQuery()

            End Using
        Catch ex As Exception
            ' Connection, parse and SQL errors all end here and are reported only as 0.
            iRCount = 0
        End Try

        Return iRCount

    End Function

End Class
