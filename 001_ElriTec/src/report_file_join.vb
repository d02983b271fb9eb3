' Maps one row of the report_file_join table, an id and a description, and saves it through the
' session connection stored under "cnGlobal". Insert and Update each rebuild the adapter, dataset
' and command builder and copy only values that differ from Nothing. The same id appears on
' report_file rows, which report_file can delete as a group by that id.
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Web

Public Class report_file_join

    Private _ds_report_file_join As DataSet
    Private _da_report_file_join As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    Dim _report_file_join_id As Guid
    Dim _description As String

    Public Property report_file_join_id As Guid
        Get
            Return _report_file_join_id
        End Get
        Set(value As Guid)
            _report_file_join_id = value
        End Set
    End Property

    Public Property description As String
        Get
            Return _description
        End Get
        Set(value As String)
            _description = value
        End Set
    End Property


    ''' <summary>
    ''' Guid.Empty and Nothing are the states Insert and Update read as "leave this column alone".
    ''' </summary>
    Private Sub fpSetVariableToNothing()
        '---SET ALL PRIVATE VARIABLE TO NOTHING
        _report_file_join_id = Nothing
        _description = Nothing
    End Sub

    Public Sub New()
        '---CLASS NEW
        Call fpSetVariableToNothing()
    End Sub

#Region "DATA ACCESS METHODS"

    Public Function Insert_report_file_join() As Boolean

        '---insert into report_file_join table
        _da_report_file_join = New SqlDataAdapter("SELECT * FROM report_file_join WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_report_file_join = New DataSet
        ' No rows come back from WHERE 1=2; the fill only supplies the schema that the command
        ' builder turns into an INSERT.
        _da_report_file_join.Fill(_ds_report_file_join)
        _cmdBuilder = New SqlCommandBuilder(_da_report_file_join)

        Dim _r As DataRow
        _r = _ds_report_file_join.Tables(0).NewRow
        _r.BeginEdit()
        ' A Guid.Empty id, or a Nothing or empty description, is not written into the new row.
        If _report_file_join_id <> Nothing Then _r("report_file_join_id") = _report_file_join_id
        If _description <> Nothing Then _r("description") = _description
        _r.EndEdit()
        _ds_report_file_join.Tables(0).Rows.Add(_r)
        _da_report_file_join.Update(_ds_report_file_join)

        Return True

    End Function


    Public Function Update_report_file_join(ByVal p_id As Guid) As Boolean

        '---update report_file_join table
        _da_report_file_join = New SqlDataAdapter("SELECT * FROM report_file_join WHERE report_file_join_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_report_file_join = New DataSet
        _da_report_file_join.Fill(_ds_report_file_join)
        _cmdBuilder = New SqlCommandBuilder(_da_report_file_join)

        ' An unknown id returns False without writing anything.
        If _ds_report_file_join.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        Dim _r As DataRow
        _r = _ds_report_file_join.Tables(0).Rows(0)
        _r.BeginEdit()

        If _report_file_join_id <> Nothing Then _r("report_file_join_id") = _report_file_join_id
        ' Because empty strings compare equal to Nothing here, an update cannot blank the
        ' description; it keeps its stored value.
        If _description <> Nothing Then _r("description") = _description

        _r.EndEdit()
        _da_report_file_join.Update(_ds_report_file_join)
        Return True

    End Function

    Public Function Delete_report_file_join(ByVal p_id As Guid) As Boolean

        '---delete from report_file_join table
        Dim _sql As String
        ' This statement touches only report_file_join; report_file rows with the same join id are
        ' removed by Delete_report_file_by_report_file_join_id.
        _sql = "DELETE FROM report_file_join WHERE report_file_join_id = '" & p_id.ToString & "';"

        Dim _nat As New SQLNative
        If _nat.ExecuteSql(_sql, False) Then
            Return True
        Else
            Return False
        End If

    End Function

#End Region


End Class
