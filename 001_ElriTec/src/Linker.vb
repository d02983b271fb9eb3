' Two classes each map one link table, document_project and document_contact, holding one row's
' values in properties and offering insert, update and delete on that table. Insert and update
' fill a DataSet through an adapter on the SqlConnection kept in the web session under "cnGlobal".
' They then copy each property that has been set into a DataRow, and a SqlCommandBuilder generates
' the INSERT or UPDATE that the adapter's Update runs. Delete builds a DELETE statement and passes
' it to SQLNative.ExecuteSql instead. Callers set the properties before calling insert or update,
' since unset values are not written.
Imports System.Web

Public Class document_project

    Private _document_project_id As Guid
    Public Property document_project_id() As Guid
        Get
            Return _document_project_id
        End Get
        Set(ByVal value As Guid)
            _document_project_id = value
        End Set
    End Property

    Private _document_id As Guid
    Public Property document_id() As Guid
        Get
            Return _document_id
        End Get
        Set(ByVal value As Guid)
            _document_id = value
        End Set
    End Property

    Private _project_id As Guid
    Public Property project_id() As Guid
        Get
            Return _project_id
        End Get
        Set(ByVal value As Guid)
            _project_id = value
        End Set
    End Property

    Private _ol_client_id As Integer?
    Public Property ol_client_id() As Integer?
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As Integer?)
            _ol_client_id = value
        End Set
    End Property

    ''' <summary>
    ''' Every insert and update call rebuilds these three fields, so nothing carries over between
    ''' calls; the builder supplies the write command that the adapter's Update uses.
    ''' </summary>
    Private _ds_document_project As DataSet
    Private _da_document_project As SqlClient.SqlDataAdapter
    Private _cmdBuilder As SqlClient.SqlCommandBuilder

    Public Function Insert_document_project() As Boolean
        Dim dr_new As DataRow
        Dim sSQL As String
        ' The always-false condition returns no rows but still loads the table's column schema.
        ' NewRow therefore gets the right columns, and the command builder can derive an INSERT
        ' from this SELECT.
        sSQL = "SELECT * FROM document_project WHERE 1=2;"
        ' A request must be running whose session holds a SqlConnection under "cnGlobal"; the cast
        ' fails otherwise.
        _da_document_project = New SqlClient.SqlDataAdapter(sSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        _ds_document_project = New DataSet
        _da_document_project.Fill(_ds_document_project)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_document_project)
        dr_new = _ds_document_project.Tables(0).NewRow
        With dr_new
            .BeginEdit()
            ' Comparing a Guid with Nothing tests it against Guid's default value, so a Guid
            ' property never assigned is left out and the database decides that column. Nullable
            ' ol_client_id is written only when it has a value.
            If Not document_project_id = Nothing Then dr_new("document_project_id") = document_project_id
            If Not document_id = Nothing Then dr_new("document_id") = document_id
            If Not project_id = Nothing Then dr_new("project_id") = project_id
            If ol_client_id.HasValue Then dr_new("ol_client_id") = ol_client_id
            .EndEdit()
        End With
        _ds_document_project.Tables(0).Rows.Add(dr_new)
        ' Update runs the builder's INSERT for the one added row. The function returns True
        ' whenever no exception is thrown.
        _da_document_project.Update(_ds_document_project)

        Return True
    End Function

    ''' <summary>
    ''' Selects by document_project_id, or by document_id when that argument is passed; in that case
    ''' p_id is ignored.
    ''' </summary>
    Public Function Update_document_project(ByVal p_id As Guid, Optional ByVal document_id As String = "") As Boolean
        Dim dr_edit As DataRow
        Dim sSQL As String
        If document_id = "" Then
            sSQL = "SELECT * FROM document_project WHERE document_project_id = '" & p_id.ToString & "';"
        Else
            sSQL = "SELECT * FROM document_project WHERE document_id = @document_id;"
        End If
        Dim cmdSelect As New SqlClient.SqlCommand(sSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        ' Only the document_id lookup goes through a command parameter, so it is added only on
        ' that path.
        If document_id <> "" Then cmdSelect.Parameters.AddWithValue("@document_id", document_id)
        _da_document_project = New SqlClient.SqlDataAdapter(cmdSelect)
        _ds_document_project = New DataSet
        _da_document_project.Fill(_ds_document_project)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_document_project)

        ' No matching row leaves nothing to edit, and False reports that to the caller.
        If _ds_document_project.Tables(0).Rows.Count = 0 Then
            Return False
        End If
        ' Only the first row read is edited, even when several rows share the same document_id.
        dr_edit = _ds_document_project.Tables(0).Rows(0)
        With dr_edit
            .BeginEdit()
            If Not document_project_id = Nothing Then dr_edit("document_project_id") = document_project_id
            ' In this method document_id names the String parameter, which hides the Guid
            ' property. This line therefore writes back the same value used for the lookup, and
            ' the check skips it when no argument was passed.
            If Not document_id = Nothing Then dr_edit("document_id") = document_id
            If Not project_id = Nothing Then dr_edit("project_id") = project_id
            If ol_client_id.HasValue Then dr_edit("ol_client_id") = ol_client_id
            .EndEdit()
        End With
        ' The command builder generates an UPDATE for the edited row from the SELECT above.
        _da_document_project.Update(_ds_document_project)

        Return True
    End Function

    ''' <summary>
    ''' Deletes the row with p_id, or every row carrying pdocument_id when that is given. Single
    ''' quotes in pdocument_id are doubled so the value stays inside the SQL literal.
    ''' </summary>
    Public Function Delete_document_project(ByVal p_id As Guid, Optional ByVal pdocument_id As String = "") As Boolean
        Dim sSQL As String
        If pdocument_id = "" Then
            sSQL = "DELETE FROM document_project WHERE document_project_id = '" & p_id.ToString & "';"
        Else
            sSQL = "DELETE FROM document_project WHERE document_id = '" & pdocument_id.Replace("'", "''") & "';"
        End If
        Dim nativeSql As New SQLNative
        ' True only when SQLNative.ExecuteSql returns nonzero; the meaning of its False argument
        ' rests with SQLNative.
        Return nativeSql.ExecuteSql(sSQL, False) <> 0
    End Function

End Class

''' <summary>
''' Follows the same pattern as document_project, applied to the document_contact table, and adds
''' the is_default_contact column.
''' </summary>
Public Class document_contact

    Private _document_contact_id As Guid
    Public Property document_contact_id() As Guid
        Get
            Return _document_contact_id
        End Get
        Set(ByVal value As Guid)
            _document_contact_id = value
        End Set
    End Property

    Private _document_id As Guid
    Public Property document_id() As Guid
        Get
            Return _document_id
        End Get
        Set(ByVal value As Guid)
            _document_id = value
        End Set
    End Property

    Private _contact_id As Guid
    Public Property contact_id() As Guid
        Get
            Return _contact_id
        End Get
        Set(ByVal value As Guid)
            _contact_id = value
        End Set
    End Property

    Private _ol_client_id As Integer?
    Public Property ol_client_id() As Integer?
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As Integer?)
            _ol_client_id = value
        End Set
    End Property

    ''' <summary>
    ''' Nullable Integer flag, copied into the row by insert and update only when it has a value.
    ''' </summary>
    Private _is_default_contact As Integer?
    Public Property is_default_contact() As Integer?
        Get
            Return _is_default_contact
        End Get
        Set(ByVal value As Integer?)
            _is_default_contact = value
        End Set
    End Property

    Private _ds_document_contact As DataSet
    Private _da_document_contact As SqlClient.SqlDataAdapter
    Private _cmdBuilder As SqlClient.SqlCommandBuilder

    Public Function Insert_document_contact() As Boolean
        Dim dr_new As DataRow
        Dim sSQL As String
        ' The empty result still gives the DataSet the document_contact columns and lets the
        ' builder form an INSERT.
        sSQL = "SELECT * FROM document_contact WHERE 1=2;"
        _da_document_contact = New SqlClient.SqlDataAdapter(sSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        _ds_document_contact = New DataSet
        _da_document_contact.Fill(_ds_document_contact)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_document_contact)
        dr_new = _ds_document_contact.Tables(0).NewRow
        With dr_new
            .BeginEdit()
            If Not document_contact_id = Nothing Then dr_new("document_contact_id") = document_contact_id
            If Not document_id = Nothing Then dr_new("document_id") = document_id
            If Not contact_id = Nothing Then dr_new("contact_id") = contact_id
            If ol_client_id.HasValue Then dr_new("ol_client_id") = ol_client_id
            If is_default_contact.HasValue Then dr_new("is_default_contact") = is_default_contact
            .EndEdit()
        End With
        _ds_document_contact.Tables(0).Rows.Add(dr_new)
        ' Returns True after the INSERT unless the adapter throws.
        _da_document_contact.Update(_ds_document_contact)

        Return True
    End Function

    ''' <summary>
    ''' Selects by document_contact_id, or by the document_id argument when given, ignoring p_id.
    ''' </summary>
    Public Function Update_document_contact(ByVal p_id As Guid, Optional ByVal document_id As String = "") As Boolean
        Dim dr_edit As DataRow
        Dim sSQL As String
        If document_id = "" Then
            sSQL = "SELECT * FROM document_contact WHERE document_contact_id = '" & p_id.ToString & "';"
        Else
            sSQL = "SELECT * FROM document_contact WHERE document_id = @document_id;"
        End If
        Dim cmdSelect As New SqlClient.SqlCommand(sSQL, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        If document_id <> "" Then cmdSelect.Parameters.AddWithValue("@document_id", document_id)
        _da_document_contact = New SqlClient.SqlDataAdapter(cmdSelect)
        _ds_document_contact = New DataSet
        _da_document_contact.Fill(_ds_document_contact)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_document_contact)

        If _ds_document_contact.Tables(0).Rows.Count = 0 Then
            Return False
        End If
        ' When document_id matches several contacts, only the first row read is changed.
        dr_edit = _ds_document_contact.Tables(0).Rows(0)
        With dr_edit
            .BeginEdit()
            If Not document_contact_id = Nothing Then dr_edit("document_contact_id") = document_contact_id
            ' document_id is the String parameter here, not the property, so the row keeps the
            ' value it was selected by.
            If Not document_id = Nothing Then dr_edit("document_id") = document_id
            If Not contact_id = Nothing Then dr_edit("contact_id") = contact_id
            If ol_client_id.HasValue Then dr_edit("ol_client_id") = ol_client_id
            If is_default_contact.HasValue Then dr_edit("is_default_contact") = is_default_contact
            .EndEdit()
        End With
        _da_document_contact.Update(_ds_document_contact)

        Return True
    End Function

    Public Function Delete_document_contact(ByVal p_id As Guid, Optional ByVal pdocument_id As String = "") As Boolean
        Dim sSQL As String
        ' Deletes one contact link by its id, or all links of a document, with the same quote
        ' doubling as document_project.
        If pdocument_id = "" Then
            sSQL = "DELETE FROM document_contact WHERE document_contact_id = '" & p_id.ToString & "';"
        Else
            sSQL = "DELETE FROM document_contact WHERE document_id = '" & pdocument_id.Replace("'", "''") & "';"
        End If
        Dim nativeSql As New SQLNative
        Return nativeSql.ExecuteSql(sSQL, False) <> 0
    End Function


End Class
