' Maps one row of the report_file table to an object and persists it through the session
' connection stored under "cnGlobal". Callers fill the properties and then call Insert or Update.
' Both rebuild the adapter, dataset and command builder on each call and copy only fields that
' differ from Nothing into the row. Rows can be deleted one at a time by report_file_id, or as a
' group by the report_file_join_id they share with a report_file_join record.
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Web

Public Class report_file

    Private _ds_report_file As DataSet
    Private _da_report_file As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    Dim _report_file_id As Guid
    Dim _report_id As Guid
    Dim _report_file As String
    Dim _name As String
    ''' <summary>
    ''' Nullable so an unset flag can be told apart from 0; is_caller is written only when a value
    ''' was set.
    ''' </summary>
    Dim _is_caller As Int32?
    Dim _report_file_join_id As Guid

    Public Property report_file_id As Guid
        Get
            Return _report_file_id
        End Get
        Set(value As Guid)
            _report_file_id = value
        End Set
    End Property

    Public Property report_id As Guid
        Get
            Return _report_id
        End Get
        Set(value As Guid)
            _report_id = value
        End Set
    End Property

    ''' <summary>
    ''' jp reads and writes the field that the data-access methods store in the report_file column.
    ''' </summary>
    Public Property jp As String
        Get
            Return _report_file
        End Get
        Set(value As String)
            _report_file = value
        End Set
    End Property

    Public Property name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property

    Public Property is_caller As Int32
        Get
            ' An unset flag reads as 0, so this property cannot show the difference between
            ' "unset" and an explicit 0.
            Return _is_caller.GetValueOrDefault()
        End Get
        Set(value As Int32)
            _is_caller = value
        End Set
    End Property

    Public Property report_file_join_id As Guid
        Get
            Return _report_file_join_id
        End Get
        Set(value As Guid)
            _report_file_join_id = value
        End Set
    End Property


    ''' <summary>
    ''' Resets to the values the data-access methods treat as "skip": Guid.Empty, Nothing strings
    ''' and a nullable flag with no value.
    ''' </summary>
    Private Sub fpSetVariableToNothing()
        '---SET ALL PRIVATE VARIABLE TO NOTHING
        _report_file_id = Nothing
        _report_id = Nothing
        _report_file = Nothing
        _name = Nothing
        _is_caller = Nothing
        _report_file_join_id = Nothing
    End Sub

    Public Sub New()
        '---CLASS NEW
        Call fpSetVariableToNothing()
    End Sub

#Region "DATA ACCESS METHODS"

    Public Function Insert_report_file() As Boolean

        '---insert into report_file table
        _da_report_file = New SqlDataAdapter("SELECT * FROM report_file WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_report_file = New DataSet
        ' The WHERE 1=2 query loads only the column layout, giving an empty table whose schema the
        ' command builder uses to generate the INSERT.
        _da_report_file.Fill(_ds_report_file)
        _cmdBuilder = New SqlCommandBuilder(_da_report_file)

        Dim _r As DataRow
        _r = _ds_report_file.Tables(0).NewRow
        _r.BeginEdit()
        ' An id left at Guid.Empty, a Nothing or empty string, or an unset flag leaves that column
        ' unassigned in the new row.
        If _report_file_id <> Nothing Then _r("report_file_id") = _report_file_id
        If _report_id <> Nothing Then _r("report_id") = _report_id
        If _report_file <> Nothing Then _r("report_file") = _report_file
        If _name <> Nothing Then _r("name") = _name
        If _is_caller.HasValue Then _r("is_caller") = _is_caller
        If _report_file_join_id <> Nothing Then _r("report_file_join_id") = _report_file_join_id
        _r.EndEdit()
        _ds_report_file.Tables(0).Rows.Add(_r)
        ' Database errors surface as exceptions; the True returned afterwards is unconditional.
        _da_report_file.Update(_ds_report_file)

        Return True

    End Function


    Public Function Update_report_file(ByVal p_id As Guid) As Boolean

        '---update report_file table
        _da_report_file = New SqlDataAdapter("SELECT * FROM report_file WHERE report_file_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_report_file = New DataSet
        _da_report_file.Fill(_ds_report_file)
        _cmdBuilder = New SqlCommandBuilder(_da_report_file)

        ' False signals that no row has this report_file_id, and nothing is sent.
        If _ds_report_file.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        Dim _r As DataRow
        _r = _ds_report_file.Tables(0).Rows(0)
        _r.BeginEdit()

        ' Unset fields keep the fetched values, so one call can change a single column. For
        ' example, setting only name leaves report_id and is_caller as stored.
        If _report_file_id <> Nothing Then _r("report_file_id") = _report_file_id
        If _report_id <> Nothing Then _r("report_id") = _report_id
        If _report_file <> Nothing Then _r("report_file") = _report_file
        If _name <> Nothing Then _r("name") = _name
        If _is_caller.HasValue Then _r("is_caller") = _is_caller
        If _report_file_join_id <> Nothing Then _r("report_file_join_id") = _report_file_join_id

        _r.EndEdit()
        _da_report_file.Update(_ds_report_file)
        Return True

    End Function

    Public Function Delete_report_file(ByVal p_id As Guid) As Boolean

        '---delete from report_file table
        Dim _sql As String
        _sql = "DELETE FROM report_file WHERE report_file_id = '" & p_id.ToString & "';"

        Dim _nat As New SQLNative
        If _nat.ExecuteSql(_sql, False) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Removes every report_file row that carries this join id, not just one; how zero matches is
    ''' reported depends on SQLNative.ExecuteSql.
    ''' </summary>
    Public Function Delete_report_file_by_report_file_join_id(ByVal p_id As Guid) As Boolean

        '---delete from report_file table
        Dim _sql As String
        _sql = "DELETE FROM report_file WHERE report_file_join_id = '" & p_id.ToString & "';"

        Dim _nat As New SQLNative
        If _nat.ExecuteSql(_sql, False) Then
            Return True
        Else
            Return False
        End If

    End Function

#End Region


End Class
