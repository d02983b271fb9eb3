' Manages pref_phases_job_codes rows, each pairing a pref_phase_id with a pref_job_code_id for one
' ol_client_id. Insert and Update copy the set fields into a DataRow and let a SqlCommandBuilder
' write it over the Session("cnGlobal") connection. Three delete methods go through SQLNative and
' remove links by row id, by phase, or by phase and job code together.
Imports System.Data.SqlClient
Imports System.Web
Public Class pref_phases_job_codes

    Private _ds_pref_phases_job_codes As DataSet
    Private _da_pref_phases_job_codes As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder
    ''' <summary>
    ''' This is the only nullable field. Null means ol_client_id was never assigned, and the column
    ''' is then skipped on write.
    ''' </summary>
    Private _ol_client_id As Integer?

    Public Sub New()

        fpSetVariableToNothing()

    End Sub
    Property pref_phase_job_code_id() As Guid
    Property pref_phase_id() As Guid
    Property pref_job_code_id() As Guid
    Property ol_client_id() As Integer
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As Integer)
            _ol_client_id = value
        End Set
    End Property


    ''' <summary>
    ''' The Guids are reset to their default value, which Insert and Update treat as unset.
    ''' </summary>
    Private Sub fpSetVariableToNothing()
        _pref_phase_job_code_id = Nothing
        _pref_phase_id = Nothing
        _pref_job_code_id = Nothing
        _ol_client_id = Nothing
    End Sub

    Public Function Insert_pref_phases_job_codes() As Boolean

        ' This zero-row query is used only to get the column schema for NewRow and for the
        ' builder's INSERT.
        _da_pref_phases_job_codes = New SqlDataAdapter("SELECT * FROM pref_phases_job_codes WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_pref_phases_job_codes = New DataSet
        _da_pref_phases_job_codes.Fill(_ds_pref_phases_job_codes)
        _cmdBuilder = New SqlCommandBuilder(_da_pref_phases_job_codes)

        Dim drw As DataRow = _ds_pref_phases_job_codes.Tables(0).NewRow
        drw.BeginEdit()
        ' Each Guid is copied only if it differs from the default. An unset pref_job_code_id
        ' therefore gets no value in the new row.
        If _pref_phase_job_code_id <> Nothing Then drw("pref_phase_job_code_id") = _pref_phase_job_code_id
        If _pref_phase_id <> Nothing Then drw("pref_phase_id") = _pref_phase_id
        If _pref_job_code_id <> Nothing Then drw("pref_job_code_id") = _pref_job_code_id
        If _ol_client_id.HasValue Then drw("ol_client_id") = _ol_client_id

        drw.EndEdit()
        _ds_pref_phases_job_codes.Tables(0).Rows.Add(drw)
        _da_pref_phases_job_codes.Update(_ds_pref_phases_job_codes)

        Return True

    End Function
    Public Function Update_pref_phases_job_codes(ByVal p_id As Guid) As Boolean

        _da_pref_phases_job_codes = New SqlDataAdapter("SELECT * FROM pref_phases_job_codes WHERE pref_phase_job_code_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_pref_phases_job_codes = New DataSet
        _da_pref_phases_job_codes.Fill(_ds_pref_phases_job_codes)
        _cmdBuilder = New SqlCommandBuilder(_da_pref_phases_job_codes)

        ' Returns False when no link has this id.
        If _ds_pref_phases_job_codes.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        Dim drw As DataRow = _ds_pref_phases_job_codes.Tables(0).Rows(0)
        drw.BeginEdit()
        If _pref_phase_job_code_id <> Nothing Then drw("pref_phase_job_code_id") = _pref_phase_job_code_id
        If _pref_phase_id <> Nothing Then drw("pref_phase_id") = _pref_phase_id
        If _pref_job_code_id <> Nothing Then drw("pref_job_code_id") = _pref_job_code_id
        If _ol_client_id.HasValue Then drw("ol_client_id") = _ol_client_id
        drw.EndEdit()
        _da_pref_phases_job_codes.Update(_ds_pref_phases_job_codes)

        Return True

    End Function
    Public Function Delete_pref_phases_job_codes(ByVal p_id As Guid) As Boolean

        Dim sSQL As String = "DELETE FROM pref_phases_job_codes WHERE pref_phase_job_code_id = '" & p_id.ToString & "';"

        Dim s As New SQLNative
        Return s.ExecuteSql(sSQL, False)

    End Function
    ''' <summary>
    ''' Removes every link of one phase, whatever its job code. For example, a phase tied to three
    ''' job codes loses all three rows.
    ''' </summary>
    Public Function Delete_pref_phases_job_codes_by_pref_phase_id(ByVal p_id As Guid) As Boolean

        Dim sSQL As String = "DELETE FROM pref_phases_job_codes WHERE pref_phase_id = '" & p_id.ToString & "';"

        Dim s As New SQLNative
        Return s.ExecuteSql(sSQL, False)

    End Function
    ''' <summary>
    ''' Narrower than the method above: both ids must match, so only the link between this phase and
    ''' this job code is removed.
    ''' </summary>
    Public Function Delete_pref_phase_job_code_By_PhaseID(ByVal phaseId As Guid, ByVal pJobCodeID As Guid) As Boolean
        Dim sSQL As String = "DELETE FROM pref_phases_job_codes WHERE pref_phase_id='" & phaseId.ToString & "' AND pref_job_code_id = '" & pJobCodeID.ToString & "';"
        Dim s As New SQLNative
        Return s.ExecuteSql(sSQL, False)
    End Function

End Class
