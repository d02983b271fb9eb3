' Maps one row of the tax table to an object and writes it back through ADO.NET. A caller creates
' an instance, whose constructor clears every field, and sets only the properties it wants stored.
' It then calls Insert_tax to add a row, or Update_tax with a key to change an existing one. Each
' of those calls builds a fresh adapter, dataset and command builder on the SqlConnection kept in
' the web session under cnGlobal, and a field left unset is skipped. Delete_tax and the shared
' Get_Tax do not use instance state.
Option Explicit On
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web

Public Class tax
  ''' <summary>
  ''' _ds_tax, _da_tax and _cmdBuilder are replaced on every Insert_tax or Update_tax call. The
  ''' builder must stay attached to the adapter until the adapter's Update runs, so that the
  ''' generated INSERT or UPDATE command exists.
  ''' </summary>
  Private _ds_tax As DataSet
  Private _da_tax As SqlDataAdapter
  Private _cmdBuilder As SqlCommandBuilder
  ''' <summary>
  ''' A Guid cannot be null, so "not supplied" means Guid.Empty. Insert_tax and Update_tax skip the
  ''' tax_id column while the field equals Guid.Empty.
  ''' </summary>
  Private _tax_id As Guid
  ''' <summary>
  ''' The nullable backing fields record whether a value was supplied. A setter always stores a
  ''' value, so HasValue becomes True and that column is then written, even when the value assigned
  ''' is 0.
  ''' </summary>
  Private _ol_client_id As Integer?
  Private _federal_tax_id_number As String
  Private _state_tax_id_number As String
  Private _tax_method As String
  Private _flat_rate_percent As Double?
  Private _rate1_percent As Double?
  Private _rate2_percent As Double?
  Private _time_slip_rate_percent As Double?
  Private _expense_slip_rate_percent As Double?
  Private _tax_label1 As String
  Private _tax_label2 As String
  Private _time_slip_rate_is_default As Integer?
  Private _expense_slip_rate_is_default As Integer?
  Private _qblinkid As String
  Private _modify_date As Date?
  Public Sub New()
    fpSetVariableToNothing()
  End Sub
#Region " Proprerties "
  Public Property tax_id() As Guid
    Get
      Return _tax_id
    End Get
    Set(ByVal Value As Guid)
      _tax_id = Value
    End Set
  End Property
  Public Property ol_client_id() As Integer
    Get
      Return _ol_client_id
    End Get
    Set(ByVal Value As Integer)
      _ol_client_id = Value
    End Set
  End Property
  Public Property federal_tax_id_number() As String
    Get
      Return _federal_tax_id_number
    End Get
    Set(ByVal Value As String)
      _federal_tax_id_number = Value
    End Set
  End Property
  Public Property state_tax_id_number() As String
    Get
      Return _state_tax_id_number
    End Get
    Set(ByVal Value As String)
      _state_tax_id_number = Value
    End Set
  End Property
  Public Property tax_method() As String
    Get
      Return _tax_method
    End Get
    Set(ByVal Value As String)
      _tax_method = Value
    End Set
  End Property
  Public Property flat_rate_percent() As Double
    Get
      Return _flat_rate_percent
    End Get
    Set(ByVal Value As Double)
      _flat_rate_percent = Value
    End Set
  End Property
  Public Property rate1_percent() As Double
    Get
      Return _rate1_percent
    End Get
    Set(ByVal Value As Double)
      _rate1_percent = Value
    End Set
  End Property
  Public Property rate2_percent() As Double
    Get
      Return _rate2_percent
    End Get
    Set(ByVal Value As Double)
      _rate2_percent = Value
    End Set
  End Property
  Public Property time_slip_rate_percent() As Double
    Get
      Return _time_slip_rate_percent
    End Get
    Set(ByVal Value As Double)
      _time_slip_rate_percent = Value
    End Set
  End Property
  Public Property expense_slip_rate_percent() As Double
    Get
      Return _expense_slip_rate_percent
    End Get
    Set(ByVal Value As Double)
      _expense_slip_rate_percent = Value
    End Set
  End Property
  Public Property tax_label1() As String
    Get
      Return _tax_label1
    End Get
    Set(ByVal Value As String)
      _tax_label1 = Value
    End Set
  End Property
  Public Property tax_label2() As String
    Get
      Return _tax_label2
    End Get
    Set(ByVal Value As String)
      _tax_label2 = Value
    End Set
  End Property
  Public Property time_slip_rate_is_default() As Integer
    Get
      Return _time_slip_rate_is_default
    End Get
    Set(ByVal Value As Integer)
      _time_slip_rate_is_default = Value
    End Set
  End Property
  Public Property expense_slip_rate_is_default() As Integer
    Get
      Return _expense_slip_rate_is_default
    End Get
    Set(ByVal Value As Integer)
      _expense_slip_rate_is_default = Value
    End Set
  End Property
  Public Property qblinkid() As String
    Get
      Return _qblinkid
    End Get
    Set(ByVal Value As String)
      _qblinkid = Value
    End Set
  End Property
  Public Property modify_date() As Date
    Get
      Return _modify_date
    End Get
    Set(ByVal Value As Date)
      _modify_date = Value
    End Set
  End Property
#End Region
  ''' <summary>
  ''' Puts each field in its "not supplied" state: strings to Nothing, nullable fields to no value
  ''' and the Guid to Guid.Empty. The HasValue, IsNot Nothing and &lt;&gt; Nothing checks in
  ''' Insert_tax and Update_tax test for exactly these states.
  ''' </summary>
  Private Sub fpSetVariableToNothing()
    _tax_id = Nothing
    _ol_client_id = Nothing
    _federal_tax_id_number = Nothing
    _state_tax_id_number = Nothing
    _tax_method = Nothing
    _flat_rate_percent = Nothing
    _rate1_percent = Nothing
    _rate2_percent = Nothing
    _time_slip_rate_percent = Nothing
    _expense_slip_rate_percent = Nothing
    _tax_label1 = Nothing
    _tax_label2 = Nothing
    _time_slip_rate_is_default = Nothing
    _expense_slip_rate_is_default = Nothing
    _qblinkid = Nothing
    _modify_date = Nothing
  End Sub
  ''' <summary>
  ''' Adds one row built from the supplied fields and returns True once the adapter's Update
  ''' finishes. Any database or session error is raised as an exception rather than returned as
  ''' False.
  ''' </summary>
  Public Function Insert_tax() As Boolean
    ' WHERE 1=2 returns no rows but still gives Fill the column schema of tax. NewRow then has
    ' every column, and the command builder can derive an INSERT from this SELECT. Session
    ' cnGlobal must hold a SqlConnection.
    _da_tax = New SqlDataAdapter("SELECT * FROM tax WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
    _ds_tax = New DataSet
    _da_tax.Fill(_ds_tax)
    ' Creating the builder attaches it to the adapter, so Update can generate its commands from
    ' the select text.
    _cmdBuilder = New SqlCommandBuilder(_da_tax)
    Dim Newrow As DataRow = _ds_tax.Tables(0).NewRow()
    Newrow.BeginEdit()
    ' Comparing a Guid with Nothing compares it with Guid.Empty. An unset key therefore leaves the
    ' column DBNull in the new row.
    If _tax_id <> Nothing Then
      Newrow("tax_id") = _tax_id
    End If
    If _ol_client_id.HasValue Then
      Newrow("ol_client_id") = _ol_client_id
    End If
    If _federal_tax_id_number IsNot Nothing Then
      Newrow("federal_tax_id_number") = _federal_tax_id_number
    End If
    If _state_tax_id_number IsNot Nothing Then
      Newrow("state_tax_id_number") = _state_tax_id_number
    End If
    If _tax_method IsNot Nothing Then
      Newrow("tax_method") = _tax_method
    End If
    If _flat_rate_percent.HasValue Then
      Newrow("flat_rate_percent") = _flat_rate_percent
    End If
    If _rate1_percent.HasValue Then
      Newrow("rate1_percent") = _rate1_percent
    End If
    If _rate2_percent.HasValue Then
      Newrow("rate2_percent") = _rate2_percent
    End If
    If _time_slip_rate_percent.HasValue Then
      Newrow("time_slip_rate_percent") = _time_slip_rate_percent
    End If
    If _expense_slip_rate_percent.HasValue Then
      Newrow("expense_slip_rate_percent") = _expense_slip_rate_percent
    End If
    If _tax_label1 IsNot Nothing Then
      Newrow("tax_label1") = _tax_label1
    End If
    If _tax_label2 IsNot Nothing Then
      Newrow("tax_label2") = _tax_label2
    End If
    If _time_slip_rate_is_default.HasValue Then
      Newrow("time_slip_rate_is_default") = _time_slip_rate_is_default
    End If
    If _expense_slip_rate_is_default.HasValue Then
      Newrow("expense_slip_rate_is_default") = _expense_slip_rate_is_default
    End If
    If _qblinkid IsNot Nothing Then
      Newrow("qblinkid") = _qblinkid
    End If
    If _modify_date.HasValue Then
      Newrow("modify_date") = _modify_date
    End If
    Newrow.EndEdit()
    ' Rows.Add marks the row Added, which makes Update send it as a single INSERT.
    _ds_tax.Tables(0).Rows.Add(Newrow)
    _da_tax.Update(_ds_tax)
    Return True
  End Function
  ''' <summary>
  ''' Overwrites only the columns whose fields were set on this instance and returns False when no
  ''' row has that tax_id. Example: on a new instance set tax_label1 to "VAT", then Update_tax(id)
  ''' changes just tax_label1 and leaves every other column as stored.
  ''' </summary>
  Public Function Update_tax(ByVal p_id As Guid) As Boolean
    ' p_id.ToString() yields the hyphenated 36-character Guid text, so the quoted literal matches
    ' the key. The SqlCommandBuilder can only produce the UPDATE if this result set includes a
    ' primary key or unique column.
    _da_tax = New SqlDataAdapter("SELECT * FROM tax WHERE tax_id = '" & p_id.ToString() & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
    _ds_tax = New DataSet
    _da_tax.Fill(_ds_tax)
    _cmdBuilder = New SqlCommandBuilder(_da_tax)
    ' The check runs before any edit, so an unknown id returns False without a second round trip
    ' to the database.
    If _ds_tax.Tables(0).Rows.Count = 0 Then Return False
    Dim _row As DataRow = _ds_tax.Tables(0).Rows(0)
    _row.BeginEdit()
    ' A set tax_id is also written into the key column, so a value different from p_id changes the
    ' stored key.
    If _tax_id <> Nothing Then
      _row("tax_id") = _tax_id
    End If
    If _ol_client_id.HasValue Then
      _row("ol_client_id") = _ol_client_id
    End If
    If _federal_tax_id_number IsNot Nothing Then
      _row("federal_tax_id_number") = _federal_tax_id_number
    End If
    If _state_tax_id_number IsNot Nothing Then
      _row("state_tax_id_number") = _state_tax_id_number
    End If
    If _tax_method IsNot Nothing Then
      _row("tax_method") = _tax_method
    End If
    If _flat_rate_percent.HasValue Then
      _row("flat_rate_percent") = _flat_rate_percent
    End If
    If _rate1_percent.HasValue Then
      _row("rate1_percent") = _rate1_percent
    End If
    If _rate2_percent.HasValue Then
      _row("rate2_percent") = _rate2_percent
    End If
    If _time_slip_rate_percent.HasValue Then
      _row("time_slip_rate_percent") = _time_slip_rate_percent
    End If
    If _expense_slip_rate_percent.HasValue Then
      _row("expense_slip_rate_percent") = _expense_slip_rate_percent
    End If
    If _tax_label1 IsNot Nothing Then
      _row("tax_label1") = _tax_label1
    End If
    If _tax_label2 IsNot Nothing Then
      _row("tax_label2") = _tax_label2
    End If
    If _time_slip_rate_is_default.HasValue Then
      _row("time_slip_rate_is_default") = _time_slip_rate_is_default
    End If
    If _expense_slip_rate_is_default.HasValue Then
      _row("expense_slip_rate_is_default") = _expense_slip_rate_is_default
    End If
    If _qblinkid IsNot Nothing Then
      _row("qblinkid") = _qblinkid
    End If
    If _modify_date.HasValue Then
      _row("modify_date") = _modify_date
    End If
    _row.EndEdit()
    ' Update sends only changed rows. After the assignments above the row is Modified and one
    ' UPDATE is issued, matched on the row's original values.
    _da_tax.Update(_ds_tax)
    Return True
  End Function
  ''' <summary>
  ''' Deletes by key through SQLNative.ExecuteSql, passing False as the second argument. Returns
  ''' True when that call's result is nonzero.
  ''' </summary>
  Public Function Delete_tax(ByVal p_id As Guid) As Boolean
    Dim l_sql As String = "DELETE FROM tax WHERE tax_id = '" & p_id.ToString() & "';"
    Dim lo_cnxData As New SQLNative
    Return lo_cnxData.ExecuteSql(l_sql, False) <> 0
  End Function
  ''' <summary>
  ''' Chooses the source for Get_Tax; callers pass 0 or 1.
  ''' </summary>
  Public Enum TaxFrom
    TaxTable = 0
    PrefJobCodeTable = 1
  End Enum
  ''' <summary>
  ''' Shared, so it needs no instance. Returns every row of tax as a DataTable read over the session
  ''' connection, or Nothing when any exception is thrown, so callers must check for Nothing.
  ''' </summary>
  Public Shared Function Get_Tax(pTaxFrom As TaxFrom, Optional pPrefJobCode As String = "") As DataTable
    ' TaxFrom.TaxTable: data from the tax table
    ' TaxFrom.PrefJobCodeTable: not used, the tax table is always used
    Dim dt As New DataTable
    Dim str As String
    Try
      If pTaxFrom = TaxFrom.TaxTable Then
        str = "SELECT * FROM tax"
        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), str)
      Else
        str = "SELECT * FROM tax"
        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), str)
      End If
      Return dt
    Catch ex As Exception
      Return Nothing
    End Try

  End Function


End Class
