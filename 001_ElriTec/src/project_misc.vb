' Maps three database tables, project_misc, project_custom_field and project_publication, onto
' classes whose public properties are named after the table columns, and gives each class insert,
' update and delete methods. Every write takes the SqlConnection stored in the ASP.NET session
' under "cnGlobal", so these classes work only inside a request that has a session. Insert and
' update fill a DataSet from a SELECT and let an SqlCommandBuilder derive the write command from
' that SELECT. They then edit one DataRow from the properties and call the adapter's Update.
' Delete skips the DataSet and hands a DELETE statement to SQLNative.ExecuteSql. Only project_misc
' loads itself, in its constructor; callers fill the other two classes by setting properties.
Imports System.Web

''' <summary>
''' Holds one project_misc row. Property names must match column names exactly, because the
''' constructor and Update_project_misc pair properties with columns by name through reflection.
''' Renaming a property drops it from loading and from the null-clearing pass in Update_project_misc
''' without any error. Sub New(String) is the only constructor, so even an object built for
''' Insert_project_misc needs an id string that parses as a GUID. When no row matches, the object
''' starts with default values.
''' </summary>
Public Class project_misc

    ''' <summary>
    ''' The two key fields are plain Guid, not Nullable. The write methods therefore test them with
    ''' &lt;&gt; Nothing, which compares against the Guid default, and the reflection pass in
    ''' Update_project_misc never sees them as Nothing.
    ''' </summary>
    Private _project_misc_id As Guid
    Private _project_id As Guid
    Private _ol_client_id As Nullable(Of Integer)
    Private _completed_year As Nullable(Of Integer)
    Private _completion_date As Nullable(Of Date)
    Private _construction_cost As Nullable(Of Double)
    Private _construction_measure As Nullable(Of Double)
    Private _description_long As String
    Private _description_short As String
    Private _sitework_measurement As Nullable(Of Double)
    Private _start_date As Nullable(Of Date)
    Private _misc As String
    Private _sitework_unit As String
    Private _construction_unit As String
    ''' <summary>
    ''' Unlike the two Guid keys, this id is Nullable, so IsNot Nothing tests whether a value was
    ''' set at all.
    ''' </summary>
    Private _photo_folder_id As Nullable(Of Guid)
    Private _notes_secure As String
    'holder for dataset
    Private _ds_project_misc As DataSet
    'holder for dataAdapter
    Private _da_project_misc As SqlClient.SqlDataAdapter
    'holder for command builder
    Private _cmdBuilder As SqlClient.SqlCommandBuilder

    Public Property project_misc_id() As Guid
        Get
            Return _project_misc_id
        End Get
        Set(ByVal Value As Guid)
            _project_misc_id = Value
        End Set
    End Property
    Public Property project_id() As Guid
        Get
            Return _project_id
        End Get
        Set(ByVal Value As Guid)
            _project_id = Value
        End Set
    End Property
    Public Property ol_client_id() As Nullable(Of Integer)
        Get
            Return _ol_client_id
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _ol_client_id = Value
        End Set
    End Property
    Public Property completed_year() As Nullable(Of Integer)
        Get
            Return _completed_year
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _completed_year = Value
        End Set
    End Property
    Public Property completion_date() As Nullable(Of Date)
        Get
            Return _completion_date
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _completion_date = Value
        End Set
    End Property
    Public Property construction_cost() As Nullable(Of Double)
        Get
            Return _construction_cost
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _construction_cost = Value
        End Set
    End Property
    Public Property construction_measure() As Nullable(Of Double)
        Get
            Return _construction_measure
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _construction_measure = Value
        End Set
    End Property
    Public Property description_long() As String
        Get
            Return _description_long
        End Get
        Set(ByVal Value As String)
            _description_long = Value
        End Set
    End Property
    Public Property description_short() As String
        Get
            Return _description_short
        End Get
        Set(ByVal Value As String)
            _description_short = Value
        End Set
    End Property
    Public Property sitework_measurement() As Nullable(Of Double)
        Get
            Return _sitework_measurement
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _sitework_measurement = Value
        End Set
    End Property
    Public Property start_date() As Nullable(Of Date)
        Get
            Return _start_date
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _start_date = Value
        End Set
    End Property
    Public Property misc() As String
        Get
            Return _misc
        End Get
        Set(ByVal Value As String)
            _misc = Value
        End Set
    End Property
    Public Property sitework_unit() As String
        Get
            Return _sitework_unit
        End Get
        Set(ByVal Value As String)
            _sitework_unit = Value
        End Set
    End Property
    Public Property construction_unit() As String
        Get
            Return _construction_unit
        End Get
        Set(ByVal Value As String)
            _construction_unit = Value
        End Set
    End Property
    Public Property photo_folder_id() As Nullable(Of Guid)
        Get
            Return _photo_folder_id
        End Get
        Set(ByVal Value As Nullable(Of Guid))
            _photo_folder_id = Value
        End Set
    End Property
    Public Property notes_secure() As String
        Get
            Return _notes_secure
        End Get
        Set(ByVal Value As String)
            _notes_secure = Value
        End Set
    End Property

    ''' <summary>
    ''' Any failure, such as a p_id that does not parse as a GUID or no connection in the session,
    ''' is passed on to the caller. When no row is found, the object keeps its default values.
    ''' </summary>
    Public Sub New(ByVal p_id As String)

        ' This empty table is replaced by the result of gf_GetDataTable2. The IsNot Nothing test
        ' below covers the case where that call gives back no table.
        Dim dt As New DataTable
        Dim pi As System.Reflection.PropertyInfo
        Dim col As DataColumn
        Dim cn As SqlClient.SqlConnection

        Try

            ' Session.Item returns Object and is converted to SqlConnection on assignment, so an
            ' item of another type throws InvalidCastException here. The connection is neither
            ' opened nor closed in this constructor.
            cn = HttpContext.Current.Session.Item("cnGlobal")
            ' New Guid(p_id) parses the string before the SQL text is built, so a string that is
            ' not a GUID throws FormatException before any query runs.
            dt = gf_GetDataTable2(cn, "SELECT * FROM project_misc WHERE project_misc_id = '" & New Guid(p_id).ToString & "';")

            If dt IsNot Nothing Then
                ' Only row 0 is copied into the object; any further rows in the result are
                ' ignored.
                If dt.Rows.Count > 0 Then
                    ' Nested loop over every public property and every result column. A property
                    ' is loaded only when a column with exactly its name exists, so properties
                    ' without a matching column keep their defaults. Example: a row with
                    ' description_short = 'Lobby' and start_date NULL sets description_short and
                    ' leaves start_date as Nothing.
                    For Each pi In Me.GetType().GetProperties()
                        For Each col In dt.Columns
                            If col.ColumnName = pi.Name Then
                                If dt.Rows(0)(col.ColumnName) IsNot System.DBNull.Value Then
                                    ' SetValue needs the column's runtime type to fit the property
                                    ' type. An int column fits Nullable(Of Integer), but a
                                    ' mismatch throws, and the Catch below passes it on to the
                                    ' caller.
                                    pi.SetValue(Me, dt.Rows(0)(col.ColumnName), Nothing)
                                End If
                            End If
                        Next
                    Next
                End If
            End If

        Catch ex As Exception
            ' Throw without an argument rethrows the caught exception with its original stack
            ' trace.
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Adds one row built from the properties that are set and returns True. Database and
    ''' conversion errors surface as exceptions, never as a False result.
    ''' </summary>
    Public Function Insert_project_misc() As Boolean

        Dim myRow As DataRow

        Dim cn As SqlClient.SqlConnection
        cn = HttpContext.Current.Session.Item("cnGlobal")
        ' WHERE 1=2 matches no rows, so Fill brings back only the column schema of the table. That
        ' gives NewRow the right columns and gives the command builder a SELECT from which to
        ' derive the INSERT.
        _da_project_misc = New SqlClient.SqlDataAdapter("SELECT * FROM project_misc WHERE 1=2;", cn)
        _ds_project_misc = New Data.DataSet
        _da_project_misc.Fill(_ds_project_misc)
        ' The builder must exist before Update runs, because the adapter has no InsertCommand of
        ' its own; the builder supplies one generated from the SELECT above.
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_project_misc)

        ' NewRow returns a detached row in which every column is DBNull until a value is assigned.
        ' The row joins the table only at Rows.Add below.
        myRow = _ds_project_misc.Tables(0).NewRow()

        myRow.BeginEdit()

        ' Each value is copied only when it is set. A column skipped here stays DBNull in the new
        ' row; for example, an unset description_long leaves that column null in the row sent to
        ' the database.
        If project_misc_id <> Nothing Then
            myRow("project_misc_id") = project_misc_id
        End If
        If project_id <> Nothing Then
            myRow("project_id") = project_id
        End If
        If ol_client_id IsNot Nothing Then
            myRow("ol_client_id") = ol_client_id
        End If
        If completed_year IsNot Nothing Then
            myRow("completed_year") = completed_year
        End If
        If completion_date IsNot Nothing Then
            myRow("completion_date") = completion_date
        End If
        If construction_cost IsNot Nothing Then
            myRow("construction_cost") = construction_cost
        End If
        If construction_measure IsNot Nothing Then
            myRow("construction_measure") = construction_measure
        End If
        If description_long IsNot Nothing Then
            myRow("description_long") = description_long
        End If
        If description_short IsNot Nothing Then
            myRow("description_short") = description_short
        End If
        If sitework_measurement IsNot Nothing Then
            myRow("sitework_measurement") = sitework_measurement
        End If
        If start_date IsNot Nothing Then
            myRow("start_date") = start_date
        End If
        If misc IsNot Nothing Then
            myRow("misc") = misc
        End If
        If sitework_unit IsNot Nothing Then
            myRow("sitework_unit") = sitework_unit
        End If
        If construction_unit IsNot Nothing Then
            myRow("construction_unit") = construction_unit
        End If
        If photo_folder_id IsNot Nothing Then
            myRow("photo_folder_id") = photo_folder_id
        End If
        If notes_secure IsNot Nothing Then
            myRow("notes_secure") = notes_secure
        End If

        myRow.EndEdit()
        'insert new row
        _ds_project_misc.Tables(0).Rows.Add(myRow)
        ' Update(DataSet) writes the table that Fill created and issues one INSERT for the single
        ' Added row.
        _da_project_misc.Update(_ds_project_misc)

        Return True

    End Function

    ''' <summary>
    ''' Loads the row with key p_id, lays the properties over it and writes it back. Returns False
    ''' only when no row has that key. If project_misc_id has been set to a value other than p_id,
    ''' the row's key is overwritten with it.
    ''' </summary>
    Public Function Update_project_misc(ByVal p_id As System.Guid) As Boolean

        Dim cn As SqlClient.SqlConnection
        cn = HttpContext.Current.Session.Item("cnGlobal")
        ' Selecting by key returns the key column, which the builder needs to generate the
        ' UPDATE's WHERE clause. The generated UPDATE also compares the original values, so if the
        ' row changes between Fill and Update, Update raises DBConcurrencyException.
        _da_project_misc = New SqlClient.SqlDataAdapter("SELECT * FROM project_misc WHERE project_misc_id = '" & p_id.ToString & "';", cn)
        _ds_project_misc = New Data.DataSet
        _da_project_misc.Fill(_ds_project_misc)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_project_misc)

        ' An empty result ends the method with False before any row is touched.
        If _ds_project_misc.Tables(0).Rows.Count > 0 Then
        Else
            Return False
        End If

        Dim myRow As DataRow
        ' Only row 0 is edited.
        myRow = _ds_project_misc.Tables(0).Rows(0)

        myRow.BeginEdit()
        ' This block writes every property that is set. Properties left Nothing are cleared by the
        ' reflection pass below, so this method replaces the whole row rather than patching single
        ' columns.
        If project_misc_id <> Nothing Then
            myRow("project_misc_id") = project_misc_id
        End If
        If project_id <> Nothing Then
            myRow("project_id") = project_id
        End If
        If ol_client_id IsNot Nothing Then
            myRow("ol_client_id") = ol_client_id
        End If
        If completed_year IsNot Nothing Then
            myRow("completed_year") = completed_year
        End If
        If completion_date IsNot Nothing Then
            myRow("completion_date") = completion_date
        End If
        If construction_cost IsNot Nothing Then
            myRow("construction_cost") = construction_cost
        End If
        If construction_measure IsNot Nothing Then
            myRow("construction_measure") = construction_measure
        End If
        If description_long IsNot Nothing Then
            myRow("description_long") = description_long
        End If
        If description_short IsNot Nothing Then
            myRow("description_short") = description_short
        End If
        If sitework_measurement IsNot Nothing Then
            myRow("sitework_measurement") = sitework_measurement
        End If
        If start_date IsNot Nothing Then
            myRow("start_date") = start_date
        End If
        If misc IsNot Nothing Then
            myRow("misc") = misc
        End If
        If sitework_unit IsNot Nothing Then
            myRow("sitework_unit") = sitework_unit
        End If
        If construction_unit IsNot Nothing Then
            myRow("construction_unit") = construction_unit
        End If
        If photo_folder_id IsNot Nothing Then
            myRow("photo_folder_id") = photo_folder_id
        End If
        If notes_secure IsNot Nothing Then
            myRow("notes_secure") = notes_secure
        End If

        Dim pi As System.Reflection.PropertyInfo
        Dim col As DataColumn

        ' Second pass: every property whose value is Nothing sets its column to DBNull. That
        ' covers a string left Nothing and a Nullable with no value. The two Guid keys are never
        ' Nothing as values, so they are never cleared. Example: with misc left Nothing and
        ' start_date unset, the stored misc text and start date both become NULL after Update.
        For Each pi In Me.GetType().GetProperties() 'loop through each property in this class
            For Each col In _ds_project_misc.Tables(0).Columns 'loop through each column in dataset
                If col.ColumnName = pi.Name Then  'if column name is the same as property name
                    If pi.GetValue(Me, Nothing) Is Nothing Then
                        myRow(col.ColumnName) = System.DBNull.Value
                    End If
                End If
            Next
        Next

        ' EndEdit commits the proposed values, and the edited row is what the adapter's Update
        ' turns into an UPDATE statement.
        myRow.EndEdit()
        'update sql
        _da_project_misc.Update(_ds_project_misc)

        Return True

    End Function

    ''' <summary>
    ''' Deletes by key through SQLNative instead of the DataSet path. A zero result from ExecuteSql
    ''' returns False; any other result returns True.
    ''' </summary>
    Public Function Delete_project_misc(ByVal p_id As System.Guid) As Boolean

        Dim strSQL As String
        ' p_id is a Guid, so ToString yields the standard hyphenated form inside the quotes.
        strSQL = "DELETE FROM project_misc WHERE project_misc_id = '" & p_id.ToString & "';"
        Dim s As New SQLNative
        Dim result As Integer = s.ExecuteSql(strSQL, False)
        If result = 0 Then
            Return False
        Else
            Return True
        End If

    End Function
End Class
''' <summary>
''' Holds one project_custom_field row, located by the pair project_id and
''' pref_project_custom_field_id. There is no loading constructor, so callers set the properties
''' before calling Insert or Update.
''' </summary>
Public Class project_custom_field


    Private _project_id As Guid
    Private _pref_project_custom_field_id As Guid
    ''' <summary>
    ''' ol_client_id is Short here, whereas project_misc uses Integer for its column of the same
    ''' name.
    ''' </summary>
    Private _ol_client_id As Nullable(Of Short)
    Private _field_value As String
    Private _sort_order As Nullable(Of Short)

    'holder for dataset
    Private _ds_project_custom_field As DataSet
    'holder for dataAdapter
    Private _da_project_custom_field As SqlClient.SqlDataAdapter
    'holder for command builder
    Private _cmdBuilder As SqlClient.SqlCommandBuilder

    Public Property project_id() As Guid
        Get
            Return _project_id
        End Get
        Set(ByVal Value As Guid)
            _project_id = Value
        End Set
    End Property
    Public Property pref_project_custom_field_id() As Guid
        Get
            Return _pref_project_custom_field_id
        End Get
        Set(ByVal Value As Guid)
            _pref_project_custom_field_id = Value
        End Set
    End Property
    Public Property ol_client_id() As Nullable(Of Short)
        Get
            Return _ol_client_id
        End Get
        Set(ByVal Value As Nullable(Of Short))
            _ol_client_id = Value
        End Set
    End Property
    Public Property field_value() As String
        Get
            Return _field_value
        End Get
        Set(ByVal Value As String)
            _field_value = Value
        End Set
    End Property
    Public Property sort_order() As Nullable(Of Short)
        Get
            Return _sort_order
        End Get
        Set(ByVal Value As Nullable(Of Short))
            _sort_order = Value
        End Set
    End Property

    Public Function Insert_project_custom_field() As Boolean

        Dim myRow As DataRow

        Dim cn As SqlClient.SqlConnection
        cn = HttpContext.Current.Session.Item("cnGlobal")
        ' Same pattern as Insert_project_misc: a SELECT that matches no rows supplies the schema
        ' for NewRow and the SELECT for the builder's INSERT.
        _da_project_custom_field = New SqlClient.SqlDataAdapter("SELECT * FROM project_custom_field WHERE 1=2;", cn)
        _ds_project_custom_field = New Data.DataSet
        _da_project_custom_field.Fill(_ds_project_custom_field)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_project_custom_field)

        myRow = _ds_project_custom_field.Tables(0).NewRow()

        myRow.BeginEdit()

        ' Only set values are copied. An unset field_value stays DBNull here, whereas
        ' Update_project_custom_field writes an empty string in that case.
        If project_id <> Nothing Then
            myRow("project_id") = project_id
        End If
        If pref_project_custom_field_id <> Nothing Then
            myRow("pref_project_custom_field_id") = pref_project_custom_field_id
        End If
        If ol_client_id IsNot Nothing Then
            myRow("ol_client_id") = ol_client_id
        End If
        If field_value IsNot Nothing Then
            myRow("field_value") = field_value
        End If
        If sort_order IsNot Nothing Then
            myRow("sort_order") = sort_order
        End If


        myRow.EndEdit()
        'insert new row
        _ds_project_custom_field.Tables(0).Rows.Add(myRow)
        _da_project_custom_field.Update(_ds_project_custom_field)

        Return True

    End Function

    ''' <summary>
    ''' Finds the row by the pair (projectid, p_id) and lays the properties over it. Unset
    ''' properties keep their stored values, except field_value, which becomes an empty string.
    ''' Returns False only when no row matches. If several rows share the pair, only the first is
    ''' changed.
    ''' </summary>
    Public Function Update_project_custom_field(ByVal projectid As System.Guid, ByVal p_id As System.Guid) As Boolean

        Dim cn As SqlClient.SqlConnection
        cn = HttpContext.Current.Session.Item("cnGlobal")
        ' Both key columns go into the WHERE clause. The builder can generate the UPDATE only if
        ' the result includes a primary key or unique column.
        _da_project_custom_field = New SqlClient.SqlDataAdapter("SELECT * FROM project_custom_field WHERE project_id='" & projectid.ToString & "' AND pref_project_custom_field_id = '" & p_id.ToString & "';", cn)
        _ds_project_custom_field = New Data.DataSet
        _da_project_custom_field.Fill(_ds_project_custom_field)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_project_custom_field)


        If _ds_project_custom_field.Tables(0).Rows.Count > 0 Then
        Else
            Return False
        End If

        Dim myRow As DataRow
        myRow = _ds_project_custom_field.Tables(0).Rows(0)

        myRow.BeginEdit()
        ' Setting project_id or pref_project_custom_field_id to values other than the arguments
        ' moves the row to another key.
        If project_id <> Nothing Then
            myRow("project_id") = project_id
        End If
        If pref_project_custom_field_id <> Nothing Then
            myRow("pref_project_custom_field_id") = pref_project_custom_field_id
        End If
        If ol_client_id IsNot Nothing Then
            myRow("ol_client_id") = ol_client_id
        End If
        ' This method never writes field_value as null. Nothing becomes an empty string, so a
        ' cleared value reads back as empty text, not DBNull.
        If field_value IsNot Nothing Then
            myRow("field_value") = field_value
        Else
            myRow("field_value") = ""
        End If
        If sort_order IsNot Nothing Then
            myRow("sort_order") = sort_order
        End If

        myRow.EndEdit()
        'update sql
        _da_project_custom_field.Update(_ds_project_custom_field)

        Return True

    End Function

    ''' <summary>
    ''' Although the parameter is named p_id, it is matched against project_id. One call therefore
    ''' removes every custom field row of that project, not a single field. Returns False when
    ''' ExecuteSql returns zero.
    ''' </summary>
    Public Function Delete_project_custom_field(ByVal p_id As System.Guid) As Boolean

        Dim strSQL As String
        strSQL = "DELETE FROM project_custom_field WHERE project_id = '" & p_id.ToString & "';"
        Dim s As New SQLNative
        Dim result As Integer = s.ExecuteSql(strSQL, False)
        If result = 0 Then
            Return False
        Else
            Return True
        End If

    End Function

End Class
''' <summary>
''' Holds one project_publication row, including columns for who created and modified it and when.
''' As with project_custom_field, callers fill the properties themselves.
''' </summary>
Public Class project_publication

    Private _project_publication_id As Guid
    Private _title As String
    Private _author As String
    Private _page_number As String
    Private _project_id As Guid
    Private _url As String
    Private _publication_year As Nullable(Of Short)
    Private _sort_order As Nullable(Of Short)
    Private _shuffle As Nullable(Of Short)
    Private _ol_client_id As Nullable(Of Short)
    Private _flag_use As Nullable(Of Short)
    Private _publication_name As String
    Private _description As String
    Private _create_date As Nullable(Of Date)
    Private _modify_date As Nullable(Of Date)
    ''' <summary>
    ''' created_by_id and modified_by_id are plain Guid. The write methods skip them only when they
    ''' equal the Guid default, and no method in this class sets those columns to null.
    ''' </summary>
    Private _created_by_id As Guid
    Private _modified_by_id As Guid

    'holder for dataset
    Private _ds_project_publication As DataSet
    'holder for dataAdapter
    Private _da_project_publication As SqlClient.SqlDataAdapter
    'holder for command builder
    Private _cmdBuilder As SqlClient.SqlCommandBuilder

    Public Property project_publication_id() As Guid
        Get
            Return _project_publication_id
        End Get
        Set(ByVal Value As Guid)
            _project_publication_id = Value
        End Set
    End Property
    Public Property title() As String
        Get
            Return _title
        End Get
        Set(ByVal Value As String)
            _title = Value
        End Set
    End Property
    Public Property author() As String
        Get
            Return _author
        End Get
        Set(ByVal Value As String)
            _author = Value
        End Set
    End Property
    Public Property page_number() As String
        Get
            Return _page_number
        End Get
        Set(ByVal Value As String)
            _page_number = Value
        End Set
    End Property
    Public Property project_id() As Guid
        Get
            Return _project_id
        End Get
        Set(ByVal Value As Guid)
            _project_id = Value
        End Set
    End Property
    Public Property url() As String
        Get
            Return _url
        End Get
        Set(ByVal Value As String)
            _url = Value
        End Set
    End Property
    Public Property publication_year() As Nullable(Of Short)
        Get
            Return _publication_year
        End Get
        Set(ByVal Value As Nullable(Of Short))
            _publication_year = Value
        End Set
    End Property
    Public Property sort_order() As Nullable(Of Short)
        Get
            Return _sort_order
        End Get
        Set(ByVal Value As Nullable(Of Short))
            _sort_order = Value
        End Set
    End Property
    Public Property shuffle() As Nullable(Of Short)
        Get
            Return _shuffle
        End Get
        Set(ByVal Value As Nullable(Of Short))
            _shuffle = Value
        End Set
    End Property
    Public Property ol_client_id() As Nullable(Of Short)
        Get
            Return _ol_client_id
        End Get
        Set(ByVal Value As Nullable(Of Short))
            _ol_client_id = Value
        End Set
    End Property
    Public Property flag_use() As Nullable(Of Short)
        Get
            Return _flag_use
        End Get
        Set(ByVal Value As Nullable(Of Short))
            _flag_use = Value
        End Set
    End Property
    Public Property publication_name() As String
        Get
            Return _publication_name
        End Get
        Set(ByVal Value As String)
            _publication_name = Value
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
    Public Property create_date() As Nullable(Of Date)
        Get
            Return _create_date
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _create_date = Value
        End Set
    End Property
    Public Property modify_date() As Nullable(Of Date)
        Get
            Return _modify_date
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _modify_date = Value
        End Set
    End Property
    Public Property created_by_id() As Guid
        Get
            Return _created_by_id
        End Get
        Set(ByVal Value As Guid)
            _created_by_id = Value
        End Set
    End Property
    Public Property modified_by_id() As Guid
        Get
            Return _modified_by_id
        End Get
        Set(ByVal Value As Guid)
            _modified_by_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Follows Insert_project_misc: fill the schema only, build one new row from the set
    ''' properties, and issue one INSERT through the builder. create_date and modify_date are not
    ''' stamped here; they are written only if the caller set them.
    ''' </summary>
    Public Function Insert_project_publication() As Boolean

        Dim myRow As DataRow

        Dim cn As SqlClient.SqlConnection
        cn = HttpContext.Current.Session.Item("cnGlobal")
        _da_project_publication = New SqlClient.SqlDataAdapter("SELECT * FROM project_publication WHERE 1=2;", cn)
        _ds_project_publication = New Data.DataSet
        _da_project_publication.Fill(_ds_project_publication)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_project_publication)

        myRow = _ds_project_publication.Tables(0).NewRow()

        myRow.BeginEdit()

        If project_publication_id <> Nothing Then
            myRow("project_publication_id") = project_publication_id
        End If
        If title IsNot Nothing Then
            myRow("title") = title
        End If
        If author IsNot Nothing Then
            myRow("author") = author
        End If
        If page_number IsNot Nothing Then
            myRow("page_number") = page_number
        End If
        If project_id <> Nothing Then
            myRow("project_id") = project_id
        End If
        If url IsNot Nothing Then
            myRow("url") = url
        End If
        If publication_year IsNot Nothing Then
            myRow("publication_year") = publication_year
        End If
        If sort_order IsNot Nothing Then
            myRow("sort_order") = sort_order
        End If
        If shuffle IsNot Nothing Then
            myRow("shuffle") = shuffle
        End If
        If ol_client_id IsNot Nothing Then
            myRow("ol_client_id") = ol_client_id
        End If
        If flag_use IsNot Nothing Then
            myRow("flag_use") = flag_use
        End If
        If description IsNot Nothing Then
            myRow("description") = description
        End If
        If create_date IsNot Nothing Then
            myRow("create_date") = create_date
        End If
        If modify_date IsNot Nothing Then
            myRow("modify_date") = modify_date
        End If
        If created_by_id <> Nothing Then
            myRow("created_by_id") = created_by_id
        End If
        If modified_by_id <> Nothing Then
            myRow("modified_by_id") = modified_by_id
        End If
        If publication_name IsNot Nothing Then
            myRow("publication_name") = publication_name
        End If

        myRow.EndEdit()
        'insert new row
        _ds_project_publication.Tables(0).Rows.Add(myRow)
        _da_project_publication.Update(_ds_project_publication)

        Return True

    End Function

    ''' <summary>
    ''' Lays the set properties over the stored row with key p_id. Unlike Update_project_misc there
    ''' is no clearing pass, so a property left Nothing keeps its stored value. Example: with only
    ''' title set, the row's author, url and dates stay as they were. Returns False when no row has
    ''' the key.
    ''' </summary>
    Public Function Update_project_publication(ByVal p_id As System.Guid) As Boolean

        Dim cn As SqlClient.SqlConnection
        cn = HttpContext.Current.Session.Item("cnGlobal")
        _da_project_publication = New SqlClient.SqlDataAdapter("SELECT * FROM project_publication WHERE project_publication_id = '" & p_id.ToString & "';", cn)
        _ds_project_publication = New Data.DataSet
        _da_project_publication.Fill(_ds_project_publication)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_project_publication)

        If _ds_project_publication.Tables(0).Rows.Count > 0 Then
        Else
            Return False
        End If

        Dim myRow As DataRow
        myRow = _ds_project_publication.Tables(0).Rows(0)

        myRow.BeginEdit()
        If project_publication_id <> Nothing Then
            myRow("project_publication_id") = project_publication_id
        End If
        If title IsNot Nothing Then
            myRow("title") = title
        End If
        If author IsNot Nothing Then
            myRow("author") = author
        End If
        If page_number IsNot Nothing Then
            myRow("page_number") = page_number
        End If
        If project_id <> Nothing Then
            myRow("project_id") = project_id
        End If
        If url IsNot Nothing Then
            myRow("url") = url
        End If
        If publication_year IsNot Nothing Then
            myRow("publication_year") = publication_year
        End If
        If sort_order IsNot Nothing Then
            myRow("sort_order") = sort_order
        End If
        If shuffle IsNot Nothing Then
            myRow("shuffle") = shuffle
        End If
        If ol_client_id IsNot Nothing Then
            myRow("ol_client_id") = ol_client_id
        End If
        If flag_use IsNot Nothing Then
            myRow("flag_use") = flag_use
        End If
        If description IsNot Nothing Then
            myRow("description") = description
        End If
        If create_date IsNot Nothing Then
            myRow("create_date") = create_date
        End If
        If modify_date IsNot Nothing Then
            myRow("modify_date") = modify_date
        End If
        If created_by_id <> Nothing Then
            myRow("created_by_id") = created_by_id
        End If
        ' modified_by_id and modify_date are not stamped here either; they change only when the
        ' caller sets them before the call.
        If modified_by_id <> Nothing Then
            myRow("modified_by_id") = modified_by_id
        End If
        If publication_name IsNot Nothing Then
            myRow("publication_name") = publication_name
        End If

        myRow.EndEdit()
        'update sql
        _da_project_publication.Update(_ds_project_publication)

        Return True

    End Function

    ''' <summary>
    ''' Deletes one publication by its key through SQLNative. A zero result from ExecuteSql returns
    ''' False; any other result returns True.
    ''' </summary>
    Public Function Delete_project_publication(ByVal p_id As System.Guid) As Boolean

        Dim strSQL As String
        strSQL = "DELETE FROM project_publication WHERE project_publication_id = '" & p_id.ToString & "';"
        Dim s As New SQLNative
        Dim result As Integer = s.ExecuteSql(strSQL, False)
        If result = 0 Then
            Return False
        Else
            Return True
        End If

    End Function
End Class
