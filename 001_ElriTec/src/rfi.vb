' Wraps five database tables in classes that each hold one row's column values in properties and
' write them back through ADO.NET. Every Insert method loads an empty copy of its table's schema,
' lets a SqlCommandBuilder derive the INSERT from that SELECT, fills a new DataRow from the
' properties that are set, and sends it with the adapter's Update. Every Update method loads the
' matching rows instead, overwrites only the set columns of the first one, and saves it the same
' way. Delete methods run a plain DELETE statement through SQLNative. All database work uses the
' SqlConnection kept in the web session under "cnGlobal", so callers fill the properties first and
' call these methods inside a request whose session holds that entry.
Imports System.Data.SqlClient
Imports System.Web

''' <summary>
''' Holds one rfi row: the properties mirror the table's columns, while the three ADO.NET fields are
''' rebuilt by every Insert_rfi or Update_rfi call, so only the property values carry over from one
''' call to the next.
''' </summary>
Public Class rfi

    'class properties
    Private _rfi_id As Guid
    ''' <summary>
    ''' Nullable fields use Nothing to mean "not set"; while they hold no value, Insert_rfi and
    ''' Update_rfi skip the matching column.
    ''' </summary>
    Private _ol_client_id As System.Nullable(Of Short)
    ''' <summary>
    ''' Guid has no null, so a Guid field left at its default (Nothing) counts as unset and its
    ''' column is skipped when writing.
    ''' </summary>
    Private _user_id As Guid
    Private _event_id As System.Nullable(Of Short)
    Private _create_date As System.Nullable(Of DateTime)
    ''' <summary>
    ''' String fields count as set whenever they are not Nothing, so any assigned string is written,
    ''' whatever its content.
    ''' </summary>
    Private _create_time As String 'char
    Private _created_by As Guid
    Private _modify_date As System.Nullable(Of DateTime)
    Private _modify_time As String 'char
    Private _created_by_id As Guid
    Private _modified_by_id As Guid
    Private _date_returned As System.Nullable(Of DateTime)
    Private _date_received As System.Nullable(Of DateTime)
    Private _description As String 'char
    Private _modified_by As Guid
    Private _clc_event_id_Selected As System.Nullable(Of Short)
    Private _clc_due_date As System.Nullable(Of DateTime)
    Private _clc_project_name As String
    Private _clc_project_number As String
    Private _clc_contact_name As String
    Private _clc_project_name_full As String

    ''' <summary>
    ''' Replaced on each write call. The adapter and builder must stay paired, because the builder
    ''' generates the adapter's INSERT and UPDATE commands from the adapter's SELECT.
    ''' </summary>
    Private _ds_rfi As DataSet
    Private _da_rfi As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    'class methods
    Public Sub New()

    End Sub

    'class properties
    Public Property rfi_id() As Guid
        Get
            Return _rfi_id
        End Get
        Set(ByVal value As Guid)
            _rfi_id = value
        End Set
    End Property

    Public Property ol_client_id() As System.Nullable(Of Short)
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _ol_client_id = value
        End Set
    End Property
    Public Property user_id() As Guid
        Get
            Return _user_id
        End Get
        Set(ByVal value As Guid)
            _user_id = value
        End Set
    End Property
    Public Property event_id() As System.Nullable(Of Short)
        Get
            Return _event_id
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _event_id = value
        End Set
    End Property
    Public Property create_date() As System.Nullable(Of DateTime)
        Get
            Return _create_date
        End Get
        Set(ByVal value As System.Nullable(Of DateTime))
            _create_date = value
        End Set
    End Property
    Public Property create_time() As String 'char
        Get
            Return _create_time
        End Get
        Set(ByVal value As String)
            _create_time = value
        End Set
    End Property
    Public Property created_by() As Guid
        Get
            Return _created_by
        End Get
        Set(ByVal value As Guid)
            _created_by = value
        End Set
    End Property
    Public Property modify_date() As System.Nullable(Of DateTime)
        Get
            Return _modify_date
        End Get
        Set(ByVal value As System.Nullable(Of DateTime))
            _modify_date = value
        End Set
    End Property
    Public Property modify_time() As String 'char
        Get
            Return _modify_time
        End Get
        Set(ByVal value As String)
            _modify_time = value
        End Set
    End Property
    Public Property created_by_id() As Guid
        Get
            Return _created_by_id
        End Get
        Set(ByVal value As Guid)
            _created_by_id = value
        End Set
    End Property
    Public Property modified_by_id() As Guid
        Get
            Return _modified_by_id
        End Get
        Set(ByVal value As Guid)
            _modified_by_id = value
        End Set
    End Property
    Public Property date_returned() As System.Nullable(Of DateTime)
        Get
            Return _date_returned
        End Get
        Set(ByVal value As System.Nullable(Of DateTime))
            _date_returned = value
        End Set
    End Property
    Public Property date_received() As System.Nullable(Of DateTime)
        Get
            Return _date_received
        End Get
        Set(ByVal value As System.Nullable(Of DateTime))
            _date_received = value
        End Set
    End Property
    Public Property description() As String 'char
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property
    Public Property modified_by() As Guid
        Get
            Return _modified_by
        End Get
        Set(ByVal value As Guid)
            _modified_by = value
        End Set
    End Property
    Public Property clc_event_id_Selected() As System.Nullable(Of Short)
        Get
            Return _clc_event_id_Selected
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _clc_event_id_Selected = value
        End Set
    End Property
    Public Property clc_due_date() As System.Nullable(Of DateTime)
        Get
            Return _clc_due_date
        End Get
        Set(ByVal value As System.Nullable(Of DateTime))
            _clc_due_date = value
        End Set
    End Property
    Public Property clc_project_name() As String
        Get
            Return _clc_project_name
        End Get
        Set(ByVal value As String)
            _clc_project_name = value
        End Set
    End Property
    Public Property clc_project_number() As String
        Get
            Return _clc_project_number
        End Get
        Set(ByVal value As String)
            _clc_project_number = value
        End Set
    End Property
    Public Property clc_contact_name() As String
        Get
            Return _clc_contact_name
        End Get
        Set(ByVal value As String)
            _clc_contact_name = value
        End Set
    End Property
    Public Property clc_project_name_full() As String
        Get
            Return _clc_project_name_full
        End Get
        Set(ByVal value As String)
            _clc_project_name_full = value
        End Set
    End Property


    ''' <summary>
    ''' Adds one rfi row built from the set properties. The WHERE 1=2 query returns no rows but
    ''' still gives the DataSet a table with every rfi column, which NewRow needs. Exceptions from
    ''' the session lookup, Fill or Update are not caught here and reach the caller, so True only
    ''' means no exception occurred.
    ''' </summary>
    Public Function Insert_rfi() As Boolean
        ' A missing session entry leaves the adapter without a connection, so Fill throws. An
        ' entry of another type makes CType throw. Outside a web request HttpContext.Current is
        ' Nothing.
        _da_rfi = New SqlDataAdapter("SELECT * FROM rfi WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_rfi = New DataSet
        ' Fill opens the connection if it is closed and closes it again afterwards; an already
        ' open connection is left open.
        _da_rfi.Fill(_ds_rfi)

        ' The builder must exist before Update runs; without it the adapter has no InsertCommand
        ' and Update throws for the added row.
        _cmdBuilder = New SqlCommandBuilder(_da_rfi)

        ' NewRow gives a detached row carrying the table's columns; it only reaches the database
        ' after Rows.Add marks it as Added.
        Dim l_row As DataRow = _ds_rfi.Tables(0).NewRow
        l_row.BeginEdit()

        ' Each check leaves unset properties out, so those columns stay DBNull in the row and the
        ' generated INSERT sends NULL for them.
        If (rfi_id <> Nothing) Then l_row.Item("rfi_id") = Me.rfi_id
        ' The Short is stored as its string form, so 42 goes into the row as "42"; the other
        ' classes assign ol_client_id directly.
        If (ol_client_id IsNot Nothing) Then l_row.Item("ol_client_id") = Me.ol_client_id.ToString()
        If (user_id <> Nothing) Then l_row.Item("user_id") = Me.user_id
        If (event_id IsNot Nothing) Then l_row.Item("event_id") = Me.event_id
        If (create_date IsNot Nothing) Then l_row.Item("create_date") = Me.create_date
        If (create_time IsNot Nothing) Then l_row.Item("create_time") = Me.create_time
        If (created_by <> Nothing) Then l_row.Item("created_by") = Me.created_by
        If (modify_date IsNot Nothing) Then l_row.Item("modify_date") = Me.modify_date
        If (modify_time IsNot Nothing) Then l_row.Item("modify_time") = Me.modify_time
        If (created_by_id <> Nothing) Then l_row.Item("created_by_id") = Me.created_by_id
        If (modified_by_id <> Nothing) Then l_row.Item("modified_by_id") = Me.modified_by_id
        If (date_returned IsNot Nothing) Then l_row.Item("date_returned") = Me.date_returned
        If (date_received IsNot Nothing) Then l_row.Item("date_received") = Me.date_received
        If (description IsNot Nothing) Then l_row.Item("description") = Me.description
        If (modified_by <> Nothing) Then l_row.Item("modified_by") = Me.modified_by
        If (clc_event_id_Selected IsNot Nothing) Then l_row.Item("clc_event_id_Selected") = Me.clc_event_id_Selected
        If (clc_due_date IsNot Nothing) Then l_row.Item("clc_due_date") = Me.clc_due_date
        If (clc_project_number IsNot Nothing) Then l_row.Item("clc_project_number") = Me.clc_project_number
        If (clc_contact_name IsNot Nothing) Then l_row.Item("clc_contact_name") = Me.clc_contact_name
        If (clc_project_name_full IsNot Nothing) Then l_row.Item("clc_project_name_full") = Me.clc_project_name_full


        ' EndEdit commits the proposed values before the row joins the table.
        l_row.EndEdit()

        _ds_rfi.Tables(0).Rows.Add(l_row)
        ' Update sends one INSERT for the single Added row; a rejected INSERT surfaces as an
        ' exception here, not as a False result.
        _da_rfi.Update(_ds_rfi)

        Return True
    End Function
    ''' <summary>
    ''' Loads the row whose rfi_id equals p_id, overwrites only the columns whose properties are
    ''' set, and saves it. For example, with only description set, the stored row keeps every other
    ''' column and receives the new description. Returns False only when no row matches; other
    ''' failures propagate as exceptions.
    ''' </summary>
    Public Function Update_rfi(ByVal p_id As Guid) As Boolean
        ' p_id is formatted with Guid.ToString, which gives the hyphenated hex form that SQL
        ' Server reads as a uniqueidentifier literal.
        _da_rfi = New SqlDataAdapter("SELECT * FROM rfi WHERE rfi_id = '" + p_id.ToString + "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_rfi = New DataSet
        _da_rfi.Fill(_ds_rfi)

        ' The generated UPDATE identifies the row by the original values read here, so the SELECT
        ' must return a primary key or unique column. If another write changes the row between
        ' Fill and Update, no row is affected and Update raises DBConcurrencyException.
        _cmdBuilder = New SqlCommandBuilder(_da_rfi)

        'return false if no record is found
        If (_ds_rfi.Tables(0).Rows.Count = 0) Then Return False

        ' Only the first returned row is edited.
        Dim l_row As DataRow = _ds_rfi.Tables(0).Rows(0)
        l_row.BeginEdit()

        ' Setting rfi_id rewrites the key column as well; the generated UPDATE still locates the
        ' row through its original values.
        If (rfi_id <> Nothing) Then l_row.Item("rfi_id") = Me.rfi_id
        If (ol_client_id IsNot Nothing) Then l_row.Item("ol_client_id") = Me.ol_client_id.ToString()
        If (user_id <> Nothing) Then l_row.Item("user_id") = Me.user_id
        If (event_id IsNot Nothing) Then l_row.Item("event_id") = Me.event_id
        If (create_date IsNot Nothing) Then l_row.Item("create_date") = Me.create_date
        If (create_time IsNot Nothing) Then l_row.Item("create_time") = Me.create_time
        If (created_by <> Nothing) Then l_row.Item("created_by") = Me.created_by
        If (modify_date IsNot Nothing) Then l_row.Item("modify_date") = Me.modify_date
        If (modify_time IsNot Nothing) Then l_row.Item("modify_time") = Me.modify_time
        If (created_by_id <> Nothing) Then l_row.Item("created_by_id") = Me.created_by_id
        If (modified_by_id <> Nothing) Then l_row.Item("modified_by_id") = Me.modified_by_id
        If (date_returned IsNot Nothing) Then l_row.Item("date_returned") = Me.date_returned
        If (date_received IsNot Nothing) Then l_row.Item("date_received") = Me.date_received
        If (description IsNot Nothing) Then l_row.Item("description") = Me.description
        If (modified_by <> Nothing) Then l_row.Item("modified_by") = Me.modified_by
        If (clc_event_id_Selected IsNot Nothing) Then l_row.Item("clc_event_id_Selected") = Me.clc_event_id_Selected
        If (clc_due_date IsNot Nothing) Then l_row.Item("clc_due_date") = Me.clc_due_date
        If (clc_project_number IsNot Nothing) Then l_row.Item("clc_project_number") = Me.clc_project_number
        If (clc_contact_name IsNot Nothing) Then l_row.Item("clc_contact_name") = Me.clc_contact_name
        If (clc_project_name_full IsNot Nothing) Then l_row.Item("clc_project_name_full") = Me.clc_project_name_full
        If (clc_project_name_full IsNot Nothing) Then l_row.Item("clc_project_name_full") = Me.clc_project_name_full
        ' If no property was set, no column was assigned and the row stays Unchanged, so Update
        ' sends nothing and the method still returns True.
        l_row.EndEdit()

        _da_rfi.Update(_ds_rfi)

        Return True

    End Function
    ''' <summary>
    ''' Removes the rfi row with this id through SQLNative and returns True when ExecuteSql gives
    ''' back a non-zero value. This statement does not touch rfi_project or rfi_contact rows that
    ''' carry the same rfi_id.
    ''' </summary>
    Public Function Delete_rfi(ByVal p_id As Guid) As Boolean
        Dim l_sql As String = "DELETE FROM rfi WHERE rfi_id = '" + p_id.ToString + "';"
        Dim l_nativesql As New SQLNative
        Return l_nativesql.ExecuteSql(l_sql, False) <> 0
    End Function


End Class

''' <summary>
''' Holds one rfi_project row, following the same rules as rfi: unset Guid and Nullable properties
''' are skipped when writing.
''' </summary>
Public Class rfi_project

    'class properties
    Private _rfi_project_id As Guid
    Private _rfi_id As Guid
    Private _project_id As Guid
    Private _ol_client_id As System.Nullable(Of Short)

    ''' <summary>
    ''' Rebuilt by each Insert_rfi_project or Update_rfi_project call, as in rfi.
    ''' </summary>
    Private _ds_rfi_project As DataSet
    Private _da_rfi_project As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    'class methods
    Public Sub New()

    End Sub

    'class properties
    Public Property rfi_project_id() As Guid
        Get
            Return _rfi_project_id
        End Get
        Set(ByVal value As Guid)
            _rfi_project_id = value
        End Set
    End Property
    Public Property rfi_id() As Guid
        Get
            Return _rfi_id
        End Get
        Set(ByVal value As Guid)
            _rfi_id = value
        End Set
    End Property
    Public Property project_id() As Guid
        Get
            Return _project_id
        End Get
        Set(ByVal value As Guid)
            _project_id = value
        End Set
    End Property
    Public Property ol_client_id() As System.Nullable(Of Short)
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _ol_client_id = value
        End Set
    End Property

    ''' <summary>
    ''' Same steps as Insert_rfi for rfi_project: schema-only load, builder, one new row, then
    ''' Update. ol_client_id is assigned as a Short rather than as text, and exceptions reach the
    ''' caller.
    ''' </summary>
    Public Function Insert_rfi_project() As Boolean
        _da_rfi_project = New SqlDataAdapter("SELECT * FROM rfi_project WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_rfi_project = New DataSet
        _da_rfi_project.Fill(_ds_rfi_project)

        _cmdBuilder = New SqlCommandBuilder(_da_rfi_project)

        Dim l_row As DataRow = _ds_rfi_project.Tables(0).NewRow
        l_row.BeginEdit()

        If (rfi_project_id <> Nothing) Then l_row.Item("rfi_project_id") = Me.rfi_project_id
        If (rfi_id <> Nothing) Then l_row.Item("rfi_id") = Me.rfi_id
        If (project_id <> Nothing) Then l_row.Item("project_id") = Me.project_id
        If (ol_client_id IsNot Nothing) Then l_row.Item("ol_client_id") = Me.ol_client_id

        l_row.EndEdit()

        _ds_rfi_project.Tables(0).Rows.Add(l_row)
        ' Only the one Added row exists in the table, so this sends a single INSERT.
        _da_rfi_project.Update(_ds_rfi_project)

        Return True
    End Function
    ''' <summary>
    ''' Chooses the rows to load by one of two keys. With rfiid left at its default, the row whose
    ''' rfi_project_id equals p_id is loaded. With rfiid given, p_id is ignored and the rows whose
    ''' rfi_id equals rfiid are loaded. Returns False when nothing matches.
    ''' </summary>
    Public Function Update_rfi_project(ByVal p_id As Guid, Optional ByVal rfiid As String = "") As Boolean
        Dim l_row As DataRow

        Dim SQL As String
        If rfiid = "" Then
            SQL = "SELECT * FROM rfi_project WHERE rfi_project_id = '" + p_id.ToString + "';" 'update by rfi_project-id
        Else
            ' This branch passes rfiid through a parameter, so it travels as a value rather than
            ' as part of the statement text.
            SQL = "SELECT * FROM rfi_project WHERE rfi_id = @rfi_id;" 'update by rfi-id
        End If

        Dim l_cmd As New SqlCommand(SQL, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        ' The parameter is added only in the rfi_id branch, since the other statement has no
        ' @rfi_id placeholder.
        If rfiid <> "" Then l_cmd.Parameters.AddWithValue("@rfi_id", rfiid)

        ' The command becomes the adapter's SelectCommand; the builder below derives the UPDATE
        ' from it and the same connection.
        _da_rfi_project = New SqlDataAdapter(l_cmd)
        _ds_rfi_project = New DataSet
        _da_rfi_project.Fill(_ds_rfi_project)

        _cmdBuilder = New SqlCommandBuilder(_da_rfi_project)

        'return false if no record is found
        If (_ds_rfi_project.Tables(0).Rows.Count = 0) Then Return False

        ' When several rows share rfiid, Rows(0) is whichever row the server returned first, since
        ' the SELECT has no ORDER BY; the other rows are left as they were.
        l_row = _ds_rfi_project.Tables(0).Rows(0)
        l_row.BeginEdit()

        If (rfi_project_id <> Nothing) Then l_row.Item("rfi_project_id") = Me.rfi_project_id
        If (rfi_id <> Nothing) Then l_row.Item("rfi_id") = Me.rfi_id
        If (project_id <> Nothing) Then l_row.Item("project_id") = Me.project_id
        If (ol_client_id IsNot Nothing) Then l_row.Item("ol_client_id") = Me.ol_client_id
        ' With no property set the row stays Unchanged and Update sends nothing, yet True is
        ' returned.
        l_row.EndEdit()

        _da_rfi_project.Update(_ds_rfi_project)

        Return True

    End Function
    ''' <summary>
    ''' The WHERE clause compares rfi_id, so p_id is taken as an rfi id and every rfi_project row
    ''' carrying it is removed in one statement; True when ExecuteSql returns non-zero.
    ''' </summary>
    Public Function Delete_rfi_project(ByVal p_id As Guid) As Boolean
        Dim l_sql As String = "DELETE FROM rfi_project WHERE rfi_id = '" + p_id.ToString + "';"
        Dim l_nativesql As New SQLNative
        Return l_nativesql.ExecuteSql(l_sql, False) <> 0
    End Function


End Class

''' <summary>
''' Holds one rfi_contact row, with the same write rules and per-call ADO.NET fields as rfi_project.
''' </summary>
Public Class rfi_contact

    'class properties
    Private _rfi_contact_id As Guid
    Private _rfi_id As Guid
    Private _contact_id As Guid
    Private _ol_client_id As System.Nullable(Of Short)

    Private _ds_rfi_contact As DataSet
    Private _da_rfi_contact As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    'class methods
    Public Sub New()

    End Sub

    'class properties
    Public Property rfi_contact_id() As Guid
        Get
            Return _rfi_contact_id
        End Get
        Set(ByVal value As Guid)
            _rfi_contact_id = value
        End Set
    End Property
    Public Property rfi_id() As Guid
        Get
            Return _rfi_id
        End Get
        Set(ByVal value As Guid)
            _rfi_id = value
        End Set
    End Property
    Public Property contact_id() As Guid
        Get
            Return _contact_id
        End Get
        Set(ByVal value As Guid)
            _contact_id = value
        End Set
    End Property
    Public Property ol_client_id() As System.Nullable(Of Short)
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _ol_client_id = value
        End Set
    End Property

    ''' <summary>
    ''' Same schema-only load, builder and single Added row as Insert_rfi_project, here for
    ''' rfi_contact; exceptions reach the caller.
    ''' </summary>
    Public Function Insert_rfi_contact() As Boolean
        _da_rfi_contact = New SqlDataAdapter("SELECT * FROM rfi_contact WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_rfi_contact = New DataSet
        _da_rfi_contact.Fill(_ds_rfi_contact)

        _cmdBuilder = New SqlCommandBuilder(_da_rfi_contact)

        Dim l_row As DataRow = _ds_rfi_contact.Tables(0).NewRow
        l_row.BeginEdit()

        If (rfi_contact_id <> Nothing) Then l_row.Item("rfi_contact_id") = Me.rfi_contact_id
        If (rfi_id <> Nothing) Then l_row.Item("rfi_id") = Me.rfi_id
        If (contact_id <> Nothing) Then l_row.Item("contact_id") = Me.contact_id
        If (ol_client_id IsNot Nothing) Then l_row.Item("ol_client_id") = Me.ol_client_id

        l_row.EndEdit()

        _ds_rfi_contact.Tables(0).Rows.Add(l_row)
        _da_rfi_contact.Update(_ds_rfi_contact)

        Return True
    End Function
    ''' <summary>
    ''' Finds the row by rfi_contact_id only, overwrites the set columns and saves it. Returns False
    ''' when no row matches; other failures propagate.
    ''' </summary>
    Public Function Update_rfi_contact(ByVal p_id As Guid) As Boolean
        _da_rfi_contact = New SqlDataAdapter("SELECT * FROM rfi_contact WHERE rfi_contact_id = '" + p_id.ToString + "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_rfi_contact = New DataSet
        _da_rfi_contact.Fill(_ds_rfi_contact)

        ' As in Update_rfi, the generated UPDATE matches the original values, so a concurrent
        ' change makes Update throw.
        _cmdBuilder = New SqlCommandBuilder(_da_rfi_contact)

        'return false if no record is found
        If (_ds_rfi_contact.Tables(0).Rows.Count = 0) Then Return False

        Dim l_row As DataRow = _ds_rfi_contact.Tables(0).Rows(0)
        l_row.BeginEdit()

        If (rfi_contact_id <> Nothing) Then l_row.Item("rfi_contact_id") = Me.rfi_contact_id
        If (rfi_id <> Nothing) Then l_row.Item("rfi_id") = Me.rfi_id
        If (contact_id <> Nothing) Then l_row.Item("contact_id") = Me.contact_id
        If (ol_client_id IsNot Nothing) Then l_row.Item("ol_client_id") = Me.ol_client_id
        ' With no property set, nothing is sent but True is still returned.
        l_row.EndEdit()

        _da_rfi_contact.Update(_ds_rfi_contact)

        Return True

    End Function
    ''' <summary>
    ''' In this one-argument overload p_id is compared with rfi_id, so every contact row of that rfi
    ''' is removed at once.
    ''' </summary>
    Public Function Delete_rfi_contact(ByVal p_id As Guid) As Boolean
        Dim l_sql As String = "DELETE FROM rfi_contact WHERE rfi_id = '" + p_id.ToString + "';"
        Dim l_nativesql As New SQLNative
        Return l_nativesql.ExecuteSql(l_sql, False) <> 0
    End Function
    ''' <summary>
    ''' This overload removes a row only when both its rfi_contact_id and its rfi_id match. Passing
    ''' a link id together with a different rfi's id deletes nothing.
    ''' </summary>
    Public Function Delete_rfi_contact(ByVal rfi_contact_id As Guid, ByVal rfi_id As Guid) As Boolean
        Dim l_sql As String = "DELETE FROM rfi_contact WHERE rfi_contact_id = '" + rfi_contact_id.ToString + "' AND rfi_id='" + rfi_id.ToString + "';"
        Dim l_nativesql As New SQLNative
        Return l_nativesql.ExecuteSql(l_sql, False) <> 0
    End Function


End Class

''' <summary>
''' Same row-wrapper pattern for note_document, except that each method catches every exception and
''' turns it into False.
''' </summary>
Public Class note_document

    'class properties
    Private _note_document_id As Guid
    Private _note_id As Guid
    Private _document_id As Guid
    Private _ol_client_id As System.Nullable(Of Short)

    Private _ds_note_document As DataSet
    Private _da_note_document As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    'class methods
    Public Sub New()

    End Sub

    'class properties
    Public Property note_document_id() As Guid
        Get
            Return _note_document_id
        End Get
        Set(ByVal value As Guid)
            _note_document_id = value
        End Set
    End Property
    Public Property note_id() As Guid
        Get
            Return _note_id
        End Get
        Set(ByVal value As Guid)
            _note_id = value
        End Set
    End Property
    Public Property document_id() As Guid
        Get
            Return _document_id
        End Get
        Set(ByVal value As Guid)
            _document_id = value
        End Set
    End Property
    Public Property ol_client_id() As System.Nullable(Of Short)
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _ol_client_id = value
        End Set
    End Property

    ''' <summary>
    ''' Any failure, from a missing session connection to a rejected INSERT, is caught and reported
    ''' only as False, so the caller cannot tell the causes apart.
    ''' </summary>
    Public Function Insert_note_document() As Boolean
        Try

            _da_note_document = New SqlDataAdapter("SELECT * FROM note_document WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            _ds_note_document = New DataSet
            _da_note_document.Fill(_ds_note_document)

            _cmdBuilder = New SqlCommandBuilder(_da_note_document)

            Dim l_row As DataRow = _ds_note_document.Tables(0).NewRow
            l_row.BeginEdit()

            ' Unset Guid and Nullable properties are skipped, leaving those columns DBNull in the
            ' new row.
            If (note_document_id <> Nothing) Then l_row.Item("note_document_id") = Me.note_document_id
            If (note_id <> Nothing) Then l_row.Item("note_id") = Me.note_id
            If (document_id <> Nothing) Then l_row.Item("document_id") = Me.document_id
            If (ol_client_id IsNot Nothing) Then l_row.Item("ol_client_id") = Me.ol_client_id

            l_row.EndEdit()

            _ds_note_document.Tables(0).Rows.Add(l_row)
            ' Reaching Return True means the INSERT ran without raising an exception.
            _da_note_document.Update(_ds_note_document)

            Return True

        Catch ex As Exception
            Return False
        End Try


    End Function
    ''' <summary>
    ''' False has two meanings here: no note_document row has this id, or an exception occurred
    ''' anywhere in the load or save.
    ''' </summary>
    Public Function Update_note_document(ByVal p_id As Guid) As Boolean

        Try

            _da_note_document = New SqlDataAdapter("SELECT * FROM note_document WHERE note_document_id = '" + p_id.ToString + "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            _ds_note_document = New DataSet
            _da_note_document.Fill(_ds_note_document)

            _cmdBuilder = New SqlCommandBuilder(_da_note_document)

            'return false if no record is found
            If (_ds_note_document.Tables(0).Rows.Count = 0) Then Return False

            ' Only the first returned row is edited, and only the columns whose properties are set
            ' change.
            Dim l_row As DataRow = _ds_note_document.Tables(0).Rows(0)
            l_row.BeginEdit()

            If (note_document_id <> Nothing) Then l_row.Item("note_document_id") = Me.note_document_id
            If (note_id <> Nothing) Then l_row.Item("note_id") = Me.note_id
            If (document_id <> Nothing) Then l_row.Item("document_id") = Me.document_id
            If (ol_client_id IsNot Nothing) Then l_row.Item("ol_client_id") = Me.ol_client_id
            l_row.EndEdit()

            ' A concurrency conflict raised by Update lands in the Catch and becomes False as
            ' well.
            _da_note_document.Update(_ds_note_document)

            Return True

        Catch ex As Exception
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Matches on the table's own note_document_id, so at most the rows with that id are removed.
    ''' True requires ExecuteSql to return non-zero; any exception gives False.
    ''' </summary>
    Public Function Delete_note_document(ByVal p_id As Guid) As Boolean
        Try

            Dim l_sql As String = "DELETE FROM note_document WHERE note_document_id = '" + p_id.ToString + "';"
            Dim l_nativesql As New SQLNative
            Return l_nativesql.ExecuteSql(l_sql, False) <> 0

        Catch ex As Exception
            Return False
        End Try


    End Function


End Class

''' <summary>
''' Mirrors note_document for drawing_document, with the same catch-all False results and the same
''' per-call adapter, DataSet and builder.
''' </summary>
Public Class drawing_document

    'class properties
    Private _drawing_document_id As Guid
    Private _drawing_id As Guid
    Private _document_id As Guid
    Private _ol_client_id As System.Nullable(Of Short)

    Private _ds_drawing_document As DataSet
    Private _da_drawing_document As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    'class methods
    Public Sub New()

    End Sub

    'class properties
    Public Property drawing_document_id() As Guid
        Get
            Return _drawing_document_id
        End Get
        Set(ByVal value As Guid)
            _drawing_document_id = value
        End Set
    End Property
    Public Property drawing_id() As Guid
        Get
            Return _drawing_id
        End Get
        Set(ByVal value As Guid)
            _drawing_id = value
        End Set
    End Property
    Public Property document_id() As Guid
        Get
            Return _document_id
        End Get
        Set(ByVal value As Guid)
            _document_id = value
        End Set
    End Property
    Public Property ol_client_id() As System.Nullable(Of Short)
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _ol_client_id = value
        End Set
    End Property

    ''' <summary>
    ''' Adds one drawing_document row from the set properties; any exception during the schema load,
    ''' row build or INSERT is returned as False.
    ''' </summary>
    Public Function Insert_drawing_document() As Boolean
        Try

            _da_drawing_document = New SqlDataAdapter("SELECT * FROM drawing_document WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            _ds_drawing_document = New DataSet
            _da_drawing_document.Fill(_ds_drawing_document)

            _cmdBuilder = New SqlCommandBuilder(_da_drawing_document)

            Dim l_row As DataRow = _ds_drawing_document.Tables(0).NewRow
            l_row.BeginEdit()

            If (drawing_document_id <> Nothing) Then l_row.Item("drawing_document_id") = Me.drawing_document_id
            If (drawing_id <> Nothing) Then l_row.Item("drawing_id") = Me.drawing_id
            If (document_id <> Nothing) Then l_row.Item("document_id") = Me.document_id
            If (ol_client_id IsNot Nothing) Then l_row.Item("ol_client_id") = Me.ol_client_id

            l_row.EndEdit()

            _ds_drawing_document.Tables(0).Rows.Add(l_row)
            ' Update sends the single INSERT; if it throws, the Catch returns False.
            _da_drawing_document.Update(_ds_drawing_document)

            Return True

        Catch ex As Exception
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Loads the row whose drawing_document_id equals p_id and overwrites the set columns. False
    ''' covers both "no such row" and any exception.
    ''' </summary>
    Public Function Update_drawing_document(ByVal p_id As Guid) As Boolean

        Try

            _da_drawing_document = New SqlDataAdapter("SELECT * FROM drawing_document WHERE drawing_document_id = '" + p_id.ToString + "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            _ds_drawing_document = New DataSet
            _da_drawing_document.Fill(_ds_drawing_document)

            _cmdBuilder = New SqlCommandBuilder(_da_drawing_document)

            'return false if no record is found
            If (_ds_drawing_document.Tables(0).Rows.Count = 0) Then Return False

            Dim l_row As DataRow = _ds_drawing_document.Tables(0).Rows(0)
            l_row.BeginEdit()

            ' Setting drawing_document_id rewrites the key column; the generated UPDATE still
            ' finds the row through its original values.
            If (drawing_document_id <> Nothing) Then l_row.Item("drawing_document_id") = Me.drawing_document_id
            If (drawing_id <> Nothing) Then l_row.Item("drawing_id") = Me.drawing_id
            If (document_id <> Nothing) Then l_row.Item("document_id") = Me.document_id
            If (ol_client_id IsNot Nothing) Then l_row.Item("ol_client_id") = Me.ol_client_id
            l_row.EndEdit()

            ' With no property set the row stays Unchanged, so nothing is sent and True is
            ' returned.
            _da_drawing_document.Update(_ds_drawing_document)

            Return True

        Catch ex As Exception
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Deletes by drawing_document_id through SQLNative. A non-zero ExecuteSql result gives True;
    ''' zero or any exception gives False.
    ''' </summary>
    Public Function Delete_drawing_document(ByVal p_id As Guid) As Boolean
        Try

            Dim l_sql As String = "DELETE FROM drawing_document WHERE drawing_document_id = '" + p_id.ToString + "';"
            Dim l_nativesql As New SQLNative
            Return l_nativesql.ExecuteSql(l_sql, False) <> 0

        Catch ex As Exception
            Return False
        End Try


    End Function


End Class
