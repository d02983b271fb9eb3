' Handles project_task_user rows, each assigning a user to a task, over the session connection
' under "cnGlobal". Properties hold the row values. Insert and update copy the non-default ones
' into a DataRow and write it through an adapter driven by a SqlCommandBuilder. The duplicate
' check and the three deletes instead build SQL strings for SQLNative. Insert reports failure as
' False, while update lets exceptions escape to the caller.
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Web.HttpContext

Public Class project_task_user

    Private _project_task_user_id As Guid
    Private _task_id As Guid
    Private _user_id As Guid
    ''' <summary>
    ''' An Int16 where 0 means unset, so a client id of 0 is never written through insert or update.
    ''' </summary>
    Private _ol_client_id As Int16

    Dim _ds_project_task_user As DataSet
    Dim _da_project_task_user As SqlDataAdapter
    Dim _cmdBuilder As SqlCommandBuilder

    Public Property project_task_user_id() As Guid
        Get
            Return _project_task_user_id
        End Get
        Set(ByVal value As Guid)
            _project_task_user_id = value
        End Set
    End Property

    Public Property task_id() As Guid
        Get
            Return _task_id
        End Get
        Set(ByVal value As Guid)
            _task_id = value
        End Set
    End Property

    Public Property user_id() As Guid
        Get
            Return _user_id
        End Get
        Set(ByVal value As Guid)
            _user_id = value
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

#Region " Insert,  Update,  Delete "

    ''' <summary>
    ''' Guid.ToString gives only hex digits and hyphens, so unlike the string-based methods no quote
    ''' doubling is applied to these ids.
    ''' </summary>
    Public Function CheckRecExistance(ByVal t_id As Guid, ByVal u_id As Guid) As Boolean
        Dim sqlCmd As String = "Select project_task_user_id from project_task_user where task_id = '" & t_id.ToString & "' AND user_id='" & u_id.ToString & "';"
        'EXECUTING SQL QUERY
        Dim sqlCtrl As New SQLNative
        Dim IsExists As Object
        IsExists = sqlCtrl.ExecuteScalar(sqlCmd)
        ' Returns False when the scalar call yields any object and True when it yields Nothing;
        ' the selected id value itself is never inspected.
        If Not IsNothing(IsExists) Then Return False
        Return True
    End Function

    Public Function Insert_project_task_user() As Boolean
        ' Every exception from Fill, the builder or Update is swallowed and turned into False.
        Try
            ' WHERE 1=2 loads the schema with zero rows, which NewRow needs and from which the
            ' builder derives the INSERT.
            _da_project_task_user = New SqlDataAdapter("SELECT * FROM project_task_user WHERE 1=2;", CType(Current.Session("cnGlobal"), SqlConnection))

            _ds_project_task_user = New DataSet
            _da_project_task_user.Fill(_ds_project_task_user)

            _cmdBuilder = New SqlCommandBuilder(_da_project_task_user)

            Dim drnew As DataRow
            drnew = _ds_project_task_user.Tables(0).NewRow
            drnew.BeginEdit()

            ' Fields at Guid.Empty or 0 are skipped and stay DBNull in the new row.
            If [_project_task_user_id] <> CType(Nothing, Guid) Then drnew("project_task_user_id") = [_project_task_user_id]
            If [_task_id] <> CType(Nothing, Guid) Then drnew("task_id") = [_task_id]
            If [_user_id] <> CType(Nothing, Guid) Then drnew("user_id") = [_user_id]
            If [_ol_client_id] <> 0 Then drnew("ol_client_id") = [_ol_client_id]

            drnew.EndEdit()
            _ds_project_task_user.Tables(0).Rows.Add(drnew)
            _da_project_task_user.Update(_ds_project_task_user)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This method has no Try, so database errors throw. It returns False only when no row has key
    ''' p_id.
    ''' </summary>
    Public Function Update_project_task_user(p_id As Guid) As Boolean
        _da_project_task_user = New SqlDataAdapter("SELECT * FROM project_task_user WHERE project_task_user_id = '" & p_id.ToString & "';", CType(Current.Session("cnGlobal"), SqlConnection))

        _ds_project_task_user = New DataSet
        _da_project_task_user.Fill(_ds_project_task_user)

        _cmdBuilder = New SqlCommandBuilder(_da_project_task_user)
        If _ds_project_task_user.Tables(0).Rows.Count = 0 Then Return False

        Dim drnew As DataRow
        drnew = _ds_project_task_user.Tables(0).Rows(0)
        drnew.BeginEdit()

        ' Unset properties keep the stored values. For example, setting only user_id reassigns the
        ' task to another user and leaves task_id as loaded.
        If [_project_task_user_id] <> CType(Nothing, Guid) Then drnew("project_task_user_id") = [_project_task_user_id]
        If [_task_id] <> CType(Nothing, Guid) Then drnew("task_id") = [_task_id]
        If [_user_id] <> CType(Nothing, Guid) Then drnew("user_id") = [_user_id]
        If [_ol_client_id] <> 0 Then drnew("ol_client_id") = [_ol_client_id]

        drnew.EndEdit()
        ' The builder's generated UPDATE needs the key column in the SELECT to find the row.
        _da_project_task_user.Update(_ds_project_task_user)
        Return True
    End Function

    Public Function Delete_project_task_user(p_id As Guid) As Boolean
        Dim sqlCmd As String = "DELETE FROM project_task_user WHERE project_task_user_id = '" & [p_id].ToString & "';"
        Dim sqlCtrl As New SQLNative
        Dim ecode As Integer

        ecode = sqlCtrl.ExecuteSql(sqlCmd, False)
        ' The Integer is converted to Boolean: 0 becomes False and any other value becomes True.
        Return ecode
    End Function

    ''' <summary>
    ''' Removes the row only when both its id and its task_id match.
    ''' </summary>
    Public Function Delete_project_task_user(p_id As Guid, t_id As Guid) As Boolean
        Dim sqlCmd As String = "DELETE FROM project_task_user WHERE project_task_user_id = '" & p_id.ToString & "' AND task_id = '" & t_id.ToString & "';"
        Dim sqlCtrl As New SQLNative
        Dim ecode As Integer

        ecode = sqlCtrl.ExecuteSql(sqlCmd, False)
        Return ecode
    End Function

    ''' <summary>
    ''' No return type is declared, so Object is returned with ExecuteSql's result as is. It removes
    ''' every user link of one task, with quotes in pPTId doubled.
    ''' </summary>
    Public Function DeletePTUUsingTask(ByVal pPTId As String)
        Dim sqlCmd As String = "DELETE FROM project_task_user WHERE task_id = '" & Replace(pPTId, "'", "''") & "'"
        Dim sqlCtrl As New SQLNative
        Return sqlCtrl.ExecuteSql(sqlCmd, False)
    End Function

#End Region

End Class
