' Writes pref_phases rows through a SqlDataAdapter bound to the connection in Session("cnGlobal"),
' and deletes them through SQLNative. Properties are set first. Insert_pref_phases and
' Update_pref_phases then copy only the fields that carry a value into a DataRow, and a
' SqlCommandBuilder turns the row's state into an INSERT or UPDATE. Guid properties count as set
' when they differ from their default value; the Integer flags and counters count as set when
' their nullable backing field has a value. The object keeps no open connection state between
' calls: each call builds a fresh adapter and DataSet.
Imports System.Data.SqlClient
Imports System.Web
Public Class pref_phases

    Private _ds_pref_phases As DataSet
    Private _da_pref_phases As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder
    ''' <summary>
    ''' These are Integer? even though the public properties are Integer, so that "set to 0" and
    ''' "not set" differ. Setting active_flag = 0 writes 0, while leaving it untouched writes
    ''' nothing.
    ''' </summary>
    Private _hourly_flag As Integer?
    Private _active_flag As Integer?
    Private _add_flag As Integer?
    Private _ol_client_id As Integer?
    Private _shuffle As Integer?
    Private _sort_order As Integer?
    Private _allocated As Integer?

    Public Sub New()

        fpSetVariableToNothing()

    End Sub
    Property pref_phase_id() As Guid
    Property hourly_flag() As Integer
        Get
            Return _hourly_flag
        End Get
        Set(ByVal value As Integer)
            _hourly_flag = value
        End Set
    End Property
    Property active_flag() As Integer
        Get
            Return _active_flag
        End Get
        Set(ByVal value As Integer)
            _active_flag = value
        End Set
    End Property
    Property add_flag() As Integer
        Get
            Return _add_flag
        End Get
        Set(ByVal value As Integer)
            _add_flag = value
        End Set
    End Property
    Property description() As String
    Property pref_project_types_id() As Guid
    Property ol_client_id() As Integer
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As Integer)
            _ol_client_id = value
        End Set
    End Property
    Property shuffle() As Integer
        Get
            Return _shuffle
        End Get
        Set(ByVal value As Integer)
            _shuffle = value
        End Set
    End Property
    Property sort_order() As Integer
        Get
            Return _sort_order
        End Get
        Set(ByVal value As Integer)
            _sort_order = value
        End Set
    End Property
    Property allocated() As Integer
        Get
            Return _allocated
        End Get
        Set(ByVal value As Integer)
            _allocated = value
        End Set
    End Property
    Property parent_id() As Guid

    ''' <summary>
    ''' Resets all eleven backing fields, including those behind the auto-implemented Guid and
    ''' String properties. The Guids become their default value, which the writers treat as unset.
    ''' </summary>
    Private Sub fpSetVariableToNothing()
        _pref_phase_id = Nothing
        _hourly_flag = Nothing
        _active_flag = Nothing
        _add_flag = Nothing
        _description = Nothing
        _pref_project_types_id = Nothing
        _ol_client_id = Nothing
        _shuffle = Nothing
        _sort_order = Nothing
        _allocated = Nothing
        _parent_id = Nothing
    End Sub

    Public Function Insert_pref_phases() As Boolean

        ' The always-false filter returns an empty result whose schema gives NewRow every
        ' pref_phases column.
        _da_pref_phases = New SqlDataAdapter("SELECT * FROM pref_phases WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_pref_phases = New DataSet
        _da_pref_phases.Fill(_ds_pref_phases)
        ' Registering the builder on the adapter supplies the INSERT that Update needs for the
        ' added row.
        _cmdBuilder = New SqlCommandBuilder(_da_pref_phases)

        Dim drw As DataRow = _ds_pref_phases.Tables(0).NewRow
        drw.BeginEdit()
        If _pref_phase_id <> Nothing Then drw("pref_phase_id") = _pref_phase_id
        If _hourly_flag.HasValue Then drw("hourly_flag") = _hourly_flag
        If _active_flag.HasValue Then drw("active_flag") = _active_flag
        If _add_flag.HasValue Then drw("add_flag") = _add_flag
        If _description IsNot Nothing Then drw("description") = _description
        ' Like pref_phase_id, pref_project_types_id and parent_id are copied only when they differ
        ' from the default Guid. A phase inserted with no parent therefore leaves parent_id
        ' unassigned in the new row.
        If _pref_project_types_id <> Nothing Then drw("pref_project_types_id") = _pref_project_types_id
        If _ol_client_id.HasValue Then drw("ol_client_id") = _ol_client_id
        If _shuffle.HasValue Then drw("shuffle") = _shuffle
        If _sort_order.HasValue Then drw("sort_order") = _sort_order
        If _allocated.HasValue Then drw("allocated") = _allocated
        If _parent_id <> Nothing Then drw("parent_id") = _parent_id
        drw.EndEdit()
        _ds_pref_phases.Tables(0).Rows.Add(drw)
        _da_pref_phases.Update(_ds_pref_phases)

        Return True

    End Function
    Public Function Update_pref_phases(ByVal p_id As Guid) As Boolean

        ' p_id.ToString gives the hyphenated Guid text, which is quoted and compared with
        ' pref_phase_id to load the matching row.
        _da_pref_phases = New SqlDataAdapter("SELECT * FROM pref_phases WHERE pref_phase_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_pref_phases = New DataSet
        _da_pref_phases.Fill(_ds_pref_phases)
        _cmdBuilder = New SqlCommandBuilder(_da_pref_phases)

        ' An id with no row returns False without sending anything further to the database.
        If _ds_pref_phases.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        ' Only the first loaded row is edited, and properties left unset keep their stored values.
        ' If no property was set at all, the row stays unchanged and Update sends no command.
        Dim drw As DataRow = _ds_pref_phases.Tables(0).Rows(0)
        drw.BeginEdit()
        If _pref_phase_id <> Nothing Then drw("pref_phase_id") = _pref_phase_id
        If _hourly_flag.HasValue Then drw("hourly_flag") = _hourly_flag
        If _active_flag.HasValue Then drw("active_flag") = _active_flag
        If _add_flag.HasValue Then drw("add_flag") = _add_flag
        If _description IsNot Nothing Then drw("description") = _description
        If _pref_project_types_id <> Nothing Then drw("pref_project_types_id") = _pref_project_types_id
        If _ol_client_id.HasValue Then drw("ol_client_id") = _ol_client_id
        If _shuffle.HasValue Then drw("shuffle") = _shuffle
        If _sort_order.HasValue Then drw("sort_order") = _sort_order
        If _allocated.HasValue Then drw("allocated") = _allocated
        If _parent_id <> Nothing Then drw("parent_id") = _parent_id
        drw.EndEdit()
        _da_pref_phases.Update(_ds_pref_phases)

        Return True

    End Function
    ''' <summary>
    ''' Deletes by pref_phase_id and returns SQLNative.ExecuteSql's result. Rows in
    ''' pref_phases_job_codes that refer to this phase are not touched here.
    ''' </summary>
    Public Function Delete_pref_phases(ByVal p_id As Guid) As Boolean

        Dim sSQL As String = "DELETE FROM pref_phases WHERE pref_phase_id = '" & p_id.ToString & "';"

        Dim s As New SQLNative
        Return s.ExecuteSql(sSQL, False)

    End Function

End Class
