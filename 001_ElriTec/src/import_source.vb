' Maps one import_source table row to an object. Callers assign the column properties they want
' written, then call Insert_import_source to add a row or Update_import_source to overwrite the
' row with a given id. Both methods open a SqlDataAdapter on the session connection and let a
' SqlCommandBuilder derive the write command from the adapter's SELECT. They copy only the fields
' that were set into the DataRow. Set fields stay set after a call, so reusing an instance writes
' them again, while the two deletes send plain SQL through SQLNative.
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient

Public Class import_source

    ''' <summary>
    ''' Working objects that each Insert or Update call replaces; after a call they hold that call's
    ''' table and generated commands.
    ''' </summary>
    Private _ds_import_source As DataSet
    Private _da_import_source As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    ''' <summary>
    ''' Column values. Nothing, or the default Guid for Guid fields, means unset, and Insert and
    ''' Update skip unset columns.
    ''' </summary>
    Private _import_source_id As Guid
    Private _field_name As String
    Private _sort_order As Nullable(Of Integer)
    Private _ol_client_id As Nullable(Of Integer)
    Private _import_type_id As Guid
    Private _import_template_id As Guid
    Private _import_destination_id As Guid
    Private _shuffle As Nullable(Of Integer)

    Public Sub New()
        fpSetVariableToNothing()
    End Sub

    Public Property import_source_id() As Guid
        Get
            Return _import_source_id
        End Get
        Set(value As Guid)
            _import_source_id = value
        End Set
    End Property

    Public Property field_name() As String
        Get
            Return _field_name
        End Get
        Set(value As String)
            _field_name = value
        End Set
    End Property

    ''' <summary>
    ''' Integer-facing property over a Nullable field. Any assignment, even 0, marks the column as
    ''' set, so Insert and Update will write it.
    ''' </summary>
    Public Property sort_order() As Integer
        Get
            Return _sort_order
        End Get
        Set(value As Integer)
            _sort_order = value
        End Set
    End Property

    Public Property ol_client_id() As Integer
        Get
            Return _ol_client_id
        End Get
        Set(value As Integer)
            _ol_client_id = value
        End Set
    End Property

    Public Property import_type_id() As Guid
        Get
            Return _import_type_id
        End Get
        Set(value As Guid)
            _import_type_id = value
        End Set
    End Property

    Public Property import_template_id() As Guid
        Get
            Return _import_template_id
        End Get
        Set(value As Guid)
            _import_template_id = value
        End Set
    End Property

    Public Property import_destination_id() As Guid
        Get
            Return _import_destination_id
        End Get
        Set(value As Guid)
            _import_destination_id = value
        End Set
    End Property

    Public Property shuffle() As Integer
        Get
            Return _shuffle
        End Get
        Set(value As Integer)
            _shuffle = value
        End Set
    End Property

    ''' <summary>
    ''' Runs only from the constructor, so a new instance writes no column until a property is
    ''' assigned.
    ''' </summary>
    Private Sub fpSetVariableToNothing()

        _import_source_id = CType(Nothing, Guid)
        _field_name = Nothing
        _sort_order = Nothing
        _ol_client_id = Nothing
        _import_type_id = CType(Nothing, Guid)
        _import_template_id = CType(Nothing, Guid)
        _import_destination_id = CType(Nothing, Guid)
        _shuffle = Nothing

    End Sub

    ''' <summary>
    ''' Adds one row built from the set fields and returns True once the adapter's Update returns;
    ''' database errors surface as exceptions, not as False.
    ''' </summary>
    Public Function Insert_import_source() As Boolean

        Dim dr As DataRow
        Dim cnGlobal As SqlConnection


        ' The connection is read from session state, so a live HttpContext whose session holds
        ' "cnGlobal" is required.
        cnGlobal = HttpContext.Current.Session("cnGlobal")

        ' WHERE 1=2 matches no rows, so Fill gives an empty table that still carries the column
        ' schema NewRow and the command builder need.
        _da_import_source = New SqlDataAdapter("SELECT * FROM import_source WHERE 1=2;", cnGlobal)
        _ds_import_source = New DataSet()
        _da_import_source.Fill(_ds_import_source)
        _cmdBuilder = New SqlCommandBuilder(_da_import_source)

        dr = _ds_import_source.Tables(0).NewRow()

        dr.BeginEdit()

	    If _import_source_id <> CType(Nothing, Guid) Then
	        dr("import_source_id") = _import_source_id
	    End If

	    If _field_name IsNot Nothing Then
	        dr("field_name") = _field_name
	    End If

	    If _sort_order IsNot Nothing Then
	        dr("sort_order") = _sort_order
	    End If

	    If _ol_client_id IsNot Nothing Then
	        dr("ol_client_id") = _ol_client_id
	    End If

	    If _import_type_id <> CType(Nothing, Guid) Then
	        dr("import_type_id") = _import_type_id
	    End If

	    If _import_template_id <> CType(Nothing, Guid) Then
	        dr("import_template_id") = _import_template_id
	    End If

	    If _import_destination_id <> CType(Nothing, Guid) Then
	        dr("import_destination_id") = _import_destination_id
	    End If

	    If _shuffle IsNot Nothing Then
	        dr("shuffle") = _shuffle
	    End If


        dr.EndEdit()

        ' Adding the row puts it in Added state, which is what makes Update issue an INSERT for
        ' it.
        _ds_import_source.Tables(0).Rows.Add(dr)

        _da_import_source.Update(_ds_import_source)

	    Return True

    End Function

    ''' <summary>
    ''' Loads the row whose import_source_id equals p_id, overwrites only the set columns and saves
    ''' it; returns False without writing when no row matches.
    ''' </summary>
    Public Function Update_import_source(ByVal p_id As Guid) As Boolean

        Dim dr As DataRow
        Dim cnGlobal As SqlConnection

        cnGlobal = HttpContext.Current.Session("cnGlobal")

        _da_import_source = New SqlDataAdapter("SELECT * FROM import_source WHERE import_source_id = '" & p_id.ToString() & "';", cnGlobal)
        _ds_import_source = New DataSet()
        _da_import_source.Fill(_ds_import_source)
        ' The builder derives UPDATE from this SELECT, which depends on the result including the
        ' table's key column.
        _cmdBuilder = New SqlCommandBuilder(_da_import_source)

        If _ds_import_source.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        dr = _ds_import_source.Tables(0).Rows(0)

        dr.BeginEdit()

	    ' When import_source_id was assigned, the row's key itself is rewritten, so an update can
	    ' move the row to another id.
	    If _import_source_id <> CType(Nothing, Guid) Then
	        dr("import_source_id") = _import_source_id
	    End If

	    If _field_name IsNot Nothing Then
	        dr("field_name") = _field_name
	    End If

	    If _sort_order IsNot Nothing Then
	        dr("sort_order") = _sort_order
	    End If

	    If _ol_client_id IsNot Nothing Then
	        dr("ol_client_id") = _ol_client_id
	    End If

	    If _import_type_id <> CType(Nothing, Guid) Then
	        dr("import_type_id") = _import_type_id
	    End If

	    If _import_template_id <> CType(Nothing, Guid) Then
	        dr("import_template_id") = _import_template_id
	    End If

	    If _import_destination_id <> CType(Nothing, Guid) Then
	        dr("import_destination_id") = _import_destination_id
	    End If

	    If _shuffle IsNot Nothing Then
	        dr("shuffle") = _shuffle
	    End If


        dr.EndEdit()

        _da_import_source.Update(_ds_import_source)

	    Return True


    End Function

    ''' <summary>
    ''' Returns whatever SQLNative.ExecuteSql reports for removing the row with id p_id.
    ''' </summary>
    Public Function Delete_import_source(ByVal p_id As Guid) As Boolean

        Dim strSql As String
        Dim oNative As SQLNative

        strSql = "DELETE FROM import_source WHERE import_source_id = '" & p_id.ToString() & "';"

        oNative = New SQLNative
        Return (oNative.ExecuteSql(strSql, False))

    End Function

    ''' <summary>
    ''' Removes every source linked to template p_id in one statement; a template with three sources
    ''' loses all three.
    ''' </summary>
    Public Function Delete_import_source_by_import_template_id(ByVal p_id As Guid) As Boolean

        Dim strSql As String
        Dim oNative As SQLNative

        strSql = "DELETE FROM import_source WHERE import_template_id = '" & p_id.ToString() & "';"

        oNative = New SQLNative
        Return (oNative.ExecuteSql(strSql, False))

    End Function

End Class
