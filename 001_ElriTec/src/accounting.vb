Imports System.Data.SqlClient
Imports System.Web

''' <summary>
''' Data access for one row of the accounting table, read and written through the SqlConnection kept
''' in the session under "cnGlobal". Only fields that have been set are copied into the row.
''' </summary>
Public Class accounting

	' Class member variables.
	Private _ds_accounting As DataSet
	Private _da_accounting As SqlDataAdapter
	Private _cmdBuilder As SqlCommandBuilder

	' Class properties.
	Dim _accounting_id As Guid
	''' <summary>
	''' Nullable fields start without a value. Assigning through the Integer property always gives
	''' them one, and no property can clear it again.
	''' </summary>
	Dim _ol_client_id As Nullable(Of Integer)
	Dim _account_memo_format As String
	Dim _account_name_format As String
	Dim _account_name_format_sample As String
	Dim _unlock_accounting_process As Nullable(Of Integer)
	Dim _use_qbooks_sync As Nullable(Of Integer)
	Dim _export_type As String
	Dim _qblinkid As String

	Public Sub New()
		fpSetVariableToNothing()
	End Sub

	' Use this property to load or return the UniqueIdentifier.
	Public Property accounting_id() As Guid
		Get
			Return _accounting_id
		End Get
		Set(ByVal Value As Guid)
			_accounting_id = Value
		End Set
	End Property

	' Use this property to load or return the Integer.
	Public Property ol_client_id() As Integer
		Get
			Return _ol_client_id
		End Get
		Set(ByVal Value As Integer)
			_ol_client_id = Value
		End Set
	End Property

	' Use this property to load or return the System.String.
	Public Property account_memo_format() As String
		Get
			Return _account_memo_format
		End Get
		Set(ByVal Value As String)
			_account_memo_format = Value
		End Set
	End Property

	' Use this property to load or return the System.String.
	Public Property account_name_format() As String
		Get
			Return _account_name_format
		End Get
		Set(ByVal Value As String)
			_account_name_format = Value
		End Set
	End Property

	' Use this property to load or return the System.String.
	Public Property account_name_format_sample() As String
		Get
			Return _account_name_format_sample
		End Get
		Set(ByVal Value As String)
			_account_name_format_sample = Value
		End Set
	End Property

	' Use this property to load or return the Integer.
	Public Property unlock_accounting_process() As Integer
		Get
			Return _unlock_accounting_process
		End Get
		Set(ByVal Value As Integer)
			_unlock_accounting_process = Value
		End Set
	End Property

	' Use this property to load or return the Integer.
	Public Property use_qbooks_sync() As Integer
		Get
			Return _use_qbooks_sync
		End Get
		Set(ByVal Value As Integer)
			_use_qbooks_sync = Value
		End Set
	End Property

	' Use this property to load or return the System.String.
	Public Property export_type() As String
		Get
			Return _export_type
		End Get
		Set(ByVal Value As String)
			_export_type = Value
		End Set
	End Property

	' Use this property to load or return the System.String.
	Public Property qblinkid() As String
		Get
			Return _qblinkid
		End Get
		Set(ByVal Value As String)
			_qblinkid = Value
		End Set
	End Property

	''' <summary>
	''' Leaves every field unset, so a new object copies no column in Insert or Update until its
	''' properties are assigned.
	''' </summary>
	Private Sub fpSetVariableToNothing()

		' Class properties.
		_accounting_id = Nothing
		_ol_client_id = Nothing
		_account_memo_format = Nothing
		_account_name_format = Nothing
		_account_name_format_sample = Nothing
		_unlock_accounting_process = Nothing
		_use_qbooks_sync = Nothing
		_export_type = Nothing
		_qblinkid = Nothing

	End Sub

	''' <summary>
	''' The WHERE 1=2 query returns no rows but fills the table schema, so NewRow has every column
	''' and SqlCommandBuilder can derive the INSERT. Columns whose fields are unset stay DBNull in
	''' the new row. Always returns True, and errors from Fill or Update propagate as exceptions.
	''' </summary>
	Public Function Insert_accounting() As Boolean

		' Create DataAdapter instance.
		_da_accounting = New SqlDataAdapter("SELECT * FROM accounting WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

		' Create DataSet instance.
		_ds_accounting = New DataSet()

		' Refresh the database.
		_da_accounting.Fill(_ds_accounting)

		' Create SqlCommandBuilder object
		_cmdBuilder = New SqlCommandBuilder(_da_accounting)

		' Create new DataRow instance.
		Dim drAccounting As DataRow = _ds_accounting.Tables(0).NewRow()

		' Starts editing record
		drAccounting.BeginEdit()

		' Set the UniqueIdentifier.
		If _accounting_id <> Nothing Then drAccounting("accounting_id") = _accounting_id

		' Set the Integer.
		If _ol_client_id.HasValue Then drAccounting("ol_client_id") = _ol_client_id

		' Set the System.String.
		If _account_memo_format IsNot Nothing Then drAccounting("account_memo_format") = _account_memo_format

		' Set the System.String.
		If _account_name_format IsNot Nothing Then drAccounting("account_name_format") = _account_name_format

		' Set the System.String.
		If _account_name_format_sample IsNot Nothing Then drAccounting("account_name_format_sample") = _account_name_format_sample

		' Set the Integer.
		If _unlock_accounting_process.HasValue Then drAccounting("unlock_accounting_process") = _unlock_accounting_process

		' Set the Integer.
		If _use_qbooks_sync.HasValue Then drAccounting("use_qbooks_sync") = _use_qbooks_sync

		' Set the System.String.
		If _export_type IsNot Nothing Then drAccounting("export_type") = _export_type

		' Set the System.String.
		If _qblinkid IsNot Nothing Then drAccounting("qblinkid") = _qblinkid

		' Add newly created DataRow to table
		drAccounting.EndEdit()
		' Without Rows.Add the row stays detached and Update sends nothing.
		_ds_accounting.Tables(0).Rows.Add(drAccounting)

		' Save information to database table.
		_da_accounting.Update(_ds_accounting)
		Return True

	End Function

	''' <summary>
	''' Partial update: a field left unset keeps its stored value, but an empty string still counts
	''' as set and overwrites. Returns False only when no row has p_id.
	''' </summary>
	Public Function Update_accounting(ByVal p_id As Guid) As Boolean

		' Create DataAdapter instance.
		_da_accounting = New SqlDataAdapter("SELECT * FROM accounting WHERE accounting_id = '" & p_id.ToString() & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

		' Create DataSet instance.
		_ds_accounting = New DataSet()

		' Refresh the database.
		_da_accounting.Fill(_ds_accounting)

		' Create SqlCommandBuilder object
		_cmdBuilder = New SqlCommandBuilder(_da_accounting)

		If  _ds_accounting.Tables(0).Rows.Count = 0 Then
			Return false
		End If

		' Update existing DataRow
		Dim drAccounting as DataRow = _ds_accounting.Tables(0).Rows(0)
		' If accounting_id is set to a value other than p_id, the row's key is rewritten.
		drAccounting.BeginEdit()

		' Set the UniqueIdentifier.
		If _accounting_id <> Nothing Then drAccounting("accounting_id") = _accounting_id

		' Set the Integer.
		If _ol_client_id.HasValue Then drAccounting("ol_client_id") = _ol_client_id

		' Set the System.String.
		If _account_memo_format IsNot Nothing Then drAccounting("account_memo_format") = _account_memo_format

		' Set the System.String.
		If _account_name_format IsNot Nothing Then drAccounting("account_name_format") = _account_name_format

		' Set the System.String.
		If _account_name_format_sample IsNot Nothing Then drAccounting("account_name_format_sample") = _account_name_format_sample

		' Set the Integer.
		If _unlock_accounting_process.HasValue Then drAccounting("unlock_accounting_process") = _unlock_accounting_process

		' Set the Integer.
		If _use_qbooks_sync.HasValue Then drAccounting("use_qbooks_sync") = _use_qbooks_sync

		' Set the System.String.
		If _export_type IsNot Nothing Then drAccounting("export_type") = _export_type

		' Set the System.String.
		If _qblinkid IsNot Nothing Then drAccounting("qblinkid") = _qblinkid

		' Save information to database table.
		drAccounting.EndEdit()
		' The builder can generate the UPDATE only if the SELECT returns a primary key or unique
		' column. By default it matches on all original values, so a row changed since Fill raises
		' DBConcurrencyException.
		_da_accounting.Update(_ds_accounting)
		Return True

	End Function

	Public Function Delete_accounting(ByVal p_id As Guid) As Boolean

		Dim strSQL As String
		Dim sql As SQLNative

		' p_id.ToString() gives the hyphenated 36-character form, which SQL Server converts to
		' uniqueidentifier for the comparison.
		strSQL = "DELETE FROM accounting WHERE accounting_id = '" & p_id.ToString() & "';"
		sql = New SQLNative()
		Return (sql.ExecuteSql(strSQL,false) <> 0)

	End Function

End Class
