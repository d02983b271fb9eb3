' Holds one link between a drawing and a project and writes it to the drawing_project table.
' Insert_drawing_project and Update_drawing_project fill a DataSet through a SqlDataAdapter on the
' session's "cnGlobal" SqlConnection and copy the set properties into a DataRow. A
' SqlCommandBuilder supplies the SQL for the adapter's Update. The update and delete methods can
' select rows either by the link's own key or by drawing_id.
Imports System.Web

Public Class drawing_project
    Private _drawing_project_id As Guid
    Public Property drawing_project_id() As Guid
        Get
            Return _drawing_project_id
        End Get
        Set(ByVal Value As Guid)
            _drawing_project_id = Value
        End Set
    End Property

    Private _drawing_id As Guid
    Public Property drawing_id() As Guid
        Get
            Return _drawing_id
        End Get
        Set(ByVal Value As Guid)
            _drawing_id = Value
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
    ''' These fields are replaced by each Insert or Update call.
    ''' </summary>
    Private _ds_drawing_project As Data.DataSet
    Private _da_drawing_project As SqlClient.SqlDataAdapter
    Private _cmdBuilder As SqlClient.SqlCommandBuilder
    Public Function Insert_drawing_project() As Boolean
        ' WHERE 1=2 yields an empty table that carries the schema for NewRow and for the command
        ' builder.
        _da_drawing_project = New SqlClient.SqlDataAdapter("SELECT * FROM drawing_project WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        _ds_drawing_project = New Data.DataSet()
        _da_drawing_project.Fill(_ds_drawing_project)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_drawing_project)

        Dim drNew As Data.DataRow = _ds_drawing_project.Tables(0).NewRow()
        drNew.BeginEdit()

        If drawing_project_id <> System.Guid.Empty Then
            drNew("drawing_project_id") = drawing_project_id
        End If

        If drawing_id <> System.Guid.Empty Then
            drNew("drawing_id") = drawing_id
        End If

        If project_id <> System.Guid.Empty Then
            drNew("project_id") = project_id
        End If

        If ol_client_id IsNot Nothing Then
            drNew("ol_client_id") = ol_client_id
        End If

        drNew.EndEdit()
        ' The added row is what makes Update send an INSERT.
        _ds_drawing_project.Tables(0).Rows.Add(drNew)
        _da_drawing_project.Update(_ds_drawing_project)

        Return True
    End Function

    ''' <summary>
    ''' With drawingid empty, the row is found by p_id; otherwise by drawing_id, and p_id is then
    ''' ignored.
    ''' </summary>
    Public Function Update_drawing_project(ByVal p_id As Guid, Optional drawingid As String = "") As Boolean
        Dim drEdit As Data.DataRow
        Dim strQuery As String
        If drawingid = "" Then
            strQuery = "SELECT * FROM drawing_project WHERE drawing_project_id = '" & p_id.ToString & "';"
        Else
            ' Single quotes are doubled to keep the value inside the literal.
            strQuery = "SELECT * FROM drawing_project WHERE drawing_id = '" & drawingid.Replace("'", "''") & "';"
        End If
        _da_drawing_project = New SqlClient.SqlDataAdapter(strQuery, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        _ds_drawing_project = New Data.DataSet()
        _da_drawing_project.Fill(_ds_drawing_project)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_drawing_project)

        If _ds_drawing_project.Tables(0).Rows.Count = 0 Then
            Return False
        End If
        ' Only the first returned row is edited, and the query has no ORDER BY. Example: a drawing
        ' linked to two projects gets one of the two rows changed, and which one is not fixed.
        drEdit = _ds_drawing_project.Tables(0).Rows(0)
        drEdit.BeginEdit()

        If drawing_project_id <> System.Guid.Empty Then
            drEdit("drawing_project_id") = drawing_project_id
        End If

        If drawing_id <> System.Guid.Empty Then
            drEdit("drawing_id") = drawing_id
        End If

        ' Setting project_id moves the selected link to another project while the other columns
        ' keep their stored values.
        If project_id <> System.Guid.Empty Then
            drEdit("project_id") = project_id
        End If

        If ol_client_id IsNot Nothing Then
            drEdit("ol_client_id") = ol_client_id
        End If

        drEdit.EndEdit()
        _da_drawing_project.Update(_ds_drawing_project)

        ' True only means a row was found and saved; errors from Fill or Update propagate as
        ' exceptions.
        Return True
    End Function

    ''' <summary>
    ''' Empty pDrawID deletes the single link with key p_id; otherwise all links of that drawing are
    ''' deleted and p_id is unused.
    ''' </summary>
    Public Function Delete_drawing_project(ByVal p_id As Guid, Optional pDrawID As String = "") As Boolean
        Dim strSql As String
        If pDrawID = "" Then
            strSql = "DELETE FROM drawing_project WHERE drawing_project_id = '" & p_id.ToString & "';"
        Else
            strSql = "DELETE FROM drawing_project WHERE drawing_id = '" & pDrawID.Replace("'", "''") & "';"
        End If

        Dim objNative As New SQLNative
        ' True when ExecuteSql returns a nonzero value.
        Return objNative.ExecuteSql(strSql, False) <> 0
    End Function
End Class
