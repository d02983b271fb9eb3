' Holds one invoice line's column values in memory and saves it as a new row. Each property simply
' reads and writes its own field. Only State has a side effect: it clears the private _inserted
' flag. gf_Save opens its own connection and inserts through InvoiceLineItemDAL only when State is
' BoState.New and nothing has been inserted since State was last set. Both constructors assign
' State, so a fresh object is ready for one insert.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data.SqlClient
Public Class InvoiceLineItem

    'Fields
    Private _invoice_lineitem_id As System.Guid
    Private _project_id As Nullable(Of System.Guid)
    Private _invoice_id As Nullable(Of System.Guid)
    Private _ol_client_id As Nullable(Of Integer)
    Private _project_phase_id As Nullable(Of System.Guid)
    Private _project_jobcode_id As Nullable(Of System.Guid)
    Private _flag_cap As Nullable(Of Integer)
    ''' <summary>
    ''' Nullable fields keep "not set" apart from zero. gf_Save passes the whole object to the DAL
    ''' as it is, so how missing values get written is decided there.
    ''' </summary>
    Private _amount As Nullable(Of Double)
    Private _qblinkid As String
    Private _modify_date As Nullable(Of DateTime)
    Private _State As BoState
    ''' <summary>
    ''' Set only by gf_Save after the DAL call returns, and cleared by every State assignment. It
    ''' stops the same New object from being inserted twice.
    ''' </summary>
    Private _inserted As Boolean
    Private _clc_budget_percent As Nullable(Of Double)
    Private _clc_budget_fees_fixed As Nullable(Of Double)
    Private _clc_actual_percent As Nullable(Of Double)
    Private _clc_invoiced_percent As Nullable(Of Double)
    Private _clc_invoiced_fees_fixed As Nullable(Of Double)
    Private _invoice_bill_percent As Nullable(Of Double)
    Private _invoice_bill_fees As Nullable(Of Double)
    Private _clc_invoiced_fees_remaining As Nullable(Of Double)
    Private _node_expanded_for_billing As Nullable(Of Integer)
    Private _flag_show_on_invoice As Nullable(Of Integer)


    'Properties
    Public Property invoice_lineitem_id() As System.Guid
        Get
            Return Me._invoice_lineitem_id
        End Get
        Set(ByVal value As System.Guid)
            Me._invoice_lineitem_id = value
        End Set
    End Property

   
    Public Property project_id() As Nullable(Of System.Guid)
        Get
            Return Me._project_id
        End Get
        Set(ByVal value As Nullable(Of System.Guid))
            Me._project_id = value
        End Set
    End Property

    Public Property invoice_id() As Nullable(Of System.Guid)
        Get
            Return Me._invoice_id
        End Get
        Set(ByVal value As Nullable(Of System.Guid))
            Me._invoice_id = value
        End Set
    End Property

    Public Property ol_client_id() As Nullable(Of Integer)
        Get
            Return Me._ol_client_id
        End Get
        Set(ByVal value As Nullable(Of Integer))
            Me._ol_client_id = value
        End Set
    End Property

    Public Property project_phase_id() As Nullable(Of System.Guid)
        Get
            Return Me._project_phase_id
        End Get
        Set(ByVal value As Nullable(Of System.Guid))
            Me._project_phase_id = value
        End Set
    End Property

    Public Property project_jobcode_id() As Nullable(Of System.Guid)
        Get
            Return Me._project_jobcode_id
        End Get
        Set(ByVal value As Nullable(Of System.Guid))
            Me._project_jobcode_id = value
        End Set
    End Property

    Public Property flag_cap() As Nullable(Of Integer)
        Get
            Return Me._flag_cap
        End Get
        Set(ByVal value As Nullable(Of Integer))
            Me._flag_cap = value
        End Set
    End Property

  
    Public Property amount() As Nullable(Of Double)
        Get
            Return Me._amount
        End Get
        Set(ByVal value As Nullable(Of Double))
            Me._amount = value
        End Set
    End Property

    Public Property qblinkid() As String
        Get
            Return Me._qblinkid
        End Get
        Set(ByVal value As String)
            Me._qblinkid = value
        End Set
    End Property

    Public Property modify_date() As Nullable(Of DateTime)
        Get
            Return Me._modify_date
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            Me._modify_date = value
        End Set
    End Property

    ''' <summary>
    ''' gf_Save reads this to decide whether to insert. It is not changed after a successful save,
    ''' but a second call on the same object does not insert again unless State is set again.
    ''' </summary>
    Public Property State() As BoState
        Get
            Return Me._State
        End Get
        Set(ByVal value As BoState)
            Me._State = value
            ' Clearing _inserted here means that assigning State, even to the value it already
            ' has, lets the next gf_Save insert again. For example: New() then gf_Save inserts, a
            ' second gf_Save returns 0, then State = BoState.New and gf_Save calls the DAL insert
            ' again.
            Me._inserted = False
        End Set
    End Property

    Public Property clc_budget_percent() As Nullable(Of Double)
        Get
            Return Me._clc_budget_percent
        End Get
        Set(ByVal value As Nullable(Of Double))
            Me._clc_budget_percent = value
        End Set
    End Property

    Public Property clc_budget_fees_fixed() As Nullable(Of Double)
        Get
            Return Me._clc_budget_fees_fixed
        End Get
        Set(ByVal value As Nullable(Of Double))
            Me._clc_budget_fees_fixed = value
        End Set
    End Property

    Public Property clc_actual_percent() As Nullable(Of Double)
        Get
            Return Me._clc_actual_percent
        End Get
        Set(ByVal value As Nullable(Of Double))
            Me._clc_actual_percent = value
        End Set
    End Property

    Public Property clc_invoiced_percent() As Nullable(Of Double)
        Get
            Return Me._clc_invoiced_percent
        End Get
        Set(ByVal value As Nullable(Of Double))
            Me._clc_invoiced_percent = value
        End Set
    End Property

    Public Property clc_invoiced_fees_fixed() As Nullable(Of Double)
        Get
            Return Me._clc_invoiced_fees_fixed
        End Get
        Set(ByVal value As Nullable(Of Double))
            Me._clc_invoiced_fees_fixed = value
        End Set
    End Property

    Public Property invoice_bill_percent() As Nullable(Of Double)
        Get
            Return Me._invoice_bill_percent
        End Get
        Set(ByVal value As Nullable(Of Double))
            Me._invoice_bill_percent = value
        End Set
    End Property

    Public Property invoice_bill_fees() As Nullable(Of Double)
        Get
            Return Me._invoice_bill_fees
        End Get
        Set(ByVal value As Nullable(Of Double))
            Me._invoice_bill_fees = value
        End Set
    End Property

    Public Property clc_invoiced_fees_remaining() As Nullable(Of Double)
        Get
            Return Me._clc_invoiced_fees_remaining
        End Get
        Set(ByVal value As Nullable(Of Double))
            Me._clc_invoiced_fees_remaining = value
        End Set
    End Property

    Public Property node_expanded_for_billing() As Nullable(Of Integer)
        Get
            Return Me._node_expanded_for_billing
        End Get
        Set(ByVal value As Nullable(Of Integer))
            Me._node_expanded_for_billing = value
        End Set
    End Property

    Public Property flag_show_on_invoice() As Nullable(Of Integer)
        Get
            Return Me._flag_show_on_invoice
        End Get
        Set(ByVal value As Nullable(Of Integer))
            Me._flag_show_on_invoice = value
        End Set
    End Property
    'Constructor
    Public Sub New()

        ' Goes through the State property rather than the field, so _inserted is cleared on the
        ' same path that arms every later insert.
        Me.State = BoState.New

    End Sub
    Public Sub New(ByVal state As BoState)

        ' Any BoState other than New makes gf_Save do nothing and return 0 until State is set to
        ' New.
        Me.State = state

    End Sub
    Public Function gf_Save() As Integer
        Try
            ' SQLNative is used only for its ConnectionString. The Using block closes the
            ' connection on every exit, including the early Return and any thrown exception.
            Dim SQLCon As New SQLNative
            Using cn As New SqlConnection(SQLCon.ConnectionString)
                ' A SqlConnection that was just constructed is closed, so this check opens it on
                ' every call.
                If cn.State <> ConnectionState.Open Then cn.Open()
                ' Both conditions are needed, because testing State alone would let repeated calls
                ' insert repeatedly.
                If Me.State = BoState.New AndAlso Not Me._inserted Then
                    ' The third argument is passed as Nothing. If this call throws, _inserted
                    ' stays False, so a later gf_Save tries the insert again.
                    Dim result As Integer = InvoiceLineItemDAL.gf_CreateNewInvoiceLineItem(Me, cn, Nothing)
                    Me._inserted = True
                    Return result
                End If

                ' Return Nothing in an Integer function gives 0, which is the value returned
                ' whenever no insert was attempted.
                Return Nothing
            End Using
        Catch ex As SqlException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
