' Maps one pref_communication_types row to typed properties and writes it through ADO.NET data
' adapters, using the SqlConnection stored in the session under "cnGlobal". Insert and Update each
' fill a fresh DataSet, let a SqlCommandBuilder derive the SQL, copy only the fields that hold a
' value into the row, and call Update. Delete instead runs a direct DELETE through SQLNative. Set
' properties before calling Insert or Update, because unset fields are skipped rather than written
' as NULL.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Public Class pref_communication_types
    Inherits System.Object


    ''' <summary>
    ''' The values have gaps (there is no 1 or 3), so they must be stored by their assigned number,
    ''' not by their position in the list.
    ''' </summary>
    Public Enum Image_Type_Vale
        blank_image__png = 0
        comm_email__png = 2
        comm_fax__png = 4
        comm_Home__png = 5
        comm_mobile__gif = 6
        comm_mobile__png = 7
        comm_other__gif = 8
        comm_Pager__png = 9
        comm_Phone__png = 10
        comm_skype__png = 11
        comm_web__png = 12
        comm_Work__png = 13
    End Enum


    ''' <summary>
    ''' Kept as fields between calls, but each Insert or Update call replaces all three with new
    ''' instances.
    ''' </summary>
    Private _ds_pref_communication_types As DataSet
    Private _da_pref_communication_types As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder
    Private _communication_type_id As Guid
    ''' <summary>
    ''' The nullable backing fields record whether a property was ever set. Insert and Update test
    ''' them with IsNot Nothing to decide which columns to touch.
    ''' </summary>
    Private _ol_client_id As Nullable(Of Integer)
    Private _addflag As Nullable(Of Integer)
    Private _description As String
    Private _item_image As Nullable(Of Integer)
    Private _sort_order As Nullable(Of Integer)
    Private _shuffle As Nullable(Of Integer)
    Private _system_type_id As Nullable(Of Integer)
    Private _is_system_type As Nullable(Of Integer)


    Public Sub New()
        MyBase.New()
        ' Clears every field, so a new object starts with nothing marked as set.
        fpSetVariableToNothing()
    End Sub


    Public Property communication_type_id() As Guid
        Get
            Return _communication_type_id

        End Get
        Set(ByVal Value As Guid)
            _communication_type_id = Value
        End Set
    End Property


    Public Property ol_client_id() As Integer
        Get
            ' The getter narrows the nullable field to Integer, which throws while the field holds
            ' no value. Read each Integer property only after it has been set.
            Return _ol_client_id

        End Get
        Set(ByVal Value As Integer)
            _ol_client_id = Value
        End Set
    End Property


    Public Property addflag() As Integer
        Get
            Return _addflag

        End Get
        Set(ByVal Value As Integer)
            _addflag = Value
        End Set
    End Property


    Public Property description() As String
        Get
            Return _description

        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property


    Public Property item_image() As Integer
        Get
            Return _item_image

        End Get
        Set(ByVal Value As Integer)
            _item_image = Value
        End Set
    End Property


    Public Property sort_order() As Integer
        Get
            Return _sort_order

        End Get
        Set(ByVal Value As Integer)
            _sort_order = Value
        End Set
    End Property


    Public Property shuffle() As Integer
        Get
            Return _shuffle

        End Get
        Set(ByVal Value As Integer)
            _shuffle = Value
        End Set
    End Property


    Public Property system_type_id() As Integer
        Get
            Return _system_type_id

        End Get
        Set(ByVal Value As Integer)
            _system_type_id = Value
        End Set
    End Property


    Public Property is_system_type() As Integer
        Get
            Return _is_system_type

        End Get
        Set(ByVal Value As Integer)
            _is_system_type = Value
        End Set
    End Property


    Private Sub fpSetVariableToNothing()
        _communication_type_id = Nothing
        _ol_client_id = Nothing
        _addflag = Nothing
        _description = Nothing
        _item_image = Nothing
        _sort_order = Nothing
        _shuffle = Nothing
        _system_type_id = Nothing
        _is_system_type = Nothing

    End Sub


    Public Function Insert_pref_communication_types() As Boolean
        ' WHERE 1=2 returns no rows but still fills the table schema, so NewRow gets the real
        ' columns and the command builder can form an INSERT.
        _da_pref_communication_types = New SqlDataAdapter("SELECT * FROM pref_communication_types WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_pref_communication_types = New DataSet
        _da_pref_communication_types.Fill(_ds_pref_communication_types)
        _cmdBuilder = New SqlCommandBuilder(_da_pref_communication_types)
        Dim newRow As DataRow = _ds_pref_communication_types.Tables(0).NewRow()

        newRow.BeginEdit()
        ' An id still at its default value is not copied into the row.
        If _communication_type_id <> Nothing Then newRow("communication_type_id") = _communication_type_id
        If _ol_client_id IsNot Nothing Then newRow("ol_client_id") = _ol_client_id
        If _addflag IsNot Nothing Then newRow("addflag") = _addflag
        If _description IsNot Nothing Then newRow("description") = _description
        If _item_image IsNot Nothing Then newRow("item_image") = _item_image
        If _sort_order IsNot Nothing Then newRow("sort_order") = _sort_order
        If _shuffle IsNot Nothing Then newRow("shuffle") = _shuffle
        If _system_type_id IsNot Nothing Then newRow("system_type_id") = _system_type_id
        If _is_system_type IsNot Nothing Then newRow("is_system_type") = _is_system_type

        newRow.EndEdit()
        _ds_pref_communication_types.Tables(0).Rows.Add(newRow)
        ' The adapter sends the added row as an INSERT built by _cmdBuilder. A database error
        ' surfaces as an exception, so True only means the call completed.
        _da_pref_communication_types.Update(_ds_pref_communication_types)
        Return True


    End Function


    Public Function Update_pref_communication_types(ByVal p_id As Guid) As Boolean
        ' p_id.ToString gives the hyphenated form, which is compared against the column as a
        ' quoted string.
        _da_pref_communication_types = New SqlDataAdapter("SELECT * FROM pref_communication_types WHERE communication_type_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_pref_communication_types = New DataSet
        _da_pref_communication_types.Fill(_ds_pref_communication_types)
        ' The command builder can produce an UPDATE only if this SELECT returns key column
        ' information for the table.
        _cmdBuilder = New SqlCommandBuilder(_da_pref_communication_types)
        ' When no row matches, the method returns False without writing anything, though the
        ' adapter has already queried the database.
        If _ds_pref_communication_types.Tables(0).Rows.Count = 0 Then Return False
        Dim updateRow As DataRow = _ds_pref_communication_types.Tables(0).Rows(0)


        updateRow.BeginEdit()
        ' Only fields that hold a value overwrite the stored column. The others keep their current
        ' database value, so this method cannot set a column to NULL.
        If _communication_type_id <> Nothing Then updateRow("communication_type_id") = _communication_type_id
        If _ol_client_id IsNot Nothing Then updateRow("ol_client_id") = _ol_client_id
        If _addflag IsNot Nothing Then updateRow("addflag") = _addflag
        If _description IsNot Nothing Then updateRow("description") = _description
        If _item_image IsNot Nothing Then updateRow("item_image") = _item_image
        If _sort_order IsNot Nothing Then updateRow("sort_order") = _sort_order
        If _shuffle IsNot Nothing Then updateRow("shuffle") = _shuffle
        If _system_type_id IsNot Nothing Then updateRow("system_type_id") = _system_type_id
        If _is_system_type IsNot Nothing Then updateRow("is_system_type") = _is_system_type

        updateRow.EndEdit()
        ' Only the first matching row was edited, so at most one row is sent as an UPDATE.
        _da_pref_communication_types.Update(_ds_pref_communication_types)
        Return True

    End Function


    Public Function Delete_pref_communication_types(ByVal p_id As Guid) As Boolean
        Dim strSQL As String = "DELETE FROM pref_communication_types WHERE communication_type_id = '" & p_id.ToString & "';"
        Dim clsSql As New SQLNative

        ' Returns True when ExecuteSql returns a nonzero value. The second argument is passed as
        ' False.
        Return clsSql.ExecuteSql(strSQL, False) <> 0

    End Function
End Class
