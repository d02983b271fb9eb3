' Stores project_task_type rows, each with a description and links to a project phase and a pref
' task type, through the session connection under "cnGlobal". Insert and update follow one
' pattern: load the schema or the target row into a DataSet, copy in only the properties that hold
' a non-default value, and let a SqlCommandBuilder produce the SQL on Update. Deleting a type also
' deletes the project_task rows that point to it, in that order, through SQLNative.
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Web.HttpContext

Public Class project_task_type

    Private _project_task_type_id As Guid
    ''' <summary>
    ''' Both Nothing and "" count as unset in insert and update, because VB's string &lt;&gt;
    ''' operator treats Nothing as an empty string.
    ''' </summary>
    Private _description As String
    Private _project_phase_id As Guid
    Private _pref_task_type_id As Guid
    Private _ol_client_id As Int16

    Dim _ds_project_task_type As DataSet
    Dim _da_project_task_type As SqlDataAdapter
    Dim _cmdBuilder As SqlCommandBuilder

    Public Property project_task_type_id() As Guid
        Get
            Return _project_task_type_id
        End Get
        Set(ByVal value As Guid)
            _project_task_type_id = value
        End Set
    End Property

    Public Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property

    Public Property project_phase_id() As Guid
        Get
            Return _project_phase_id
        End Get
        Set(ByVal value As Guid)
            _project_phase_id = value
        End Set
    End Property

    Public Property pref_task_type_id() As Guid
        Get
            Return _pref_task_type_id
        End Get
        Set(ByVal value As Guid)
            _pref_task_type_id = value
        End Set
    End Property

    Public Property ol_client_id() As Int16
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As Int16)
            _ol_client_id = value
        End Set
    End Property

    Public Function Insert_project_task_type() As Boolean
        ' WHERE 1=2 returns the columns with no rows, which gives NewRow the table's shape and
        ' lets the builder derive the INSERT.
        _da_project_task_type = New SqlDataAdapter("SELECT * FROM project_task_type WHERE 1=2;", CType(Current.Session("cnGlobal"), SqlConnection))

        _ds_project_task_type = New DataSet
        _da_project_task_type.Fill(_ds_project_task_type)

        _cmdBuilder = New SqlCommandBuilder(_da_project_task_type)

        Dim drnew As DataRow
        drnew = _ds_project_task_type.Tables(0).NewRow
        drnew.BeginEdit()

        If project_task_type_id <> CType(Nothing, Guid) Then drnew("project_task_type_id") = _project_task_type_id
        ' For example, description = "" compares equal to Nothing, so the column stays DBNull
        ' rather than being set to an empty string.
        If description <> CType(Nothing, String) Then drnew("description") = _description
        If project_phase_id <> CType(Nothing, Guid) Then drnew("project_phase_id") = _project_phase_id
        If pref_task_type_id <> CType(Nothing, Guid) Then drnew("pref_task_type_id") = _pref_task_type_id
        ' A client id of 0 is treated as not set and is not copied.
        If ol_client_id <> 0 Then drnew("ol_client_id") = _ol_client_id

        drnew.EndEdit()
        _ds_project_task_type.Tables(0).Rows.Add(drnew)
        ' No Try wraps this method, so a failing INSERT throws, and True only means the call
        ' completed.
        _da_project_task_type.Update(_ds_project_task_type)
        Return True
    End Function

    ''' <summary>
    ''' Returns False without writing when no row has id p_id. Otherwise, only the set properties
    ''' overwrite the loaded values.
    ''' </summary>
    Public Function Update_project_task_type(p_id As Guid) As Boolean
        _da_project_task_type = New SqlDataAdapter("SELECT * FROM project_task_type WHERE project_task_type_id = '" & p_id.ToString & "';", CType(Current.Session("cnGlobal"), SqlConnection))

        _ds_project_task_type = New DataSet
        _da_project_task_type.Fill(_ds_project_task_type)

        _cmdBuilder = New SqlCommandBuilder(_da_project_task_type)
        If _ds_project_task_type.Tables(0).Rows.Count = 0 Then Return False

        Dim drnew As DataRow
        drnew = _ds_project_task_type.Tables(0).Rows(0)
        drnew.BeginEdit()

        If project_task_type_id <> CType(Nothing, Guid) Then drnew("project_task_type_id") = _project_task_type_id
        ' Same rule as the insert: a blank description keeps the stored text, so description
        ' cannot be emptied through this method.
        If description <> CType(Nothing, String) Then drnew("description") = _description
        If project_phase_id <> CType(Nothing, Guid) Then drnew("project_phase_id") = _project_phase_id
        If pref_task_type_id <> CType(Nothing, Guid) Then drnew("pref_task_type_id") = _pref_task_type_id
        If ol_client_id <> 0 Then drnew("ol_client_id") = _ol_client_id

        drnew.EndEdit()
        _da_project_task_type.Update(_ds_project_task_type)
        Return True
    End Function

    Public Function Delete_project_task_type(ByVal p_id As Guid) As Boolean
        ' The type row is deleted first, then its tasks. The first command's result is discarded,
        ' so the return value reflects only the project_task delete, converted to Boolean (0
        ' becomes False).
        Dim sqlCmd As String = "DELETE FROM project_task_type WHERE project_task_type_id = '" & p_id.ToString & "';"
        Dim sqlCtrl As New SQLNative
        sqlCtrl.ExecuteSql(sqlCmd, False)

        sqlCmd = "DELETE FROM project_task WHERE project_task_type_id = '" & p_id.ToString & "';"
        Dim ecode As Integer = sqlCtrl.ExecuteSql(sqlCmd, False)
        Return ecode
    End Function

End Class
