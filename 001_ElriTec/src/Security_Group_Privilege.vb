' Represents one security_group_privilege row, which pairs a security group id with a privilege id
' and an is_allowed value, and saves it through the session's "cnGlobal" SqlConnection. Callers
' fill the properties first. Insert_security_group_privilege then adds a new row, and
' Update_security_group_privilege overwrites an existing one; each copies only the fields that
' have been given a value, and a SqlCommandBuilder generates the SQL. The two delete methods skip
' the adapter and run DELETE text through SQLNative, one matching the row's own id and one
' matching the group id.
Imports System.Data.SqlClient

Public Class security_group_privilege
    ''' <summary>
    ''' These three are rebuilt on each Insert or Update call and keep only that call's adapter,
    ''' data and builder.
    ''' </summary>
    Private _ds_security_group_privilege As DataSet
    Private _da_security_group_privilege As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    Private _security_group_privilege_id As Guid
    Private _security_group_id As Guid
    Private _security_privilege_id As Guid
    ''' <summary>
    ''' When is_allowed or ol_client_id has no value, the save methods leave that column alone.
    ''' Reading either property before it is set throws on the Integer? to Integer conversion.
    ''' </summary>
    Private _is_allowed As Integer?
    Private _ol_client_id As Integer?

    Public Property security_group_privilege_id() As Guid
        Get
            Return _security_group_privilege_id
        End Get
        Set(ByVal Value As Guid)
            _security_group_privilege_id = Value
        End Set
    End Property

    Public Property security_group_id() As Guid
        Get
            Return _security_group_id
        End Get
        Set(ByVal Value As Guid)
            _security_group_id = Value
        End Set
    End Property
    Public Property security_privilege_id() As Guid
        Get
            Return _security_privilege_id
        End Get
        Set(ByVal Value As Guid)
            _security_privilege_id = Value
        End Set
    End Property
    Public Property is_allowed() As Integer
        Get
            Return (_is_allowed)
        End Get
        Set(ByVal Value As Integer)
            _is_allowed = Value
        End Set
    End Property

    Public Property ol_client_id() As Integer
        Get
            Return (_ol_client_id)
        End Get
        Set(ByVal Value As Integer)
            _ol_client_id = Value
        End Set
    End Property

    Public Sub New()
        fpSetVariableToNothing()
    End Sub


    ''' <summary>
    ''' Clears every field to its unset state so that neither save method writes a column until a
    ''' property is assigned.
    ''' </summary>
    Private Sub fpSetVariableToNothing()
        _security_group_privilege_id = Nothing
        _security_group_id = Nothing
        _security_privilege_id = Nothing
        _is_allowed = Nothing
        _ol_client_id = Nothing
    End Sub


    Public Function Insert_security_group_privilege() As Boolean
        ' The no-row query loads only the column layout, which NewRow and the SqlCommandBuilder
        ' both need.
        _da_security_group_privilege = New SqlDataAdapter("SELECT * FROM security_group_privilege WHERE 1=2;", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_security_group_privilege = New DataSet
        _da_security_group_privilege.Fill(_ds_security_group_privilege)

        ' The builder is attached to the adapter here, and the Update call below depends on it to
        ' produce the INSERT.
        _cmdBuilder = New SqlCommandBuilder(_da_security_group_privilege)

        Dim drNew As DataRow = _ds_security_group_privilege.Tables(0).NewRow

        drNew.BeginEdit()

        ' Guid.Empty counts as unset. A link whose ids are left empty is added without those
        ' columns assigned.
        If _security_group_privilege_id <> Nothing Then
            drNew("security_group_privilege_id") = _security_group_privilege_id
        End If

        If _security_group_id <> Nothing Then
            drNew("security_group_id") = _security_group_id
        End If

        If _security_privilege_id <> Nothing Then
            drNew("security_privilege_id") = _security_privilege_id
        End If

        ' An is_allowed value of 0 still counts as set and is written. Only a value that was never
        ' assigned is skipped.
        If _is_allowed.HasValue Then
            drNew("is_allowed") = _is_allowed
        End If
        If _ol_client_id.HasValue Then
            drNew("ol_client_id") = _ol_client_id
        End If

        drNew.EndEdit()
        _ds_security_group_privilege.Tables(0).Rows.Add(drNew)

        ' Writes the one added row. Failures come back as exceptions rather than as a False
        ' result.
        _da_security_group_privilege.Update(_ds_security_group_privilege)

        Return True
    End Function

    Public Function Update_security_group_privilege(ByVal p_id As Guid) As Boolean

        ' Fetches just the row with id p_id, and this SELECT is what the builder uses to build the
        ' UPDATE.
        _da_security_group_privilege = New SqlDataAdapter("SELECT * FROM security_group_privilege WHERE security_group_privilege_id = '" & p_id.ToString & "';", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_security_group_privilege = New DataSet
        _da_security_group_privilege.Fill(_ds_security_group_privilege)

        _cmdBuilder = New SqlCommandBuilder(_da_security_group_privilege)

        ' Returns False when no row has that id, before anything is edited.
        If _ds_security_group_privilege.Tables(0).Rows.Count = 0 Then Return False

        Dim drNew As DataRow = _ds_security_group_privilege.Tables(0).Rows(0)

        drNew.BeginEdit()

        ' Unset fields keep their stored values. A different id set here replaces the row's own
        ' key.
        If _security_group_privilege_id <> Nothing Then
            drNew("security_group_privilege_id") = _security_group_privilege_id
        End If

        If _security_group_id <> Nothing Then
            drNew("security_group_id") = _security_group_id
        End If

        If _security_privilege_id <> Nothing Then
            drNew("security_privilege_id") = _security_privilege_id
        End If

        If _is_allowed.HasValue Then
            drNew("is_allowed") = _is_allowed
        End If
        If _ol_client_id.HasValue Then
            drNew("ol_client_id") = _ol_client_id
        End If

        drNew.EndEdit()


        _da_security_group_privilege.Update(_ds_security_group_privilege)

        Return True

    End Function

    Public Function Delete_security_group_privilege(ByVal p_id As Guid) As Boolean

        Dim l_sql As String = "DELETE FROM security_group_privilege WHERE security_group_privilege_id = '" & p_id.ToString & "';"
        Dim cnnNative As New SQLNative
        ' True when ExecuteSql returns a nonzero value, False when it returns 0.
        Return cnnNative.ExecuteSql(l_sql, False) <> 0
    End Function
    Public Function Delete_security_group_privilege_by_group_id(ByVal p_id As Guid) As Boolean

        ' Matches on security_group_id rather than the row id, so one statement removes every
        ' privilege row of that group.
        Dim l_sql As String = "DELETE FROM security_group_privilege WHERE security_group_id = '" & p_id.ToString & "';"
        Dim cnnNative As New SQLNative
        Return cnnNative.ExecuteSql(l_sql, False) <> 0
    End Function
End Class
