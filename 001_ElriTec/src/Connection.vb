' Resolves database connection strings. ConnectionString asks an SQLNative instance.
' ConnectionStringByProvider and ConnectionStringByName store a lookup key and, when read, search
' the configuration's connectionStrings section with it. Reading either property therefore returns
' the matched connection string or Nothing, never the stored key.
Imports System.Object
Imports System.Configuration

Public Class Connection
    Private ReadOnly _connStr As String
    Private _ConnectionStringByProvider As String
    Private _ConnectionStringByName As String
    Public ReadOnly Property ConnectionString() As String
        Get
            Dim objectclass As New SQLNative
            Dim ConStr = objectclass.ConnectionString()
            Return ConStr
        End Get
    End Property

    Public Property ConnectionStringByProvider() As String
        Get
            ' Example: after assigning System.Data.SqlClient, reading gives the connection string
            ' of the first entry with that provider.
            Return GetConnectionStringByProvider(_ConnectionStringByProvider)
        End Get

        Set(ByVal value As String)
            _ConnectionStringByProvider = value
        End Set
    End Property
    Public Property ConnectionStringByName() As String
        Get
            Return GetConnectionStringByName(_ConnectionStringByName)
        End Get

        Set(ByVal value As String)
            _ConnectionStringByName = value
        End Set
    End Property

    Public Function GetConnectionStringByProvider(ByVal _ConnectionStringByProvider As String) As String
        Dim returnValue As String = Nothing
        Dim settings As ConnectionStringSettingsCollection = ConfigurationManager.ConnectionStrings
        If settings IsNot Nothing Then
            ' Entries are scanned in collection order, and the first whose ProviderName equals the
            ' argument exactly, case included, wins.
            For Each cs As ConnectionStringSettings In settings
                If cs.ProviderName = _ConnectionStringByProvider Then
                    returnValue = cs.ConnectionString
                    Exit For
                End If
            Next
        End If
        Return returnValue
    End Function

    Public Function GetConnectionStringByName(ByVal _ConnectionStringByName As String) As String
        Dim returnValue As String = Nothing
        ' The name indexer returns Nothing for an unknown name, and that Nothing passes through as
        ' the result.
        Dim settings As ConnectionStringSettings = ConfigurationManager.ConnectionStrings(_ConnectionStringByName)
        If settings IsNot Nothing Then
            returnValue = settings.ConnectionString
        End If
        Return returnValue
    End Function
End Class
