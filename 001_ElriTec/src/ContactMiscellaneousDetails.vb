''' <summary>
''' Maps one row of the contact_misc table to an object and writes it back. The id constructor runs
''' a parameterised SELECT through SQLNative and passes the open reader to LoadFromReader, which
''' copies columns by position into the backing fields. The three save methods read the public
''' properties, not the fields, when they build their parameters. Insert and update build their
''' column lists from the parameter names, so each parameter must be named exactly like its column.
''' Deletion works from the id passed in, not from the object's own key.
''' </summary>
Public Class ContactMiscellaneousDetails

#Region " Internal Member Variables "
    Private _contacts_misc_id As Guid
	''' <summary>
	''' String fields start out empty, so a NULL column or a property that was never set is saved as
	''' an empty string rather than Nothing.
	''' </summary>
	Private _field_name As String=String.Empty
	Private _field_value As String=String.Empty
    Private _sort_order As Integer
    Private _shuffle As Integer
	Private _image As String=String.Empty
    Private _ol_client_id As Integer
    Private _contact_id As Guid
    ''' <summary>
    ''' Holds the full assigned text. Only the notes_secure getter trims it, so this field can be
    ''' longer than what gets saved.
    ''' </summary>
    Private _notes_secure As String = String.Empty

#End Region ' Internal Member Variables

#Region " Constructors "
    Public Sub New()
    End Sub

    Public Sub New(ByVal id As Guid)
        Dim reader As SqlClient.SqlDataReader
        Dim sql As New SQLNative

        sql.AddParameter("@contacts_misc_id", SqlDbType.UniqueIdentifier, id)
        reader = sql.ExecuteSqlReader("SELECT * " & "FROM contact_misc " & "WHERE contacts_misc_id = @contacts_misc_id")

        ' Only the first matching row is loaded. Any further rows are ignored.
        If reader.Read Then
            ' Details were found
            LoadFromReader(reader)
            reader.Close()
        Else
            ' The reader is closed before the exception leaves the constructor, so no open reader
            ' outlives the failed lookup.
            If Not reader.IsClosed Then reader.Close()
            Throw New ApplicationException("Miscellaneous Details do not exist.")
        End If
    End Sub
#End Region ' Constructors

#Region " Public Interface "
    Public Property contacts_misc_id() As Guid
        Get
            Return _contacts_misc_id
        End Get
        Set(ByVal value As Guid)
            _contacts_misc_id = value
        End Set
    End Property


    Public Property image() As String
        Get
            Return _image
        End Get
        Set(ByVal value As String)
            _image = value
        End Set
    End Property

	Public Property field_name As String
		Get
            Return _field_name
		End Get
		Set(ByVal Value As String)
            _field_name = Value
		End Set
	End Property

	Public Property field_value As String
		Get
            Return _field_value
		End Get
		Set(ByVal Value As String)
            _field_value = Value
		End Set
	End Property

	Public Property sort_order As Integer
        Get
            Return _sort_order
        End Get
        Set(ByVal value As Integer)
            _sort_order = value
        End Set
    End Property

    Public Property shuffle() As Integer
        Get
            Return _shuffle
        End Get
        Set(ByVal value As Integer)
            _shuffle = value
        End Set
    End Property

	Public Property ol_client_id As Integer
		Get
            Return _ol_client_id
		End Get
		Set(ByVal value As Integer)
            _ol_client_id = value
		End Set
	End Property

	Public Property contact_id As Guid
		Get
            Return _contact_id
		End Get
		Set(ByVal Value As Guid)
            _contact_id = Value
		End Set
	End Property

    Public Property notes_secure() As String
        Get
            ' Left caps the returned text at 5000 characters. Insert and Update read this
            ' property, so a 6000-character note is stored as its first 5000 characters.
            Return Left(_notes_secure, 5000)
        End Get
        Set(ByVal value As String)
            _notes_secure = value
        End Set
    End Property

#End Region ' Public Interface

#Region " Internal Interface "
    ''' <summary>
    ''' Reads columns by ordinal 0 to 8, so it depends on SELECT * returning contacts_misc_id,
    ''' field_name, field_value, sort_order, shuffle, image, ol_client_id, contact_id, notes_secure
    ''' in that order. Adding or reordering columns shifts every value. A NULL column leaves its
    ''' field as it was: an empty string, 0 or an empty Guid on a new object.
    ''' </summary>
    Protected Sub LoadFromReader(ByVal reader As SqlClient.SqlDataReader)
        'If nothing was returned just go back right away.
        If IsNothing(reader) Then Exit Sub
        ' A closed reader cannot be read, so the object is left unchanged.
        If reader.IsClosed Then Exit Sub

        If Not reader.IsDBNull(0) Then _contacts_misc_id = reader.GetGuid(0)
        If Not reader.IsDBNull(1) Then _field_name = reader.GetString(1)
        If Not reader.IsDBNull(2) Then _field_value = reader.GetString(2)
        If Not reader.IsDBNull(3) Then _sort_order = reader.GetInt32(3)
        If Not reader.IsDBNull(4) Then _shuffle = reader.GetInt32(4)

        If Not reader.IsDBNull(5) Then _image = reader.GetString(5)
        If Not reader.IsDBNull(6) Then _ol_client_id = reader.GetInt32(6)
        If Not reader.IsDBNull(7) Then _contact_id = reader.GetGuid(7)
        If Not reader.IsDBNull(8) Then _notes_secure = reader.GetString(8)
    End Sub

#Region " Save Changes "
    Public Sub InsertMiscellaneousDetails()
        Dim sql As New SQLNative
        Dim sqlText As String

        Dim sFields As New Text.StringBuilder

        ' Each parameter name doubles as its column name, and its placeholder is appended to
        ' sFields in the same order.
        sql.AddParameter("@contacts_misc_id", SqlDbType.UniqueIdentifier, contacts_misc_id)
        sFields.Append("@contacts_misc_id")

        sql.AddParameter("@field_name", SqlDbType.NVarChar, field_name)
        sFields.Append(", @field_name")

        sql.AddParameter("@field_value", SqlDbType.NVarChar, field_value)
        sFields.Append(", @field_value")

        sql.AddParameter("@sort_order", SqlDbType.Int, sort_order)
        sFields.Append(", @sort_order")

        sql.AddParameter("@shuffle", SqlDbType.Int, shuffle)
        sFields.Append(", @shuffle")

        sql.AddParameter("@image", SqlDbType.NText, image)
        sFields.Append(", @image")

        sql.AddParameter("@ol_client_id", SqlDbType.Int, ol_client_id)
        sFields.Append(", @ol_client_id")

        sql.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, contact_id)
        sFields.Append(", @contact_id")

        sql.AddParameter("@notes_secure", SqlDbType.NVarChar, notes_secure)
        sFields.Append(", @notes_secure")

        ' The column list is the placeholder list with every @ removed. For example,
        ' "@contacts_misc_id, @field_name" becomes "contacts_misc_id, field_name", so columns and
        ' values always line up.
        sqlText = String.Format("Insert Into contact_misc ({0}) Values ({1})", sFields.ToString.Replace("@", ""), sFields.ToString)

        sql.ExecuteSql(sqlText, True)
    End Sub

    Public Sub UpdateMiscellaneousDetails()
        Dim sql As New SQLNative
        Dim sqlText As String
        Dim reader As SqlClient.SqlDataReader

        Dim sUpdate As New Text.StringBuilder

        sql.AddParameter("@contacts_misc_id", SqlDbType.UniqueIdentifier, contacts_misc_id)
        ' The key is also assigned to itself in SET. Since WHERE uses the same parameter, the
        ' row's key never changes.
        sUpdate.Append("contacts_misc_id = @contacts_misc_id")

		sql.AddParameter("@field_name", SqlDbType.NVarChar, field_name)
		sUpdate.Append(", field_name = @field_name")

		sql.AddParameter("@field_value", SqlDbType.NVarChar, field_value)
		sUpdate.Append(", field_value = @field_value")

		sql.AddParameter("@sort_order", SqlDbType.Int, sort_order)
		sUpdate.Append(", sort_order = @sort_order")

		sql.AddParameter("@image", SqlDbType.NText, image)
		sUpdate.Append(", image = @image")

		' Here shuffle comes after image, unlike in the insert. This is harmless because each SET
		' pair names its own column.
		sql.AddParameter("@shuffle", SqlDbType.Int, shuffle)
		sUpdate.Append(", shuffle = @shuffle")

		sql.AddParameter("@ol_client_id", SqlDbType.Int, ol_client_id)
		sUpdate.Append(", ol_client_id = @ol_client_id")

        sql.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, contact_id)
        sUpdate.Append(", contact_id = @contact_id")

        sql.AddParameter("@notes_secure", SqlDbType.NVarChar, notes_secure)
        sUpdate.Append(", notes_secure = @notes_secure")

        sqlText = String.Format("Update contact_misc Set {0} Where contacts_misc_id = @contacts_misc_id", sUpdate.ToString)

        ' The update is run through a reader that is closed straight away, and no rows are read
        ' from it.
        reader = sql.ExecuteSqlReader(sqlText)
        If Not reader.IsClosed Then reader.Close()
    End Sub

    ''' <summary>
    ''' Removes the row whose key is id, which need not be this object's contacts_misc_id. The
    ''' object's own fields are not changed.
    ''' </summary>
    Public Sub DeleteMiscellaneousDetails(ByVal id As Guid)
        Dim sql As New SQLNative

        sql.AddParameter("@contacts_misc_id", SqlDbType.UniqueIdentifier, id)

        sql.ExecuteSql("Delete FROM contact_misc WHERE contacts_misc_id = @contacts_misc_id", True)
    End Sub

#End Region ' Save Changes

#End Region ' Internal Interface

End Class
