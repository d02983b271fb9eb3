' Maps one row of the user_security_privilege table onto private fields and writes it back in two
' ways. Insert and the single-row update fill a DataSet through a SqlDataAdapter on the session's
' cnGlobal connection. A SqlCommandBuilder generates their write command, and only the fields that
' were set are copied into the row. The group-wide update and both deletes build SQL text instead
' and pass it to SQLNative.ExecuteSql. Callers assign properties first and then call one write
' method, and the fields are the only state those calls share.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Web

Public Class user_security_privilege
#Region "    Class Member Declarations    "

    ''' <summary>
    ''' Each Insert or Update call recreates the adapter, DataSet and command builder, and they are
    ''' kept only until the next such call.
    ''' </summary>
    Private _ds_user_security_privilege As DataSet
    Private _da_user_security_privilege As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    Private _user_security_privilege_id As Guid
    Private _security_privilege_id As Guid
    ''' <summary>
    ''' Nullable lets "not set" be told apart from 0; the write methods skip any field still without
    ''' a value.
    ''' </summary>
    Private _is_allowed As Nullable(Of Integer)
    Private _user_id As Guid
    Private _ol_client_id As Nullable(Of Integer)
    Private _is_custom As Nullable(Of Integer)

#End Region

#Region "    Constructors    "

    Public Sub New()
        fpSetVariableToNothing()
    End Sub

#End Region

#Region "    Public Properties    "

    Public Property user_security_privilege_id() As Guid
        Get
            Return Me._user_security_privilege_id
        End Get
        Set(ByVal value As Guid)
            Me._user_security_privilege_id = value
        End Set
    End Property

    Public Property security_privilege_id() As Guid
        Get
            Return Me._security_privilege_id
        End Get
        Set(ByVal value As Guid)
            Me._security_privilege_id = value
        End Set
    End Property

    ''' <summary>
    ''' The Integer property converts from the Nullable field, so reading it before a value is
    ''' assigned throws InvalidOperationException; the same holds for ol_client_id and is_custom.
    ''' </summary>
    Public Property is_allowed() As Integer
        Get
            Return Me._is_allowed
        End Get
        Set(ByVal value As Integer)
            Me._is_allowed = value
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
        ' Assigning Nothing gives each Guid its default value and each Nullable no value, which is
        ' the unset state the write methods test for.
        Me._user_security_privilege_id = Nothing
        Me._security_privilege_id = Nothing
        Me._is_allowed = Nothing
        Me._user_id = Nothing
        Me._ol_client_id = Nothing
        Me._is_custom = Nothing
    End Sub

    '-------------------------------------------------------------------
    'Insert_user_security_privilege
    '-------------------------------------------------------------------
    Public Function Insert_user_security_privilege() As Boolean
        ' WHERE 1=2 matches no rows, so Fill yields an empty table that carries only the column
        ' schema NewRow and the builder need; the session value cnGlobal must be a SqlConnection.
        _da_user_security_privilege = New SqlDataAdapter("SELECT * FROM user_security_privilege WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_user_security_privilege = New DataSet()
        _da_user_security_privilege.Fill(_ds_user_security_privilege)
        _cmdBuilder = New SqlCommandBuilder(_da_user_security_privilege)
        Dim dr_new As DataRow
        dr_new = _ds_user_security_privilege.Tables(0).NewRow
        dr_new.BeginEdit()
        ' A Guid compared with Nothing is compared with its default value, so an unset id is left
        ' out and the column keeps its database default.
        If Me._user_security_privilege_id <> Nothing Then
            dr_new("user_security_privilege_id") = Me._user_security_privilege_id
        End If
        If Me._security_privilege_id <> Nothing Then
            dr_new("security_privilege_id") = Me._security_privilege_id
        End If
        If Me._is_allowed IsNot Nothing Then
            dr_new("is_allowed") = Me._is_allowed
        End If
        If Me._user_id <> Nothing Then
            dr_new("user_id") = Me._user_id
        End If
        If Me._ol_client_id IsNot Nothing Then
            dr_new("ol_client_id") = Me._ol_client_id
        End If
        If Me._is_custom IsNot Nothing Then
            dr_new("is_custom") = Me._is_custom
        End If
        dr_new.EndEdit()
        _ds_user_security_privilege.Tables(0).Rows.Add(dr_new)
        ' Update sends the Added row as one INSERT; True is returned whenever no exception
        ' escapes.
        _da_user_security_privilege.Update(_ds_user_security_privilege)
        Return True
    End Function

    '-------------------------------------------------------------------
    'Update_user_security_privilege
    '-------------------------------------------------------------------
    Public Function Update_user_security_privilege(ByVal p_id As Guid) As Boolean
        ' Loads only the row keyed by p_id, and the builder can generate an UPDATE only if this
        ' SELECT returns a primary key or unique column.
        _da_user_security_privilege = New SqlDataAdapter("SELECT * FROM user_security_privilege WHERE user_security_privilege_id = '" & p_id.ToString() & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_user_security_privilege = New DataSet()
        _da_user_security_privilege.Fill(_ds_user_security_privilege)
        _cmdBuilder = New SqlCommandBuilder(_da_user_security_privilege)
        ' With no matching row there is nothing to change, so False is returned and nothing is
        ' written.
        If _ds_user_security_privilege.Tables(0).Rows.Count = 0 Then Return False
        Dim dr As DataRow = _ds_user_security_privilege.Tables(0).Rows(0)
        dr.BeginEdit()
        ' Unset fields leave the stored values alone; setting only is_allowed = 0 changes that one
        ' column.
        If Me._user_security_privilege_id <> Nothing Then
            dr("user_security_privilege_id") = Me._user_security_privilege_id
        End If
        If Me._security_privilege_id <> Nothing Then
            dr("security_privilege_id") = Me._security_privilege_id
        End If
        If Me._is_allowed IsNot Nothing Then
            dr("is_allowed") = Me._is_allowed
        End If
        If Me._user_id <> Nothing Then
            dr("user_id") = Me._user_id
        End If
        If Me._ol_client_id IsNot Nothing Then
            dr("ol_client_id") = Me._ol_client_id
        End If
        If Me._is_custom IsNot Nothing Then
            dr("is_custom") = Me._is_custom
        End If
        dr.EndEdit()
        _da_user_security_privilege.Update(_ds_user_security_privilege)
        Return True
    End Function

    ''' <summary>
    ''' Sets is_allowed and is_custom on every row for privilege p_id whose user is in security
    ''' group p_grp_id, by joining user_table. Set both fields first, because their values are
    ''' placed into the statement text; for example, 1 and 0 give "is_allowed =1 , is_custom =0".
    ''' </summary>
    Public Function Update_user_security_privilege_by_security_privilege_id(ByVal p_grp_id As Guid, ByVal p_id As Guid) As Integer
        Dim sql As String = ""
        sql = " update [user_security_privilege] SET"
        sql &= " is_allowed =" & Me._is_allowed
        sql &= " , is_custom =" & Me._is_custom
        sql &= " from [user_security_privilege] inner join user_table"
        sql &= " on [user_security_privilege].user_id = user_table.user_id"
        sql &= " where user_table.[security_group_id] = '" & p_grp_id.ToString() & "' AND security_privilege_id= '" & p_id.ToString() & "';"
        Dim cn As New SQLNative
        ' The ExecuteSql result is returned unchanged as the Integer.
        Return cn.ExecuteSql(sql, False)

    End Function
    '-------------------------------------------------------------------
    'Delete_user_security_privilege
    '-------------------------------------------------------------------
    Public Function Delete_user_security_privilege(ByVal p_id As Guid) As Boolean
        Dim sql As String = "DELETE FROM user_security_privilege WHERE user_security_privilege_id = '" & p_id.ToString() & "';"
        Dim cls As New SQLNative
        ' True when ExecuteSql returns a nonzero value for the delete of the row keyed by p_id.
        Return cls.ExecuteSql(sql, False) <> 0
    End Function
    Public Function Delete_user_security_privilege_by_user_id(ByVal p_id As Guid) As Boolean
        ' Removes every privilege row for one user, using the same nonzero test.
        Dim sql As String = "DELETE FROM user_security_privilege WHERE user_id = '" & p_id.ToString() & "';"
        Dim cls As New SQLNative
        Return cls.ExecuteSql(sql, False) <> 0
    End Function
#End Region
End Class
