Imports System.Data.SqlClient
Imports System.Web

''' <summary>
''' Data access for one row of pref_task, a template task that refers to a task type, a project type
''' and a parent task through Guid ids. Fields left unset are not copied into the row.
''' </summary>
Public Class pref_task

	' Class member variables.
	Private _ds_pref_task As DataSet
	Private _da_pref_task As SqlDataAdapter
	Private _cmdBuilder As SqlCommandBuilder

	' Class properties.
	Dim _pref_task_id As Guid
	Dim _description As String
	Dim _ol_client_id As Nullable(Of Integer)
	Dim _pref_task_type_id As Guid
	Dim _parent_id As Guid
	Dim _sort_order As Nullable(Of Integer)
	Dim _pref_project_type_id As Guid
	Dim _task_comment As String
	''' <summary>
	''' budget_hours is a Nullable(Of Double). Once it is set through the property, even 0 is
	''' written.
	''' </summary>
	Dim _budget_hours As Nullable(Of Double)

	Public Sub New()
		fpSetVariableToNothing()
	End Sub

	' Use this property to load or return the UniqueIdentifier.
	Public Property pref_task_id() As Guid
		Get
			Return _pref_task_id
		End Get
		Set(ByVal Value As Guid)
			_pref_task_id = Value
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
			Return _ol_client_id.GetValueOrDefault()
		End Get
		Set(ByVal Value As Integer)
			_ol_client_id = Value
		End Set
	End Property

	' Use this property to load or return the UniqueIdentifier.
	Public Property pref_task_type_id() As Guid
		Get
			Return _pref_task_type_id
		End Get
		Set(ByVal Value As Guid)
			_pref_task_type_id = Value
		End Set
	End Property

	' Use this property to load or return the UniqueIdentifier.
	Public Property parent_id() As Guid
		Get
			Return _parent_id
		End Get
		Set(ByVal Value As Guid)
			_parent_id = Value
		End Set
	End Property

	' Use this property to load or return the Integer.
	Public Property sort_order() As Integer
		Get
			Return _sort_order.GetValueOrDefault()
		End Get
		Set(ByVal Value As Integer)
			_sort_order = Value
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

	' Use this property to load or return the System.String.
	Public Property task_comment() As String
		Get
			Return _task_comment
		End Get
		Set(ByVal Value As String)
			_task_comment = Value
		End Set
	End Property

	' Use this property to load or return the System.Double.
	Public Property budget_hours() As Double
		Get
			Return _budget_hours.GetValueOrDefault()
		End Get
		Set(ByVal Value As Double)
			_budget_hours = Value
		End Set
	End Property

	''' <summary>
	''' Resets all fields to unset. Guid fields are compared against Nothing in Insert and Update,
	''' so ids that were never assigned are not written.
	''' </summary>
	Private Sub fpSetVariableToNothing()

		' Class properties.
		_pref_task_id = Nothing
		_description = Nothing
		_ol_client_id = Nothing
		_pref_task_type_id = Nothing
		_parent_id = Nothing
		_sort_order = Nothing
		_pref_project_type_id = Nothing
		_task_comment = Nothing
		_budget_hours = Nothing

	End Sub

	''' <summary>
	''' WHERE 1=2 fetches only the schema, which gives NewRow all columns and lets SqlCommandBuilder
	''' build the INSERT. Unset columns stay DBNull. Always returns True, and errors propagate as
	''' exceptions.
	''' </summary>
	Public Function Insert_pref_task() As Boolean

		' Create DataAdapter instance.
		_da_pref_task = New SqlDataAdapter("SELECT * FROM pref_task WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

		' Create DataSet instance.
		_ds_pref_task = New DataSet()

		' Refresh the database.
		_da_pref_task.Fill(_ds_pref_task)

		' Create SqlCommandBuilder object
		_cmdBuilder = New SqlCommandBuilder(_da_pref_task)

		' Create new DataRow instance.
		Dim drPref_task As DataRow = _ds_pref_task.Tables(0).NewRow()

		' Starts editing record
		drPref_task.BeginEdit()

		' Set the UniqueIdentifier.
		If _pref_task_id <> Nothing Then drPref_task("pref_task_id") = _pref_task_id

		' Set the System.String.
		If _description IsNot Nothing Then drPref_task("description") = _description

		' Set the Integer.
		If _ol_client_id.HasValue Then drPref_task("ol_client_id") = _ol_client_id

		' Set the UniqueIdentifier.
		If _pref_task_type_id <> Nothing Then drPref_task("pref_task_type_id") = _pref_task_type_id

		' Set the UniqueIdentifier.
		If _parent_id <> Nothing Then drPref_task("parent_id") = _parent_id

		' Set the Integer.
		If _sort_order.HasValue Then drPref_task("sort_order") = _sort_order

		' Set the UniqueIdentifier.
		If _pref_project_type_id <> Nothing Then drPref_task("pref_project_type_id") = _pref_project_type_id

		' Set the System.String.
		If _task_comment IsNot Nothing Then drPref_task("task_comment") = _task_comment

		' Set the System.Double.
		If _budget_hours.HasValue Then drPref_task("budget_hours") = _budget_hours

		' Add newly created DataRow to table
		drPref_task.EndEdit()
		' Without Rows.Add the row stays detached and Update sends nothing.
		_ds_pref_task.Tables(0).Rows.Add(drPref_task)

		' Save information to database table.
		_da_pref_task.Update(_ds_pref_task)
		Return True

	End Function

	''' <summary>
	''' Only set fields overwrite the stored row, and empty strings still count as set. Returns
	''' False when no row has p_id.
	''' </summary>
	Public Function Update_pref_task(ByVal p_id As Guid) As Boolean

		' Create DataAdapter instance.
		_da_pref_task = New SqlDataAdapter("SELECT * FROM pref_task WHERE pref_task_id = '" & p_id.ToString() & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

		' Create DataSet instance.
		_ds_pref_task = New DataSet()

		' Refresh the database.
		_da_pref_task.Fill(_ds_pref_task)

		' Create SqlCommandBuilder object
		_cmdBuilder = New SqlCommandBuilder(_da_pref_task)

		If  _ds_pref_task.Tables(0).Rows.Count = 0 Then
			Return false
		End If

		' Update existing DataRow
		Dim drPref_task as DataRow = _ds_pref_task.Tables(0).Rows(0)
		' A pref_task_id that is set and differs from p_id rewrites the row's key.
		drPref_task.BeginEdit()

		' Set the UniqueIdentifier.
		If _pref_task_id <> Nothing Then drPref_task("pref_task_id") = _pref_task_id

		' Set the System.String.
		If _description IsNot Nothing Then drPref_task("description") = _description

		' Set the Integer.
		If _ol_client_id.HasValue Then drPref_task("ol_client_id") = _ol_client_id

		' Set the UniqueIdentifier.
		If _pref_task_type_id <> Nothing Then drPref_task("pref_task_type_id") = _pref_task_type_id

		' Set the UniqueIdentifier.
		If _parent_id <> Nothing Then drPref_task("parent_id") = _parent_id

		' Set the Integer.
		If _sort_order.HasValue Then drPref_task("sort_order") = _sort_order

		' Set the UniqueIdentifier.
		If _pref_project_type_id <> Nothing Then drPref_task("pref_project_type_id") = _pref_project_type_id

		' Set the System.String.
		If _task_comment IsNot Nothing Then drPref_task("task_comment") = _task_comment

		' Set the System.Double.
		If _budget_hours.HasValue Then drPref_task("budget_hours") = _budget_hours

		' Save information to database table.
		drPref_task.EndEdit()
		' The generated UPDATE needs pref_task_id to be a key or unique column. It matches on all
		' original values, so a change made since Fill raises DBConcurrencyException.
		_da_pref_task.Update(_ds_pref_task)
		Return True

	End Function

	Public Function Delete_pref_task(ByVal p_id As Guid) As Boolean

		Dim strSQL As String
		Dim sql As SQLNative

		' p_id is written in its hyphenated string form, which SQL Server converts to
		' uniqueidentifier for the comparison.
		strSQL = "DELETE FROM pref_task WHERE pref_task_id = '" & p_id.ToString() & "';"
		sql = New SQLNative()
		Return (sql.ExecuteSql(strSQL,false) <> 0)

	End Function

End Class
