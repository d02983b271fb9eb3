' Maps one row of user_security_report, which links a report_id to a user_id with allowed and
' custom flags, onto fields and writes it to SQL Server. Insert and Update build their SQL through
' a SqlDataAdapter and SqlCommandBuilder on the session's cnGlobal connection and copy only
' assigned fields into the row. Update_by_security_report_id and the two deletes build statement
' text and run it through SQLNative.ExecuteSql. A caller sets properties on a new instance and
' then calls one of these methods.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Web
Public Class user_security_report

#Region "    Class Member Declarations    "

    Private _ds_user_security_report As DataSet
    Private _da_user_security_report As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    ''' <summary>
    ''' The key column is named users_security_report_id, with an extra "s", and the SQL strings
    ''' below use that same spelling.
    ''' </summary>
    Private _users_security_report_id As Guid
    Private _report_id As Guid
    Private _user_id As Guid
    ''' <summary>
    ''' A Nullable with no value marks an unset flag; the row writers skip it rather than storing 0.
    ''' </summary>
    Private _is_allowed As Nullable(Of Integer)
    Private _ol_client_id As Nullable(Of Integer)
    Private _is_custom As Nullable(Of Integer)

#End Region

#Region "    Constructors    "

    Public Sub New()
        fpSetVariableToNothing()
    End Sub

#End Region

#Region "    Public Properties    "

    Public Property users_security_report_id() As Guid
        Get
            Return Me._users_security_report_id
        End Get
        Set(ByVal value As Guid)
            Me._users_security_report_id = value
        End Set
    End Property

    Public Property report_id() As Guid
        Get
            Return Me._report_id
        End Get
        Set(ByVal value As Guid)
            Me._report_id = value
        End Set
    End Property

    Public Property user_id() As Guid
        Get
            Return Me._user_id
        End Get
        Set(ByVal value As Guid)
            Me._user_id = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the Nullable as an Integer, so this throws InvalidOperationException if is_allowed
    ''' was never assigned.
    ''' </summary>
    Public Property is_allowed() As Integer
        Get
            Return Me._is_allowed
        End Get
        Set(ByVal value As Integer)
            Me._is_allowed = value
        End Set
    End Property

    Public Property ol_client_id() As Integer
        Get
            Return Me._ol_client_id
        End Get
        Set(ByVal value As Integer)
            Me._ol_client_id = value
        End Set
    End Property

    Public Property is_custom() As Integer
        Get
            Return Me._is_custom
        End Get
        Set(ByVal value As Integer)
            Me._is_custom = value
        End Set
    End Property

#End Region

#Region "    Methods    "

    '-------------------------------------------------------------------
    'fpSetVariableToNothing()
    '-------------------------------------------------------------------
    Private Sub fpSetVariableToNothing()
        ' Restores the unset state: default Guids and empty Nullables.
        Me._users_security_report_id = Nothing
        Me._report_id = Nothing
        Me._user_id = Nothing
        Me._is_allowed = Nothing
        Me._ol_client_id = Nothing
        Me._is_custom = Nothing
    End Sub

    '-------------------------------------------------------------------
    'Insert
    '-------------------------------------------------------------------
    Public Function Insert() As Boolean
        ' The always-false filter returns schema without data, which is enough for NewRow and for
        ' the builder to derive an INSERT.
        _da_user_security_report = New SqlDataAdapter("SELECT * FROM user_security_report WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_user_security_report = New DataSet()
        _da_user_security_report.Fill(_ds_user_security_report)
        _cmdBuilder = New SqlCommandBuilder(_da_user_security_report)
        Dim dr_new As DataRow
        dr_new = _ds_user_security_report.Tables(0).NewRow
        dr_new.BeginEdit()
        ' Comparing with Nothing tests against the Guid's default value, so ids never assigned are
        ' not written and the database supplies the column value.
        If Me._users_security_report_id <> Nothing Then
            dr_new("users_security_report_id") = Me._users_security_report_id
        End If
        If Me._report_id <> Nothing Then
            dr_new("report_id") = Me._report_id
        End If
        If Me._user_id <> Nothing Then
            dr_new("user_id") = Me._user_id
        End If
        If Me._is_allowed IsNot Nothing Then
            dr_new("is_allowed") = Me._is_allowed
        End If
        If Me._ol_client_id IsNot Nothing Then
            dr_new("ol_client_id") = Me._ol_client_id
        End If
        If Me._is_custom IsNot Nothing Then
            dr_new("is_custom") = Me._is_custom
        End If
        dr_new.EndEdit()
        _ds_user_security_report.Tables(0).Rows.Add(dr_new)
        ' The new row is in the Added state, so the adapter issues a single INSERT; any failure
        ' surfaces as an exception, not as False.
        _da_user_security_report.Update(_ds_user_security_report)
        Return True
    End Function

    '-------------------------------------------------------------------
    'Update
    '-------------------------------------------------------------------
    Public Function Update(ByVal p_id As Guid) As Boolean
        ' Fetches the row whose users_security_report_id equals p_id; generating the UPDATE
        ' requires a key or unique column in this result.
        _da_user_security_report = New SqlDataAdapter("SELECT * FROM user_security_report WHERE users_security_report_id = '" & p_id.ToString() & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_user_security_report = New DataSet()
        _da_user_security_report.Fill(_ds_user_security_report)
        _cmdBuilder = New SqlCommandBuilder(_da_user_security_report)
        ' False means no row had that id, and the database is left as it was.
        If _ds_user_security_report.Tables(0).Rows.Count = 0 Then Return False
        Dim dr As DataRow = _ds_user_security_report.Tables(0).Rows(0)
        dr.BeginEdit()
        ' Only assigned fields overwrite loaded values; assigning users_security_report_id moves
        ' the row to a new key.
        If Me._users_security_report_id <> Nothing Then
            dr("users_security_report_id") = Me._users_security_report_id
        End If
        If Me._report_id <> Nothing Then
            dr("report_id") = Me._report_id
        End If
        If Me._user_id <> Nothing Then
            dr("user_id") = Me._user_id
        End If
        If Me._is_allowed IsNot Nothing Then
            dr("is_allowed") = Me._is_allowed
        End If
        If Me._ol_client_id IsNot Nothing Then
            dr("ol_client_id") = Me._ol_client_id
        End If
        If Me._is_custom IsNot Nothing Then
            dr("is_custom") = Me._is_custom
        End If
        dr.EndEdit()
        _da_user_security_report.Update(_ds_user_security_report)
        Return True
    End Function

    ''' <summary>
    ''' The argument order is the reverse of the privilege class: p_id is the report and p_grp_id is
    ''' the security group. It changes is_allowed and is_custom for that report on all rows whose
    ''' user belongs to the group. Both flags must be set, because they are written directly into
    ''' the SQL text.
    ''' </summary>
    Public Function Update_by_security_report_id(ByVal p_id As Guid, ByVal p_grp_id As Guid) As Integer
        Dim sql As String = ""
        sql = " update [user_security_report] SET"
        sql &= " is_allowed =" & Me._is_allowed
        sql &= " , is_custom =" & Me._is_custom
        sql &= " from [user_security_report] inner join user_table"
        sql &= " on [user_security_report].user_id = user_table.user_id"
        sql &= " where user_table.[security_group_id] = '" & p_grp_id.ToString() & "' AND report_id = '" & p_id.ToString() & "';"
        Dim cn As New SQLNative
        ' Passes back whatever ExecuteSql returns, unchanged.
        Return cn.ExecuteSql(sql, False)

    End Function

    '-------------------------------------------------------------------
    'Delete
    '-------------------------------------------------------------------
    Public Function Delete(ByVal p_id As Guid) As Boolean
        Dim sql As String = "DELETE FROM user_security_report WHERE users_security_report_id = '" & p_id.ToString() & "';"
        Dim cls As New SQLNative
        ' The delete counts as successful when ExecuteSql returns anything other than 0.
        Return cls.ExecuteSql(sql, False) <> 0
    End Function
    Public Function Delete_user_security_report_by_user_id(ByVal p_id As Guid) As Boolean
        ' Deletes all report rows for the user p_id, for example when every report right of that
        ' user is removed.
        Dim sql As String = "DELETE FROM user_security_report WHERE user_id = '" & p_id.ToString() & "';"
        Dim cls As New SQLNative
        Return cls.ExecuteSql(sql, False) <> 0
    End Function

#End Region

End Class
