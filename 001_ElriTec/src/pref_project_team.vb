' Maps the pref_project_team table to an object for adding, changing and deleting rows over the
' session connection cnGlobal. Fields start unset and the caller assigns whatever should be
' stored. Insert_pref_project_team or Update_pref_project_team then copies just those fields into
' a DataRow, and the adapter writes it through a SqlCommandBuilder. Delete_pref_project_team works
' from the key alone.
Option Explicit On
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web

Public Class pref_project_team
	Private _ds_pref_project_team As DataSet
	Private _da_pref_project_team As SqlDataAdapter
	Private _cmdBuilder As SqlCommandBuilder
	''' <summary>
	''' The key is a Guid, so "unset" means Guid.Empty, and that value is never copied into the row.
	''' </summary>
	Private _pref_project_team_id As Guid
	Private _description As String
	''' <summary>
	''' The flag and ordering values are nullable so that an explicit 0 can be told apart from no
	''' value at all.
	''' </summary>
	Private _ol_client_id As Integer?
	Private _shuffle As Integer?
	Private _sort_order As Integer?
	Private _is_active As Integer?
	Private _add_to_project As Integer?
	Public Sub New()
		fpSetVariableToNothing()
	End Sub
#Region " Proprerties "
	Public Property pref_project_team_id() As Guid
		Get
			Return _pref_project_team_id
		End Get
		Set (ByVal Value As Guid)
			_pref_project_team_id = Value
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
	Public Property ol_client_id() As Integer
		Get
			Return _ol_client_id
		End Get
		Set (ByVal Value As Integer)
			_ol_client_id = Value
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
	Public Property sort_order() As Integer
		Get
			Return _sort_order
		End Get
		Set (ByVal Value As Integer)
			_sort_order = Value
		End Set
	End Property
	Public Property is_active() As Integer
		Get
			Return _is_active
		End Get
		Set (ByVal Value As Integer)
			_is_active = Value
		End Set
	End Property
	Public Property add_to_project() As Integer
		Get
			Return _add_to_project
		End Get
		Set (ByVal Value As Integer)
			_add_to_project = Value
		End Set
	End Property
#End Region
	Private Sub fpSetVariableToNothing() 
		_pref_project_team_id = Nothing
		_description = Nothing
		_ol_client_id = Nothing
		_shuffle = Nothing
		_sort_order = Nothing
		_is_active = Nothing
		_add_to_project = Nothing
	End Sub
	''' <summary>
	''' Returns True after the INSERT. Columns that were never assigned stay DBNull in the new row.
	''' </summary>
	Public Function Insert_pref_project_team() As Boolean
		' The zero-row select serves only to supply the schema and a base for command generation.
		_da_pref_project_team = New SqlDataAdapter("SELECT * FROM pref_project_team WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
		_ds_pref_project_team = New DataSet
		_da_pref_project_team.Fill(_ds_pref_project_team)
		_cmdBuilder = New SqlCommandBuilder(_da_pref_project_team)
		Dim Newrow As DataRow = _ds_pref_project_team.Tables(0).NewRow()
		Newrow.BeginEdit()
		If _pref_project_team_id <> Nothing Then
			Newrow("pref_project_team_id") = _pref_project_team_id
		End If
		If _description IsNot Nothing Then
			Newrow("description") = _description
		End If
		If _ol_client_id.HasValue Then
			Newrow("ol_client_id") = _ol_client_id
		End If
		If _shuffle.HasValue Then
			Newrow("shuffle") = _shuffle
		End If
		If _sort_order.HasValue Then
			Newrow("sort_order") = _sort_order
		End If
		If _is_active.HasValue Then
			Newrow("is_active") = _is_active
		End If
		If _add_to_project.HasValue Then
			Newrow("add_to_project") = _add_to_project
		End If
		Newrow.EndEdit()
		_ds_pref_project_team.Tables(0).Rows.Add(Newrow)
		_da_pref_project_team.Update(_ds_pref_project_team)
		Return True
	End Function
	''' <summary>
	''' Returns False when p_id matches no row; otherwise it overlays only the assigned fields.
	''' Example: set is_active to 0 and nothing else, and only is_active changes.
	''' </summary>
	Public Function Update_pref_project_team(ByVal p_id As Guid) As Boolean
		_da_pref_project_team = New SqlDataAdapter("SELECT * FROM pref_project_team WHERE pref_project_team_id = '" & p_id.ToString() & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
		_ds_pref_project_team = New DataSet
		_da_pref_project_team.Fill(_ds_pref_project_team)
		_cmdBuilder = New SqlCommandBuilder(_da_pref_project_team)
		If _ds_pref_project_team.Tables(0).Rows.Count = 0 Then Return False
		Dim _row As DataRow = _ds_pref_project_team.Tables(0).Rows(0)
		_row.BeginEdit()
		If _pref_project_team_id <> Nothing Then
			_row("pref_project_team_id") = _pref_project_team_id
		End If
		If _description IsNot Nothing Then
			_row("description") = _description
		End If
		If _ol_client_id.HasValue Then
			_row("ol_client_id") = _ol_client_id
		End If
		If _shuffle.HasValue Then
			_row("shuffle") = _shuffle
		End If
		If _sort_order.HasValue Then
			_row("sort_order") = _sort_order
		End If
		If _is_active.HasValue Then
			_row("is_active") = _is_active
		End If
		If _add_to_project.HasValue Then
			_row("add_to_project") = _add_to_project
		End If
		' EndEdit commits the proposed values, so Update sees a Modified row and sends an UPDATE.
		_row.EndEdit()
		_da_pref_project_team.Update(_ds_pref_project_team)
		Return True
	End Function
	''' <summary>
	''' Deletes by p_id through SQLNative. Returns True when ExecuteSql's result is nonzero.
	''' </summary>
	Public Function Delete_pref_project_team(ByVal p_id As Guid) As Boolean
		Dim l_sql As String = "DELETE FROM pref_project_team WHERE pref_project_team_id = '" & p_id.ToString() & "';"
		Dim lo_cnxData As New SQLNative
    Return lo_cnxData.ExecuteSql(l_sql, False) <> 0
	End Function
End Class
