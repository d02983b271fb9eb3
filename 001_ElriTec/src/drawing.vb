' Holds one drawing record's column values and writes them to the drawing table through ADO.NET. A
' caller sets the properties, then calls Insert_drawing to add a row, or Update_drawing with a key
' to change the stored row; Delete_drawing removes a row by key through SQLNative. Insert and
' Update fill a DataSet with a SqlDataAdapter on the SqlConnection kept in the HTTP session under
' "cnGlobal". They then copy every property that counts as set into a DataRow and let a
' SqlCommandBuilder produce the SQL that Update sends. A property counts as set when a Guid is not
' Guid.Empty, a Nullable has a value, or a String is neither Nothing nor "".
Imports System.Web

' In its own namespace, because a class "drawing" in the root namespace hides System.Drawing from "Drawing.X".
Namespace Records
Public Class drawing
    ''' <summary>
    ''' Guid.Empty is what this field holds until it is assigned, and both write methods skip it
    ''' then, so a new object sends no drawing_id unless one is set.
    ''' </summary>
    Private _drawing_id As Guid
    Public Property drawing_id() As Guid
        Get
            Return _drawing_id
        End Get
        Set(ByVal Value As Guid)
            _drawing_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing here means "not set": both write methods then leave the ol_client_id column as it is
    ''' in the DataRow, so NULL can never be written through this property.
    ''' </summary>
    Private _ol_client_id As Nullable(Of Int16)
    Public Property ol_client_id() As Nullable(Of Int16)
        Get
            Return _ol_client_id
        End Get
        Set(ByVal Value As Nullable(Of Int16))
            _ol_client_id = Value
        End Set
    End Property

    Private _create_date As Nullable(Of Date)
    Public Property create_date() As Nullable(Of Date)
        Get
            Return _create_date
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _create_date = Value
        End Set
    End Property

    Private _modify_date As Nullable(Of Date)
    Public Property modify_date() As Nullable(Of Date)
        Get
            Return _modify_date
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _modify_date = Value
        End Set
    End Property

    Private _date_issued As Nullable(Of Date)
    Public Property date_issued() As Nullable(Of Date)
        Get
            Return _date_issued
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _date_issued = Value
        End Set
    End Property

    ''' <summary>
    ''' Strings are tested with VB's &lt;&gt; Nothing, which treats Nothing and "" as equal, so
    ''' assigning "" has the same effect as never assigning: the column is not written.
    ''' </summary>
    Private _drawing_nr As String
    Public Property drawing_nr() As String
        Get
            Return _drawing_nr
        End Get
        Set(ByVal Value As String)
            _drawing_nr = Value
        End Set
    End Property

    Private _latest_revision As String
    Public Property latest_revision() As String
        Get
            Return _latest_revision
        End Get
        Set(ByVal Value As String)
            _latest_revision = Value
        End Set
    End Property

    Private _title As String
    Public Property title() As String
        Get
            Return _title
        End Get
        Set(ByVal Value As String)
            _title = Value
        End Set
    End Property

    Private _comments As String
    Public Property comments() As String
        Get
            Return _comments
        End Get
        Set(ByVal Value As String)
            _comments = Value
        End Set
    End Property

    Private _created_by_id As Guid
    Public Property created_by_id() As Guid
        Get
            Return _created_by_id
        End Get
        Set(ByVal Value As Guid)
            _created_by_id = Value
        End Set
    End Property

    Private _modified_by_id As Guid
    Public Property modified_by_id() As Guid
        Get
            Return _modified_by_id
        End Get
        Set(ByVal Value As Guid)
            _modified_by_id = Value
        End Set
    End Property

    Private _clc_created_by_name As String
    Public Property clc_created_by_name() As String
        Get
            Return _clc_created_by_name
        End Get
        Set(ByVal Value As String)
            _clc_created_by_name = Value
        End Set
    End Property

    Private _clc_project_name As String
    Public Property clc_project_name() As String
        Get
            Return _clc_project_name
        End Get
        Set(ByVal Value As String)
            _clc_project_name = Value
        End Set
    End Property

    Private _clc_project_number As String
    Public Property clc_project_number() As String
        Get
            Return _clc_project_number
        End Get
        Set(ByVal Value As String)
            _clc_project_number = Value
        End Set
    End Property

    Private _clc_contact_name As String
    Public Property clc_contact_name() As String
        Get
            Return _clc_contact_name
        End Get
        Set(ByVal Value As String)
            _clc_contact_name = Value
        End Set
    End Property

    Private _clc_project_name_full As String
    Public Property clc_project_name_full() As String
        Get
            Return _clc_project_name_full
        End Get
        Set(ByVal Value As String)
            _clc_project_name_full = Value
        End Set
    End Property

    Private _status_id As Guid
    Public Property status_id() As Guid
        Get
            Return _status_id
        End Get
        Set(ByVal Value As Guid)
            _status_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Insert_drawing and Update_drawing each replace all three of these fields, so after a call
    ''' they hold only that call's adapter, DataSet and builder.
    ''' </summary>
    Private _ds_drawing As Data.DataSet
    Private _da_drawing As SqlClient.SqlDataAdapter
    Private _cmdBuilder As SqlClient.SqlCommandBuilder
    ''' <summary>
    ''' Needs Session("cnGlobal") to hold a SqlConnection for the current request. Returns True
    ''' whenever no exception is raised, because errors from Fill and Update are not caught here and
    ''' go to the caller.
    ''' </summary>
    Public Function Insert_drawing() As Boolean
        ' WHERE 1=2 matches no row, so Fill loads only the table's columns, giving an empty
        ' DataTable whose NewRow has the right schema.
        _da_drawing = New SqlClient.SqlDataAdapter("SELECT * FROM drawing WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        _ds_drawing = New Data.DataSet()
        _da_drawing.Fill(_ds_drawing)
        ' The builder attaches to the adapter and derives the INSERT and UPDATE commands from the
        ' SELECT's schema, so it must exist before _da_drawing.Update runs.
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_drawing)

        ' Columns not assigned below stay DBNull in the new row.
        Dim drNew As Data.DataRow = _ds_drawing.Tables(0).NewRow()
        drNew.BeginEdit()

        If drawing_id <> System.Guid.Empty Then
            drNew("drawing_id") = drawing_id
        End If

        If ol_client_id IsNot Nothing Then
            drNew("ol_client_id") = ol_client_id
        End If

        If create_date IsNot Nothing Then
            drNew("create_date") = create_date
        End If

        If modify_date IsNot Nothing Then
            drNew("modify_date") = modify_date
        End If

        If date_issued IsNot Nothing Then
            drNew("date_issued") = date_issued
        End If

        If drawing_nr <> Nothing Then
            drNew("drawing_nr") = drawing_nr
        End If

        If latest_revision <> Nothing Then
            drNew("latest_revision") = latest_revision
        End If

        ' Example: title = "" and title = Nothing are both skipped, while title = "A-101" is
        ' written.
        If title <> Nothing Then
            drNew("title") = title
        End If

        If comments <> Nothing Then
            drNew("comments") = comments
        End If

        If created_by_id <> System.Guid.Empty Then
            drNew("created_by_id") = created_by_id
        End If

        If modified_by_id <> System.Guid.Empty Then
            drNew("modified_by_id") = modified_by_id
        End If

        If clc_created_by_name <> Nothing Then
            drNew("clc_created_by_name") = clc_created_by_name
        End If

        If clc_project_name <> Nothing Then
            drNew("clc_project_name") = clc_project_name
        End If

        If clc_project_number <> Nothing Then
            drNew("clc_project_number") = clc_project_number
        End If

        If clc_contact_name <> Nothing Then
            drNew("clc_contact_name") = clc_contact_name
        End If

        If clc_project_name_full <> Nothing Then
            drNew("clc_project_name_full") = clc_project_name_full
        End If

        If status_id <> System.Guid.Empty Then
            drNew("status_id") = status_id
        End If

        drNew.EndEdit()
        ' The row must be in the table before Update: the added row is sent as an INSERT, whereas
        ' a row never added would not be sent at all.
        _ds_drawing.Tables(0).Rows.Add(drNew)
        _da_drawing.Update(_ds_drawing)

        Return True
    End Function

    ''' <summary>
    ''' Loads the row whose drawing_id equals p_id, overwrites only the columns whose properties are
    ''' set, and saves it. Returns False without writing when no row matches, and True after the
    ''' save.
    ''' </summary>
    Public Function Update_drawing(ByVal p_id As Guid) As Boolean
        Dim drEdit As Data.DataRow
        _da_drawing = New SqlClient.SqlDataAdapter("SELECT * FROM drawing WHERE drawing_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        _ds_drawing = New Data.DataSet()
        _da_drawing.Fill(_ds_drawing)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_drawing)

        If _ds_drawing.Tables(0).Rows.Count = 0 Then
            Return False
        End If
        drEdit = _ds_drawing.Tables(0).Rows(0)
        drEdit.BeginEdit()

        ' If drawing_id is set and differs from p_id, the loaded row's key column is rewritten, so
        ' the stored record takes the new id; leave drawing_id at Guid.Empty to keep the key.
        If drawing_id <> System.Guid.Empty Then
            drEdit("drawing_id") = drawing_id
        End If

        If ol_client_id IsNot Nothing Then
            drEdit("ol_client_id") = ol_client_id
        End If

        If create_date IsNot Nothing Then
            drEdit("create_date") = create_date
        End If

        If modify_date IsNot Nothing Then
            drEdit("modify_date") = modify_date
        End If

        If date_issued IsNot Nothing Then
            drEdit("date_issued") = date_issued
        End If

        ' Unset properties keep the values loaded from the database, so one column can be changed
        ' by setting only its property. Example: with only title set, drawing_nr stays as stored.
        If drawing_nr <> Nothing Then
            drEdit("drawing_nr") = drawing_nr
        End If

        If latest_revision <> Nothing Then
            drEdit("latest_revision") = latest_revision
        End If

        If title <> Nothing Then
            drEdit("title") = title
        End If

        If comments <> Nothing Then
            drEdit("comments") = comments
        End If

        If created_by_id <> System.Guid.Empty Then
            drEdit("created_by_id") = created_by_id
        End If

        If modified_by_id <> System.Guid.Empty Then
            drEdit("modified_by_id") = modified_by_id
        End If

        If clc_created_by_name <> Nothing Then
            drEdit("clc_created_by_name") = clc_created_by_name
        End If

        If clc_project_name <> Nothing Then
            drEdit("clc_project_name") = clc_project_name
        End If

        If clc_project_number <> Nothing Then
            drEdit("clc_project_number") = clc_project_number
        End If

        If clc_contact_name <> Nothing Then
            drEdit("clc_contact_name") = clc_contact_name
        End If

        If clc_project_name_full <> Nothing Then
            drEdit("clc_project_name_full") = clc_project_name_full
        End If

        If status_id <> System.Guid.Empty Then
            drEdit("status_id") = status_id
        End If

        drEdit.EndEdit()
        ' After EndEdit the row is Modified, so Update sends one UPDATE built by _cmdBuilder.
        _da_drawing.Update(_ds_drawing)

        Return True
    End Function

    ''' <summary>
    ''' Issues one DELETE by key through SQLNative and returns True when ExecuteSql returns a
    ''' nonzero value.
    ''' </summary>
    Public Function Delete_drawing(ByVal p_id As Guid) As Boolean
        Dim strSql As String
        strSql = "DELETE FROM drawing WHERE drawing_id = '" & p_id.ToString & "';"
        Dim objNative As New SQLNative
        Return objNative.ExecuteSql(strSql, False) <> 0
    End Function
End Class
End Namespace
