' Reads and writes pref_project_team_member rows, each tying a user and a role to a project team
' with a billing rate and flags. Insert and Update load either the schema or the target row
' through a SqlDataAdapter on Session("cnGlobal"). They copy in just the properties that were
' assigned and let a SqlCommandBuilder produce the SQL. Deletion goes through SQLNative and
' targets either one member by id or several members of a team, as chosen by pEmployeeType.
Imports System.Data.SqlClient
Imports System.Web
Public Class pref_project_team_member

    Private _ds_pref_project_team_member As DataSet
    Private _da_pref_project_team_member As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder
    ''' <summary>
    ''' The Double? and Integer? fields record whether a value was assigned. Setting billing_rate =
    ''' 0.0 writes 0, while an unassigned rate is not written at all.
    ''' </summary>
    Private _billing_rate As Double?
    Private _flag_active As Integer?
    Private _flag_approve_slips As Integer?
    Private _ol_client_id As Integer?
    Private _shuffle As Integer?
    Private _sort_order As Integer?

    Public Sub New()

        fpSetVariableToNothing()

    End Sub
    Property pref_project_team_member_id() As Guid
    Property pref_project_team_id() As Guid
    Property user_id() As Guid
    Property role_id() As Guid

    Property billing_rate() As Double
        Get
            Return _billing_rate
        End Get
        Set(ByVal value As Double)
            _billing_rate = value
        End Set
    End Property
    Property flag_active() As Integer
        Get
            Return _flag_active
        End Get
        Set(ByVal value As Integer)
            _flag_active = value
        End Set
    End Property
    Property flag_approve_slips() As Integer
        Get
            Return _flag_approve_slips
        End Get
        Set(ByVal value As Integer)
            _flag_approve_slips = value
        End Set
    End Property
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

    ''' <summary>
    ''' Puts all ten backing fields into their unset state, so a fresh object writes no column until
    ''' a property is assigned.
    ''' </summary>
    Private Sub fpSetVariableToNothing()
        _pref_project_team_member_id = Nothing
        _pref_project_team_id = Nothing
        _user_id = Nothing
        _role_id = Nothing
        _billing_rate = Nothing
        _flag_active = Nothing
        _flag_approve_slips = Nothing
        _ol_client_id = Nothing
        _shuffle = Nothing
        _sort_order = Nothing
    End Sub

    Public Function Insert_pref_project_team_member() As Boolean

        ' 1=2 selects nothing, but Fill still creates the table with its columns, so NewRow and
        ' the builder's INSERT have the schema.
        _da_pref_project_team_member = New SqlDataAdapter("SELECT * FROM pref_project_team_member WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_pref_project_team_member = New DataSet
        _da_pref_project_team_member.Fill(_ds_pref_project_team_member)
        _cmdBuilder = New SqlCommandBuilder(_da_pref_project_team_member)

        Dim drw As DataRow = _ds_pref_project_team_member.Tables(0).NewRow
        drw.BeginEdit()
        ' The Guid ids are copied only when they differ from the default Guid value.
        If _pref_project_team_member_id <> Nothing Then drw("pref_project_team_member_id") = _pref_project_team_member_id
        If _pref_project_team_id <> Nothing Then drw("pref_project_team_id") = _pref_project_team_id
        If _user_id <> Nothing Then drw("user_id") = _user_id
        If _role_id <> Nothing Then drw("role_id") = _role_id
        If _billing_rate.HasValue Then drw("billing_rate") = _billing_rate
        If _flag_active.HasValue Then drw("flag_active") = _flag_active
        If _flag_approve_slips.HasValue Then drw("flag_approve_slips") = _flag_approve_slips
        If _ol_client_id.HasValue Then drw("ol_client_id") = _ol_client_id
        If _shuffle.HasValue Then drw("shuffle") = _shuffle
        If _sort_order.HasValue Then drw("sort_order") = _sort_order

        drw.EndEdit()
        _ds_pref_project_team_member.Tables(0).Rows.Add(drw)
        _da_pref_project_team_member.Update(_ds_pref_project_team_member)

        Return True

    End Function
    Public Function Update_pref_project_team_member(ByVal p_id As Guid) As Boolean

        ' Loads the row whose id text matches p_id; the builder then derives the UPDATE from this
        ' SELECT.
        _da_pref_project_team_member = New SqlDataAdapter("SELECT * FROM pref_project_team_member WHERE pref_project_team_member_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_pref_project_team_member = New DataSet
        _da_pref_project_team_member.Fill(_ds_pref_project_team_member)
        _cmdBuilder = New SqlCommandBuilder(_da_pref_project_team_member)

        ' Returns False when p_id matches no row.
        If _ds_pref_project_team_member.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        ' This is a partial update: only assigned properties overwrite columns. Setting just
        ' flag_active, for example, leaves billing_rate and role_id as stored.
        Dim drw As DataRow = _ds_pref_project_team_member.Tables(0).Rows(0)
        drw.BeginEdit()
        If _pref_project_team_member_id <> Nothing Then drw("pref_project_team_member_id") = _pref_project_team_member_id
        If _pref_project_team_id <> Nothing Then drw("pref_project_team_id") = _pref_project_team_id
        If _user_id <> Nothing Then drw("user_id") = _user_id
        If _role_id <> Nothing Then drw("role_id") = _role_id
        If _billing_rate.HasValue Then drw("billing_rate") = _billing_rate
        If _flag_active.HasValue Then drw("flag_active") = _flag_active
        If _flag_approve_slips.HasValue Then drw("flag_approve_slips") = _flag_approve_slips
        If _ol_client_id.HasValue Then drw("ol_client_id") = _ol_client_id
        If _shuffle.HasValue Then drw("shuffle") = _shuffle
        If _sort_order.HasValue Then drw("sort_order") = _sort_order

        drw.EndEdit()
        _da_pref_project_team_member.Update(_ds_pref_project_team_member)

        Return True

    End Function
    ''' <summary>
    ''' pEmployeeType picks the scope. "" deletes the single row with id p_id, while "InActive",
    ''' "Terminated" and "All" ignore p_id and delete within team pTeamId instead. Any other value
    ''' leaves sTeamMemSql unassigned when it reaches ExecuteSql.
    ''' </summary>
    Public Function Delete_pref_project_team_member(ByVal p_id As Guid, Optional ByVal pEmployeeType As String = "", Optional ByVal pTeamId As String = "") As Boolean
        Dim sTeamMemSql As String
        ' Doubling single quotes keeps any quote inside pTeamId within the quoted literal of the
        ' team filter.
        Dim sTeamId As String = Replace(pTeamId, "'", "''")
        If pEmployeeType = "" Then
            sTeamMemSql = "DELETE FROM pref_project_team_member WHERE pref_project_team_member_id = '" & p_id.ToString & "';"
        ElseIf pEmployeeType = "InActive" Then
            ' Matches every user whose status is anything but 'Active', so a 'Terminated' user is
            ' removed here as well as under "Terminated". A user whose status is NULL matches
            ' neither, because NULL <> 'Active' does not evaluate to true.
            sTeamMemSql = "DELETE FROM pref_project_team_member WHERE  pref_project_team_id='" & sTeamId & "' AND user_id in(SELECT user_id from user_table where status <>'Active');"
        ElseIf pEmployeeType = "Terminated" Then
            sTeamMemSql = "DELETE FROM pref_project_team_member WHERE  pref_project_team_id='" & sTeamId & "' AND user_id in(SELECT user_id from user_table where status ='Terminated');"
        ElseIf pEmployeeType = "All" Then
            ' Empties the whole team, regardless of user status.
            sTeamMemSql = "DELETE FROM pref_project_team_member WHERE  pref_project_team_id='" & sTeamId & "';"
        End If

        Dim s As New SQLNative
        ' The result is whatever ExecuteSql reports for the chosen statement.
        Return s.ExecuteSql(sTeamMemSql, False)

    End Function

End Class
