' Holds the column values of one email attachment record and writes them to the database through
' gf_save. The caller fills the properties, then calls gf_save, which opens a connection from
' SQLNative's connection string, starts a transaction, passes this object with the connection and
' transaction to EmailAttachmentDAL.gf_save, and commits. Nothing is committed until that DAL call
' returns without error.
Imports System.Data
Imports System.Data.SqlClient


Public Class EmailAttactmentBLL
    Private _email_attachment_id As Guid
    Public Property email_attachment_id() As Guid
        Get
            Return Me._email_attachment_id
        End Get
        Set(ByVal value As Guid)
            Me._email_attachment_id = value
        End Set
    End Property

    Private _email_id As Guid
    Public Property email_id() As Guid
        Get
            Return Me._email_id
        End Get
        Set(ByVal value As Guid)
            Me._email_id = value
        End Set
    End Property

    Private _filepath As String
    Public Property filepath() As String
        Get
            Return Me._filepath
        End Get
        Set(ByVal value As String)
            Me._filepath = value
        End Set
    End Property

    ''' <summary>
    ''' The dates and several ids are Nullable so an unset value stays Nothing rather than taking
    ''' the type's default value.
    ''' </summary>
    Private _create_date As Nullable(Of Date)
    Public Property create_date() As Nullable(Of Date)
        Get
            Return Me._create_date
        End Get
        Set(ByVal value As Nullable(Of Date))
            Me._create_date = value
        End Set
    End Property

    Private _created_by_id As Nullable(Of Guid)
    Public Property created_by_id() As Nullable(Of Guid)
        Get
            Return Me._created_by_id
        End Get
        Set(ByVal value As Nullable(Of Guid))
            Me._created_by_id = value
        End Set
    End Property

    Private _modified_by_id As Nullable(Of Guid)
    Public Property modified_by_id() As Nullable(Of Guid)
        Get
            Return Me._modified_by_id
        End Get
        Set(ByVal value As Nullable(Of Guid))
            Me._modified_by_id = value
        End Set
    End Property

    Private _modify_date As Nullable(Of Date)
    Public Property modify_date() As Nullable(Of Date)
        Get
            Return Me._modify_date
        End Get
        Set(ByVal value As Nullable(Of Date))
            Me._modify_date = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the nullable ids, ol_client_id is a plain Integer, so an unset value is 0.
    ''' </summary>
    Private _ol_client_id As Integer
    Public Property ol_client_id() As Integer
        Get
            Return Me._ol_client_id
        End Get
        Set(ByVal value As Integer)
            Me._ol_client_id = value
        End Set
    End Property

    Private _document_id As Nullable(Of Guid)
    Public Property document_id() As Nullable(Of Guid)
        Get
            Return Me._document_id
        End Get
        Set(ByVal value As Nullable(Of Guid))
            Me._document_id = value
        End Set
    End Property

    Private _filename_original As String
    Public Property filename_original() As String
        Get
            Return Me._filename_original
        End Get
        Set(ByVal value As String)
            Me._filename_original = value
        End Set
    End Property

    Private _filename_encoded As String
    Public Property filename_encoded() As String
        Get
            Return Me._filename_encoded
        End Get
        Set(ByVal value As String)
            Me._filename_encoded = value
        End Set
    End Property

    Private _filename_used As String
    Public Property filename_used() As String
        Get
            Return Me._filename_used
        End Get
        Set(ByVal value As String)
            Me._filename_used = value
        End Set
    End Property

    ''' <summary>
    ''' INSERT / UPDATE
    ''' </summary>
    Public Function gf_save() As Integer
        ' Both catch branches rethrow, so a failure reaches the caller and gf_save never returns a
        ' value for it.
        Try
            Dim oCn As New SQLNative

            ' The Using block disposes the connection on every exit path, including when the DAL
            ' call throws.
            Using _openConnection As System.Data.SqlClient.SqlConnection = New SqlClient.SqlConnection(oCn.ConnectionString)

                ' A newly built SqlConnection starts closed, so in practice this check always
                ' opens it.
                If _openConnection.State <> ConnectionState.Open Then _openConnection.Open()
                ' The transaction goes to the DAL together with its connection, because SqlClient
                ' requires commands on a connection with an open transaction to be enlisted in
                ' that transaction.
                Dim transaction As SqlTransaction = _openConnection.BeginTransaction()
                EmailAttachmentDAL.gf_save(Me, _openConnection, transaction) ' Call pass object value to store in database.
                ' Commit is reached only after the DAL call succeeds; if it throws, the
                ' transaction is left uncommitted when the connection is disposed.
                transaction.Commit()


                ' Success is signalled by a fixed 1; errors are signalled only by exceptions.
                Return 1
            End Using
        Catch ex As SqlException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try


    End Function

End Class
