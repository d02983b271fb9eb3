' Maintains the home_master_items table, which describes items by form name, item type,
' description, ordering and shuffle value. Callers fill the properties and call
' Insert_home_master_items, or call Update_home_master_items with an item key. Either call loads
' rows over the session connection "cnGlobal" and lets a SqlCommandBuilder write back only the
' columns that were set. Delete_home_master_items removes one item by key with plain SQL run
' through SQLNative.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Public Class home_master_items


    ''' <summary>
    ''' The adapter, data set and builder are replaced on each insert or update; the builder listens
    ''' to the adapter to supply its generated commands.
    ''' </summary>
    Private _ds_home_master_items As DataSet
    Private _da_home_master_items As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

#Region "PROPERTIES DECLARATION"
    Private _home_master_item_id As Guid
    Private _form_name As String
    ''' <summary>
    ''' Nullable backing fields let the write methods skip integers that were never assigned, while
    ''' still storing an explicit 0.
    ''' </summary>
    Private _sort_order As Nullable(Of Integer)
    Private _shuffle As Nullable(Of Integer)
    Private _item_type As String
    Private _description As String
#End Region

    Public Sub New()
        fpSetVariableToNothing()
    End Sub

#Region "PROPERTIES"

    Public Property home_master_item_id() As Guid
        Get
            Return _home_master_item_id
        End Get
        Set(ByVal Value As Guid)
            _home_master_item_id = Value
        End Set
    End Property

    Public Property form_name() As String
        Get
            Return _form_name
        End Get
        Set(ByVal Value As String)
            _form_name = Value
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

    Public Property item_type() As String
        Get
            Return _item_type
        End Get
        Set(ByVal Value As String)
            _item_type = Value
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

#End Region

#Region "FORM METHODS"
    ''' <summary>
    ''' Resets all fields to unset. The constructor and Insert_home_master_items both rely on this
    ''' so that only freshly assigned values are written.
    ''' </summary>
    Private Sub fpSetVariableToNothing()
        _home_master_item_id = Nothing
        _form_name = Nothing
        _sort_order = Nothing
        _shuffle = Nothing
        _item_type = Nothing
        _description = Nothing

    End Sub

    ''' <summary>
    ''' Always returns True if it finishes; database errors surface as exceptions.
    ''' </summary>
    Public Function Insert_home_master_items() As Boolean
        'create data adapter and dataset
        _da_home_master_items = New SqlDataAdapter("SELECT * FROM home_master_items WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_home_master_items = New DataSet
        ' The 1=2 filter returns no rows, only the column schema, so NewRow below gets the table's
        ' real columns.
        _da_home_master_items.Fill(_ds_home_master_items)
        _cmdBuilder = New SqlCommandBuilder(_da_home_master_items)
        'add a new record
        Dim drnewrow As DataRow = _ds_home_master_items.Tables(0).NewRow
        drnewrow.BeginEdit()

        ' An item key left as Guid.Empty is not written, so the column stays DBNull in the new
        ' row.
        If home_master_item_id <> Nothing Then drnewrow("home_master_item_id") = home_master_item_id
        If form_name IsNot Nothing Then drnewrow("form_name") = form_name
        ' The Nullable fields are tested directly, because the Integer properties always report a
        ' number.
        If _sort_order IsNot Nothing Then drnewrow("sort_order") = _sort_order
        If _shuffle IsNot Nothing Then drnewrow("shuffle") = _shuffle
        If item_type IsNot Nothing Then drnewrow("item_type") = item_type
        If description IsNot Nothing Then drnewrow("description") = description
        drnewrow.EndEdit()

        ' The row must be in the table in the Added state for Update to issue an INSERT for it.
        _ds_home_master_items.Tables(0).Rows.Add(drnewrow)
        'Update data adapter
        _da_home_master_items.Update(_ds_home_master_items)


        ' Clears the fields, so values from this insert do not leak into the next one.
        fpSetVariableToNothing()



        Return True
    End Function

    ''' <summary>
    ''' Returns False when no item matches p_id. Otherwise only the set columns of that one row are
    ''' changed.
    ''' </summary>
    Public Function Update_home_master_items(ByVal p_id As Guid) As Boolean
        'create data adapter and dataset
        _da_home_master_items = New SqlDataAdapter("SELECT * FROM home_master_items WHERE home_master_item_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_home_master_items = New DataSet
        _da_home_master_items.Fill(_ds_home_master_items)
        _cmdBuilder = New SqlCommandBuilder(_da_home_master_items)

        If _ds_home_master_items.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        ' Columns whose properties are unset keep their current database values, so callers set
        ' only what should change.
        Dim drnewrow As DataRow = _ds_home_master_items.Tables(0).Rows(0)
        drnewrow.BeginEdit()
        If home_master_item_id <> Nothing Then drnewrow("home_master_item_id") = home_master_item_id
        If form_name IsNot Nothing Then drnewrow("form_name") = form_name
        If _sort_order IsNot Nothing Then drnewrow("sort_order") = _sort_order
        If _shuffle IsNot Nothing Then drnewrow("shuffle") = _shuffle
        If item_type IsNot Nothing Then drnewrow("item_type") = item_type
        If description IsNot Nothing Then drnewrow("description") = description
        drnewrow.EndEdit()

        'Update data adapter
        _da_home_master_items.Update(_ds_home_master_items)

        ' The fields are left as they are after an update, unlike after an insert.
        Return True
    End Function

    ''' <summary>
    ''' Returns the result reported by SQLNative.ExecuteSql for the DELETE of the single key.
    ''' </summary>
    Public Function Delete_home_master_items(ByVal p_id As Guid) As Boolean
        Dim strSql As String = "DELETE FROM home_master_items WHERE home_master_item_id = '" & p_id.ToString & "';"
        Dim cnn As New SQLNative
        Return cnn.ExecuteSql(strSql, False)
    End Function


#End Region

End Class
