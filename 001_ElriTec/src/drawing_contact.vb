' Holds one link between a drawing and a contact and writes it to the drawing_contact table.
' Insert_drawing_contact and Update_drawing_contact fill a DataSet with a SqlDataAdapter on the
' session's "cnGlobal" SqlConnection and copy the set properties into a DataRow; a
' SqlCommandBuilder then supplies the INSERT or UPDATE that the adapter sends.
' Delete_drawing_contact removes either one link by its key or every link of one drawing.
Imports System.Web

Public Class drawing_contact
    Private _drawing_contact_id As Guid
    Public Property drawing_contact_id() As Guid
        Get
            Return _drawing_contact_id
        End Get
        Set(ByVal Value As Guid)
            _drawing_contact_id = Value
        End Set
    End Property

    Private _drawing_id As Guid
    Public Property drawing_id() As Guid
        Get
            Return _drawing_id
        End Get
        Set(ByVal Value As Guid)
            _drawing_id = Value
        End Set
    End Property

    Private _ol_client_id As Nullable(Of Int16)
    Public Property ol_client_id() As Nullable(Of Int16)
        Get
            Return _ol_client_id
        End Get
        Set(ByVal Value As Nullable(Of Int16))
            _ol_client_id = Value
        End Set
    End Property

    Private _contact_id As Guid
    Public Property contact_id() As Guid
        Get
            Return _contact_id
        End Get
        Set(ByVal Value As Guid)
            _contact_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Both write methods replace these fields, so they hold only the objects of the latest call.
    ''' </summary>
    Private _ds_drawing_contact As Data.DataSet
    Private _da_drawing_contact As SqlClient.SqlDataAdapter
    Private _cmdBuilder As SqlClient.SqlCommandBuilder
    Public Function Insert_drawing_contact() As Boolean
        ' WHERE 1=2 returns no rows, only the column schema that NewRow and the command builder
        ' need.
        _da_drawing_contact = New SqlClient.SqlDataAdapter("SELECT * FROM drawing_contact WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        _ds_drawing_contact = New Data.DataSet()
        _da_drawing_contact.Fill(_ds_drawing_contact)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_drawing_contact)

        Dim drNew As Data.DataRow = _ds_drawing_contact.Tables(0).NewRow()
        drNew.BeginEdit()

        ' A key left at Guid.Empty is not written, so the new row's column stays DBNull.
        If drawing_contact_id <> System.Guid.Empty Then
            drNew("drawing_contact_id") = drawing_contact_id
        End If

        If drawing_id <> System.Guid.Empty Then
            drNew("drawing_id") = drawing_id
        End If

        If contact_id <> System.Guid.Empty Then
            drNew("contact_id") = contact_id
        End If

        ' An ol_client_id of Nothing leaves the column unwritten; a value such as 3 is stored.
        If ol_client_id IsNot Nothing Then
            drNew("ol_client_id") = ol_client_id
        End If

        drNew.EndEdit()
        _ds_drawing_contact.Tables(0).Rows.Add(drNew)
        _da_drawing_contact.Update(_ds_drawing_contact)

        Return True
    End Function

    ''' <summary>
    ''' Returns False without writing when no row has this drawing_contact_id, and True after saving
    ''' the one row found.
    ''' </summary>
    Public Function Update_drawing_contact(ByVal p_id As Guid) As Boolean
        Dim drEdit As Data.DataRow
        _da_drawing_contact = New SqlClient.SqlDataAdapter("SELECT * FROM drawing_contact WHERE drawing_contact_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        _ds_drawing_contact = New Data.DataSet()
        _da_drawing_contact.Fill(_ds_drawing_contact)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_drawing_contact)

        If _ds_drawing_contact.Tables(0).Rows.Count = 0 Then
            Return False
        End If
        drEdit = _ds_drawing_contact.Tables(0).Rows(0)
        drEdit.BeginEdit()

        ' Setting drawing_contact_id to a value other than p_id rewrites the loaded row's key.
        If drawing_contact_id <> System.Guid.Empty Then
            drEdit("drawing_contact_id") = drawing_contact_id
        End If

        If drawing_id <> System.Guid.Empty Then
            drEdit("drawing_id") = drawing_id
        End If

        If contact_id <> System.Guid.Empty Then
            drEdit("contact_id") = contact_id
        End If

        If ol_client_id IsNot Nothing Then
            drEdit("ol_client_id") = ol_client_id
        End If

        drEdit.EndEdit()
        _da_drawing_contact.Update(_ds_drawing_contact)

        Return True
    End Function

    ''' <summary>
    ''' When pDrawID is given, p_id is ignored and every row of that drawing is deleted. Example:
    ''' Delete_drawing_contact(Guid.Empty, id.ToString()) removes all contact links of that drawing.
    ''' </summary>
    Public Function Delete_drawing_contact(ByVal p_id As Guid, Optional pDrawID As String = "") As Boolean
        Dim strSql As String
        If pDrawID = String.Empty Then
            strSql = "DELETE FROM drawing_contact WHERE drawing_contact_id = '" & p_id.ToString & "';"
        Else
            ' Single quotes are doubled so the value stays inside the SQL string literal.
            strSql = "DELETE FROM drawing_contact WHERE drawing_id = '" & pDrawID.Replace("'", "''") & "';"
        End If

        Dim objNative As New SQLNative
        ' True when ExecuteSql returns a nonzero value.
        Return objNative.ExecuteSql(strSql, False) <> 0
    End Function
End Class
