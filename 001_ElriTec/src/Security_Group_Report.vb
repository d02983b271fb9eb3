' Stores one security_group_report row, which ties a report id to a security group id with an
' is_allowed value, and persists it through the session's "cnGlobal" SqlConnection. After setting
' properties, callers use Insert_security_group_report for a new row or
' Update_security_group_report for an existing id. Both load a schema or the matching row into a
' DataSet, copy over only the fields with values, and hand the change to a
' SqlCommandBuilder-backed adapter. Deletion runs through SQLNative, either by the row's own id or
' for a whole group at once.
Imports System.Data.SqlClient

Public Class security_group_report
    ''' <summary>
    ''' Replaced on every Insert or Update call, these hold only the adapter, data and builder from
    ''' that call.
    ''' </summary>
    Private _ds_security_group_report As DataSet
    Private _da_security_group_report As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    Private _security_group_report_id As Guid
    Private _report_id As Guid
    Private _security_group_id As Guid
    ''' <summary>
    ''' Nullable so that an unassigned value is skipped on save. Reading the Integer property while
    ''' it is empty throws.
    ''' </summary>
    Private _is_allowed As Integer?
    Private _ol_client_id As Integer?

    Public Property security_group_report_id() As Guid
        Get
            Return _security_group_report_id
        End Get
        Set(ByVal Value As Guid)
            _security_group_report_id = Value
        End Set
    End Property

    Public Property report_id() As Guid
        Get
            Return _report_id
        End Get
        Set(ByVal Value As Guid)
            _report_id = Value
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
    ''' Returns every field to its unset form (Guid.Empty, no value, Nothing) so that saves write
    ''' nothing that was not assigned.
    ''' </summary>
    Private Sub fpSetVariableToNothing()
        _security_group_report_id = Nothing
        _report_id = Nothing
        _security_group_id = Nothing
        _is_allowed = Nothing
        _ol_client_id = Nothing
    End Sub


    Public Function Insert_security_group_report() As Boolean
        ' The empty result still carries the table's columns, which gives the new row its schema
        ' and gives the builder a base SELECT.
        _da_security_group_report = New SqlDataAdapter("SELECT * FROM security_group_report WHERE 1=2;", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_security_group_report = New DataSet
        _da_security_group_report.Fill(_ds_security_group_report)

        ' Without this builder attached to the adapter, Update could not produce an INSERT.
        _cmdBuilder = New SqlCommandBuilder(_da_security_group_report)

        Dim drNew As DataRow = _ds_security_group_report.Tables(0).NewRow

        drNew.BeginEdit()

        If _security_group_report_id <> Nothing Then
            drNew("security_group_report_id") = _security_group_report_id
        End If

        ' An unset report_id is Guid.Empty and is left unassigned in the new row, as are the other
        ' two ids.
        If _report_id <> Nothing Then
            drNew("report_id") = _report_id
        End If

        If _security_group_id <> Nothing Then
            drNew("security_group_id") = _security_group_id
        End If

        If _is_allowed.HasValue Then
            drNew("is_allowed") = _is_allowed
        End If
        If _ol_client_id.HasValue Then
            drNew("ol_client_id") = _ol_client_id
        End If

        drNew.EndEdit()
        _ds_security_group_report.Tables(0).Rows.Add(drNew)

        ' Inserts the new row. Any database failure throws, so True is the only value this method
        ' returns.
        _da_security_group_report.Update(_ds_security_group_report)

        Return True
    End Function

    Public Function Update_security_group_report(ByVal p_id As Guid) As Boolean

        ' Fetches the single row whose id equals p_id, which is the SELECT the builder turns into
        ' an UPDATE.
        _da_security_group_report = New SqlDataAdapter("SELECT * FROM security_group_report WHERE security_group_report_id = '" & p_id.ToString & "';", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_security_group_report = New DataSet
        _da_security_group_report.Fill(_ds_security_group_report)

        _cmdBuilder = New SqlCommandBuilder(_da_security_group_report)

        ' A missing id gives False with no write.
        If _ds_security_group_report.Tables(0).Rows.Count = 0 Then Return False

        Dim drNew As DataRow = _ds_security_group_report.Tables(0).Rows(0)

        drNew.BeginEdit()

        ' Only fields with values are copied. Setting the row id to something other than p_id
        ' changes the stored key.
        If _security_group_report_id <> Nothing Then
            drNew("security_group_report_id") = _security_group_report_id
        End If

        If _report_id <> Nothing Then
            drNew("report_id") = _report_id
        End If

        If _security_group_id <> Nothing Then
            drNew("security_group_id") = _security_group_id
        End If

        If _is_allowed.HasValue Then
            drNew("is_allowed") = _is_allowed
        End If
        If _ol_client_id.HasValue Then
            drNew("ol_client_id") = _ol_client_id
        End If

        drNew.EndEdit()


        _da_security_group_report.Update(_ds_security_group_report)

        Return True

    End Function

    Public Function Delete_security_group_report(ByVal p_id As Guid) As Boolean

        Dim l_sql As String = "DELETE FROM security_group_report WHERE security_group_report_id = '" & p_id.ToString & "';"
        Dim cnnNative As New SQLNative
        ' Returns True for any nonzero result from ExecuteSql.
        Return cnnNative.ExecuteSql(l_sql, False) <> 0
    End Function
    Public Function Delete_security_group_report_by_group_id(ByVal p_id As Guid) As Boolean

        ' Deletes by security_group_id, so every report link of the group goes in one statement.
        Dim l_sql As String = "DELETE FROM security_group_report WHERE security_group_id = '" & p_id.ToString & "';"
        Dim cnnNative As New SQLNative
        Return cnnNative.ExecuteSql(l_sql, False) <> 0
    End Function
End Class
