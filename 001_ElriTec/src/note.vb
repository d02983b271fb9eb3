''' <summary>
''' Maps one row of the note table onto properties and writes it back through an ADO.NET DataSet
''' round trip. Callers fill the properties, then call Insert_note to add a row or Update_note with
''' a key to change an existing one. Delete_note removes a row by key through the ElriTec.SQLNative
''' helper instead. Insert and update both take their SqlConnection from the ASP.NET session entry
''' "cnGlobal", so they run only inside a request whose session holds that connection. Any property
''' left at its type's default value is skipped, so its column keeps its initial or stored content.
''' </summary>
Public Class note
  Private _note_id As Guid
    Private _created_by_id As Guid
    Private _create_date As Date
    Private _pref_note_type_id As Guid
    Private _note_comment As String
    Private _ol_client_id As Short
    Private _modify_date As Date
    Private _modified_by_id As Guid
    Private _clc_project_name As String
    Private _clc_contact_name As String
    Private _clc_project_number As String
    Private _clc_project_id As Guid
    Private _clc_project_name_full As String
    Private _clc_note_type As String
   ''' <summary>
   ''' These three are rebuilt on every Insert_note or Update_note call, so they hold only the most
   ''' recent call's table, adapter and builder.
   ''' </summary>
   Private _ds_note As DataSet
    Private _da_note As SqlClient.SqlDataAdapter
    Private _cmdBuilder As SqlClient.SqlCommandBuilder

Public Property note_id() As Guid
        Get
            Return _note_id
        End Get
        Set(ByVal Value As Guid)
            _note_id = Value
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

    Public Property create_date() As Date
        Get
            Return _create_date
        End Get
        Set(ByVal Value As Date)
            _create_date = Value
        End Set
    End Property

    Public Property pref_note_type_id() As Guid
        Get
            Return _pref_note_type_id
        End Get
        Set(ByVal Value As Guid)
            _pref_note_type_id = Value
        End Set
    End Property

    Public Property note_comment() As String
        Get
            Return _note_comment
        End Get
        Set(ByVal Value As String)
            _note_comment = Value
        End Set
    End Property

    Public Property ol_client_id() As Short
        Get
            Return _ol_client_id
        End Get
        Set(ByVal Value As Short)
            _ol_client_id = Value
        End Set
    End Property

    Public Property modify_date() As Date
        Get
            Return _modify_date
        End Get
        Set(ByVal Value As Date)
            _modify_date = Value
        End Set
    End Property

    Public Property modified_by_id() As Guid
        Get
            Return _modified_by_id
        End Get
        Set(ByVal Value As Guid)
            _modified_by_id = Value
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

    Public Property clc_project_number() As String
        Get
            Return _clc_project_number
        End Get
        Set(ByVal Value As String)
            _clc_project_number = Value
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

    Public Property clc_project_name_full() As String
        Get
            Return _clc_project_name_full
        End Get
        Set(ByVal Value As String)
            _clc_project_name_full = Value
        End Set
    End Property

    Public Property clc_note_type() As String
        Get
            Return _clc_note_type
        End Get
        Set(ByVal Value As String)
            _clc_note_type = Value
        End Set
    End Property

    Public Function Insert_note() As Boolean

        ' The WHERE 1=2 filter matches no row, so Fill returns only the column layout of note, and
        ' NewRow gets a row of that shape without reading data. Fill opens the connection if it is
        ' closed and closes it again afterwards.
        _da_note = New SqlClient.SqlDataAdapter("SELECT * FROM note WHERE 1=2;", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        _ds_note = New DataSet
        _da_note.Fill(_ds_note)
        ' The builder has to exist before Update runs, because it supplies the INSERT statement,
        ' derived from this SELECT, when the adapter reaches the added row.
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_note)
        Dim dr As DataRow = _ds_note.Tables(0).NewRow
        dr.BeginEdit()
        ' Comparing to Nothing tests each type's default: Guid.Empty for Guid, DateTime.MinValue
        ' for Date and 0 for Short. For String, both Nothing and "" compare equal to Nothing. A
        ' property still at its default is not copied, so that column keeps the new row's initial
        ' value.
        If note_id <> Nothing Then
          dr("note_id") = note_id
        End If
        If created_by_id <> Nothing Then
            dr("created_by_id") = created_by_id
        End If
        If create_date <> Nothing Then
            dr("create_date") = create_date
        End If
        If pref_note_type_id <> Nothing Then
            dr("pref_note_type_id") = pref_note_type_id
        End If
        If note_comment <> Nothing Then
            dr("note_comment") = note_comment
        End If
        ' Because 0 equals Nothing for a Short, an ol_client_id of 0 is never written, here or in
        ' Update_note.
        If ol_client_id <> Nothing Then
            dr("ol_client_id") = ol_client_id
        End If
        If modify_date <> Nothing Then
            dr("modify_date") = modify_date
        End If
        If modified_by_id <> Nothing Then
            dr("modified_by_id") = modified_by_id
        End If
        If clc_project_name <> Nothing Then
            dr("clc_project_name") = clc_project_name
        End If
        If clc_contact_name <> Nothing Then
            dr("clc_contact_name") = clc_contact_name
        End If
        If clc_project_number <> Nothing Then
            dr("clc_project_number") = clc_project_number
        End If
        If clc_project_id <> Nothing Then
            dr("clc_project_id") = clc_project_id
        End If
        If clc_project_name_full <> Nothing Then
            dr("clc_project_name_full") = clc_project_name_full
        End If
        If clc_note_type <> Nothing Then
            dr("clc_note_type") = clc_note_type
        End If
        dr.EndEdit()
        ' Adding the row marks it as Added, and that state is what makes Update send an INSERT.
        ' Without this line, Update would find no pending change.
        _ds_note.Tables(0).Rows.Add(dr)
        _da_note.Update(_ds_note)
        ' True is returned whenever Update finishes, and database errors come out as exceptions
        ' from Fill or Update rather than as False.
        Return True
    End Function
    ''' <summary>
    ''' Loads the row whose note_id equals p_id, copies every non-default property onto it and saves
    ''' it, or returns False without writing when no row matches. Since defaults are skipped, this
    ''' cannot clear a column: setting note_comment to "" leaves the stored comment as it was.
    ''' </summary>
    Public Function Update_note(ByVal p_id As Guid) As Boolean

        ' p_id is embedded as its ToString text inside quotes, and the same pattern is used by
        ' Delete_note.
        _da_note = New SqlClient.SqlDataAdapter("SELECT * FROM note WHERE note_id = '" & p_id.ToString() & "';", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        _ds_note = New DataSet
        _da_note.Fill(_ds_note)
        ' The UPDATE the builder generates for the edited row is derived from this SELECT.
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_note)
        If (_ds_note.Tables(0).Rows.Count = 0) Then
            Return False
        End If
        Dim dr As DataRow
        dr = _ds_note.Tables(0).Rows(0)
        dr.BeginEdit()
        ' If note_id is set to a value other than p_id, the key column of the found row is itself
        ' rewritten.
        If note_id <> Nothing Then
            dr("note_id") = note_id
        End If
        If created_by_id <> Nothing Then
            dr("created_by_id") = created_by_id
        End If
        If create_date <> Nothing Then
            dr("create_date") = create_date
        End If
        If pref_note_type_id <> Nothing Then
            dr("pref_note_type_id") = pref_note_type_id
        End If
        If note_comment <> Nothing Then
            dr("note_comment") = note_comment
        End If
        If ol_client_id <> Nothing Then
            dr("ol_client_id") = ol_client_id
        End If
        If modify_date <> Nothing Then
            dr("modify_date") = modify_date
        End If
        If modified_by_id <> Nothing Then
            dr("modified_by_id") = modified_by_id
        End If
        If clc_project_name <> Nothing Then
            dr("clc_project_name") = clc_project_name
        End If
        If clc_contact_name <> Nothing Then
            dr("clc_contact_name") = clc_contact_name
        End If
        If clc_project_number <> Nothing Then
            dr("clc_project_number") = clc_project_number
        End If
        If clc_project_id <> Nothing Then
            dr("clc_project_id") = clc_project_id
        End If
        If clc_project_name_full <> Nothing Then
            dr("clc_project_name_full") = clc_project_name_full
        End If
        If clc_note_type <> Nothing Then
            dr("clc_note_type") = clc_note_type
        End If
        ' When every property is at its default, no column is assigned between BeginEdit and
        ' EndEdit, and the method still returns True.
        dr.EndEdit()
        _da_note.Update(_ds_note)
        Return True
    End Function
    ''' <summary>
    ''' Deletes the row whose note_id equals p_id and returns whatever Boolean SQLNative.ExecuteSql
    ''' produces.
    ''' </summary>
    Public Function Delete_note(ByVal p_id As Guid) As Boolean
        Dim strSQL As String = "DELETE FROM note WHERE note_id = '" & p_id.ToString() & "';"
        Dim nSql As New ElriTec.SQLNative
        Return nSql.ExecuteSql(strSQL, False)
    End Function

End Class
