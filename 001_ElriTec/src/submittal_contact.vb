' Maps one row of submittal_contact, which pairs a submittal_id with a contact_id, and writes it
' with the same steps as the submittal class. Those steps are a Fill on the session connection
' "cnGlobal" (schema only or one row), a SqlCommandBuilder, and an adapter Update. Insert and
' update copy only the properties that hold a value. The two deletes send DELETE statements
' through SQLNative: one removes a single link and the other removes every link of a submittal.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Public Class submittal_contact

    Private _submittal_contact_id As Guid
    Private _submittal_id As Guid
    Private _ol_client_id As Nullable(Of Short)
    Private _contact_id As Guid

    Private _ds_submittal_contact As DataSet
    Private _da_submittal_contact As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    Public Property submittal_contact_id() As Guid
        Get
            Return Me._submittal_contact_id
        End Get
        Set(ByVal value As Guid)
            Me._submittal_contact_id = value
        End Set
    End Property

    Public Property submittal_id() As Guid
        Get
            Return Me._submittal_id
        End Get
        Set(ByVal value As Guid)
            Me._submittal_id = value
        End Set
    End Property

    Public Property ol_client_id() As Nullable(Of Short)
        Get
            Return Me._ol_client_id
        End Get
        Set(ByVal value As Nullable(Of Short))
            Me._ol_client_id = value
        End Set
    End Property

    Public Property contact_id() As Guid
        Get
            Return Me._contact_id
        End Get
        Set(ByVal value As Guid)
            Me._contact_id = value
        End Set
    End Property


    ''' <summary>
    ''' Adds one link row. An unset submittal_contact_id, submittal_id or contact_id stays DBNull in
    ''' the row sent. Returns True once Update returns, without checking affected rows; exceptions
    ''' reach the caller.
    ''' </summary>
    Public Function Insert_submittal_contact() As Boolean
        _da_submittal_contact = New SqlDataAdapter("SELECT * FROM submittal_contact WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_submittal_contact = New DataSet
        _da_submittal_contact.Fill(_ds_submittal_contact)
        _cmdBuilder = New SqlCommandBuilder(_da_submittal_contact)

        Dim dr As DataRow
        dr = _ds_submittal_contact.Tables(0).NewRow()
        dr.BeginEdit()
        If Me.submittal_contact_id <> Nothing Then dr("submittal_contact_id") = Me.submittal_contact_id
        If Me.submittal_id <> Nothing Then dr("submittal_id") = Me.submittal_id
        If Me.contact_id <> Nothing Then dr("contact_id") = Me.contact_id
        If Me.ol_client_id IsNot Nothing Then dr("ol_client_id") = Me.ol_client_id
        dr.EndEdit()

        _ds_submittal_contact.Tables(0).Rows.Add(dr)
        _da_submittal_contact.Update(_ds_submittal_contact)

        Return True

    End Function
    ''' <summary>
    ''' Finds the link whose submittal_contact_id is p_id and overwrites the set properties. Returns
    ''' False when no row matches, and unset properties keep their stored values.
    ''' </summary>
    Public Function Update_submittal_contact(ByVal p_id As Guid) As Boolean
        _da_submittal_contact = New SqlDataAdapter("SELECT * FROM submittal_contact WHERE submittal_contact_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_submittal_contact = New DataSet
        _da_submittal_contact.Fill(_ds_submittal_contact)
        _cmdBuilder = New SqlCommandBuilder(_da_submittal_contact)
        If _ds_submittal_contact.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        Dim dr As DataRow
        dr = _ds_submittal_contact.Tables(0).Rows(0)
        dr.BeginEdit()
        If Me.submittal_contact_id <> Nothing Then dr("submittal_contact_id") = Me.submittal_contact_id
        If Me.submittal_id <> Nothing Then dr("submittal_id") = Me.submittal_id
        If Me.contact_id <> Nothing Then dr("contact_id") = Me.contact_id
        If Me.ol_client_id IsNot Nothing Then dr("ol_client_id") = Me.ol_client_id
        dr.EndEdit()

        _da_submittal_contact.Update(_ds_submittal_contact)

        Return True
    End Function
    ''' <summary>
    ''' Removes one link by its own key. Returns whether ExecuteSql's result is nonzero.
    ''' </summary>
    Public Function Delete_submittal_contact(ByVal p_id As Guid) As Boolean
        Dim strsql As String = "DELETE FROM submittal_contact WHERE submittal_contact_id = '" & p_id.ToString & "';"
        Dim SqlNat As New SQLNative
        Return SqlNat.ExecuteSql(strsql, False) <> 0
    End Function
    ''' <summary>
    ''' Removes every link of one submittal by matching on submittal_id rather than on the row key.
    ''' This is the counterpart to Delete_submittal(p_id) in the submittal class when the same key
    ''' is passed.
    ''' </summary>
    Public Function Delete_submittal_contact_By_SubmittalID(ByVal p_id As Guid) As Boolean
        Dim strsql As String = "DELETE FROM submittal_contact WHERE submittal_id = '" & p_id.ToString & "';"
        Dim SqlNat As New SQLNative
        Return SqlNat.ExecuteSql(strsql, False) <> 0
    End Function

End Class
