' Holds one security group's column values in memory and writes them to the security_group table
' through the SqlConnection kept in the ASP.NET session under "cnGlobal". Callers set the
' properties they want stored, then call Insert_security_group for a new row or
' Update_security_group with an existing id. Both methods rebuild the adapter, load a schema or
' the target row, copy only the fields that carry a value, and let a SqlCommandBuilder generate
' the SQL. Deletion and the default-flag reset go through SQLNative with plain statement text
' instead. Reset_Default_Field_security_group clears the flag on every row, so it has to run
' before this group's row is saved.
Imports System.Data.SqlClient
Public Class security_group
    ''' <summary>
    ''' Adapter, data set and builder are recreated on every Insert or Update call, so they only
    ''' ever hold the objects from the most recent call.
    ''' </summary>
    Private _ds_security_group As DataSet
    Private _da_security_group As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    Private _security_group_id As Guid
    ''' <summary>
    ''' The nullable fields let the save methods tell an unset column, which is skipped, from one
    ''' deliberately set to 0. Strings use Nothing the same way, and Guids use Guid.Empty.
    ''' </summary>
    Private _ol_client_id As Integer?
    Private _name As String
    Private _sort_order As Integer?
    Private _shuffle As Integer?
    Private _is_default As Integer?
    Private _description As String

    Public Property security_group_id() As Guid
        Get
            Return _security_group_id
        End Get
        Set(ByVal Value As Guid)
            _security_group_id = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter converts Integer? to Integer, so reading it before any value is set throws
    ''' InvalidOperationException. The same holds for every Integer property here.
    ''' </summary>
    Public Property ol_client_id() As Integer
        Get
            Return (_ol_client_id)
        End Get
        Set(ByVal Value As Integer)
            _ol_client_id = Value
        End Set
    End Property

    Public Property name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    Public Property sort_order() As Integer
        Get
            Return (_sort_order)
        End Get
        Set(ByVal Value As Integer)
            _sort_order = Value
        End Set
    End Property

    Public Property shuffle() As Integer
        Get
            Return (_shuffle)
        End Get
        Set(ByVal Value As Integer)
            _shuffle = Value
        End Set
    End Property
    Public Property is_default() As Integer
        Get
            Return (_is_default)
        End Get
        Set(ByVal Value As Integer)
            _is_default = Value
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
    Public Sub New()
        fpSetVariableToNothing()
    End Sub


    ''' <summary>
    ''' Puts every field back into the unset state (Guid.Empty, empty nullables, Nothing strings),
    ''' so a fresh object writes no columns until properties are assigned.
    ''' </summary>
    Private Sub fpSetVariableToNothing()
        _security_group_id = Nothing
        _ol_client_id = Nothing
        _name = Nothing
        _sort_order = Nothing
        _shuffle = Nothing
        _is_default = Nothing
        _description = Nothing

    End Sub


    Public Function Insert_security_group() As Boolean
        ' WHERE 1=2 matches no rows but still loads the table's columns. This gives NewRow the
        ' correct schema and gives the builder a SELECT to derive its INSERT from.
        _da_security_group = New SqlDataAdapter("SELECT * FROM security_group WHERE 1=2;", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_security_group = New DataSet
        _da_security_group.Fill(_ds_security_group)

        ' Creating the builder attaches it to the adapter. Without it, Update would have no
        ' InsertCommand to run.
        _cmdBuilder = New SqlCommandBuilder(_da_security_group)

        Dim drNew As DataRow = _ds_security_group.Tables(0).NewRow

        drNew.BeginEdit()

        ' Comparing a Guid with Nothing compares it with Guid.Empty, so an empty id leaves the
        ' column unassigned in the new row.
        If _security_group_id <> Nothing Then
            drNew("security_group_id") = _security_group_id
        End If

        If _ol_client_id.HasValue Then
            drNew("ol_client_id") = _ol_client_id
        End If

        If Not _name Is Nothing Then
            drNew("name") = _name

        End If

        If _sort_order.HasValue Then
            drNew("sort_order") = _sort_order

        End If

        If _shuffle.HasValue Then
            drNew("shuffle") = _shuffle

        End If
        If _is_default.HasValue Then
            drNew("is_default") = _is_default
        End If

        If Not _description Is Nothing Then
            drNew("description") = _description

        End If
        drNew.EndEdit()
        _ds_security_group.Tables(0).Rows.Add(drNew)

        ' Sends the single added row as an INSERT. A database error surfaces as an exception, so
        ' reaching the return means the row was written.
        _da_security_group.Update(_ds_security_group)

        Return True
    End Function

    Public Function Update_security_group(ByVal p_id As Guid) As Boolean

        ' Loads only the row whose id matches p_id. The builder later derives the UPDATE from this
        ' SELECT.
        _da_security_group = New SqlDataAdapter("SELECT * FROM security_group WHERE security_group_id = '" & p_id.ToString & "';", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_security_group = New DataSet
        _da_security_group.Fill(_ds_security_group)

        _cmdBuilder = New SqlCommandBuilder(_da_security_group)

        ' An id with no matching row returns False and writes nothing.
        If _ds_security_group.Tables(0).Rows.Count = 0 Then Return False

        Dim drNew As DataRow = _ds_security_group.Tables(0).Rows(0)

        drNew.BeginEdit()

        ' Setting security_group_id to a Guid other than p_id rewrites the row's key. Fields left
        ' unset keep their stored values.
        If _security_group_id <> Nothing Then
            drNew("security_group_id") = _security_group_id
        End If

        If _ol_client_id.HasValue Then
            drNew("ol_client_id") = _ol_client_id
        End If

        If Not _name Is Nothing Then
            drNew("name") = _name

        End If

        If _sort_order.HasValue Then
            drNew("sort_order") = _sort_order

        End If

        If _shuffle.HasValue Then
            drNew("shuffle") = _shuffle

        End If
        If _is_default.HasValue Then
            drNew("is_default") = _is_default
        End If

        If Not _description Is Nothing Then
            drNew("description") = _description

        End If
        drNew.EndEdit()


        _da_security_group.Update(_ds_security_group)

        Return True

    End Function

    Public Function Delete_security_group(ByVal p_id As Guid) As Boolean

        Dim l_sql As String = "DELETE FROM security_group WHERE security_group_id = '" & p_id.ToString & "';"
        Dim cnnNative As New SQLNative
        ' Returns True whenever SQLNative.ExecuteSql gives back anything other than 0.
        Return cnnNative.ExecuteSql(l_sql, False) <> 0
    End Function
    Public Function Reset_Default_Field_security_group() As Boolean
        ' Runs only when this object's own flag is nonzero. For example, is_default = 1 issues the
        ' reset, while is_default = 0 skips to returning False.
        If Me.is_default <> 0 Then
            ' There is no WHERE clause, so the flag is cleared on every row, including this
            ' group's row if it is already stored.
            Dim l_sql As String = "UPDATE security_group SET is_default= 0;"
            Dim cnnNative As New SQLNative
            Return cnnNative.ExecuteSql(l_sql, False) <> 0

        End If
        Return False
    End Function
End Class
