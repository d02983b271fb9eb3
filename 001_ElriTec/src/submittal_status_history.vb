' Maps one row of submittal_status_history, which ties a submittal to a status, a date and a user.
' It writes the row back with the adapter steps used for submittal: a Fill from the session
' connection "cnGlobal", an edit of one DataRow, and a SqlCommandBuilder that supplies the INSERT
' or UPDATE. Insert adds a row, and update changes a row found by its own history key. The two
' deletes differ in reach: one clears every history row of a submittal, and the other removes a
' single row only when its is_system column is 0.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Public Class submittal_status_history
    Private _submittal_status_history_id As Guid
    Private _submittal_id As Guid
    Private _ol_client_id As Nullable(Of Short)
    Private _status_date As Nullable(Of DateTime)
    Private _user_id As Guid
    Private _status_id As Guid
    ''' <summary>
    ''' Both hold Short values. Delete_submittal_status_history_Byissystem tests is_system against
    ''' 0, and insert and update do not write either field while it has no value.
    ''' </summary>
    Private _is_system As Nullable(Of Short)
    Private _temp_internal As Nullable(Of Short)
    Private _ds_submittal_status_history As DataSet
    Private _da_submittal_status_history As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder


    Public Property submittal_status_history_id() As Guid
        Get
            Return Me._submittal_status_history_id
        End Get
        Set(ByVal Value As Guid)
            Me._submittal_status_history_id = Value
        End Set
    End Property
    Public Property submittal_id() As Guid
        Get
            Return Me._submittal_id
        End Get
        Set(ByVal Value As Guid)
            Me._submittal_id = Value
        End Set
    End Property
    Public Property ol_client_id() As Nullable(Of Short)
        Get
            Return Me._ol_client_id
        End Get
        Set(ByVal Value As Nullable(Of Short))
            Me._ol_client_id = Value
        End Set
    End Property
    Public Property status_date() As Nullable(Of DateTime)
        Get
            Return Me._status_date
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            Me._status_date = value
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
    Public Property status_id() As Guid
        Get
            Return Me._status_id
        End Get
        Set(ByVal value As Guid)
            Me._status_id = value
        End Set
    End Property
    Public Property is_system() As Nullable(Of Short)
        Get
            Return Me._is_system
        End Get
        Set(ByVal value As Nullable(Of Short))
            Me._is_system = value
        End Set
    End Property
    Public Property temp_internal() As Nullable(Of Short)
        Get
            Return Me._temp_internal
        End Get
        Set(ByVal value As Nullable(Of Short))
            Me._temp_internal = value
        End Set
    End Property


    ''' <summary>
    ''' Adds one history row from the set properties. Neither status_date nor the row key is filled
    ''' in here, so a caller that wants them stored must set them first. Returns True once Update
    ''' returns.
    ''' </summary>
    Public Function Insert_submittal_status_history() As Boolean

        ' The WHERE 1=2 Fill brings back only the column layout, which NewRow and the builder's
        ' INSERT both depend on.
        _da_submittal_status_history = New SqlDataAdapter("SELECT * FROM submittal_status_history WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_submittal_status_history = New DataSet
        _da_submittal_status_history.Fill(_ds_submittal_status_history)
        _cmdBuilder = New SqlCommandBuilder(_da_submittal_status_history)

        Dim dr As DataRow
        dr = _ds_submittal_status_history.Tables(0).NewRow()
        dr.BeginEdit()
        If Me.submittal_status_history_id <> Nothing Then dr("submittal_status_history_id") = Me.submittal_status_history_id
        If Me.submittal_id <> Nothing Then dr("submittal_id") = Me.submittal_id
        If Me.ol_client_id IsNot Nothing Then dr("ol_client_id") = Me.ol_client_id
        If Me.status_date IsNot Nothing Then dr("status_date") = Me.status_date
        If Me.user_id <> Nothing Then dr("user_id") = Me.user_id
        If Me.status_id <> Nothing Then dr("status_id") = Me.status_id
        If Me.is_system IsNot Nothing Then dr("is_system") = Me.is_system
        If Me.temp_internal IsNot Nothing Then dr("temp_internal") = Me.temp_internal
        dr.EndEdit()

        _ds_submittal_status_history.Tables(0).Rows.Add(dr)
        _da_submittal_status_history.Update(_ds_submittal_status_history)

        Return True

    End Function

    ''' <summary>
    ''' Edits the row whose submittal_status_history_id is p_id and returns False only when no row
    ''' matches. Example: with just status_id set, only that column changes, and status_date and
    ''' user_id keep their stored values.
    ''' </summary>
    Public Function Update_submittal_status_history(ByVal p_id As Guid) As Boolean

        _da_submittal_status_history = New SqlDataAdapter("SELECT * FROM submittal_status_history WHERE submittal_status_history_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_submittal_status_history = New DataSet
        _da_submittal_status_history.Fill(_ds_submittal_status_history)
        _cmdBuilder = New SqlCommandBuilder(_da_submittal_status_history)
        If _ds_submittal_status_history.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        Dim dr As DataRow
        dr = _ds_submittal_status_history.Tables(0).Rows(0)
        dr.BeginEdit()
        If Me.submittal_status_history_id <> Nothing Then dr("submittal_status_history_id") = Me.submittal_status_history_id
        If Me.submittal_id <> Nothing Then dr("submittal_id") = Me.submittal_id
        If Me.ol_client_id IsNot Nothing Then dr("ol_client_id") = Me.ol_client_id
        If Me.status_date IsNot Nothing Then dr("status_date") = Me.status_date
        If Me.user_id <> Nothing Then dr("user_id") = Me.user_id
        If Me.status_id <> Nothing Then dr("status_id") = Me.status_id
        If Me.is_system IsNot Nothing Then dr("is_system") = Me.is_system
        If Me.temp_internal IsNot Nothing Then dr("temp_internal") = Me.temp_internal
        dr.EndEdit()

        _da_submittal_status_history.Update(_ds_submittal_status_history)

        Return True
    End Function

    ''' <summary>
    ''' Although the parameter is p_id, the statement matches on submittal_id. It therefore removes
    ''' the whole history of one submittal, so the submittal's key is what must be passed, not a
    ''' history row's key.
    ''' </summary>
    Public Function Delete_submittal_status_history(ByVal p_id As Guid) As Boolean
        Dim strsql As String = "DELETE FROM submittal_status_history WHERE submittal_id = '" & p_id.ToString & "';"
        Dim SqlNat As New SQLNative
        Return SqlNat.ExecuteSql(strsql, False) <> 0
    End Function

    ''' <summary>
    ''' Removes one history entry by its own key, and only when is_system is 0. A row whose
    ''' is_system is 1 or NULL stays in place, because neither value satisfies is_system=0.
    ''' </summary>
    Public Function Delete_submittal_status_history_Byissystem(ByVal p_id As Guid) As Boolean

        Dim strsql As String = "DELETE FROM submittal_status_history WHERE submittal_status_history_id = '" & p_id.ToString & "' AND is_system=0;"
        Dim SqlNat As New SQLNative
        Return SqlNat.ExecuteSql(strsql, False) <> 0
    End Function

End Class
