' Maps one row of the communications table onto typed properties and writes it back. An instance
' is filled in one of two ways: the Guid constructor runs its own query, while the reader
' constructor uses a row that the caller has already fetched. Both paths go through
' LoadFromReader, which reads columns by position. Insert and update send all eleven fields as
' parameters to stored procedures through SQLNative. The two delete methods act only on the ids
' passed to them, so they never depend on what the instance has loaded.
Imports System.Data.SqlClient


Public Class ContactCommunicationDetails

    Private _communication_id As System.Guid
    Public Property communication_id() As System.Guid
        Get
            Return _communication_id
        End Get
        Set(value As System.Guid)
            _communication_id = value
        End Set
    End Property

    Private _ol_client_id As Integer
    Public Property ol_client_id() As Integer
        Get
            Return _ol_client_id
        End Get
        Set(value As Integer)
            _ol_client_id = value
        End Set
    End Property

    ''' <summary>
    ''' String fields start as String.Empty, so a fresh instance or a NULL column leaves them empty
    ''' rather than Nothing.
    ''' </summary>
    Private _description As String = String.Empty
    Public Property description() As String
        Get
            Return _description
        End Get
        Set(value As String)
            _description = value
        End Set
    End Property

    Private _extension As String = String.Empty
    Public Property extension() As String
        Get
            Return _extension
        End Get
        Set(value As String)
            _extension = value
        End Set
    End Property

    Private _communication_type_id As System.Guid
    Public Property communication_type_id() As System.Guid
        Get
            Return _communication_type_id
        End Get
        Set(value As System.Guid)
            _communication_type_id = value
        End Set
    End Property

    Private _sort_order As Integer
    Public Property sort_order() As Integer
        Get
            Return _sort_order
        End Get
        Set(value As Integer)
            _sort_order = value
        End Set
    End Property

    Private _shuffle As Integer
    Public Property shuffle() As Integer
        Get
            Return _shuffle
        End Get
        Set(value As Integer)
            _shuffle = value
        End Set
    End Property

    Private _address_id As System.Guid
    Public Property address_id() As System.Guid
        Get
            Return _address_id
        End Get
        Set(value As System.Guid)
            _address_id = value
        End Set
    End Property

    Private _contact_id As System.Guid
    Public Property contact_id() As System.Guid
        Get
            Return _contact_id
        End Get
        Set(value As System.Guid)
            _contact_id = value
        End Set
    End Property

    Private _system_type_id As Integer
    Public Property system_type_id() As Integer
        Get
            Return _system_type_id
        End Get
        Set(value As Integer)
            _system_type_id = value
        End Set
    End Property

    Private _qblinkid As String = String.Empty
    Public Property qblinkid() As String
        Get
            Return _qblinkid
        End Get
        Set(value As String)
            _qblinkid = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves every field at its default: Guid.Empty for the ids, 0 for the integers and empty
    ''' strings. Callers set the properties afterwards, before InsertCommunicatDetails.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Loads the row whose communication_id equals id, or throws ApplicationException when no row
    ''' matches.
    ''' </summary>
    Public Sub New(ByVal id As System.Guid)
        Dim dr As SqlDataReader
        Dim sql As New SQLNative

        sql.AddParameter("@communication_id", SqlDbType.UniqueIdentifier, id)
        dr = sql.ExecuteSqlReader("SELECT * FROM communications WHERE communication_id = @communication_id")

        ' Only the first returned row is loaded.
        If dr.Read() Then
            LoadFromReader(dr)
            dr.Close()
        Else
            ' The reader is closed before throwing so the failed lookup does not leave it open.
            If Not dr.IsClosed Then dr.Close()
            Throw New ApplicationException("contact does not exist.")
        End If

    End Sub

    ''' <summary>
    ''' The caller must already have called Read on this reader so it sits on a row. This
    ''' constructor does not close it, so the caller keeps that job, for example while looping over
    ''' many rows.
    ''' </summary>
    Public Sub New(ByVal reader As SqlDataReader)
        LoadFromReader(reader)
    End Sub
    ''' <summary>
    ''' Reads columns by ordinal 0 to 10, so the result set must list them in exactly this order and
    ''' with these types. The id constructor's SELECT * relies on the table's own column order for
    ''' this. A reader that is Nothing or closed is ignored silently, and the fields keep their
    ''' defaults.
    ''' </summary>
    Protected Sub LoadFromReader(ByVal reader As SqlDataReader)

        If Not IsNothing(reader) AndAlso Not reader.IsClosed Then

            ' A NULL column is skipped, so its field keeps the value it already had. For example,
            ' a NULL extension at ordinal 3 leaves extension as "".
            If Not reader.IsDBNull(0) Then Me._communication_id = reader.GetGuid(0)
            If Not reader.IsDBNull(1) Then Me._ol_client_id = reader.GetInt32(1)
            If Not reader.IsDBNull(2) Then Me._description = reader.GetString(2)
            If Not reader.IsDBNull(3) Then Me._extension = reader.GetString(3)
            If Not reader.IsDBNull(4) Then Me._communication_type_id = reader.GetGuid(4)
            If Not reader.IsDBNull(5) Then Me._sort_order = reader.GetInt32(5)
            If Not reader.IsDBNull(6) Then Me._shuffle = reader.GetInt32(6)
            If Not reader.IsDBNull(7) Then Me._address_id = reader.GetGuid(7)
            If Not reader.IsDBNull(8) Then Me._contact_id = reader.GetGuid(8)
            If Not reader.IsDBNull(9) Then Me._system_type_id = reader.GetInt32(9)
            If Not reader.IsDBNull(10) Then Me._qblinkid = reader.GetString(10)
        End If

    End Sub


    ''' <summary>
    ''' Sends the current value of every property, defaults included, to the insert procedure.
    ''' Nothing here generates communication_id, so an instance whose id was never set sends
    ''' Guid.Empty.
    ''' </summary>
    Public Sub InsertCommunicatDetails()
        Dim sql As SQLNative = New SQLNative()
        Dim strSQL As New System.Text.StringBuilder
        sql.AddParameter("@communication_id", SqlDbType.UniqueIdentifier, Me.communication_id)
        sql.AddParameter("@communication_type_id", SqlDbType.UniqueIdentifier, Me.communication_type_id)
        sql.AddParameter("@description", SqlDbType.NVarChar, Me.description)
        sql.AddParameter("@extension", SqlDbType.NVarChar, Me.extension)
        sql.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, Me.contact_id)
        sql.AddParameter("@ol_client_id", SqlDbType.Int, Me.ol_client_id)
        sql.AddParameter("@address_id", SqlDbType.UniqueIdentifier, Me.address_id)
        sql.AddParameter("@sort_order", SqlDbType.Int, Me.sort_order)
        sql.AddParameter("@shuffle", SqlDbType.Int, Me.shuffle)
        sql.AddParameter("@system_type_id", SqlDbType.Int, Me.system_type_id)
        sql.AddParameter("@qblinkid", SqlDbType.NVarChar, Me.qblinkid)
        sql.ExecuteSP("sp_ContactCommunicationDetailsRevised_INS_byPK")

    End Sub
    ''' <summary>
    ''' Uses the same eleven parameter names and types as the insert. If a column is added or
    ''' renamed, both methods and LoadFromReader's ordinals have to change together.
    ''' </summary>
    Public Sub UpdateCommunicationDetails()
        Dim sql As SQLNative = New SQLNative()
        Dim strSQL As New System.Text.StringBuilder
        sql.AddParameter("@communication_id", SqlDbType.UniqueIdentifier, Me.communication_id)
        sql.AddParameter("@communication_type_id", SqlDbType.UniqueIdentifier, Me.communication_type_id)
        sql.AddParameter("@description", SqlDbType.NVarChar, Me.description)
        sql.AddParameter("@extension", SqlDbType.NVarChar, Me.extension)
        sql.AddParameter("@contact_id", SqlDbType.UniqueIdentifier, Me.contact_id)
        sql.AddParameter("@ol_client_id", SqlDbType.Int, Me.ol_client_id)
        sql.AddParameter("@address_id", SqlDbType.UniqueIdentifier, Me.address_id)
        sql.AddParameter("@sort_order", SqlDbType.Int, Me.sort_order)
        sql.AddParameter("@shuffle", SqlDbType.Int, Me.shuffle)
        sql.AddParameter("@system_type_id", SqlDbType.Int, Me.system_type_id)
        sql.AddParameter("@qblinkid", SqlDbType.NVarChar, Me.qblinkid)
        sql.ExecuteSP("sp_ContactCommunicationDetailsRevised_UPDATE_byPK")
    End Sub

    ''' <summary>
    ''' Deletes by the id argument, not by this instance's communication_id. The instance can
    ''' therefore be a blank one made with New().
    ''' </summary>
    Public Sub DeleteCommunicationDetail(ByVal id As System.Guid)
        Dim sql As New SQLNative

        sql.AddParameter("@communication_id", SqlDbType.UniqueIdentifier, id)
        sql.ExecuteSql("Delete FROM communications WHERE communication_id = @communication_id", True)
    End Sub

    ''' <summary>
    ''' Removes every communications row linked to the given address_id in one statement, however
    ''' many contacts or types those rows belong to.
    ''' </summary>
    Public Sub DeleteCommmunicationDetailsOfAddressTab(ByVal id As System.Guid)
        Dim sql As New SQLNative
        sql.AddParameter("@address_id", SqlDbType.UniqueIdentifier, id)
        sql.ExecuteSql("Delete FROM communications WHERE address_id = @address_id", True)
    End Sub

End Class
