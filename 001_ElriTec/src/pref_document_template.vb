' Holds one row of the pref_document_template table as typed fields and saves it through ADO.NET.
' Callers set properties, then call Insert_pref_document_template to add a row or
' Update_pref_document_template to change the row with a given id. Both methods copy only the
' fields that were set into a DataRow and let a SqlCommandBuilder produce the SQL.
' Delete_pref_document_template and the shared gf_GetIdFromPath run hand-built SQL instead. The
' lookup, insert and update reach the database through the SqlConnection stored in the ASP.NET
' session under "cnGlobal", so they need a live HttpContext with that session entry.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports CrystalDecisions.CrystalReports.Engine

Public Class pref_document_template

    ''' <summary>
    ''' The data set, adapter and command builder are replaced on each Insert or Update call and
    ''' hold no state between calls. The builder has to exist before the adapter's Update, because
    ''' it supplies the INSERT or UPDATE command derived from the adapter's SELECT.
    ''' </summary>
    Private _ds_pref_document_template As DataSet
    Private _da_pref_document_template As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    ''' <summary>
    ''' A Guid field counts as unset while it equals Guid.Empty, and Insert and Update then skip its
    ''' column. As a result, this class cannot write the empty Guid into a row.
    ''' </summary>
    Private _pref_document_template_id As Guid
    ''' <summary>
    ''' A Nullable field stays Nothing until its setter runs, and that Nothing, not the value, is
    ''' what makes Insert and Update leave the column alone. Assigning 0 still counts as set and
    ''' writes 0.
    ''' </summary>
    Private _create_date As Nullable(Of DateTime)
	Private _modify_date As Nullable(Of DateTime)
	''' <summary>
	''' A String field left as Nothing is skipped by Insert and Update, while an empty string counts
	''' as set and is written.
	''' </summary>
	Private _file_description As String
	Private _file_name As String
	Private _file_title As String
	Private _pref_document_type_id As Guid
	Private _parent_id As Guid
	Private _folder_level As Nullable(Of Integer)
	Private _root_level_id As Guid
	Private _is_top_level As Nullable(Of Integer)
	Private _is_quick_doc As Nullable(Of Integer)
	Private _restrict_users As Nullable(Of Integer)
	Private _unique_for_project As Nullable(Of Integer)
	Private _requires_contact_data As Nullable(Of Integer)
	Private _requires_project_data As Nullable(Of Integer)
	Private _macro_created_file As Nullable(Of Integer)
	Private _add_to_projects As Nullable(Of Integer)
	Private _is_envelope As Nullable(Of Integer)
	Private _is_label As Nullable(Of Integer)
	Private _is_invoice As Nullable(Of Integer)
	Private _is_project_data_report As Nullable(Of Integer)
	Private _is_project_summary_report As Nullable(Of Integer)
	Private _is_project_report As Nullable(Of Integer)
	Private _sort_order As Nullable(Of Integer)
	Private _shuffle As Nullable(Of Integer)
	Private _ol_client_id As Nullable(Of Integer)
	Private _is_system_folder As Nullable(Of Integer)
	Private _file_path_mac As String
	Private _file_path_pc As String
	Private _clc_file_type_id As Guid
	Private _created_by_id As Guid
	Private _modified_by_id As Guid
	Private _is_new_doc_folder As Nullable(Of Integer)
	Private _is_sequenced As Nullable(Of Integer)
	Private _sequence_number As Nullable(Of Integer)
	Private _temp_internal As Nullable(Of Integer)
	Private _create_file_type_id As Guid
	Private _invoice_report_file_join_id As Guid
    Private _is_system_file As Nullable(Of Integer)
    Private _file_unc_path As String

#Region " Constructor/Destructor "

    ''' <summary>
    ''' Every listed field starts unset, so a new object changes no columns until its setters are
    ''' called.
    ''' </summary>
    Public Sub New()

        fpSetVariableToNothing()

    End Sub
#End Region

#Region " Properties "

    Public Property pref_document_template_id() As Guid
        Get
            Return _pref_document_template_id
        End Get
        Set(ByVal Value As Guid)
            _pref_document_template_id = Value
        End Set
    End Property

    ''' <summary>
    ''' While the date is unset, this getter returns DateTime.MinValue, so a caller cannot tell
    ''' unset from that value here.
    ''' </summary>
    Public Property create_date() As Date
        Get
            Return _create_date.GetValueOrDefault()
        End Get
        Set(ByVal Value As Date)
            _create_date = Value
        End Set
    End Property

    Public Property modify_date() As Date
        Get
            Return _modify_date.GetValueOrDefault()
        End Get
        Set(ByVal Value As Date)
            _modify_date = Value
        End Set
    End Property

    Public Property file_description() As String
        Get
            Return _file_description
        End Get
        Set(ByVal Value As String)
            _file_description = Value
        End Set
    End Property

    Public Property file_name() As String
        Get
            Return _file_name
        End Get
        Set(ByVal Value As String)
            _file_name = Value
        End Set
    End Property

    Public Property file_title() As String
        Get
            Return _file_title
        End Get
        Set(ByVal Value As String)
            _file_title = Value
        End Set
    End Property

    Public Property pref_document_type_id() As Guid
        Get
            Return _pref_document_type_id
        End Get
        Set(ByVal Value As Guid)
            _pref_document_type_id = Value
        End Set
    End Property

    Public Property parent_id() As Guid
        Get
            Return _parent_id
        End Get
        Set(ByVal Value As Guid)
            _parent_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Like the other Integer properties, this getter returns 0 while unset. Any assignment,
    ''' including 0, marks the field as set.
    ''' </summary>
    Public Property folder_level() As Integer
        Get
            Return _folder_level.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _folder_level = Value
        End Set
    End Property

    Public Property root_level_id() As Guid
        Get
            Return _root_level_id
        End Get
        Set(ByVal Value As Guid)
            _root_level_id = Value
        End Set
    End Property

    Public Property is_top_level() As Integer
        Get
            Return _is_top_level.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _is_top_level = Value
        End Set
    End Property

    Public Property is_quick_doc() As Integer
        Get
            Return _is_quick_doc.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _is_quick_doc = Value
        End Set
    End Property

    Public Property restrict_users() As Integer
        Get
            Return _restrict_users.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _restrict_users = Value
        End Set
    End Property

    Public Property unique_for_project() As Integer
        Get
            Return _unique_for_project.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _unique_for_project = Value
        End Set
    End Property

    Public Property requires_contact_data() As Integer
        Get
            Return _requires_contact_data.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _requires_contact_data = Value
        End Set
    End Property

    Public Property requires_project_data() As Integer
        Get
            Return _requires_project_data.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _requires_project_data = Value
        End Set
    End Property

    Public Property macro_created_file() As Integer
        Get
            Return _macro_created_file.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _macro_created_file = Value
        End Set
    End Property

    Public Property add_to_projects() As Integer
        Get
            Return _add_to_projects.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _add_to_projects = Value
        End Set
    End Property

    Public Property is_envelope() As Integer
        Get
            Return _is_envelope.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _is_envelope = Value
        End Set
    End Property

    Public Property is_label() As Integer
        Get
            Return _is_label.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _is_label = Value
        End Set
    End Property

    Public Property is_invoice() As Integer
        Get
            Return _is_invoice.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _is_invoice = Value
        End Set
    End Property

    Public Property is_project_data_report() As Integer
        Get
            Return _is_project_data_report.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _is_project_data_report = Value
        End Set
    End Property

    Public Property is_project_summary_report() As Integer
        Get
            Return _is_project_summary_report.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _is_project_summary_report = Value
        End Set
    End Property

    Public Property is_project_report() As Integer
        Get
            Return _is_project_report.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _is_project_report = Value
        End Set
    End Property

    Public Property sort_order() As Integer
        Get
            Return _sort_order.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _sort_order = Value
        End Set
    End Property

    Public Property shuffle() As Integer
        Get
            Return _shuffle.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _shuffle = Value
        End Set
    End Property

    Public Property ol_client_id() As Integer
        Get
            Return _ol_client_id.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _ol_client_id = Value
        End Set
    End Property

    Public Property is_system_folder() As Integer
        Get
            Return _is_system_folder.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _is_system_folder = Value
        End Set
    End Property

    Public Property file_path_mac() As String
        Get
            Return _file_path_mac
        End Get
        Set(ByVal Value As String)
            _file_path_mac = Value
        End Set
    End Property

    Public Property file_path_pc() As String
        Get
            Return _file_path_pc
        End Get
        Set(ByVal Value As String)
            _file_path_pc = Value
        End Set
    End Property

    Public Property clc_file_type_id() As Guid
        Get
            Return _clc_file_type_id
        End Get
        Set(ByVal Value As Guid)
            _clc_file_type_id = Value
        End Set
    End Property

    Public Property created_by_id() As Guid
        Get
            Return _created_by_id
        End Get
        Set(ByVal Value As Guid)
            _created_by_id = Value
        End Set
    End Property

    Public Property modified_by_id() As Guid
        Get
            Return _modified_by_id
        End Get
        Set(ByVal Value As Guid)
            _modified_by_id = Value
        End Set
    End Property

    Public Property is_new_doc_folder() As Integer
        Get
            Return _is_new_doc_folder.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _is_new_doc_folder = Value
        End Set
    End Property

    Public Property is_sequenced() As Integer
        Get
            Return _is_sequenced.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _is_sequenced = Value
        End Set
    End Property

    Public Property sequence_number() As Integer
        Get
            Return _sequence_number.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _sequence_number = Value
        End Set
    End Property

    Public Property temp_internal() As Integer
        Get
            Return _temp_internal.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _temp_internal = Value
        End Set
    End Property

    Public Property create_file_type_id() As Guid
        Get
            Return _create_file_type_id
        End Get
        Set(ByVal Value As Guid)
            _create_file_type_id = Value
        End Set
    End Property

    Public Property invoice_report_file_join_id() As Guid
        Get
            Return _invoice_report_file_join_id
        End Get
        Set(ByVal Value As Guid)
            _invoice_report_file_join_id = Value
        End Set
    End Property

    Public Property is_system_file() As Integer
        Get
            Return _is_system_file.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _is_system_file = Value
        End Set
    End Property

    ''' <summary>
    ''' Insert and Update store this value with each forward slash turned into a backslash, while
    ''' the getter returns it exactly as assigned.
    ''' </summary>
    Public Property file_unc_path() As String
        Get
            Return _file_unc_path
        End Get
        Set(ByVal Value As String)
            _file_unc_path = Value
        End Set
    End Property
#End Region

#Region " Methods "

    ''' <summary>
    ''' Resets the fields listed here to Nothing. For the Guid fields that means Guid.Empty, the
    ''' unset marker that Insert and Update test for.
    ''' </summary>
    Private Sub fpSetVariableToNothing()

        _pref_document_template_id = Nothing
        _create_date = Nothing
        _modify_date = Nothing
        _file_description = Nothing
        _file_name = Nothing
        _file_title = Nothing
        _pref_document_type_id = Nothing
        _folder_level = Nothing
        _root_level_id = Nothing
        _is_top_level = Nothing
        _is_quick_doc = Nothing
        _restrict_users = Nothing
        _unique_for_project = Nothing
        _requires_contact_data = Nothing
        _requires_project_data = Nothing
        _macro_created_file = Nothing
        _add_to_projects = Nothing
        _is_envelope = Nothing
        _is_label = Nothing
        _is_invoice = Nothing
        _is_project_data_report = Nothing
        _is_project_summary_report = Nothing
        _is_project_report = Nothing
        _sort_order = Nothing
        _shuffle = Nothing
        _ol_client_id = Nothing
        _is_system_folder = Nothing
        _file_path_mac = Nothing
        _file_path_pc = Nothing
        _clc_file_type_id = Nothing
        _created_by_id = Nothing
        _modified_by_id = Nothing
        _is_new_doc_folder = Nothing
        _is_sequenced = Nothing
        _sequence_number = Nothing
        _temp_internal = Nothing
        _create_file_type_id = Nothing
        _invoice_report_file_join_id = Nothing
        _is_system_file = Nothing
        _file_unc_path = Nothing
    End Sub

    ''' <summary>
    ''' Looks up a template id by an exact match on file_unc_path and returns whatever
    ''' mdlData.gf_ExecuteQueryScalar yields, typed as Object. Insert and Update store the path with
    ''' forward slashes turned into backslashes, but the path passed here is compared as given, so
    ''' one written with forward slashes will not match such a row.
    ''' </summary>
    Public Shared Function gf_GetIdFromPath(ByVal pPath As String) As Object
        Dim sql As String

        ' Each single quote is doubled so the path stays inside the SQL string literal; for
        ' example, a'b becomes a''b.
        sql = "SELECT pref_document_template_id From pref_document_template WHERE file_unc_path = '" & Replace(pPath, "'", "''") & "';"

        ' The query runs on the session's "cnGlobal" connection, which is shared with Insert and
        ' Update.
        Return mdlData.gf_ExecuteQueryScalar(sql, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

    End Function

    ''' <summary>
    ''' Adds one row built from the fields that are set. The method returns True whenever it reaches
    ''' the end; a database failure surfaces as an exception from Fill or Update, never as False.
    ''' </summary>
    Public Function Insert_pref_document_template() As Boolean

        ' WHERE 1=2 matches no rows, so Fill loads only the table's column layout. That empty
        ' table supplies NewRow, and its SELECT is what the command builder derives the INSERT
        ' from.
        _da_pref_document_template = New SqlDataAdapter("SELECT * FROM pref_document_template WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

        _ds_pref_document_template = New DataSet()
        _da_pref_document_template.Fill(_ds_pref_document_template)

        _cmdBuilder = New SqlCommandBuilder(_da_pref_document_template)
        ' The new row is built from the loaded layout, so each column name used below has to exist
        ' in the table; a misspelt name throws an ArgumentException when it is assigned.
        Dim r As DataRow = _ds_pref_document_template.Tables(0).NewRow()
        r.BeginEdit()

        ' For a Guid, <> Nothing compares with Guid.Empty. Columns that are not assigned here keep
        ' whatever the new DataRow holds, not a value from this object.
        If _pref_document_template_id <> Nothing Then
            r("pref_document_template_id") = _pref_document_template_id
        End If
        ' Is Nothing = False means "has a value". It is True for a Nullable holding any value and
        ' for any string that is not Nothing, including "".
        If _create_date Is Nothing = False Then
            r("create_date") = _create_date
        End If
        If _modify_date Is Nothing = False Then
            r("modify_date") = _modify_date
        End If
        If _file_description Is Nothing = False Then
            r("file_description") = _file_description
        End If
        If _file_name Is Nothing = False Then
            r("file_name") = _file_name
        End If
        If _file_title Is Nothing = False Then
            r("file_title") = _file_title
        End If
        If _pref_document_type_id <> Nothing Then
            r("pref_document_type_id") = _pref_document_type_id
        End If
        If _parent_id <> Nothing Then
            r("parent_id") = _parent_id
        End If
        If _folder_level Is Nothing = False Then
            r("folder_level") = _folder_level
        End If
        If _root_level_id <> Nothing Then
            r("root_level_id") = _root_level_id
        End If
        If _is_top_level Is Nothing = False Then
            r("is_top_level") = _is_top_level
        End If
        If _is_quick_doc Is Nothing = False Then
            r("is_quick_doc") = _is_quick_doc
        End If
        If _restrict_users Is Nothing = False Then
            r("restrict_users") = _restrict_users
        End If
        If _unique_for_project Is Nothing = False Then
            r("unique_for_project") = _unique_for_project
        End If
        If _requires_contact_data Is Nothing = False Then
            r("requires_contact_data") = _requires_contact_data
        End If
        If _requires_project_data Is Nothing = False Then
            r("requires_project_data") = _requires_project_data
        End If
        If _macro_created_file Is Nothing = False Then
            r("macro_created_file") = _macro_created_file
        End If
        If _add_to_projects Is Nothing = False Then
            r("add_to_projects") = _add_to_projects
        End If
        If _is_envelope Is Nothing = False Then
            r("is_envelope") = _is_envelope
        End If
        If _is_label Is Nothing = False Then
            r("is_label") = _is_label
        End If
        If _is_invoice Is Nothing = False Then
            r("is_invoice") = _is_invoice
        End If
        If _is_project_data_report Is Nothing = False Then
            r("is_project_data_report") = _is_project_data_report
        End If
        If _is_project_summary_report Is Nothing = False Then
            r("is_project_summary_report") = _is_project_summary_report
        End If
        If _is_project_report Is Nothing = False Then
            r("is_project_report") = _is_project_report
        End If
        If _sort_order Is Nothing = False Then
            r("sort_order") = _sort_order
        End If
        If _shuffle Is Nothing = False Then
            r("shuffle") = _shuffle
        End If
        If _ol_client_id Is Nothing = False Then
            r("ol_client_id") = _ol_client_id
        End If
        If _is_system_folder Is Nothing = False Then
            r("is_system_folder") = _is_system_folder
        End If
        If _file_path_mac Is Nothing = False Then
            r("file_path_mac") = _file_path_mac
        End If
        If _file_path_pc Is Nothing = False Then
            r("file_path_pc") = _file_path_pc
        End If
        If _clc_file_type_id <> Nothing Then
            r("clc_file_type_id") = _clc_file_type_id
        End If
        If _created_by_id <> Nothing Then
            r("created_by_id") = _created_by_id
        End If
        If _modified_by_id <> Nothing Then
            r("modified_by_id") = _modified_by_id
        End If
        If _is_new_doc_folder Is Nothing = False Then
            r("is_new_doc_folder") = _is_new_doc_folder
        End If
        If _is_sequenced Is Nothing = False Then
            r("is_sequenced") = _is_sequenced
        End If
        If _sequence_number Is Nothing = False Then
            r("sequence_number") = _sequence_number
        End If
        If _temp_internal Is Nothing = False Then
            r("temp_internal") = _temp_internal
        End If
        If _create_file_type_id <> Nothing Then
            r("create_file_type_id") = _create_file_type_id
        End If
        If _invoice_report_file_join_id <> Nothing Then
            r("invoice_report_file_join_id") = _invoice_report_file_join_id
        End If
        If _is_system_file Is Nothing = False Then
            r("is_system_file") = _is_system_file
        End If
        ' The stored form uses backslashes; for example, a/b/c is written as a\b\c.
        If _file_unc_path Is Nothing = False Then
            r("file_unc_path") = _file_unc_path.Replace("/", "\")
        End If
        ' EndEdit closes the edit opened by BeginEdit, so the assigned values are committed to the
        ' row before it joins the table.
        r.EndEdit()

        ' Adding the row marks it as Added, which is what makes the adapter's Update send an
        ' INSERT for it.
        _ds_pref_document_template.Tables(0).Rows.Add(r)
        ' Update sends only the changed rows of the first table, which here is just the one new
        ' row.
        _da_pref_document_template.Update(_ds_pref_document_template)

        Return True
    End Function

    ''' <summary>
    ''' Changes the row whose id is p_id, writing only the fields that are set. For example, an
    ''' object with only file_title assigned rewrites that one column and leaves the rest as loaded.
    ''' Returns False when no row has that id and True after the adapter's Update; database errors
    ''' come out as exceptions.
    ''' </summary>
    Public Function Update_pref_document_template(ByVal p_id As Guid) As Boolean
        ' A Guid's ToString form is hexadecimal digits and hyphens, so the id can sit inside the
        ' quoted literal without escaping.
        _da_pref_document_template = New SqlDataAdapter("SELECT * FROM pref_document_template WHERE pref_document_template_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

        _ds_pref_document_template = New DataSet()
        _da_pref_document_template.Fill(_ds_pref_document_template)

        ' The builder derives the UPDATE from this SELECT. It is created before the empty-result
        ' check, so a missing id still runs the Fill.
        _cmdBuilder = New SqlCommandBuilder(_da_pref_document_template)

        If _ds_pref_document_template.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        ' Only the first returned row is edited.
        Dim r As DataRow = _ds_pref_document_template.Tables(0).Rows(0)
        r.BeginEdit()

        ' When this field is set and differs from p_id, the assignment writes a new value into the
        ' loaded row's key column.
        If _pref_document_template_id <> Nothing Then
            r("pref_document_template_id") = _pref_document_template_id
        End If
        If _create_date Is Nothing = False Then
            r("create_date") = _create_date
        End If
        If _modify_date Is Nothing = False Then
            r("modify_date") = _modify_date
        End If
        If _file_description Is Nothing = False Then
            r("file_description") = _file_description
        End If
        If _file_name Is Nothing = False Then
            r("file_name") = _file_name
        End If
        If _file_title Is Nothing = False Then
            r("file_title") = _file_title
        End If
        If _pref_document_type_id <> Nothing Then
            r("pref_document_type_id") = _pref_document_type_id
        End If
        If _parent_id <> Nothing Then
            r("parent_id") = _parent_id
        End If
        If _folder_level Is Nothing = False Then
            r("folder_level") = _folder_level
        End If
        If _root_level_id <> Nothing Then
            r("root_level_id") = _root_level_id
        End If
        If _is_top_level Is Nothing = False Then
            r("is_top_level") = _is_top_level
        End If
        If _is_quick_doc Is Nothing = False Then
            r("is_quick_doc") = _is_quick_doc
        End If
        If _restrict_users Is Nothing = False Then
            r("restrict_users") = _restrict_users
        End If
        If _unique_for_project Is Nothing = False Then
            r("unique_for_project") = _unique_for_project
        End If
        If _requires_contact_data Is Nothing = False Then
            r("requires_contact_data") = _requires_contact_data
        End If
        If _requires_project_data Is Nothing = False Then
            r("requires_project_data") = _requires_project_data
        End If
        If _macro_created_file Is Nothing = False Then
            r("macro_created_file") = _macro_created_file
        End If
        If _add_to_projects Is Nothing = False Then
            r("add_to_projects") = _add_to_projects
        End If
        If _is_envelope Is Nothing = False Then
            r("is_envelope") = _is_envelope
        End If
        If _is_label Is Nothing = False Then
            r("is_label") = _is_label
        End If
        If _is_invoice Is Nothing = False Then
            r("is_invoice") = _is_invoice
        End If
        If _is_project_data_report Is Nothing = False Then
            r("is_project_data_report") = _is_project_data_report
        End If
        If _is_project_summary_report Is Nothing = False Then
            r("is_project_summary_report") = _is_project_summary_report
        End If
        If _is_project_report Is Nothing = False Then
            r("is_project_report") = _is_project_report
        End If
        If _sort_order Is Nothing = False Then
            r("sort_order") = _sort_order
        End If
        If _shuffle Is Nothing = False Then
            r("shuffle") = _shuffle
        End If
        If _ol_client_id Is Nothing = False Then
            r("ol_client_id") = _ol_client_id
        End If
        If _is_system_folder Is Nothing = False Then
            r("is_system_folder") = _is_system_folder
        End If
        If _file_path_mac Is Nothing = False Then
            r("file_path_mac") = _file_path_mac
        End If
        If _file_path_pc Is Nothing = False Then
            r("file_path_pc") = _file_path_pc
        End If
        If _clc_file_type_id <> Nothing Then
            r("clc_file_type_id") = _clc_file_type_id
        End If
        If _created_by_id <> Nothing Then
            r("created_by_id") = _created_by_id
        End If
        If _modified_by_id <> Nothing Then
            r("modified_by_id") = _modified_by_id
        End If
        If _is_new_doc_folder Is Nothing = False Then
            r("is_new_doc_folder") = _is_new_doc_folder
        End If
        If _is_sequenced Is Nothing = False Then
            r("is_sequenced") = _is_sequenced
        End If
        If _sequence_number Is Nothing = False Then
            r("sequence_number") = _sequence_number
        End If
        If _temp_internal Is Nothing = False Then
            r("temp_internal") = _temp_internal
        End If
        If _create_file_type_id <> Nothing Then
            r("create_file_type_id") = _create_file_type_id
        End If
        If _invoice_report_file_join_id <> Nothing Then
            r("invoice_report_file_join_id") = _invoice_report_file_join_id
        End If
        If _is_system_file Is Nothing = False Then
            r("is_system_file") = _is_system_file
        End If
        ' Uses the same slash conversion as Insert, so both methods store paths in the same form.
        If _file_unc_path Is Nothing = False Then
            r("file_unc_path") = _file_unc_path.Replace("/", "\")
        End If

        ' If no field was set, no column was assigned and the row stays Unchanged. Update then
        ' sends nothing, but the method still returns True.
        r.EndEdit()

        _da_pref_document_template.Update(_ds_pref_document_template)

        Return True
    End Function

    ''' <summary>
    ''' Deletes by id through SQLNative.ExecuteSql, passing False as its second argument. The method
    ''' returns True exactly when that call returns something other than 0.
    ''' </summary>
    Public Function Delete_pref_document_template(ByVal p_id As Guid) As Boolean
        ' The id goes straight into the literal, as in Update; the Guid's string form needs no
        ' quote escaping.
        Dim strPref_document_template_id As String = "DELETE FROM pref_document_template WHERE pref_document_template_id = '" & p_id.ToString & "';"
        Dim objSql As New SQLNative

        Return objSql.ExecuteSql(strPref_document_template_id, False) <> 0
    End Function
#End Region
End Class
