Imports System.Data.SqlClient
Imports System.Web

''' <summary>
''' Data access for one row of pref_task_user, which links a template task to a user through Guid
''' ids.
''' </summary>
Public Class pref_task_user

	' Class member variables.
	Private _ds_pref_task_user As DataSet
	Private _da_pref_task_user As SqlDataAdapter
	Private _cmdBuilder As SqlCommandBuilder

	' Class properties.
	Dim _pref_task_user_id As Guid
	Dim _pref_task_id As Guid
	Dim _user_id As Guid
	Dim _ol_client_id As Nullable(Of Integer)

	Public Sub New()
		fpSetVariableToNothing()
	End Sub

	' Use this property to load or return the UniqueIdentifier.
	Public Property pref_task_user_id() As Guid
		Get
			Return _pref_task_user_id
		End Get
		Set(ByVal Value As Guid)
			_pref_task_user_id = Value
		End Set
	End Property

	' Use this property to load or return the UniqueIdentifier.
	Public Property pref_task_id() As Guid
		Get
			Return _pref_task_id
		End Get
		Set(ByVal Value As Guid)
			_pref_task_id = Value
		End Set
	End Property

	' Use this property to load or return the UniqueIdentifier.
	Public Property user_id() As Guid
		Get
			Return _user_id
		End Get
		Set(ByVal Value As Guid)
			_user_id = Value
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

	''' <summary>
	''' Leaves all fields unset, so an id that was never assigned is not written by Insert or
	''' Update.
	''' </summary>
	Private Sub fpSetVariableToNothing()

		' Class properties.
		_pref_task_user_id = Nothing
		_pref_task_id = Nothing
		_user_id = Nothing
		_ol_client_id = Nothing

	End Sub

	''' <summary>
	''' WHERE 1=2 loads only the schema, so NewRow has every column and the builder can derive the
	''' INSERT. This method does not look for an existing pair of pref_task_id and user_id. Always
	''' returns True.
	''' </summary>
	Public Function Insert_pref_task_user() As Boolean

		' Create DataAdapter instance.
		_da_pref_task_user = New SqlDataAdapter("SELECT * FROM pref_task_user WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

		' Create DataSet instance.
		_ds_pref_task_user = New DataSet()

		' Refresh the database.
		_da_pref_task_user.Fill(_ds_pref_task_user)

		' Create SqlCommandBuilder object
		_cmdBuilder = New SqlCommandBuilder(_da_pref_task_user)

		' Create new DataRow instance.
		Dim drPref_task_user As DataRow = _ds_pref_task_user.Tables(0).NewRow()

		' Starts editing record
		drPref_task_user.BeginEdit()

		' Set the UniqueIdentifier.
		If _pref_task_user_id <> Nothing Then drPref_task_user("pref_task_user_id") = _pref_task_user_id

		' Set the UniqueIdentifier.
		If _pref_task_id <> Nothing Then drPref_task_user("pref_task_id") = _pref_task_id

		' Set the UniqueIdentifier.
		If _user_id <> Nothing Then drPref_task_user("user_id") = _user_id

		' Set the Integer.
		If _ol_client_id.HasValue Then drPref_task_user("ol_client_id") = _ol_client_id

		' Add newly created DataRow to table
		drPref_task_user.EndEdit()
		' Without Rows.Add the row stays detached and Update sends nothing.
		_ds_pref_task_user.Tables(0).Rows.Add(drPref_task_user)

		' Save information to database table.
		_da_pref_task_user.Update(_ds_pref_task_user)
		Return True

	End Function

	''' <summary>
	''' Only set fields overwrite the stored row. Returns False when no row has p_id. A row changed
	''' since Fill makes Update raise DBConcurrencyException.
	''' </summary>
	Public Function Update_pref_task_user(ByVal p_id As Guid) As Boolean

		' Create DataAdapter instance.
		_da_pref_task_user = New SqlDataAdapter("SELECT * FROM pref_task_user WHERE pref_task_user_id = '" & p_id.ToString() & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

		' Create DataSet instance.
		_ds_pref_task_user = New DataSet()

		' Refresh the database.
		_da_pref_task_user.Fill(_ds_pref_task_user)

		' Create SqlCommandBuilder object
		_cmdBuilder = New SqlCommandBuilder(_da_pref_task_user)

		If  _ds_pref_task_user.Tables(0).Rows.Count = 0 Then
			Return false
		End If

		' Update existing DataRow
		Dim drPref_task_user as DataRow = _ds_pref_task_user.Tables(0).Rows(0)
		drPref_task_user.BeginEdit()

		' Set the UniqueIdentifier.
		If _pref_task_user_id <> Nothing Then drPref_task_user("pref_task_user_id") = _pref_task_user_id

		' Set the UniqueIdentifier.
		If _pref_task_id <> Nothing Then drPref_task_user("pref_task_id") = _pref_task_id

		' Set the UniqueIdentifier.
		If _user_id <> Nothing Then drPref_task_user("user_id") = _user_id

		' Set the Integer.
		If _ol_client_id.HasValue Then drPref_task_user("ol_client_id") = _ol_client_id

		' Save information to database table.
		drPref_task_user.EndEdit()
		_da_pref_task_user.Update(_ds_pref_task_user)
		Return True

	End Function

	Public Function Delete_pref_task_user(ByVal p_id As Guid) As Boolean

		Dim strSQL As String
		Dim sql As SQLNative

		' p_id is written in its hyphenated string form, which SQL Server converts to
		' uniqueidentifier.
		strSQL = "DELETE FROM pref_task_user WHERE pref_task_user_id = '" & p_id.ToString() & "';"
		sql = New SQLNative()
		Return (sql.ExecuteSql(strSQL,false) <> 0)

	End Function

End Class
