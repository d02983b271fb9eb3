' Maps one row of the chart_categories table onto fields and writes it back through ADO.NET.
' Callers set the properties they need, then call Insert_chart_categories or
' Update_chart_categories. Both build a SqlDataAdapter on the SqlConnection stored in the ASP.NET
' session under "cnGlobal" and let a SqlCommandBuilder generate the write command. Only fields
' that hold a value are copied into the row, so an update changes just the assigned columns.
' Delete_chart_categories runs plain SQL through SQLNative instead of the session connection.
Imports System.Web

Public Class chart_categories
    ''' <summary>
    ''' Each Insert or Update call rebuilds the adapter, dataset and command builder, and the fields
    ''' keep that call's state afterwards. The builder stays attached to the adapter so that Update
    ''' can use the INSERT or UPDATE command it generates.
    ''' </summary>
    Dim _ds_chart_categories As DataSet
    Dim _da_chart_categories As SqlClient.SqlDataAdapter
    Dim _cmdBuilder As SqlClient.SqlCommandBuilder
    Dim _chart_category_id As Guid
    Dim _name As String
    ''' <summary>
    ''' These fields are Nullable so that "not assigned" differs from 0. The Integer setters always
    ''' give the field a value, so assigning 0 writes 0 to the column.
    ''' </summary>
    Dim _sort_order As Nullable(Of Integer)
    Dim _shuffle As Nullable(Of Integer)
    Dim _ol_client_id As Nullable(Of Integer)
    Dim _flag_system As Nullable(Of Integer)
    ''' <summary>
    ''' A fresh instance starts with every field unset, so the write methods touch only what the
    ''' caller assigns afterwards.
    ''' </summary>
    Public Sub New()
        fpSetVariableToNothing()
    End Sub
    Public Property chart_category_id() As Guid
        Get
            Return _chart_category_id
        End Get
        Set(ByVal value As Guid)
            _chart_category_id = value
        End Set
    End Property
    Public Property name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    ''' <summary>
    ''' The getter converts the Nullable to Integer, so reading it before any value is set raises
    ''' InvalidOperationException. The same holds for the other Integer properties.
    ''' </summary>
    Public Property sort_order() As Integer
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

    Public Property ol_client_id() As Integer
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As Integer)
            _ol_client_id = value
        End Set
    End Property

    Public Property flag_system() As Integer
        Get
            Return _flag_system
        End Get
        Set(ByVal value As Integer)
            _flag_system = value
        End Set
    End Property


    ''' <summary>
    ''' Resets every field: the Guid becomes Guid.Empty, the string becomes Nothing, and each
    ''' Nullable loses its value. These are exactly the states the write methods test to skip a
    ''' column.
    ''' </summary>
    Private Sub fpSetVariableToNothing()
        _chart_category_id = Nothing
        _name = Nothing
        _sort_order = Nothing
        _shuffle = Nothing
        _ol_client_id = Nothing
        _flag_system = Nothing

    End Sub
    Public Function Insert_chart_categories() As Boolean
        ' WHERE 1=2 matches no row, so Fill loads only the column schema, which the command
        ' builder needs to generate an INSERT.
        _da_chart_categories = New SqlClient.SqlDataAdapter("SELECT * FROM chart_categories WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        _ds_chart_categories = New DataSet
        _da_chart_categories.Fill(_ds_chart_categories)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_chart_categories)

        Dim r As DataRow = _ds_chart_categories.Tables(0).NewRow
        r.BeginEdit()
        ' Guid.Empty counts as unset, so a row without an assigned id keeps DBNull in this column.
        ' Strings are skipped only when Nothing, so an empty string is written as empty text.
        If _chart_category_id <> Nothing Then
            r("chart_category_id") = _chart_category_id
        End If
        If Not _name Is Nothing Then
            r("name") = _name
        End If
        If Not _sort_order Is Nothing Then
            r("sort_order") = _sort_order
        End If
        If Not _shuffle Is Nothing Then
            r("shuffle") = _shuffle
        End If
        If Not _ol_client_id Is Nothing Then
            r("ol_client_id") = _ol_client_id
        End If
        If Not _flag_system Is Nothing Then
            r("flag_system") = _flag_system
        End If

        r.EndEdit()

        _ds_chart_categories.Tables(0).Rows.Add(r)
        ' Update sends the single added row as an INSERT. A database error comes back as an
        ' exception, so the True result only means none was raised.
        _da_chart_categories.Update(_ds_chart_categories)
        Return True
    End Function

    Public Function Update_chart_categories(ByVal p_id As Guid) As Boolean
        ' p_id is a Guid, so its ToString text has a fixed hyphenated form that fits the quoted
        ' literal.
        _da_chart_categories = New SqlClient.SqlDataAdapter("SELECT * FROM chart_categories WHERE chart_category_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        _ds_chart_categories = New DataSet
        _da_chart_categories.Fill(_ds_chart_categories)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_chart_categories)

        ' When no row has that key, the method returns False and sends no write.
        If _ds_chart_categories.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        ' Only the first loaded row is edited, and columns whose field is unset keep their loaded
        ' values. If no field is assigned, the row stays Unchanged, Update sends nothing, and True
        ' is still returned.
        Dim r As DataRow = _ds_chart_categories.Tables(0).Rows(0)
        r.BeginEdit()
        If _chart_category_id <> Nothing Then
            r("chart_category_id") = _chart_category_id
        End If
        If Not _name Is Nothing Then
            r("name") = _name
        End If
        If Not _sort_order Is Nothing Then
            r("sort_order") = _sort_order
        End If
        If Not _shuffle Is Nothing Then
            r("shuffle") = _shuffle
        End If
        If Not _ol_client_id Is Nothing Then
            r("ol_client_id") = _ol_client_id
        End If
        If Not _flag_system Is Nothing Then
            r("flag_system") = _flag_system
        End If

        r.EndEdit()

        _da_chart_categories.Update(_ds_chart_categories)
        Return True
    End Function
    Public Function Delete_chart_categories(ByVal p_id As Guid) As Boolean
        Dim l_sql As String
        l_sql = "DELETE FROM chart_categories WHERE chart_category_id = '" & p_id.ToString & "';"
        Dim o_sql As New SQLNative
        Dim tbl As Long = o_sql.ExecuteSql(l_sql, False)
        ' The Long from ExecuteSql converts to Boolean, so 0 becomes False and any other value
        ' becomes True.
        Return tbl
    End Function

End Class
