' Holds the columns of one value_lists_values row and saves them through the SqlConnection kept in
' the ASP.NET session under "cnGlobal". Callers assign the properties they want written, then call
' Insert_value_lists_values to add a row or Update_value_lists_values with an existing
' vl_values_id to change one. Each call rebuilds a SqlDataAdapter, fills a DataSet with either the
' empty schema or the matching row, and copies every assigned field, skipping the rest. A
' SqlCommandBuilder then generates the INSERT or UPDATE. Delete_value_lists_values runs a plain
' DELETE through SQLNative instead of the adapter.
Imports System.Data.SqlClient
Public Class value_lists_values
    ''' <summary>
    ''' These are overwritten by each Insert or Update call, so they keep only the objects from the
    ''' latest one.
    ''' </summary>
    Private _ds_value_lists_values As DataSet
    Private _da_value_lists_values As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    Private _vl_values_id As Guid
    ''' <summary>
    ''' Each Integer? field can be empty, which the save methods treat as "do not write this
    ''' column". The Integer properties throw if read while empty.
    ''' </summary>
    Private _vl_id As Integer?
    Private _tmp_id As Integer?
    Private _sort_order As Integer?
    Private _shuffle As Integer?
    ''' <summary>
    ''' String fields treat Nothing as unset. An empty string "" counts as a value and is written.
    ''' </summary>
    Private _qb_type As String
    Private _ol_client_id As Integer?
    Private _name As String
    Private _is_system As Integer?
    Private _is_default As Integer?
    Private _is_active As Integer?
    Private _description As String
    Private _code As String
    Private _category As String
    Private _addflag As Integer?

    Public Property vl_values_id() As Guid
        Get
            Return _vl_values_id
        End Get
        Set(ByVal Value As Guid)
            _vl_values_id = Value
        End Set
    End Property

    Public Property vl_id() As Integer
        Get
            Return (_vl_id)
        End Get
        Set(ByVal Value As Integer)
            _vl_id = Value
        End Set
    End Property

    Public Property tmp_id() As Integer
        Get
            Return (_tmp_id)
        End Get
        Set(ByVal Value As Integer)
            _tmp_id = Value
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

    Public Property qb_type() As String
        Get
            Return _qb_type
        End Get
        Set(ByVal Value As String)
            _qb_type = Value
        End Set
    End Property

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

    Public Property is_system() As Integer
        Get
            Return (_is_system)
        End Get
        Set(ByVal Value As Integer)
            _is_system = Value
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

    Public Property is_active() As Integer
        Get
            Return (_is_active)
        End Get
        Set(ByVal Value As Integer)
            _is_active = Value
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


    Public Property code() As String
        Get
            Return _code
        End Get
        Set(ByVal Value As String)
            _code = Value
        End Set
    End Property

    Public Property category() As String
        Get
            Return _category
        End Get
        Set(ByVal Value As String)
            _category = Value
        End Set
    End Property
    Public Property addflag() As Integer
        Get
            Return (_addflag)
        End Get
        Set(ByVal Value As Integer)
            _addflag = Value
        End Set
    End Property

    Public Sub New()
        fpSetVariableToNothing()
    End Sub


    ''' <summary>
    ''' Resets all fifteen fields to their unset forms, so a new object writes no column until a
    ''' property is assigned.
    ''' </summary>
    Private Sub fpSetVariableToNothing()
        _vl_values_id = Nothing
        _vl_id = Nothing
        _tmp_id = Nothing
        _sort_order = Nothing
        _shuffle = Nothing
        _qb_type = Nothing
        _ol_client_id = Nothing
        _name = Nothing
        _is_system = Nothing
        _is_default = Nothing
        _is_active = Nothing
        _description = Nothing
        _code = Nothing
        _category = Nothing
        _addflag = Nothing
    End Sub


    Public Function Insert_value_lists_values() As Boolean
        ' WHERE 1=2 returns no rows, yet the DataSet still receives every column. This is what
        ' NewRow and the SqlCommandBuilder need.
        _da_value_lists_values = New SqlDataAdapter("SELECT * FROM value_lists_values WHERE 1=2;", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_value_lists_values = New DataSet
        _da_value_lists_values.Fill(_ds_value_lists_values)

        ' Building this ties an INSERT generator to the adapter, and the Update call below relies
        ' on it.
        _cmdBuilder = New SqlCommandBuilder(_da_value_lists_values)

        ' The new row starts with DBNull in every column. Only assigned fields below replace that.
        Dim drNew As DataRow = _ds_value_lists_values.Tables(0).NewRow

        drNew.BeginEdit()

        ' Guid.Empty counts as unset, so an empty vl_values_id is not written into the row.
        If _vl_values_id <> Nothing Then
            drNew("vl_values_id") = _vl_values_id
        End If

        ' Worked example: after New(), setting vl_id = 3 and name = "X" makes only vl_id and name
        ' pass their checks. Every other column stays DBNull in the row sent to the database.
        If _vl_id.HasValue Then
            drNew("vl_id") = _vl_id
        End If

        If _tmp_id.HasValue Then
            drNew("tmp_id") = _tmp_id
        End If

        If _sort_order.HasValue Then
            drNew("sort_order") = _sort_order
        End If

        If _shuffle.HasValue Then
            drNew("shuffle") = _shuffle
        End If

        ' Checks for Nothing rather than for an empty string, so qb_type = "" is still stored.
        If Not _qb_type Is Nothing Then
            drNew("qb_type") = _qb_type
        End If

        If _ol_client_id.HasValue Then
            drNew("ol_client_id") = _ol_client_id
        End If
        If Not _name Is Nothing Then
            drNew("name") = _name
        End If

        ' A flag set to 0 has a value and is written as 0. Only a never-assigned flag is skipped.
        If _is_system.HasValue Then
            drNew("is_system") = _is_system
        End If
        If _is_default.HasValue Then
            drNew("is_default") = _is_default
        End If
        If _is_active.HasValue Then
            drNew("is_active") = _is_active
        End If
        If Not _description Is Nothing Then
            drNew("description") = _description
        End If

        If Not _code Is Nothing Then
            drNew("code") = _code
        End If

        If Not _category Is Nothing Then
            drNew("category") = _category
        End If
        If _addflag.HasValue Then
            drNew("addflag") = _addflag
        End If
        drNew.EndEdit()
        _ds_value_lists_values.Tables(0).Rows.Add(drNew)

        ' Sends the one new row as an INSERT. Errors surface as exceptions, so the method returns
        ' True once this line completes.
        _da_value_lists_values.Update(_ds_value_lists_values)

        Return True
    End Function

    Public Function Update_value_lists_values(ByVal p_id As Guid) As Boolean

        ' Loads only the row whose vl_values_id equals p_id. The builder derives the UPDATE from
        ' this SELECT.
        _da_value_lists_values = New SqlDataAdapter("SELECT * FROM value_lists_values WHERE vl_values_id = '" & p_id.ToString & "';", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_value_lists_values = New DataSet
        _da_value_lists_values.Fill(_ds_value_lists_values)

        _cmdBuilder = New SqlCommandBuilder(_da_value_lists_values)

        ' Returns False when no row has that id, leaving the table untouched.
        If _ds_value_lists_values.Tables(0).Rows.Count = 0 Then Return False

        ' The loaded row is edited in place, so columns whose fields are unset keep their stored
        ' values.
        Dim drNew As DataRow = _ds_value_lists_values.Tables(0).Rows(0)

        drNew.BeginEdit()

        ' Assigning a vl_values_id different from p_id changes the row's key to that value.
        If _vl_values_id <> Nothing Then
            drNew("vl_values_id") = _vl_values_id
        End If

        If _vl_id.HasValue Then
            drNew("vl_id") = _vl_id
        End If

        If _tmp_id.HasValue Then
            drNew("tmp_id") = _tmp_id
        End If

        ' Worked example: an object with only sort_order = 5 assigned updates that one column, and
        ' the other fourteen keep what the row held.
        If _sort_order.HasValue Then
            drNew("sort_order") = _sort_order
        End If

        If _shuffle.HasValue Then
            drNew("shuffle") = _shuffle
        End If

        If Not _qb_type Is Nothing Then
            drNew("qb_type") = _qb_type
        End If

        If _ol_client_id.HasValue Then
            drNew("ol_client_id") = _ol_client_id
        End If
        If Not _name Is Nothing Then
            drNew("name") = _name
        End If

        If _is_system.HasValue Then
            drNew("is_system") = _is_system
        End If
        If _is_default.HasValue Then
            drNew("is_default") = _is_default
        End If
        If _is_active.HasValue Then
            drNew("is_active") = _is_active
        End If
        If Not _description Is Nothing Then
            drNew("description") = _description
        End If

        ' As with the other strings, Nothing keeps the stored code, while "" replaces it with an
        ' empty string.
        If Not _code Is Nothing Then
            drNew("code") = _code
        End If

        If Not _category Is Nothing Then
            drNew("category") = _category
        End If
        If _addflag.HasValue Then
            drNew("addflag") = _addflag
        End If
        drNew.EndEdit()


        ' Writes the edited row back. A failed write throws instead of returning False.
        _da_value_lists_values.Update(_ds_value_lists_values)

        Return True

    End Function

    Public Function Delete_value_lists_values(ByVal p_id As Guid) As Boolean

        ' Removes the row whose vl_values_id matches p_id.
        Dim l_sql As String = "DELETE FROM value_lists_values WHERE vl_values_id = '" & p_id.ToString & "';"
        Dim cnnNative As New SQLNative
        ' Returns True whenever ExecuteSql returns a nonzero value.
        Return cnnNative.ExecuteSql(l_sql, False) <> 0
    End Function
End Class
