Imports System.Web
Imports System.Data.SqlClient

''' <summary>
''' One project_member row (a user on a project's team). Insert and Update write only the
''' properties that are set (Guid.Empty and Nothing are skipped; an empty string is written),
''' through a DataSet on Session("cnGlobal").
''' </summary>
Public Class Project_member

    Public Property project_member_id As Guid
    Public Property project_id As Guid
    Public Property user_id As Guid
    Public Property role_id As Guid
    Public Property project_team_id As Guid
    Public Property created_by_id As Guid
    Public Property modified_by_id As Guid
    Public Property create_date As Date?
    Public Property modify_date As Date?
    Public Property ol_client_id As Integer?
    Public Property bill_rate As Double?
    Public Property flag_active As Object
    Public Property flag_approve_slips As Object
    Public Property flag_use_for_proposal As Integer?
    Public Property sort_order As Integer?
    Public Property shuffle As Integer?
    Public Property member_role As String
    Public Property user_bio As String
    Public Property user_photo As String

    Private _ds_project_member As DataSet
    Private _da_project_member As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    Public Function Insert_project_member() As Boolean
        _da_project_member = New SqlDataAdapter("SELECT * FROM project_member WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_project_member = New DataSet
        _da_project_member.Fill(_ds_project_member)
        _cmdBuilder = New SqlCommandBuilder(_da_project_member)
        Dim dr_new As DataRow = _ds_project_member.Tables(0).NewRow
        lp_SetColumns(dr_new)
        _ds_project_member.Tables(0).Rows.Add(dr_new)
        _da_project_member.Update(_ds_project_member)
        Return True
    End Function

    ''' <summary>False when no row has the id p_id.</summary>
    Public Function Update_project_member(ByVal p_id As Guid) As Boolean
        Dim cmdSelect As New SqlCommand("SELECT * FROM project_member WHERE project_member_id = @project_member_id;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        cmdSelect.Parameters.AddWithValue("@project_member_id", p_id)
        _da_project_member = New SqlDataAdapter(cmdSelect)
        _ds_project_member = New DataSet
        _da_project_member.Fill(_ds_project_member)
        _cmdBuilder = New SqlCommandBuilder(_da_project_member)
        If _ds_project_member.Tables(0).Rows.Count = 0 Then Return False
        lp_SetColumns(_ds_project_member.Tables(0).Rows(0))
        _da_project_member.Update(_ds_project_member)
        Return True
    End Function

    Private Sub lp_SetColumns(ByVal dr As DataRow)
        dr.BeginEdit()
        If project_member_id <> Guid.Empty Then dr("project_member_id") = project_member_id
        If project_id <> Guid.Empty Then dr("project_id") = project_id
        If user_id <> Guid.Empty Then dr("user_id") = user_id
        If role_id <> Guid.Empty Then dr("role_id") = role_id
        If project_team_id <> Guid.Empty Then dr("project_team_id") = project_team_id
        If created_by_id <> Guid.Empty Then dr("created_by_id") = created_by_id
        If modified_by_id <> Guid.Empty Then dr("modified_by_id") = modified_by_id
        If create_date.HasValue Then dr("create_date") = create_date.Value
        If modify_date.HasValue Then dr("modify_date") = modify_date.Value
        If ol_client_id.HasValue Then dr("ol_client_id") = ol_client_id.Value
        If bill_rate.HasValue Then dr("bill_rate") = bill_rate.Value
        If flag_active IsNot Nothing Then dr("flag_active") = flag_active
        If flag_approve_slips IsNot Nothing Then dr("flag_approve_slips") = flag_approve_slips
        If flag_use_for_proposal.HasValue Then dr("flag_use_for_proposal") = flag_use_for_proposal.Value
        If sort_order.HasValue Then dr("sort_order") = sort_order.Value
        If shuffle.HasValue Then dr("shuffle") = shuffle.Value
        If member_role IsNot Nothing Then dr("member_role") = member_role
        If user_bio IsNot Nothing Then dr("user_bio") = user_bio
        If user_photo IsNot Nothing Then dr("user_photo") = user_photo
        dr.EndEdit()
    End Sub

    Public Function Delete_project_member(ByVal p_id As Guid) As Boolean
        Dim nativeSql As New SQLNative
        nativeSql.AddParameter("@project_member_id", SqlDbType.UniqueIdentifier, p_id)
        Return nativeSql.ExecuteSql("DELETE FROM project_member WHERE project_member_id = @project_member_id;", False) <> 0
    End Function

    ''' <summary>
    ''' The user's membership of the project: bill_rate, member_role and role_id, in that column
    ''' order (callers read them by position).
    ''' </summary>
    Public Shared Function gf_GetMemberDetail(ByVal pUserId As Guid, ByVal pProjectId As Guid) As DataTable
        Dim nativeSql As New SQLNative
        nativeSql.AddParameter("@user_id", SqlDbType.UniqueIdentifier, pUserId)
        nativeSql.AddParameter("@project_id", SqlDbType.UniqueIdentifier, pProjectId)
        Return nativeSql.ExecuteSqlDatatable("SELECT bill_rate, member_role, role_id FROM project_member WHERE user_id = @user_id AND project_id = @project_id;")
    End Function

End Class
