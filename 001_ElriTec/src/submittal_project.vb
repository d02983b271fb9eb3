' Holds one link between a submittal and a project and writes it to the submittal_project table.
' The insert and update methods fill a DataSet through a SqlDataAdapter on the session's
' "cnGlobal" SqlConnection, copy the set properties into a DataRow, and let a SqlCommandBuilder
' generate the INSERT or UPDATE. A property counts as set when a Guid is not Guid.Empty or when
' ol_client_id has a value. Two delete methods remove either one link by its key or every link of
' one submittal.
Imports System.Web

Public Class submittal_project
    Private _submittal_project_id As Guid
    Public Property submittal_project_id() As Guid
        Get
            Return _submittal_project_id
        End Get
        Set(ByVal Value As Guid)
            _submittal_project_id = Value
        End Set
    End Property

    Private _submittal_id As Guid
    Public Property submittal_id() As Guid
        Get
            Return _submittal_id
        End Get
        Set(ByVal Value As Guid)
            _submittal_id = Value
        End Set
    End Property

    Private _project_id As Guid
    Public Property project_id() As Guid
        Get
            Return _project_id
        End Get
        Set(ByVal Value As Guid)
            _project_id = Value
        End Set
    End Property

    Private _ol_client_id As Nullable(Of Int16)
    Public Property ol_client_id() As Nullable(Of Int16)
        Get
            Return _ol_client_id
        End Get
        Set(ByVal Value As Nullable(Of Int16))
            _ol_client_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Each Insert or Update call replaces these, so they reflect only the most recent call.
    ''' </summary>
    Private _ds_submittal_project As Data.DataSet
    Private _da_submittal_project As SqlClient.SqlDataAdapter
    Private _cmdBuilder As SqlClient.SqlCommandBuilder
    Public Function Insert_submittal_project() As Boolean
        ' WHERE 1=2 loads the columns without any rows, so NewRow gets the table's schema.
        _da_submittal_project = New SqlClient.SqlDataAdapter("SELECT * FROM submittal_project WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        _ds_submittal_project = New Data.DataSet()
        _da_submittal_project.Fill(_ds_submittal_project)
        ' The builder must be attached before Update, because it supplies the commands that Update
        ' uses.
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_submittal_project)

        Dim drNew As Data.DataRow = _ds_submittal_project.Tables(0).NewRow()
        drNew.BeginEdit()

        If submittal_project_id <> System.Guid.Empty Then
            drNew("submittal_project_id") = submittal_project_id
        End If

        If submittal_id <> System.Guid.Empty Then
            drNew("submittal_id") = submittal_id
        End If

        If project_id <> System.Guid.Empty Then
            drNew("project_id") = project_id
        End If

        If ol_client_id IsNot Nothing Then
            drNew("ol_client_id") = ol_client_id
        End If

        drNew.EndEdit()
        _ds_submittal_project.Tables(0).Rows.Add(drNew)
        ' The row was added to the table just before, so Update sends it as an INSERT.
        _da_submittal_project.Update(_ds_submittal_project)

        Return True
    End Function

    ''' <summary>
    ''' Finds the row by p_id, or by submittal_id when submittalid is not empty; returns False when
    ''' nothing matches.
    ''' </summary>
    Public Function Update_submittal_project(ByVal p_id As Guid, Optional submittalid As String = "") As Boolean
        Dim drEdit As Data.DataRow
        Dim strQuery As String
        If submittalid = "" Then
            strQuery = "SELECT * FROM submittal_project WHERE submittal_project_id = '" & p_id.ToString & "';"
        Else
            ' Single quotes are doubled so the text cannot end the literal early.
            strQuery = "SELECT * FROM submittal_project WHERE submittal_id = '" & submittalid.Replace("'", "''") & "';"
        End If
        _da_submittal_project = New SqlClient.SqlDataAdapter(strQuery, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        _ds_submittal_project = New Data.DataSet()
        _da_submittal_project.Fill(_ds_submittal_project)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_submittal_project)

        If _ds_submittal_project.Tables(0).Rows.Count = 0 Then
            Return False
        End If
        ' When selecting by submittal_id, only the first row returned is changed; the query gives
        ' no order, so with several project links the edited one is not fixed.
        drEdit = _ds_submittal_project.Tables(0).Rows(0)
        drEdit.BeginEdit()

        ' A set submittal_project_id that differs from the loaded key rewrites that row's key.
        If submittal_project_id <> System.Guid.Empty Then
            drEdit("submittal_project_id") = submittal_project_id
        End If

        If submittal_id <> System.Guid.Empty Then
            drEdit("submittal_id") = submittal_id
        End If

        If project_id <> System.Guid.Empty Then
            drEdit("project_id") = project_id
        End If

        If ol_client_id IsNot Nothing Then
            drEdit("ol_client_id") = ol_client_id
        End If

        drEdit.EndEdit()
        ' Update sends an UPDATE for the modified row; unset properties leave their columns as
        ' loaded.
        _da_submittal_project.Update(_ds_submittal_project)

        Return True
    End Function

    ''' <summary>
    ''' Deletes the single link whose key is p_id and returns True when ExecuteSql returns a nonzero
    ''' value.
    ''' </summary>
    Public Function Delete_submittal_project(ByVal p_id As Guid) As Boolean
        Dim strSql As String
        strSql = "DELETE FROM submittal_project WHERE submittal_project_id = '" & p_id.ToString & "';"
        Dim objNative As New SQLNative
        Return objNative.ExecuteSql(strSql, False) <> 0
    End Function

    ''' <summary>
    ''' Deletes every link of one submittal. The Guid's ToString gives only hex digits and hyphens,
    ''' so no quote doubling is applied here.
    ''' </summary>
    Public Function Delete_submittal_project_BySubmittalID(ByVal submittal_id As Guid) As Boolean
        Dim strSql As String
        strSql = "DELETE FROM submittal_project WHERE submittal_id = '" & submittal_id.ToString & "';"
        Dim objNative As New SQLNative
        Return objNative.ExecuteSql(strSql, False) <> 0
    End Function
End Class
