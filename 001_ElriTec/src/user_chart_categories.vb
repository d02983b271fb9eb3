' Reads and writes rows of user_chart_categories, each linking a user_id to a chart_category_id
' together with an ol_client_id. Insert and Update follow one path: a SqlDataAdapter on the
' session's "cnGlobal" connection loads the schema or the target row, a SqlCommandBuilder supplies
' the write command, and only fields holding a value are copied in. Guid fields count as unset
' when equal to Guid.Empty; ol_client_id counts as unset when its Nullable has no value. The two
' delete methods run plain SQL through SQLNative: one deletes by row key, the other removes every
' row that points at a given chart category.
Imports System.Web

Public Class user_chart_categories
    ''' <summary>
    ''' The adapter, dataset and builder are recreated by each Insert or Update call. The builder
    ''' must stay bound to the adapter until Update runs.
    ''' </summary>
    Dim _ds_user_chart_categories As DataSet
    Dim _da_user_chart_categories As SqlClient.SqlDataAdapter
    Dim _cmdBuilder As SqlClient.SqlCommandBuilder
    Dim _user_chart_categorie_id As Guid
    Dim _user_id As Guid
    ''' <summary>
    ''' This field is Nullable so that an unassigned value is skipped on write. The Integer getter
    ''' raises InvalidOperationException if it is read before being set.
    ''' </summary>
    Dim _ol_client_id As Nullable(Of Integer)
    Dim _chart_category_id As Guid
    Public Sub New()
        ' Every field starts unset, so a new instance writes only the columns the caller assigns.
        fpSetVariableToNothing()
    End Sub
    Public Property user_chart_categorie_id() As Guid
        Get
            Return _user_chart_categorie_id
        End Get
        Set(ByVal value As Guid)
            _user_chart_categorie_id = value
        End Set
    End Property
    Public Property user_id() As Guid
        Get
            Return _user_id
        End Get
        Set(ByVal value As Guid)
            _user_id = value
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

    Public Property chart_category_id() As Guid
        Get
            Return _chart_category_id
        End Get
        Set(ByVal value As Guid)
            _chart_category_id = value
        End Set
    End Property


    ''' <summary>
    ''' Guids go to Guid.Empty and the Nullable loses its value; the write methods read both states
    ''' as "skip this column".
    ''' </summary>
    Private Sub fpSetVariableToNothing()
        _user_chart_categorie_id = Nothing
        _user_id = Nothing
        _ol_client_id = Nothing
        _chart_category_id = Nothing

    End Sub
    Public Function Insert_user_chart_categories() As Boolean
        ' WHERE 1=2 returns no rows, only the column layout that NewRow and the generated INSERT
        ' rely on.
        _da_user_chart_categories = New SqlClient.SqlDataAdapter("SELECT * FROM user_chart_categories WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        _ds_user_chart_categories = New DataSet
        _da_user_chart_categories.Fill(_ds_user_chart_categories)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_user_chart_categories)

        Dim r As DataRow = _ds_user_chart_categories.Tables(0).NewRow
        r.BeginEdit()
        ' Example: a new instance with only user_id and chart_category_id set leaves
        ' user_chart_categorie_id as DBNull in the new row and leaves ol_client_id out.
        If _user_chart_categorie_id <> Nothing Then
            r("user_chart_categorie_id") = _user_chart_categorie_id
        End If
        If _user_id <> Nothing Then
            r("user_id") = _user_id
        End If
        If Not _ol_client_id Is Nothing Then
            r("ol_client_id") = _ol_client_id
        End If
        If _chart_category_id <> Nothing Then
            r("chart_category_id") = _chart_category_id
        End If

        r.EndEdit()

        _ds_user_chart_categories.Tables(0).Rows.Add(r)
        ' The added row goes out as an INSERT. True is returned whenever no exception is raised.
        _da_user_chart_categories.Update(_ds_user_chart_categories)
        Return True
    End Function

    Public Function Update_user_chart_categories(ByVal p_id As Guid) As Boolean
        ' The Guid's ToString form is a fixed 36-character text, so it fits inside the quoted key
        ' literal.
        _da_user_chart_categories = New SqlClient.SqlDataAdapter("SELECT * FROM user_chart_categories WHERE user_chart_categorie_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        _ds_user_chart_categories = New DataSet
        _da_user_chart_categories.Fill(_ds_user_chart_categories)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_user_chart_categories)

        ' A missing key gives False and sends no write.
        If _ds_user_chart_categories.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        ' Only the first loaded row is changed; unassigned fields leave their columns as loaded.
        ' With nothing assigned, the row stays Unchanged and Update sends no command.
        Dim r As DataRow = _ds_user_chart_categories.Tables(0).Rows(0)
        r.BeginEdit()
        If _user_chart_categorie_id <> Nothing Then
            r("user_chart_categorie_id") = _user_chart_categorie_id
        End If
        If _user_id <> Nothing Then
            r("user_id") = _user_id
        End If
        If Not _ol_client_id Is Nothing Then
            r("ol_client_id") = _ol_client_id
        End If
        If _chart_category_id <> Nothing Then
            r("chart_category_id") = _chart_category_id
        End If

        r.EndEdit()

        _da_user_chart_categories.Update(_ds_user_chart_categories)
        Return True
    End Function
    Public Function Delete_user_chart_categories(ByVal p_id As Guid) As Boolean
        Dim l_sql As String
        l_sql = "DELETE FROM user_chart_categories WHERE user_chart_categorie_id = '" & p_id.ToString & "';"
        Dim o_sql As New SQLNative
        Dim tbl As Long = o_sql.ExecuteSql(l_sql, False)
        ' ExecuteSql's Long result becomes Boolean: 0 is False, anything else is True.
        Return tbl
    End Function
    ''' <summary>
    ''' Matches on chart_category_id rather than the row key, so one call can delete several rows.
    ''' The result converts to Boolean the same way as in the method above.
    ''' </summary>
    Public Function Delete_user_chart_categories_by_chart_category_id(ByVal p_id As Guid) As Boolean
        Dim l_sql As String
        l_sql = "DELETE FROM user_chart_categories WHERE chart_category_id = '" & p_id.ToString & "';"
        Dim o_sql As New SQLNative
        Dim tbl As Long = o_sql.ExecuteSql(l_sql, False)
        Return tbl
    End Function
End Class
