' Reads and writes project_task_contact rows, which pair a task with a contact, using the session
' connection under "cnGlobal". The instance properties carry the values. Insert and update copy
' into a DataRow only the properties that are not at their default, then let a SqlCommandBuilder
' turn the row into SQL. A count query serves as a duplicate check before insert. Deletes by row
' id, by row id plus task, or by task run as plain SQL strings through SQLNative.
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Web.HttpContext

Public Class project_task_contact

    Private _project_task_contact_id As Guid
    Private _task_id As Guid
    Private _contact_id As Guid
    ''' <summary>
    ''' A plain Int16, so 0 stands for "not set" and a client id of 0 is never written through
    ''' insert or update.
    ''' </summary>
    Private _ol_client_id As Int16

    Dim _ds_project_task_contact As DataSet
    Dim _da_project_task_contact As SqlDataAdapter
    Dim _cmdBuilder As SqlCommandBuilder

    Public Property project_task_contact_id() As Guid
        Get
            Return _project_task_contact_id
        End Get
        Set(ByVal value As Guid)
            _project_task_contact_id = value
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

    Public Property contact_id() As Guid
        Get
            Return _contact_id
        End Get
        Set(ByVal value As Guid)
            _contact_id = value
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
    ''' Both ids arrive as strings, and their single quotes are doubled before they go into the SQL
    ''' text. The scalar result is converted to Boolean on return, so if the helper hands back the
    ''' count, 0 gives False and any positive count gives True.
    ''' </summary>
    Public Function CheckRecExistance(ByVal t_id As String, ByVal c_id As String) As Boolean

        Dim sqlCmd As String = "Select count(project_task_contact_id) from project_task_contact where task_id = '" & Replace(t_id, "'", "''") & "' AND contact_id='" & Replace(c_id, "'", "''") & "';"
        Return gf_ExecuteQueryScalar(sqlCmd, Current.Session("cnGlobal"))

    End Function

    Public Function Insert_project_task_contact() As Boolean
        ' Any failure while filling, building or updating is caught and the caller just gets
        ' False; the exception detail is dropped.
        Try
            ' WHERE 1=2 matches nothing, so Fill yields the table schema with no rows, which is
            ' enough for NewRow and for the builder to derive an INSERT.
            _da_project_task_contact = New SqlDataAdapter("SELECT * FROM project_task_contact WHERE 1=2;", CType(Current.Session("cnGlobal"), SqlConnection))

            _ds_project_task_contact = New DataSet
            _da_project_task_contact.Fill(_ds_project_task_contact)

            _cmdBuilder = New SqlCommandBuilder(_da_project_task_contact)

            Dim drnew As DataRow
            drnew = _ds_project_task_contact.Tables(0).NewRow
            drnew.BeginEdit()

            ' Fields still at Guid.Empty are left out, so those columns stay DBNull in the new
            ' row.
            If [_project_task_contact_id] <> CType(Nothing, Guid) Then drnew("project_task_contact_id") = [_project_task_contact_id]
            If [_task_id] <> CType(Nothing, Guid) Then drnew("task_id") = [_task_id]
            If [_contact_id] <> CType(Nothing, Guid) Then drnew("contact_id") = [_contact_id]
            ' Under the field's rule, a client id of 0 counts as unset and is not copied.
            If [_ol_client_id] <> 0 Then drnew("ol_client_id") = [_ol_client_id]

            drnew.EndEdit()
            _ds_project_task_contact.Tables(0).Rows.Add(drnew)
            _da_project_task_contact.Update(_ds_project_task_contact)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Unlike the insert, this method has no Try, so a failing Fill or Update throws to the caller.
    ''' It returns False only when no row has id p_id.
    ''' </summary>
    Public Function Update_project_task_contact(p_id As Guid) As Boolean
        _da_project_task_contact = New SqlDataAdapter("SELECT * FROM project_task_contact WHERE project_task_contact_id = '" & p_id.ToString & "';", CType(Current.Session("cnGlobal"), SqlConnection))

        _ds_project_task_contact = New DataSet
        _da_project_task_contact.Fill(_ds_project_task_contact)

        _cmdBuilder = New SqlCommandBuilder(_da_project_task_contact)
        If _ds_project_task_contact.Tables(0).Rows.Count = 0 Then Return False

        Dim drnew As DataRow
        drnew = _ds_project_task_contact.Tables(0).Rows(0)
        drnew.BeginEdit()

        ' A property still at its default keeps the stored column value, so values can be changed
        ' but not cleared through this method.
        If [_project_task_contact_id] <> CType(Nothing, Guid) Then drnew("project_task_contact_id") = [_project_task_contact_id]
        If [_task_id] <> CType(Nothing, Guid) Then drnew("task_id") = [_task_id]
        If [_contact_id] <> CType(Nothing, Guid) Then drnew("contact_id") = [_contact_id]
        If [_ol_client_id] <> 0 Then drnew("ol_client_id") = [_ol_client_id]

        drnew.EndEdit()
        ' The builder generated the UPDATE for the modified row, and it needs the key column in
        ' the SELECT to locate that row.
        _da_project_task_contact.Update(_ds_project_task_contact)
        Return True
    End Function

    Public Function Delete_project_task_contact(p_id As Guid) As Boolean
        Dim sqlCmd As String = "DELETE FROM project_task_contact WHERE project_task_contact_id = '" & [p_id].ToString & "';"
        Dim sqlCtrl As New SQLNative
        Dim ecode As Integer

        ecode = sqlCtrl.ExecuteSql(sqlCmd, False)
        ' The Integer result is converted to Boolean: 0 becomes False and anything else becomes
        ' True.
        Return ecode
    End Function

    ''' <summary>
    ''' The second Guid is matched against task_id, so the row is removed only when both its id and
    ''' its task match.
    ''' </summary>
    Public Function Delete_project_task_contact(p_id As Guid, c_id As Guid) As Boolean
        Dim sqlCmd As String = "DELETE FROM project_task_contact WHERE project_task_contact_id = '" & p_id.ToString & "' AND task_id = '" & c_id.ToString & "';"
        Dim sqlCtrl As New SQLNative
        Dim ecode As Integer

        ecode = sqlCtrl.ExecuteSql(sqlCmd, False)
        Return ecode
    End Function

    ''' <summary>
    ''' No return type is declared, so the function returns Object and passes on ExecuteSql's result
    ''' unconverted. It removes every contact link of one task, with quotes in pPTId doubled.
    ''' </summary>
    Public Function DeletePTCUsingTask(ByVal pPTId As String)
        Dim sqlCmd As String = "DELETE FROM project_task_contact WHERE task_id = '" & Replace(pPTId, "'", "''") & "'"
        Dim sqlCtrl As New SQLNative
        Return sqlCtrl.ExecuteSql(sqlCmd, False)
    End Function

#End Region

End Class
