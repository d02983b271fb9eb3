' Maps rows of the project_phase_job_code table, each linking a project phase to a project job
' code, to and from SQL Server over the connection kept in the web session under "cnGlobal".
' Callers set the properties, then call the insert or the update. Both of those build a DataSet
' through a SqlDataAdapter, copy only the properties that hold a non-default value into a DataRow,
' and let a SqlCommandBuilder generate the write command. The two delete methods skip the DataSet
' and send a DELETE string through SQLNative. The adapter, DataSet and builder fields are replaced
' on every insert or update call.
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Web.HttpContext

Public Class project_phase_job_code

    Private _project_phase_job_code_id As Guid
    Private _project_phase_id As Guid
    Private _project_job_code_id As Guid
    ''' <summary>
    ''' Nullable, so "no client id" (Nothing) is kept apart from a real 0: Nothing leaves the column
    ''' untouched, while 0 is written.
    ''' </summary>
    Private _ol_client_id As Nullable(Of Int16)

    Dim _ds_project_phase_job_code As DataSet
    Dim _da_project_phase_job_code As SqlDataAdapter
    Dim _cmdBuilder As SqlCommandBuilder

    Public Property project_phase_job_code_id() As Guid
        Get
            Return _project_phase_job_code_id
        End Get
        Set(ByVal value As Guid)
            _project_phase_job_code_id = value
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

    Public Property project_job_code_id() As Guid
        Get
            Return _project_job_code_id
        End Get
        Set(ByVal value As Guid)
            _project_job_code_id = value
        End Set
    End Property

    Public Property ol_client_id() As Nullable(Of Int16)
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As Nullable(Of Int16))
            _ol_client_id = value
        End Set
    End Property

    Public Function Insert_project_phase_job_code() As Boolean
        ' WHERE 1=2 never matches, so Fill returns the table's columns with zero rows, which gives
        ' NewRow an empty row of the right shape.
        _da_project_phase_job_code = New SqlDataAdapter("SELECT * FROM project_phase_job_code WHERE 1=2;", CType(Current.Session("cnGlobal"), SqlConnection))

        _ds_project_phase_job_code = New DataSet
        _da_project_phase_job_code.Fill(_ds_project_phase_job_code)

        ' The builder derives the INSERT from the SELECT's columns, and it must exist before
        ' Update runs or the adapter has no insert command to use.
        _cmdBuilder = New SqlCommandBuilder(_da_project_phase_job_code)

        Dim drnew As DataRow
        drnew = _ds_project_phase_job_code.Tables(0).NewRow
        drnew.BeginEdit()

        ' Each property is copied only when it differs from its type's default, so a Guid left at
        ' Guid.Empty leaves that column as DBNull in the new row.
        If project_phase_job_code_id <> CType(Nothing, Guid) Then drnew("project_phase_job_code_id") = _project_phase_job_code_id
        If project_phase_id <> CType(Nothing, Guid) Then drnew("project_phase_id") = _project_phase_id
        If project_job_code_id <> CType(Nothing, Guid) Then drnew("project_job_code_id") = _project_job_code_id
        If ol_client_id IsNot Nothing Then drnew("ol_client_id") = _ol_client_id

        drnew.EndEdit()
        _ds_project_phase_job_code.Tables(0).Rows.Add(drnew)
        ' Update sends the single Added row as one INSERT. No Try wraps this method, so a database
        ' error throws, and True only means the call finished.
        _da_project_phase_job_code.Update(_ds_project_phase_job_code)
        Return True
    End Function

    Public Function Update_pref_phases_job_codes(p_id As Guid) As Boolean
        ' Loads at most the row whose key equals p_id, and that row is then overwritten with the
        ' instance's set properties.
        _da_project_phase_job_code = New SqlDataAdapter("SELECT * FROM project_phase_job_code WHERE project_phase_job_code_id = '" & p_id.ToString & "';", CType(Current.Session("cnGlobal"), SqlConnection))

        _ds_project_phase_job_code = New DataSet
        _da_project_phase_job_code.Fill(_ds_project_phase_job_code)

        _cmdBuilder = New SqlCommandBuilder(_da_project_phase_job_code)
        ' When no row matches, the method returns False without writing anything.
        If _ds_project_phase_job_code.Tables(0).Rows.Count = 0 Then Return False

        Dim drnew As DataRow
        drnew = _ds_project_phase_job_code.Tables(0).Rows(0)
        drnew.BeginEdit()

        ' Same default-skipping rule as the insert: a property left at Guid.Empty or Nothing keeps
        ' the stored value, so this method cannot clear a column. For example, with only
        ' project_job_code_id set, only that column changes.
        If project_phase_job_code_id <> CType(Nothing, Guid) Then drnew("project_phase_job_code_id") = _project_phase_job_code_id
        If project_phase_id <> CType(Nothing, Guid) Then drnew("project_phase_id") = _project_phase_id
        If project_job_code_id <> CType(Nothing, Guid) Then drnew("project_job_code_id") = _project_job_code_id
        If ol_client_id IsNot Nothing Then drnew("ol_client_id") = _ol_client_id

        drnew.EndEdit()
        ' The builder generates the UPDATE for the modified row, and SqlCommandBuilder needs the
        ' table's key among the selected columns to build it.
        _da_project_phase_job_code.Update(_ds_project_phase_job_code)
        Return True
    End Function

    ''' <summary>
    ''' An empty pJobCodeID deletes the single row whose id is p_id. A non-empty pJobCodeID deletes
    ''' every row with that job code and ignores p_id.
    ''' </summary>
    Public Function Delete_project_phase_job_code(ByVal p_id As Guid, Optional ByVal pJobCodeID As String = "") As Boolean
        Dim sqlCmd As String
        If pJobCodeID = "" Then
            sqlCmd = "DELETE FROM project_phase_job_code WHERE project_phase_job_code_id = '" & p_id.ToString & "';"
        Else
            ' Doubling single quotes keeps a quote inside pJobCodeID from ending the SQL string
            ' literal.
            sqlCmd = "DELETE FROM project_phase_job_code WHERE project_job_code_id = '" & Replace(pJobCodeID, "'", "''") & "';"
        End If

        Dim sqlCtrl As New SQLNative
        Dim ecode As Integer

        ecode = sqlCtrl.ExecuteSql(sqlCmd, False)
        ' The Integer is converted to Boolean on return, so 0 becomes False and any other value
        ' becomes True.
        Return ecode
    End Function

    ''' <summary>
    ''' With pJobCode True, only rows matching both the phase and the job code are deleted. With
    ''' False, every row of the phase is deleted and pJobCodeID is not used.
    ''' </summary>
    Public Function Delete_project_phase_job_code_By_PhaseID(ByVal phaseId As Guid, ByVal pJobCodeID As Guid, Optional ByVal pJobCode As Boolean = True) As Boolean
        Dim sqlCmd As String = "DELETE FROM project_phase_job_code WHERE project_phase_id='" & phaseId.ToString & "' "
        If pJobCode Then
            sqlCmd += " AND project_job_code_id = '" & pJobCodeID.ToString & "';"
        End If

        Dim sqlCtrl As New SQLNative
        Dim ecode As Integer

        ecode = sqlCtrl.ExecuteSql(sqlCmd, False)
        Return ecode
    End Function

End Class
