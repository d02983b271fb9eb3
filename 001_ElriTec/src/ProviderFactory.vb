' Hands out database connections in one of two ways: by a provider number read from the
' AppProvider configuration section, or by an invariant provider name through the ADO.NET factory
' registry. GetConnection returns a new connection without a connection string, while
' CreateDbConnection also sets the string.
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Data.OleDb

Public Class ProviderFactory
#Region "Private Structures and Enumerations"

    ''' <summary>
    ''' Enumeration of file providers used by factory
    ''' </summary>
    Public Enum EnumProviders
        ''' <summary>
        ''' The numbers matter because GetProvider casts the configured value to this enum: 0 is
        ''' ODBC, 1 is SQLClient and 2 is OLEDB.
        ''' </summary>
        ODBC = 0
        SQLClient
        OLEDB
        PostgreSQL
        MySQL
    End Enum

#End Region

#Region "Public Methods"

    Public Shared Function GetConnection() As System.Data.IDbConnection
        Select Case GetProvider()

            Case EnumProviders.ODBC
                Return New OdbcConnection()
            Case EnumProviders.SQLClient
                Return New SqlConnection()
            Case EnumProviders.OLEDB
                Return New OleDbConnection()
            ' PostgreSQL, MySQL and any unlisted number end up here and give Nothing, so callers
            ' must check the result.
            Case Else
                Return Nothing
        End Select
    End Function
    Public Shared Function GetProvider() As EnumProviders
        Dim section As IDictionary = ConfigurationManager.GetSection("AppProvider")
        ' The entry is converted with CInt, so a configured "1" selects SQLClient; if the section
        ' itself is absent, indexing it fails.
        Return CInt(section("Provider"))
    End Function

    Public Shared Function CreateDbConnection(ByVal providerName As String, ByVal connectionString As String) As System.Data.Common.DbConnection
        Dim connection As System.Data.Common.DbConnection = Nothing

        ' Assume failure.
        If connectionString IsNot Nothing Then
            ' An unknown provider name or a connection string the provider rejects lands in the
            ' Catch. The message is shown through Alert and Nothing is returned.
            Try
                ' Create the DbProviderFactory and DbConnection.
                Dim factory As System.Data.Common.DbProviderFactory = System.Data.Common.DbProviderFactories.GetFactory(providerName)
                connection = factory.CreateConnection()
                connection.ConnectionString = connectionString
            Catch ex As Exception
                ' Set the connection to null if it was created.
                If connection IsNot Nothing Then
                    ' The connection can already exist when only the ConnectionString assignment
                    ' failed, so it is dropped here rather than returned half set up.
                    connection = Nothing
                End If
                Alert.Show(ex.Message)
            End Try
        End If
        Return connection
    End Function

#End Region
End Class
