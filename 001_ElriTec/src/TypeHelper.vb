' Maps data rows, plain objects and SQL Server commands onto each other by matching column or
' field names to public property names through reflection. It also runs queries into DataTables.
' gf_InitilizeUpdateCommand calls gf_SetPrmSQlTypeAndValue for each field to choose a parameter
' type and value, and gf_FillObjectProperties copies row cells into an object. Both query helpers
' take their connection string from SQLNative and their timeout from the current web session.
Imports System.Reflection
Imports System.Data.OleDb
Imports System.Text
Imports System.Web
Public Class TypeHelper
    ' How to copy values of the objects basically using reflection thats used with Object Relational Mapping (ORM).

    Public Shared Sub gf_FillObjectProperties(ByRef _Objtype As Object, ByVal _datarow As DataRow)
        ' Because of On Error Resume Next, a failing SetValue (for example a cell whose type does
        ' not fit the property) is silently skipped and the loop moves on.
        On Error Resume Next
        Dim dataTablecolumnname As String
        Dim mytype = _Objtype.GetType()

        Dim allBusinessObjectProperties As PropertyInfo() = mytype.GetProperties()

        Dim BusinessObjectProperty As PropertyInfo

        For Each datacol As DataColumn In _datarow.Table.Columns

            ' DBNull cells are skipped, so the property keeps its current value. Columns without a
            ' public property of the same name, matched case-sensitively, are ignored.
            If _datarow(datacol) Is DBNull.Value Then Continue For
            dataTablecolumnname = datacol.ColumnName
            BusinessObjectProperty = mytype.GetProperty(dataTablecolumnname)
            If Not BusinessObjectProperty Is Nothing Then
                BusinessObjectProperty.SetValue(_Objtype, _datarow(datacol), Nothing)
            End If
        Next
    End Sub

    Public Shared Sub gf_SetPrmSQlTypeAndValue(ByVal classObject As Object, ByVal ObjectProperty As PropertyInfo, ByRef prmsqltype As SqlDbType, ByRef _prmvalue As Object)
        Dim _value As Object
        prmsqltype = SqlDbType.Variant
        ' The match uses Contains on the full type name, so Nullable(Of Integer), whose full name
        ' embeds System.Int32, also maps to Int; any type not listed stays Variant.
        If ObjectProperty.PropertyType.FullName.Contains("System.Int32") Then
            prmsqltype = SqlDbType.Int
            _value = ObjectProperty.GetValue(classObject, Nothing)
        ElseIf ObjectProperty.PropertyType.FullName.Contains("System.Guid") Then

            prmsqltype = SqlDbType.UniqueIdentifier
        ElseIf ObjectProperty.PropertyType.FullName.Contains("System.DateTime") Then
            prmsqltype = SqlDbType.DateTime

        ElseIf ObjectProperty.PropertyType.FullName.Contains("System.Double") Then

            prmsqltype = SqlDbType.[Decimal]

        ElseIf ObjectProperty.PropertyType.FullName.Contains("System.String") Then

            prmsqltype = SqlDbType.NVarChar

        End If
        _value = ObjectProperty.GetValue(classObject, Nothing)
        If prmsqltype = SqlDbType.NVarChar Then

            ' For strings, both Nothing and "" become DBNull, so an empty text is written as NULL.
            If _value Is Nothing OrElse String.IsNullOrEmpty(_value.ToString) Then
                _prmvalue = DBNull.Value
            Else

                _prmvalue = _value
            End If
            Exit Sub

        ElseIf prmsqltype = SqlDbType.Variant Then
            _prmvalue = If(_value Is Nothing, DBNull.Value, _value)
            Exit Sub
        End If

        If _value Is Nothing Then
            _prmvalue = DBNull.Value
        Else
            _prmvalue = _value
        End If
    End Sub

    Public Shared Sub gf_InitilizeUpdateCommand(ByRef _cmd As SqlClient.SqlCommand, ByVal tablename As String, ByVal Fields As String, ByVal updatebycolumn As String, ByVal classObject As Object)

        Dim mytype As Type = classObject.GetType()

        ' Fields is a comma-separated list of property names. Each name is trimmed, and a name
        ' with no matching property is left out of both the SET clause and the parameters.
        Dim arrFields() As String = Fields.Split(","c)
        Dim sb As New StringBuilder("Update " + tablename + " set ")
        Dim ObjectProperty As PropertyInfo
        Dim prmsqltype As SqlDbType = SqlDbType.Variant
        Dim _prmvalue As Object = DBNull.Value
        Dim prm As New SqlClient.SqlParameter
        For Each _field As String In arrFields
            ObjectProperty = mytype.GetProperty(_field.Trim())
            If Not ObjectProperty Is Nothing Then
                ' Every field adds "Name=@Name ,", so for Fields "A, B" the text becomes "Update T
                ' set A=@A ,B=@B ,".
                sb.Append(_field.Trim() + "=@" + _field.Trim() + " ,")
                gf_SetPrmSQlTypeAndValue(classObject, ObjectProperty, prmsqltype, _prmvalue)
                prm = New SqlClient.SqlParameter()
                prm.SqlDbType = prmsqltype
                prm.ParameterName = "@" + _field.Trim()
                prm.Value = _prmvalue
                _cmd.Parameters.Add(prm)

            End If
        Next
        ' Overwrites the trailing comma left by the last field with a space.
        sb.Replace(",", " ", sb.Length - 1, 1)
        ' No parameter is created here for the key column, so the caller must add @updatebycolumn
        ' to _cmd unless that column is also listed in Fields.
        sb.Append(" where " + updatebycolumn + "=@" + updatebycolumn)
        _cmd.CommandText = sb.ToString

    End Sub

    Public Shared Function TruncateString(ByVal strText As Object, ByVal truncteove As Integer, Optional ByVal appendtrail As Boolean = True) As String
        If IsDBNull(strText) OrElse strText Is Nothing Then Return ""
        If String.IsNullOrEmpty(strText) Then Return strText.ToString()
        ' With a trail, three characters are given up for the ellipsis. A 12-character text with a
        ' limit of 10 keeps 7 characters plus " ...", giving 11 characters.
        If strText.ToString().Length > truncteove AndAlso appendtrail Then

            Return strText.ToString().Substring(0, truncteove - 3) + " ..."
        End If
        If strText.ToString().Length > truncteove AndAlso appendtrail = False Then
            Return strText.ToString().Substring(0, truncteove)
        End If
        Return strText
    End Function

    Public Shared Function gf_GetDataTable(ByVal sqlQuery As String) As DataTable
        Try
            Dim dtData As New DataTable("DataTable")
            Dim sqlNativeObj As New SQLNative()
            Dim sqlAdp As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(sqlQuery, sqlNativeObj.ConnectionString)
            ' A session value AOCommandTimeOut overrides the 30-second default; this needs a
            ' current HTTP context with session state.
            sqlAdp.SelectCommand.CommandTimeout = If(HttpContext.Current.Session("AOCommandTimeOut") IsNot Nothing, HttpContext.Current.Session("AOCommandTimeOut"), 30)
            sqlAdp.Fill(dtData)
            Return dtData
        Catch sqlEx As SqlClient.SqlException
            Throw sqlEx
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Shared Function gf_GetDataTable(ByVal sqlcommand As SqlClient.SqlCommand) As DataTable
        Try
            Dim dtData As New DataTable("DataTable")
            Dim sqlNativeObj As New SQLNative()
            ' The given command gets a new connection on each call, and Fill opens and closes it
            ' itself.
            sqlcommand.Connection = New SqlClient.SqlConnection(sqlNativeObj.ConnectionString)
            Dim sqlAdp As New SqlClient.SqlDataAdapter(sqlcommand)
            sqlAdp.SelectCommand.CommandTimeout = If(HttpContext.Current.Session("AOCommandTimeOut") IsNot Nothing, HttpContext.Current.Session("AOCommandTimeOut"), 30)
            sqlAdp.Fill(dtData)
            Return dtData
        Catch sqlEx As SqlClient.SqlException
            Throw sqlEx
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Shared Sub gf_SetSessionListID(ByRef dataSource As Object, ByVal PK As String, ByVal sessionName As String, Optional idSeperator As String = ",")

        Try
            Dim _Data As DataTable = Nothing

            If TypeOf dataSource Is DataTable Then
                _Data = dataSource
            ElseIf TypeOf dataSource Is DataView Then
                _Data = CType(dataSource, DataView).Table
            End If

            If _Data Is Nothing OrElse _Data.Rows.Count = 0 Then
                ' An empty table, or a source that is neither DataTable nor DataView, stores the
                ' empty GUID as text.
                HttpContext.Current.Session(sessionName) = Guid.Empty.ToString()
                Return
            End If

            If _Data.Rows.Count > 0 Then
                ' Each key is quoted and joined, giving 'id1','id2' with the default separator; a
                ' null key becomes ''.
                Dim loadIdSessionString As String = String.Join(idSeperator, _Data.AsEnumerable().Select(Function(d) "'" & d.Field(Of Guid?)(PK).ToString() & "'").ToArray())
                If Not String.IsNullOrEmpty(loadIdSessionString) Then
                    HttpContext.Current.Session(sessionName) = loadIdSessionString
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub
End Class
