' Reads and writes rows of the pref_job_codes table through a per-call ADO.NET adapter on the
' SqlConnection held in the web session as cnGlobal. A new instance starts with every field unset.
' The caller assigns the properties to store, then calls Insert_pref_job_codes for a new row or
' Update_pref_job_codes with a key for an existing one; only the assigned fields reach the row.
' Delete_pref_job_codes removes a row by key through SQLNative and uses none of the fields.
Option Explicit On
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web

Public Class pref_job_codes
	Private _ds_pref_job_codes As DataSet
	Private _da_pref_job_codes As SqlDataAdapter
	Private _cmdBuilder As SqlCommandBuilder
	''' <summary>
	''' The three Guid fields (pref_job_code_id, pref_project_types_id, parent_id) use Guid.Empty as
	''' "not supplied". Assigning Guid.Empty through one of these properties therefore never puts
	''' that value into the row.
	''' </summary>
	Private _pref_job_code_id As Guid
	Private _pref_project_types_id As Guid
	''' <summary>
	''' The Integer? and Double? fields tell "never set" apart from zero. Assigning 0 through a
	''' setter makes HasValue True, so the zero is written, while a field never set is skipped.
	''' </summary>
	Private _cap_flag As Integer?
	Private _sort_order As Integer?
	Private _bill_rate As Double?
	Private _shuffle As Integer?
	Private _active_flag As Integer?
	Private _add_flag As Integer?
	Private _ol_client_id As Integer?
	Private _description As String
	Private _parent_id As Guid
	Private _tax_rate_percent As Double?
	Private _use_tax_rate_1 As Integer?
	Private _use_tax_rate_2 As Integer?
	Private _qblinkid As String
	Private _modify_date As Date?
	Public Sub New()
		fpSetVariableToNothing()
	End Sub
#Region " Proprerties "
	Public Property pref_job_code_id() As Guid
		Get
			Return _pref_job_code_id
		End Get
		Set (ByVal Value As Guid)
			_pref_job_code_id = Value
		End Set
	End Property
	Public Property pref_project_types_id() As Guid
		Get
			Return _pref_project_types_id
		End Get
		Set (ByVal Value As Guid)
			_pref_project_types_id = Value
		End Set
	End Property
	Public Property cap_flag() As Integer
		Get
			Return _cap_flag
		End Get
		Set (ByVal Value As Integer)
			_cap_flag = Value
		End Set
	End Property
	Public Property sort_order() As Integer
		Get
			Return _sort_order
		End Get
		Set (ByVal Value As Integer)
			_sort_order = Value
		End Set
	End Property
	Public Property bill_rate() As Double
		Get
			Return _bill_rate
		End Get
		Set (ByVal Value As Double)
			_bill_rate = Value
		End Set
	End Property
	Public Property shuffle() As Integer
		Get
			Return _shuffle
		End Get
		Set (ByVal Value As Integer)
			_shuffle = Value
		End Set
	End Property
	Public Property active_flag() As Integer
		Get
			Return _active_flag
		End Get
		Set (ByVal Value As Integer)
			_active_flag = Value
		End Set
	End Property
	Public Property add_flag() As Integer
		Get
			Return _add_flag
		End Get
		Set (ByVal Value As Integer)
			_add_flag = Value
		End Set
	End Property
	Public Property ol_client_id() As Integer
		Get
			Return _ol_client_id
		End Get
		Set (ByVal Value As Integer)
			_ol_client_id = Value
		End Set
	End Property
	Public Property description() As String
		Get
			Return _description
		End Get
		Set (ByVal Value As String)
			_description = Value
		End Set
	End Property
	Public Property parent_id() As Guid
		Get
			Return _parent_id
		End Get
		Set (ByVal Value As Guid)
			_parent_id = Value
		End Set
	End Property
	Public Property tax_rate_percent() As Double
		Get
			Return _tax_rate_percent
		End Get
		Set (ByVal Value As Double)
			_tax_rate_percent = Value
		End Set
	End Property
	Public Property use_tax_rate_1() As Integer
		Get
			Return _use_tax_rate_1
		End Get
		Set (ByVal Value As Integer)
			_use_tax_rate_1 = Value
		End Set
	End Property
	Public Property use_tax_rate_2() As Integer
		Get
			Return _use_tax_rate_2
		End Get
		Set (ByVal Value As Integer)
			_use_tax_rate_2 = Value
		End Set
	End Property
	Public Property qblinkid() As String
		Get
			Return _qblinkid
		End Get
		Set (ByVal Value As String)
			_qblinkid = Value
		End Set
	End Property
	Public Property modify_date() As Date
		Get
			Return _modify_date
		End Get
		Set (ByVal Value As Date)
			_modify_date = Value
		End Set
	End Property
#End Region
	''' <summary>
	''' Called only from the constructor. It sets up the "not supplied" state that the Insert and
	''' Update checks rely on, so an instance reused after a call still carries its earlier values.
	''' </summary>
	Private Sub fpSetVariableToNothing() 
		_pref_job_code_id = Nothing
		_pref_project_types_id = Nothing
		_cap_flag = Nothing
		_sort_order = Nothing
		_bill_rate = Nothing
		_shuffle = Nothing
		_active_flag = Nothing
		_add_flag = Nothing
		_ol_client_id = Nothing
		_description = Nothing
		_parent_id = Nothing
		_tax_rate_percent = Nothing
		_use_tax_rate_1 = Nothing
		_use_tax_rate_2 = Nothing
		_qblinkid = Nothing
		_modify_date = Nothing
	End Sub
	''' <summary>
	''' Inserts a row built from the assigned fields and returns True. Failures surface as
	''' exceptions rather than as False.
	''' </summary>
	Public Function Insert_pref_job_codes() As Boolean
		' The always-false WHERE gives an empty table that still carries the column schema. NewRow
		' needs that schema, and the command builder derives the INSERT from it.
		_da_pref_job_codes = New SqlDataAdapter("SELECT * FROM pref_job_codes WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
		_ds_pref_job_codes = New DataSet
		_da_pref_job_codes.Fill(_ds_pref_job_codes)
		_cmdBuilder = New SqlCommandBuilder(_da_pref_job_codes)
		Dim Newrow As DataRow = _ds_pref_job_codes.Tables(0).NewRow()
		Newrow.BeginEdit()
		' Using <> Nothing on a Guid tests it against Guid.Empty.
		If _pref_job_code_id <> Nothing Then
			Newrow("pref_job_code_id") = _pref_job_code_id
		End If
		If _pref_project_types_id <> Nothing Then
			Newrow("pref_project_types_id") = _pref_project_types_id
		End If
		If _cap_flag.HasValue Then
			Newrow("cap_flag") = _cap_flag
		End If
		If _sort_order.HasValue Then
			Newrow("sort_order") = _sort_order
		End If
		If _bill_rate.HasValue Then
			Newrow("bill_rate") = _bill_rate
		End If
		If _shuffle.HasValue Then
			Newrow("shuffle") = _shuffle
		End If
		If _active_flag.HasValue Then
			Newrow("active_flag") = _active_flag
		End If
		If _add_flag.HasValue Then
			Newrow("add_flag") = _add_flag
		End If
		If _ol_client_id.HasValue Then
			Newrow("ol_client_id") = _ol_client_id
		End If
		If _description IsNot Nothing Then
			Newrow("description") = _description
		End If
		' parent_id follows the same Guid.Empty rule: left unset, the column stays DBNull on
		' insert.
		If _parent_id <> Nothing Then
			Newrow("parent_id") = _parent_id
		End If
		If _tax_rate_percent.HasValue Then
			Newrow("tax_rate_percent") = _tax_rate_percent
		End If
		If _use_tax_rate_1.HasValue Then
			Newrow("use_tax_rate_1") = _use_tax_rate_1
		End If
		If _use_tax_rate_2.HasValue Then
			Newrow("use_tax_rate_2") = _use_tax_rate_2
		End If
		If _qblinkid IsNot Nothing Then
			Newrow("qblinkid") = _qblinkid
		End If
		If _modify_date.HasValue Then
			Newrow("modify_date") = _modify_date
		End If
		Newrow.EndEdit()
		' Adding the row sets its state to Added, and Update then issues one INSERT for it.
		_ds_pref_job_codes.Tables(0).Rows.Add(Newrow)
		_da_pref_job_codes.Update(_ds_pref_job_codes)
		Return True
	End Function
	''' <summary>
	''' Loads the single row whose pref_job_code_id equals p_id, overlays the assigned fields and
	''' saves it; returns False only when no row matches. Example: set only bill_rate to 85.5 and
	''' sort_order to 3, and the UPDATE changes just those two columns.
	''' </summary>
	Public Function Update_pref_job_codes(ByVal p_id As Guid) As Boolean
		' The builder needs the key column in this SELECT * result to build the UPDATE's WHERE
		' clause.
		_da_pref_job_codes = New SqlDataAdapter("SELECT * FROM pref_job_codes WHERE pref_job_code_id = '" & p_id.ToString() & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
		_ds_pref_job_codes = New DataSet
		_da_pref_job_codes.Fill(_ds_pref_job_codes)
		_cmdBuilder = New SqlCommandBuilder(_da_pref_job_codes)
		' On this path nothing is sent to the database.
		If _ds_pref_job_codes.Tables(0).Rows.Count = 0 Then Return False
    Dim _row As DataRow = _ds_pref_job_codes.Tables(0).Rows(0)
		_row.BeginEdit()
		' Assigning pref_job_code_id rewrites the key of the loaded row, so a value different from
		' p_id gives the row a new key.
		If _pref_job_code_id <> Nothing Then
			_row("pref_job_code_id") = _pref_job_code_id
		End If
		If _pref_project_types_id <> Nothing Then
			_row("pref_project_types_id") = _pref_project_types_id
		End If
		If _cap_flag.HasValue Then
			_row("cap_flag") = _cap_flag
		End If
		If _sort_order.HasValue Then
			_row("sort_order") = _sort_order
		End If
		If _bill_rate.HasValue Then
			_row("bill_rate") = _bill_rate
		End If
		If _shuffle.HasValue Then
			_row("shuffle") = _shuffle
		End If
		If _active_flag.HasValue Then
			_row("active_flag") = _active_flag
		End If
		If _add_flag.HasValue Then
			_row("add_flag") = _add_flag
		End If
		If _ol_client_id.HasValue Then
			_row("ol_client_id") = _ol_client_id
		End If
		If _description IsNot Nothing Then
			_row("description") = _description
		End If
		If _parent_id <> Nothing Then
			_row("parent_id") = _parent_id
		End If
		If _tax_rate_percent.HasValue Then
			_row("tax_rate_percent") = _tax_rate_percent
		End If
		If _use_tax_rate_1.HasValue Then
			_row("use_tax_rate_1") = _use_tax_rate_1
		End If
		If _use_tax_rate_2.HasValue Then
			_row("use_tax_rate_2") = _use_tax_rate_2
		End If
		If _qblinkid IsNot Nothing Then
			_row("qblinkid") = _qblinkid
		End If
		If _modify_date.HasValue Then
			_row("modify_date") = _modify_date
		End If
		_row.EndEdit()
		' The builder's UPDATE matches on the originally loaded values. If the row changed in the
		' database since Fill, the adapter raises a concurrency exception instead of overwriting
		' it.
		_da_pref_job_codes.Update(_ds_pref_job_codes)
		Return True
	End Function
	''' <summary>
	''' Removes a row by key through SQLNative.ExecuteSql. True means that call returned nonzero.
	''' </summary>
	Public Function Delete_pref_job_codes(ByVal p_id As Guid) As Boolean
		Dim l_sql As String = "DELETE FROM pref_job_codes WHERE pref_job_code_id = '" & p_id.ToString() & "';"
		Dim lo_cnxData As New SQLNative
    Return lo_cnxData.ExecuteSql(l_sql, False) <> 0
	End Function
End Class
