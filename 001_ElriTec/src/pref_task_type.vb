Imports System.Data.SqlClient
Imports System.Web

''' <summary>
''' Data access for one row of pref_task_type. Delete also removes the pref_task rows that use the
''' type.
''' </summary>
Public Class pref_task_type

	' Class member variables.
	Private _ds_pref_task_type As DataSet
	Private _da_pref_task_type As SqlDataAdapter
	Private _cmdBuilder As SqlCommandBuilder

	' Class properties.
	Dim _pref_task_type_id As Guid
	Dim _description As String
	Dim _ol_client_id As Nullable(Of Integer)
	Dim _pref_phase_id As Guid
	Dim _pref_project_type_id As Guid

	Public Sub New()
		fpSetVariableToNothing()
	End Sub

	' Use this property to load or return the UniqueIdentifier.
	Public Property pref_task_type_id() As Guid
		Get
			Return _pref_task_type_id
		End Get
		Set(ByVal Value As Guid)
			_pref_task_type_id = Value
		End Set
	End Property

	' Use this property to load or return the System.String.
	Public Property description() As String
		Get
			Return _description
		End Get
		Set(ByVal Value As String)
			_description = Value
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

	' Use this property to load or return the UniqueIdentifier.
	Public Property pref_phase_id() As Guid
		Get
			Return _pref_phase_id
		End Get
		Set(ByVal Value As Guid)
			_pref_phase_id = Value
		End Set
	End Property

	' Use this property to load or return the UniqueIdentifier.
	Public Property pref_project_type_id() As Guid
		Get
			Return _pref_project_type_id
		End Get
		Set(ByVal Value As Guid)
			_pref_project_type_id = Value
		End Set
	End Property

	''' <summary>
	''' Leaves every field unset, so nothing is written until properties are assigned.
	''' </summary>
	Private Sub fpSetVariableToNothing()

		' Class properties.
		_pref_task_type_id = Nothing
		_description = Nothing
		_ol_client_id = Nothing
		_pref_phase_id = Nothing
		_pref_project_type_id = Nothing

	End Sub

	''' <summary>
	''' WHERE 1=2 returns the schema only, so NewRow has every column and SqlCommandBuilder can
	''' derive the INSERT. Unset columns stay DBNull. Always returns True, and errors propagate as
	''' exceptions.
	''' </summary>
	Public Function Insert_pref_task_type() As Boolean

		' Create DataAdapter instance.
		_da_pref_task_type = New SqlDataAdapter("SELECT * FROM pref_task_type WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

		' Create DataSet instance.
		_ds_pref_task_type = New DataSet()

		' Refresh the database.
		_da_pref_task_type.Fill(_ds_pref_task_type)

		' Create SqlCommandBuilder object
		_cmdBuilder = New SqlCommandBuilder(_da_pref_task_type)

		' Create new DataRow instance.
		Dim drPref_task_type As DataRow = _ds_pref_task_type.Tables(0).NewRow()

		' Starts editing record
		drPref_task_type.BeginEdit()

		' Set the UniqueIdentifier.
		If _pref_task_type_id <> Nothing Then drPref_task_type("pref_task_type_id") = _pref_task_type_id

		' Set the System.String.
		If _description IsNot Nothing Then drPref_task_type("description") = _description

		' Set the Integer.
		If _ol_client_id.HasValue Then drPref_task_type("ol_client_id") = _ol_client_id

		' Set the UniqueIdentifier.
		If _pref_phase_id <> Nothing Then drPref_task_type("pref_phase_id") = _pref_phase_id

		' Set the UniqueIdentifier.
		If _pref_project_type_id <> Nothing Then drPref_task_type("pref_project_type_id") = _pref_project_type_id

		' Add newly created DataRow to table
		drPref_task_type.EndEdit()
		' Without Rows.Add the row stays detached and Update sends nothing.
		_ds_pref_task_type.Tables(0).Rows.Add(drPref_task_type)

		' Save information to database table.
		_da_pref_task_type.Update(_ds_pref_task_type)
		Return True

	End Function

	''' <summary>
	''' Partial update: unset fields keep their stored values. Returns False when no row has p_id. A
	''' change made since Fill makes Update raise DBConcurrencyException.
	''' </summary>
	Public Function Update_pref_task_type(ByVal p_id As Guid) As Boolean

		' Create DataAdapter instance.
		_da_pref_task_type = New SqlDataAdapter("SELECT * FROM pref_task_type WHERE pref_task_type_id = '" & p_id.ToString() & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

		' Create DataSet instance.
		_ds_pref_task_type = New DataSet()

		' Refresh the database.
		_da_pref_task_type.Fill(_ds_pref_task_type)

		' Create SqlCommandBuilder object
		_cmdBuilder = New SqlCommandBuilder(_da_pref_task_type)

		If  _ds_pref_task_type.Tables(0).Rows.Count = 0 Then
			Return false
		End If

		' Update existing DataRow
		Dim drPref_task_type as DataRow = _ds_pref_task_type.Tables(0).Rows(0)
		drPref_task_type.BeginEdit()

		' Set the UniqueIdentifier.
		If _pref_task_type_id <> Nothing Then drPref_task_type("pref_task_type_id") = _pref_task_type_id

		' Set the System.String.
		If _description IsNot Nothing Then drPref_task_type("description") = _description

		' Set the Integer.
		If _ol_client_id.HasValue Then drPref_task_type("ol_client_id") = _ol_client_id

		' Set the UniqueIdentifier.
		If _pref_phase_id <> Nothing Then drPref_task_type("pref_phase_id") = _pref_phase_id

		' Set the UniqueIdentifier.
		If _pref_project_type_id <> Nothing Then drPref_task_type("pref_project_type_id") = _pref_project_type_id

		' Save information to database table.
		drPref_task_type.EndEdit()
		_da_pref_task_type.Update(_ds_pref_task_type)
		Return True

	End Function

	Public Function Delete_pref_task_type(ByVal p_id As Guid) As Boolean

		Dim strSQL As String
		Dim sql As SQLNative

		strSQL = "DELETE FROM pref_task_type WHERE pref_task_type_id = '" & p_id.ToString() & "';"
		sql = New SQLNative()
		' The type row is deleted first, and the result of this call is kept. The two deletes
		' run as separate calls.
		Dim typeDeleted As Boolean = (sql.ExecuteSql(strSQL,false) <> 0)

		' Delete associated tasks
		strSQL = "DELETE FROM pref_task WHERE pref_task_type_id = '" & p_id.ToString() & "';"
		' The return value reflects only the delete of the type row.
		sql.ExecuteSql(strSQL,false)
		Return typeDeleted

	End Function

End Class
