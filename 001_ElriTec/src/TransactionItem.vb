''' <summary>
''' Holds one transaction item as mostly nullable fields and saves it to SQL Server in its own
''' database transaction. The constructor gives each instance a fresh id and creation time. State
''' decides whether gf_Save inserts or updates, and changing flag_exported_for_accounting moves an
''' Old record to Dirty so the change is counted as an edit.
''' </summary>
Public Class TransactionItem
    Public Property _tProjectName As String
    Public Property _tProjectnumber As String
    Public Property transaction_item_id As Guid
    Public Property account_code As String
    Public Property account_text As String
    Public Property amount As Nullable(Of Double)
    Public Property contact_id As Nullable(Of Guid)
    Public Property project_id As Nullable(Of Guid)
    Public Property ol_client_id As Nullable(Of Integer)
    Public Property invoice_id As Nullable(Of Guid)
    Public Property invoice_id_last As Nullable(Of Guid)
    Public Property invoice_id_on As Nullable(Of Guid)
    Public Property tInvoice_id_on As Nullable(Of Guid)
    Public Property flag_retainer As Nullable(Of Integer)
    Public Property flag_retainer_payment_to As Nullable(Of Integer)
    Public Property flag_payment As Nullable(Of Integer)
    Public Property flag_refund As Nullable(Of Integer)
    Public Property flag_credit As Nullable(Of Integer)
    ''' <summary>
    ''' Kept nullable so the setter can tell a never-assigned flag from one set to a value, while
    ''' the public property exposes a plain Integer.
    ''' </summary>
    Private _flagexported_for_accounting As Nullable(Of Integer)
    Public Property flag_exported_for_accounting As Integer
        Get
            ' An unassigned flag reads as 0.
            Return If(_flagexported_for_accounting, 0)
        End Get
        Set(ByVal value As Integer)
            ' The first assignment counts as a change even if its value is 0, so an Old record
            ' with no flag becomes Dirty when set to 0. Setting 1 twice marks it only on the first
            ' call.
            If _flagexported_for_accounting Is Nothing OrElse _flagexported_for_accounting <> value Then
                _flagexported_for_accounting = value
                ' Only Old records become Dirty, so a New record keeps its state and gf_Save still
                ' inserts it.
                If Me.State = BoState.Old Then
                    Me.State = BoState.Dirty
                End If
            End If
        End Set
    End Property
    Public Property flag_export_overpaid As Nullable(Of Integer)
    Public Property tran_item_date As Nullable(Of DateTime)
    Public Property created_by_id As Nullable(Of Guid)
    Public Property modified_by_id As Nullable(Of Guid)
    Public Property create_date As Nullable(Of DateTime)
    Public Property modify_date As Nullable(Of DateTime)
    Public Property flag_retainer_refund As Nullable(Of Double)
    Public Property trans_type As String
    Public Property trans_id As Nullable(Of Guid)
    Public Property flag_adjustment As Nullable(Of Integer)
    Private snote As String
    Public Property notes() As String
        Get
            ' Reading returns at most the first 298 characters, while snote keeps the full text; a
            ' 300-character note reads back as 298.
            Return Left(snote, 298)
        End Get
        Set(ByVal value As String)
            snote = value
        End Set
    End Property
    Public Property refund_id As Nullable(Of Guid)
    Public Property amount_refund As Nullable(Of Double)
    Public Property amount_refund_retainer As Nullable(Of Double)

    Public Property temp_project_number As String
    Public Property clc_credit As Double?
    Public Property clc_payment As Double?
    Public Property clc_retainer As Double?
    Public Property clc_refund As Double?
    Public Property clc_retainerrefund As Double?
    Public Property qblinkid As String

    Public Sub New()
        create_date = Date.Now
        transaction_item_id = Guid.NewGuid
    End Sub
    ''' <summary>
    ''' Not set by the constructor, so callers must assign it before gf_Save does any work.
    ''' </summary>
    Public Property State As BoState
    Public Function gf_Save() As Integer
        Try
            Dim sClass As New SQLNative
            Dim iRet As Integer
            Using conn As New System.Data.SqlClient.SqlConnection(sClass.ConnectionString)
                If conn.State <> ConnectionState.Open Then conn.Open()
                Dim tran = conn.BeginTransaction
                ' A State other than New, Old or Dirty runs neither call, yet the transaction
                ' still commits and 1 is returned.
                If State = BoState.New Then
                    TransactionItemDALC.gf_CreateNewTransactionItem(Me, conn, tran)
                ElseIf State = BoState.Old OrElse State = BoState.Dirty Then
                    TransactionItemDALC.gf_UpdateTransactionItem(Me, conn, tran)
                End If
                ' If the create or update call throws, Commit is skipped and disposing the
                ' connection ends the transaction uncommitted.
                If tran IsNot Nothing Then
                    tran.Commit()
                    iRet = 1
                    Return iRet
                End If
            End Using
        Catch sqlEx As System.Data.SqlClient.SqlException
            Throw sqlEx
        Catch ex As Exception
            Throw ex
        End Try
        Return 0
    End Function
    Public Property TInvoice_Number As String

End Class
