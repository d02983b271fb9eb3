''' <summary>
''' Data access on the session's company file through System.Data.SqlClient. Parameters added
''' with AddParameter go with the next command as SqlParameters (Nothing becomes NULL). Each
''' command opens its own connection and closes it when done; a reader's connection closes
''' when the reader is closed. SQL errors reach the caller.
''' </summary>
Public Class SQLNative

    Private ReadOnly _connStr As String
    Private ReadOnly _timeout As Integer = 30
    Private ReadOnly _parameters As New List(Of SqlClient.SqlParameter)
    Private _autoCloseConnection As Boolean = True

    ''' <summary>
    ''' Uses the connection string the login registered for the session (the two-argument
    ''' constructor), else Session("gs_ConnectString"), and Session("AOCommandTimeOut").
    ''' </summary>
    Public Sub New()
        Dim lo_Session As SessionState.HttpSessionState = If(HttpContext.Current Is Nothing, Nothing, HttpContext.Current.Session)
        If lo_Session Is Nothing Then Exit Sub
        _connStr = lo_Session("gs_ConnectStringSQLNative") & ""
        If _connStr = "" Then _connStr = lo_Session("gs_ConnectString") & ""
        If IsNumeric(lo_Session("AOCommandTimeOut")) Then _timeout = CInt(lo_Session("AOCommandTimeOut"))
    End Sub

    ''' <summary>
    ''' Uses the given connection string and command timeout, and registers them for the
    ''' session, so every later New SQLNative() in the session uses them too.
    ''' </summary>
    Public Sub New(ByVal connStr As String, ByVal timeout As Integer)
        _connStr = connStr
        _timeout = timeout
        If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Session IsNot Nothing Then
            HttpContext.Current.Session("gs_ConnectStringSQLNative") = connStr
            HttpContext.Current.Session("AOCommandTimeOut") = timeout
        End If
    End Sub

    Public ReadOnly Property ConnectionString() As String
        Get
            Return _connStr
        End Get
    End Property

    ''' <summary>
    ''' True (the default) closes the connection after each ExecuteSql, ExecuteScalar,
    ''' ExecuteSP, ExecuteSqlDatatable and ExecuteSqlDataSet. False keeps one connection open
    ''' for the object's later commands.
    ''' </summary>
    Public Property AutoCloseConnection() As Boolean
        Get
            Return _autoCloseConnection
        End Get
        Set(ByVal value As Boolean)
            _autoCloseConnection = value
            If value Then lf_Close()
        End Set
    End Property

    Private _cn As SqlClient.SqlConnection

    Public Sub AddParameter(ByVal name As String, ByVal type As SqlDbType, ByVal value As Object)
        Dim lo_Param As New SqlClient.SqlParameter(name.Trim, type)
        lo_Param.Value = If(value Is Nothing, DBNull.Value, value)
        _parameters.Add(lo_Param)
    End Sub

    ''' <summary>
    ''' Runs a statement and returns the number of rows it affected. pClearParameters empties
    ''' the parameter list afterwards, so the object can run a different statement next.
    ''' </summary>
    Public Function ExecuteSql(ByVal sql As String, Optional ByVal pClearParameters As Boolean = False) As Integer
        Try
            Dim li_Rows As Integer = lf_Command(sql, CommandType.Text).ExecuteNonQuery()
            If pClearParameters Then _parameters.Clear()
            Return li_Rows
        Finally
            If _autoCloseConnection Then lf_Close()
        End Try
    End Function

    ''' <summary>Runs a stored procedure with the added parameters; returns the rows affected.</summary>
    Public Function ExecuteSP(ByVal procedureName As String) As Integer
        Try
            Return lf_Command(procedureName, CommandType.StoredProcedure).ExecuteNonQuery()
        Finally
            If _autoCloseConnection Then lf_Close()
        End Try
    End Function

    ''' <summary>The first column of the first row as text; Nothing for no row or NULL.</summary>
    Public Function ExecuteScalar(ByVal sql As String) As String
        Try
            Dim lo_Value As Object = lf_Command(sql, CommandType.Text).ExecuteScalar()
            If lo_Value Is Nothing OrElse IsDBNull(lo_Value) Then Return Nothing
            Return lo_Value.ToString
        Finally
            If _autoCloseConnection Then lf_Close()
        End Try
    End Function

    ''' <summary>
    ''' An open reader on its own connection, which closes with the reader.
    ''' </summary>
    Public Function ExecuteSqlReader(ByVal sql As String) As SqlClient.SqlDataReader
        Dim lo_Cn As New SqlClient.SqlConnection(_connStr)
        Dim lo_Cmd As SqlClient.SqlCommand = lf_NewCommand(sql, CommandType.Text, lo_Cn)
        lo_Cn.Open()
        Try
            Return lo_Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch
            lo_Cn.Close()
            Throw
        End Try
    End Function

    Public Function ExecuteSqlDatatable(ByVal sql As String) As DataTable
        Return ExecuteSqlDataSet(sql, "Table").Tables(0)
    End Function

    ''' <summary>All result sets of the statement; the first table is named tableName.</summary>
    Public Function ExecuteSqlDataSet(ByVal sql As String, Optional ByVal tableName As String = "Table") As DataSet
        Try
            Dim lo_Ds As New DataSet
            lo_Ds.EnforceConstraints = False
            Using lo_Da As New SqlClient.SqlDataAdapter(lf_Command(sql, CommandType.Text))
                lo_Da.Fill(lo_Ds, tableName)
            End Using
            Return lo_Ds
        Finally
            If _autoCloseConnection Then lf_Close()
        End Try
    End Function

    Private Function lf_Command(ByVal text As String, ByVal type As CommandType) As SqlClient.SqlCommand
        If _cn Is Nothing Then _cn = New SqlClient.SqlConnection(_connStr)
        If _cn.State <> ConnectionState.Open Then _cn.Open()
        Return lf_NewCommand(text, type, _cn)
    End Function

    Private Function lf_NewCommand(ByVal text As String, ByVal type As CommandType, ByVal cn As SqlClient.SqlConnection) As SqlClient.SqlCommand
        Dim lo_Cmd As New SqlClient.SqlCommand(text, cn)
        lo_Cmd.CommandType = type
        lo_Cmd.CommandTimeout = _timeout
        For Each lo_Param As SqlClient.SqlParameter In _parameters
            lo_Cmd.Parameters.Add(CType(DirectCast(lo_Param, ICloneable).Clone(), SqlClient.SqlParameter))
        Next
        Return lo_Cmd
    End Function

    Private Sub lf_Close()
        If _cn IsNot Nothing Then
            _cn.Close()
            _cn = Nothing
        End If
    End Sub

End Class
