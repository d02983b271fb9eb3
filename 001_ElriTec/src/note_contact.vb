''' <summary>
''' Represents one note_contact row linking a note to a contact, and follows the same load, modify
''' and save pattern as the note class. Insert_note_contact adds a row through a schema-only DataSet
''' and a command builder. Update_note_contact copies the non-default properties onto the row found
''' by its key. The two Delete_note_contact overloads run a DELETE through ElriTec.SQLNative. Insert
''' and update both take their SqlConnection from the session entry "cnGlobal".
''' </summary>
Public Class note_contact
    Private _note_contact_id As Guid
    Private _note_id As Guid
    Private _contact_id As Guid
    Private _ol_client_id As Short
    ''' <summary>
    ''' Starts as String.Empty, which VB compares equal to Nothing, so an unset full name is skipped
    ''' by both insert and update.
    ''' </summary>
    Private _clc_contact_fullname As String = String.Empty
    Private _ds_note_contact As DataSet
    Private _da_note_contact As SqlClient.SqlDataAdapter
    Private _cmdBuilder As SqlClient.SqlCommandBuilder

    Public Property note_contact_id() As Guid
        Get
            Return _note_contact_id
        End Get
        Set(ByVal Value As Guid)
            _note_contact_id = Value
        End Set
    End Property

    Public Property note_id() As Guid
        Get
            Return _note_id
        End Get
        Set(ByVal Value As Guid)
            _note_id = Value
        End Set
    End Property

    Public Property contact_id() As Guid
        Get
            Return _contact_id
        End Get
        Set(ByVal Value As Guid)
            _contact_id = Value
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
    Public Property clc_contact_fullname() As String
        Get
            Return _clc_contact_fullname
        End Get
        Set(ByVal Value As String)
            _clc_contact_fullname = Value
        End Set
    End Property
Public Function Insert_note_contact() As Boolean

        ' The 1=2 filter returns no rows, only the column layout used by NewRow and by the
        ' builder's INSERT.
        _da_note_contact = New SqlClient.SqlDataAdapter("SELECT * FROM note_contact WHERE 1=2;", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        _ds_note_contact = New DataSet
        _da_note_contact.Fill(_ds_note_contact)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_note_contact)
        Dim dr As DataRow = _ds_note_contact.Tables(0).NewRow
        dr.BeginEdit()
        If note_contact_id <> Nothing Then
          dr("note_contact_id") = note_contact_id
        End If
        If note_id <> Nothing Then
            dr("note_id") = note_id
        End If
        If contact_id <> Nothing Then
            dr("contact_id") = contact_id
        End If
        ' An ol_client_id of 0 equals Nothing for a Short and is therefore never written.
        If ol_client_id <> Nothing Then
            dr("ol_client_id") = ol_client_id
        End If
         If clc_contact_fullname <> Nothing then
            dr("clc_contact_fullname") = clc_contact_fullname
        End If
        dr.EndEdit()
        ' The row must be added to the table so that Update sees it as Added and sends the INSERT.
        _ds_note_contact.Tables(0).Rows.Add(dr)
        _da_note_contact.Update(_ds_note_contact)
        Return True
    End Function
    Public Function Update_note_contact(ByVal p_id As Guid) As Boolean

        _da_note_contact = New SqlClient.SqlDataAdapter("SELECT * FROM note_contact WHERE note_contact_id = '" & p_id.ToString() & "';", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        _ds_note_contact = New DataSet
        _da_note_contact.Fill(_ds_note_contact)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_note_contact)
        ' When no row has this note_contact_id, the method returns False and writes nothing.
        If (_ds_note_contact.Tables(0).Rows.Count = 0) Then
            Return False
        End If
        Dim dr As DataRow
        dr = _ds_note_contact.Tables(0).rows(0)
        dr.BeginEdit()
        ' Setting note_contact_id to a value other than p_id rewrites the key of the found row.
        If note_contact_id <> Nothing Then
          dr("note_contact_id") = note_contact_id
        End If
        If note_id <> Nothing Then
            dr("note_id") = note_id
        End If
        If contact_id <> Nothing Then
            dr("contact_id") = contact_id
        End If
        If ol_client_id <> Nothing Then
            dr("ol_client_id") = ol_client_id
        End If
        If clc_contact_fullname <> Nothing then
            dr("clc_contact_fullname") = clc_contact_fullname
        End If
        dr.EndEdit()
        _da_note_contact.Update(_ds_note_contact)
        Return True
    End Function
 ''' <summary>
 ''' Removes only the link whose own key equals p_id.
 ''' </summary>
 Public Function Delete_note_contact(ByVal p_id As Guid) As Boolean
        Dim strSQL As String = "DELETE FROM note_contact WHERE note_contact_id = '" & p_id.ToString() & "';"
        Dim nSql As New ElriTec.SQLNative
        return nSql.ExecuteSql(strSQL, False)
    End Function
''' <summary>
''' Removes every link row that pairs this note with this contact, so duplicate pairs go together,
''' and the link's own key is not needed.
''' </summary>
Public Function Delete_note_contact(ByVal note_id As Guid, ByVal contact_id As Guid) As Boolean
        Dim strSQL As String = "DELETE FROM note_contact WHERE note_id = '" & note_id.ToString() & "' AND contact_id='" & contact_id.ToString() & "';"
        Dim nSql As New ElriTec.SQLNative
        return nSql.ExecuteSql(strSQL, False)
    End Function
End Class
