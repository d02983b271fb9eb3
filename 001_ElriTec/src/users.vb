' Maps one row of the user_table database table onto an object and writes it back through ADO.NET.
' Callers set the properties, then call Insert_users to add a new row or Update_users to overwrite
' the row with a given user_id. Both methods copy into the row only the fields that hold a value
' and let a SqlCommandBuilder produce the INSERT or UPDATE statement. Both run on the
' SqlConnection stored in the web session under "cnGlobal", so they need a current HTTP request
' with that session item in place. Delete_users flags a row through a plain UPDATE statement, and
' the shared gf_GetUserDetail reads one row on a connection of its own.
Option Explicit On
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web

''' <summary>
''' Each instance carries one user record. A field left unset is skipped when the row is written, so
''' that column keeps whatever the new or loaded DataRow already holds. The adapter, data set and
''' command builder are rebuilt by every Insert_users or Update_users call and stay on the instance
''' afterwards.
''' </summary>
Public Class users

    'local variable(s) to hold property value(s)
    Private _ds_users As DataSet        'local copy of recordset
    ''' <summary>
    ''' Its SELECT statement is the basis for the INSERT or UPDATE that the command builder
    ''' generates; it is replaced on each write call.
    ''' </summary>
    Private _da_users As SqlDataAdapter  'local copy of adapter
    ''' <summary>
    ''' Attached to _da_users so that, when the adapter's Update runs, it supplies the INSERT or
    ''' UPDATE command built from the adapter's SELECT.
    ''' </summary>
    Private _cmdBuilder As SqlCommandBuilder 'local copy of command builder
    ''' <summary>
    ''' Guid fields are plain value types, so they cannot lack a value the way the Nullable fields
    ''' can; the write methods treat a Guid equal to its default (Nothing) as unset.
    ''' </summary>
    Private _user_id As System.Guid  'local copy
    ''' <summary>
    ''' Delete_users sets the user_logon column to NULL, apart from this field.
    ''' </summary>
    Private _user_logon As String  'local copy
    Private _initials As String  'local copy
    Private _contact_id As System.Guid  'local copy
    ''' <summary>
    ''' Numeric, date and flag fields are Nullable so that "not set" can be told apart from a real
    ''' 0. The write methods test them with IsNot Nothing, which checks that a value is present.
    ''' </summary>
    Private _is_active As Nullable(Of Integer)  'local copy
    Private _comments As String  'local copy
    ''' <summary>
    ''' Written to the user_password column exactly as given; nothing in this class transforms it.
    ''' </summary>
    Private _user_password As String  'local copy
    Private _calendar_set_assigned As Nullable(Of Integer)  'local copy
    Private _create_date As Nullable(Of DateTime)  'local copy
    Private _modify_date As Nullable(Of DateTime)  'local copy
    Private _calendar_view As String  'local copy
    Private _custom_security_options As Nullable(Of Integer)  'local copy
    Private _help_web_option As String  'local copy
    Private _nSlip As String  'local copy
    Private _principal_flag As Nullable(Of Integer)  'local copy
    Private _privilege As String  'local copy
    Private _project_default As String  'local copy
    Private _simple_help_flag As Nullable(Of Integer)  'local copy
    Private _skype_default_option As Nullable(Of Integer)  'local copy
    Private _slip_date_default As String  'local copy
    Private _slip_employee_default As String  'local copy
    Private _status As String  'local copy
    Private _time_slip_type_default As String  'local copy
    ''' <summary>
    ''' The only Guid field declared Nullable, so unlike the other Guid fields it is tested with
    ''' IsNot Nothing rather than compared to the default Guid.
    ''' </summary>
    Private _web_map_url_id As Nullable(Of Guid)  'local copy
    Private _security_group_id As System.Guid  'local copy
    Private _color As String  'local copy
    Private _ol_client_id As Nullable(Of Integer)  'local copy
    Private _clc_user_name As String  'local copy
    Private _modified_by_id As System.Guid  'local copy
    Private _created_by_id As System.Guid  'local copy
    Private _is_deleted As Nullable(Of Integer)  'local copy
    Private _user_sync_options_id As System.Guid  'local copy
    Private _user_hr_id As System.Guid  'local copy
    Private _home_screen_id As System.Guid  'local copy
    ''' <summary>
    ''' These Double? values are stored and written unchanged; nothing in this class computes them.
    ''' </summary>
    Private _clc_lastwk_billable_hrs As Nullable(Of Double)  'local copy
    Private _clc_lastwk_efficiency As Nullable(Of Double)  'local copy
    Private _clc_lastyr_billable_hrs As Nullable(Of Double)  'local copy
    Private _clc_lastyr_efficiency As Nullable(Of Double)  'local copy
    Private _chart_filter_restriction As Nullable(Of Integer)  'local copy
    Private _window_height As Nullable(Of Integer)  'local copy
    Private _window_width As Nullable(Of Integer)  'local copy
    Private _window_x As Nullable(Of Integer)  'local copy
    Private _window_y As Nullable(Of Integer)  'local copy
    Private _tab_number As Nullable(Of Integer)  'local copy
    Private _flag_show_on_eff_report As Nullable(Of Integer)  'local copy
    Private _clc_below_eff_target As Nullable(Of Integer)  'local copy
    Private _qblinkid As String  'local copy
    Private _cache_serialized As String  'local copy
    Private _is_licensed As Nullable(Of Integer)  'local copy
    Private _time_project_vl_format As Nullable(Of Integer)  'local copy
    Private _flag_update_check As Nullable(Of Integer)  'local copy
    Private _todo_look_ahead As Nullable(Of Integer)  'local copy
    ''' <summary>
    ''' The only Byte field, and the only field whose property exposes the Nullable type itself.
    ''' </summary>
    Private _flag_maintain_state As Nullable(Of Byte)  'local copy

    ''' <summary>
    ''' After construction the write methods send no columns until properties are set.
    ''' </summary>
    Public Sub New()
        ' Initializes variables.
        fpSetVariableToNothing()
    End Sub

    ''' <summary>
    ''' Insert_users writes this value only when it differs from the default Guid. Update_users
    ''' writes it into the row found by p_id, so a value different from p_id changes that row's
    ''' user_id column.
    ''' </summary>
    Public Property user_id() As System.Guid
        Get
            user_id = _user_id
        End Get
        Set(ByVal Value As System.Guid)
            _user_id = Value
        End Set
    End Property

    Public Property user_logon() As String
        Get
            user_logon = _user_logon
        End Get
        Set(ByVal Value As String)
            _user_logon = Value
        End Set
    End Property

    Public Property initials() As String
        Get
            initials = _initials
        End Get
        Set(ByVal Value As String)
            _initials = Value
        End Set
    End Property

    Public Property contact_id() As System.Guid
        Get
            contact_id = _contact_id
        End Get
        Set(ByVal Value As System.Guid)
            _contact_id = Value
        End Set
    End Property

    ''' <summary>
    ''' The property is declared Integer over an Integer? field. Setting it always stores a value,
    ''' so it can never be put back to "unset" through the property. Getting it converts the field
    ''' to Integer, which raises an exception while the field has no value. The same holds for every
    ''' property whose type is the plain form of its Nullable field, including the Double and
    ''' DateTime ones.
    ''' </summary>
    Public Property is_active() As Integer
        Get
            is_active = _is_active
        End Get
        Set(ByVal Value As Integer)
            _is_active = Value
        End Set
    End Property

    Public Property comments() As String
        Get
            comments = _comments
        End Get
        Set(ByVal Value As String)
            _comments = Value
        End Set
    End Property

    Public Property user_password() As String
        Get
            user_password = _user_password
        End Get
        Set(ByVal Value As String)
            _user_password = Value
        End Set
    End Property

    Public Property calendar_set_assigned() As Integer
        Get
            calendar_set_assigned = _calendar_set_assigned
        End Get
        Set(ByVal Value As Integer)
            _calendar_set_assigned = Value
        End Set
    End Property

    ''' <summary>
    ''' Neither Insert_users nor Update_users stamps this date; the row gets one only when the
    ''' caller sets it.
    ''' </summary>
    Public Property create_date() As DateTime
        Get
            create_date = _create_date
        End Get
        Set(ByVal Value As DateTime)
            _create_date = Value
        End Set
    End Property

    Public Property modify_date() As DateTime
        Get
            modify_date = _modify_date
        End Get
        Set(ByVal Value As DateTime)
            _modify_date = Value
        End Set
    End Property

    Public Property calendar_view() As String
        Get
            calendar_view = _calendar_view
        End Get
        Set(ByVal Value As String)
            _calendar_view = Value
        End Set
    End Property

    Public Property custom_security_options() As Integer
        Get
            custom_security_options = _custom_security_options
        End Get
        Set(ByVal Value As Integer)
            _custom_security_options = Value
        End Set
    End Property

    Public Property help_web_option() As String
        Get
            help_web_option = _help_web_option
        End Get
        Set(ByVal Value As String)
            _help_web_option = Value
        End Set
    End Property

    Public Property nSlip() As String
        Get
            nSlip = _nSlip
        End Get
        Set(ByVal Value As String)
            _nSlip = Value
        End Set
    End Property

    Public Property principal_flag() As Integer
        Get
            principal_flag = _principal_flag
        End Get
        Set(ByVal Value As Integer)
            _principal_flag = Value
        End Set
    End Property

    Public Property privilege() As String
        Get
            privilege = _privilege
        End Get
        Set(ByVal Value As String)
            _privilege = Value
        End Set
    End Property

    Public Property project_default() As String
        Get
            project_default = _project_default
        End Get
        Set(ByVal Value As String)
            _project_default = Value
        End Set
    End Property

    Public Property simple_help_flag() As Integer
        Get
            simple_help_flag = _simple_help_flag
        End Get
        Set(ByVal Value As Integer)
            _simple_help_flag = Value
        End Set
    End Property

    Public Property skype_default_option() As Integer
        Get
            skype_default_option = _skype_default_option
        End Get
        Set(ByVal Value As Integer)
            _skype_default_option = Value
        End Set
    End Property

    Public Property slip_date_default() As String
        Get
            slip_date_default = _slip_date_default
        End Get
        Set(ByVal Value As String)
            _slip_date_default = Value
        End Set
    End Property

    Public Property slip_employee_default() As String
        Get
            slip_employee_default = _slip_employee_default
        End Get
        Set(ByVal Value As String)
            _slip_employee_default = Value
        End Set
    End Property

    Public Property status() As String
        Get
            status = _status
        End Get
        Set(ByVal Value As String)
            _status = Value
        End Set
    End Property

    Public Property time_slip_type_default() As String
        Get
            time_slip_type_default = _time_slip_type_default
        End Get
        Set(ByVal Value As String)
            _time_slip_type_default = Value
        End Set
    End Property

    ''' <summary>
    ''' Declared Guid over a Guid? field, so reading it before it is set raises the same conversion
    ''' exception as the Integer properties.
    ''' </summary>
    Public Property web_map_url_id() As Guid
        Get
            web_map_url_id = _web_map_url_id
        End Get
        Set(ByVal Value As Guid)
            _web_map_url_id = Value
        End Set
    End Property

    Public Property security_group_id() As System.Guid
        Get
            security_group_id = _security_group_id
        End Get
        Set(ByVal Value As System.Guid)
            _security_group_id = Value
        End Set
    End Property

    Public Property color() As String
        Get
            color = _color
        End Get
        Set(ByVal Value As String)
            _color = Value
        End Set
    End Property

    Public Property ol_client_id() As Integer
        Get
            ol_client_id = _ol_client_id
        End Get
        Set(ByVal Value As Integer)
            _ol_client_id = Value
        End Set
    End Property

    Public Property clc_user_name() As String
        Get
            clc_user_name = _clc_user_name
        End Get
        Set(ByVal Value As String)
            _clc_user_name = Value
        End Set
    End Property

    ''' <summary>
    ''' modified_by_id and created_by_id are plain Guids, written only when they differ from the
    ''' default Guid.
    ''' </summary>
    Public Property modified_by_id() As System.Guid
        Get
            modified_by_id = _modified_by_id
        End Get
        Set(ByVal Value As System.Guid)
            _modified_by_id = Value
        End Set
    End Property

    Public Property created_by_id() As System.Guid
        Get
            created_by_id = _created_by_id
        End Get
        Set(ByVal Value As System.Guid)
            _created_by_id = Value
        End Set
    End Property

    ''' <summary>
    ''' Delete_users sets this column to 1 by its own SQL; a value set here reaches the row only
    ''' through Insert_users or Update_users.
    ''' </summary>
    Public Property is_deleted() As Integer
        Get
            is_deleted = _is_deleted
        End Get
        Set(ByVal Value As Integer)
            _is_deleted = Value
        End Set
    End Property

    Public Property user_sync_options_id() As System.Guid
        Get
            user_sync_options_id = _user_sync_options_id
        End Get
        Set(ByVal Value As System.Guid)
            _user_sync_options_id = Value
        End Set
    End Property

    Public Property user_hr_id() As System.Guid
        Get
            user_hr_id = _user_hr_id
        End Get
        Set(ByVal Value As System.Guid)
            _user_hr_id = Value
        End Set
    End Property

    Public Property home_screen_id() As System.Guid
        Get
            home_screen_id = _home_screen_id
        End Get
        Set(ByVal Value As System.Guid)
            _home_screen_id = Value
        End Set
    End Property

    Public Property clc_lastwk_billable_hrs() As Double
        Get
            clc_lastwk_billable_hrs = _clc_lastwk_billable_hrs
        End Get
        Set(ByVal Value As Double)
            _clc_lastwk_billable_hrs = Value
        End Set
    End Property

    Public Property clc_lastwk_efficiency() As Double
        Get
            clc_lastwk_efficiency = _clc_lastwk_efficiency
        End Get
        Set(ByVal Value As Double)
            _clc_lastwk_efficiency = Value
        End Set
    End Property

    Public Property clc_lastyr_billable_hrs() As Double
        Get
            clc_lastyr_billable_hrs = _clc_lastyr_billable_hrs
        End Get
        Set(ByVal Value As Double)
            _clc_lastyr_billable_hrs = Value
        End Set
    End Property

    Public Property clc_lastyr_efficiency() As Double
        Get
            clc_lastyr_efficiency = _clc_lastyr_efficiency
        End Get
        Set(ByVal Value As Double)
            _clc_lastyr_efficiency = Value
        End Set
    End Property

    Public Property chart_filter_restriction() As Integer
        Get
            chart_filter_restriction = _chart_filter_restriction
        End Get
        Set(ByVal Value As Integer)
            _chart_filter_restriction = Value
        End Set
    End Property

    Public Property window_height() As Integer
        Get
            window_height = _window_height
        End Get
        Set(ByVal Value As Integer)
            _window_height = Value
        End Set
    End Property

    Public Property window_width() As Integer
        Get
            window_width = _window_width
        End Get
        Set(ByVal Value As Integer)
            _window_width = Value
        End Set
    End Property

    Public Property window_x() As Integer
        Get
            window_x = _window_x
        End Get
        Set(ByVal Value As Integer)
            _window_x = Value
        End Set
    End Property

    Public Property window_y() As Integer
        Get
            window_y = _window_y
        End Get
        Set(ByVal Value As Integer)
            _window_y = Value
        End Set
    End Property

    Public Property tab_number() As Integer
        Get
            tab_number = _tab_number
        End Get
        Set(ByVal Value As Integer)
            _tab_number = Value
        End Set
    End Property

    Public Property flag_show_on_eff_report() As Integer
        Get
            flag_show_on_eff_report = _flag_show_on_eff_report
        End Get
        Set(ByVal Value As Integer)
            _flag_show_on_eff_report = Value
        End Set
    End Property

    Public Property clc_below_eff_target() As Integer
        Get
            clc_below_eff_target = _clc_below_eff_target
        End Get
        Set(ByVal Value As Integer)
            _clc_below_eff_target = Value
        End Set
    End Property

    Public Property qblinkid() As String
        Get
            qblinkid = _qblinkid
        End Get
        Set(ByVal Value As String)
            _qblinkid = Value
        End Set
    End Property

    Public Property cache_serialized() As String
        Get
            cache_serialized = _cache_serialized
        End Get
        Set(ByVal Value As String)
            _cache_serialized = Value
        End Set
    End Property

    ''' <summary>
    ''' Delete_users sets this column to 0 together with is_deleted.
    ''' </summary>
    Public Property is_licensed() As Integer
        Get
            is_licensed = _is_licensed
        End Get
        Set(ByVal Value As Integer)
            _is_licensed = Value
        End Set
    End Property

    Public Property time_project_vl_format() As Integer
        Get
            time_project_vl_format = _time_project_vl_format
        End Get
        Set(ByVal Value As Integer)
            _time_project_vl_format = Value
        End Set
    End Property

    Public Property flag_update_check() As Integer
        Get
            flag_update_check = _flag_update_check
        End Get
        Set(ByVal Value As Integer)
            _flag_update_check = Value
        End Set
    End Property

    Public Property todo_look_ahead() As Integer
        Get
            todo_look_ahead = _todo_look_ahead
        End Get
        Set(ByVal Value As Integer)
            _todo_look_ahead = Value
        End Set
    End Property

    ''' <summary>
    ''' Because the property type matches the Nullable field, it can be read while unset and
    ''' assigned Nothing again, unlike the Integer properties.
    ''' </summary>
    Public Property flag_maintain_state() As Nullable(Of Byte)
        Get
            flag_maintain_state = _flag_maintain_state
        End Get
        Set(value As Nullable(Of Byte))
            _flag_maintain_state = value
        End Set
    End Property

    ''' <summary>
    ''' Called only from the constructor. Assigning Nothing gives strings a null reference, Nullable
    ''' fields no value and Guid fields the default Guid, which is exactly the state the write
    ''' methods skip. _flag_maintain_state is not listed here; as a newly created field it already
    ''' has no value.
    ''' </summary>
    Private Sub fpSetVariableToNothing()
        ' Resets the local copies to Nothing.

        _user_id = Nothing
        _user_logon = Nothing
        _initials = Nothing
        _contact_id = Nothing
        _is_active = Nothing
        _comments = Nothing
        _user_password = Nothing
        _calendar_set_assigned = Nothing
        _create_date = Nothing
        _modify_date = Nothing
        _calendar_view = Nothing
        _custom_security_options = Nothing
        _help_web_option = Nothing
        _nSlip = Nothing
        _principal_flag = Nothing
        _privilege = Nothing
        _project_default = Nothing
        _simple_help_flag = Nothing
        _skype_default_option = Nothing
        _slip_date_default = Nothing
        _slip_employee_default = Nothing
        _status = Nothing
        _time_slip_type_default = Nothing
        _web_map_url_id = Nothing
        _security_group_id = Nothing
        _color = Nothing
        _ol_client_id = Nothing
        _clc_user_name = Nothing
        _modified_by_id = Nothing
        _created_by_id = Nothing
        _is_deleted = Nothing
        _user_sync_options_id = Nothing
        _user_hr_id = Nothing
        _home_screen_id = Nothing
        _clc_lastwk_billable_hrs = Nothing
        _clc_lastwk_efficiency = Nothing
        _clc_lastyr_billable_hrs = Nothing
        _clc_lastyr_efficiency = Nothing
        _chart_filter_restriction = Nothing
        _window_height = Nothing
        _window_width = Nothing
        _window_x = Nothing
        _window_y = Nothing
        _tab_number = Nothing
        _flag_show_on_eff_report = Nothing
        _clc_below_eff_target = Nothing
        _qblinkid = Nothing
        _cache_serialized = Nothing
        _is_licensed = Nothing
        _time_project_vl_format = Nothing
        _flag_update_check = Nothing
        _todo_look_ahead = Nothing
    End Sub

    ''' <summary>
    ''' Adds one user_table row built from the fields that hold values. It returns True once the
    ''' adapter has saved the row. Any database, session or cast error propagates as an exception
    ''' rather than a False result.
    ''' </summary>
    Public Function Insert_users() As Boolean


        ' The WHERE 1=2 filter matches no rows, so Fill brings back only the column schema. That
        ' gives an empty table whose NewRow has every column, and a SELECT for the command builder
        ' to derive the INSERT from. The connection is cast from the session item "cnGlobal". Fill
        ' opens it if it is closed and leaves it in the state it found it.
        _da_users = New SqlDataAdapter("SELECT * FROM [user_table] WHERE 1=2;", CType(HttpContext.Current.Session.Item("cnGlobal"), SqlConnection))
        _ds_users = New DataSet()
        _da_users.Fill(_ds_users)
        ' Must exist before Update is called; it attaches to _da_users and generates the INSERT
        ' when Update meets an added row.
        _cmdBuilder = New SqlCommandBuilder(_da_users)

        ' NewRow creates a row with the table's columns, all DBNull, but it is not part of the
        ' table until Rows.Add below.
        Dim drNewRow As DataRow = _ds_users.Tables(0).NewRow()

        ' BeginEdit defers column-change checks until EndEdit, so the many assignments below are
        ' applied as one edit.
        drNewRow.BeginEdit()

        ' Comparing a Guid with Nothing compares it with the default Guid, so an unset id is left
        ' out and the column stays DBNull in the new row.
        If _user_id <> Nothing Then drNewRow.Item("user_id") = Me._user_id
        If _user_logon IsNot Nothing Then drNewRow.Item("user_logon") = Me._user_logon
        ' Unlike the other string fields, initials is tested with a value comparison rather than
        ' IsNot.
        If _initials <> Nothing Then drNewRow.Item("initials") = Me._initials
        If _contact_id <> Nothing Then drNewRow.Item("contact_id") = Me._contact_id
        ' IsNot Nothing on a Nullable field is true only when a value is present, so a stored 0 is
        ' still written. For example, setting is_active to 0 puts 0 in the row, while never
        ' setting it leaves DBNull.
        If _is_active IsNot Nothing Then drNewRow.Item("is_active") = Me._is_active
        If _comments IsNot Nothing Then drNewRow.Item("comments") = Me._comments
        If _user_password IsNot Nothing Then drNewRow.Item("user_password") = Me._user_password
        If _calendar_set_assigned IsNot Nothing Then drNewRow.Item("calendar_set_assigned") = Me._calendar_set_assigned
        If _create_date IsNot Nothing Then drNewRow.Item("create_date") = Me._create_date
        If _modify_date IsNot Nothing Then drNewRow.Item("modify_date") = Me._modify_date
        If _calendar_view IsNot Nothing Then drNewRow.Item("calendar_view") = Me._calendar_view
        If _custom_security_options IsNot Nothing Then drNewRow.Item("custom_security_options") = Me._custom_security_options
        If _help_web_option IsNot Nothing Then drNewRow.Item("help_web_option") = Me._help_web_option
        If _nSlip IsNot Nothing Then drNewRow.Item("nSlip") = Me._nSlip
        If _principal_flag IsNot Nothing Then drNewRow.Item("principal_flag") = Me._principal_flag
        If _privilege IsNot Nothing Then drNewRow.Item("privilege") = Me._privilege
        If _project_default IsNot Nothing Then drNewRow.Item("project_default") = Me._project_default
        If _simple_help_flag IsNot Nothing Then drNewRow.Item("simple_help_flag") = Me._simple_help_flag
        If _skype_default_option IsNot Nothing Then drNewRow.Item("skype_default_option") = Me._skype_default_option
        If _slip_date_default IsNot Nothing Then drNewRow.Item("slip_date_default") = Me._slip_date_default
        If _slip_employee_default IsNot Nothing Then drNewRow.Item("slip_employee_default") = Me._slip_employee_default
        If _status IsNot Nothing Then drNewRow.Item("status") = Me._status
        If _time_slip_type_default IsNot Nothing Then drNewRow.Item("time_slip_type_default") = Me._time_slip_type_default
        ' Because this field is Nullable(Of Guid), it is written whenever it holds any Guid value,
        ' including the default Guid.
        If _web_map_url_id IsNot Nothing Then drNewRow.Item("web_map_url_id") = Me._web_map_url_id
        If _security_group_id <> Nothing Then drNewRow.Item("security_group_id") = Me._security_group_id
        If _color IsNot Nothing Then drNewRow.Item("color") = Me._color
        If _ol_client_id IsNot Nothing Then drNewRow.Item("ol_client_id") = Me._ol_client_id
        If _clc_user_name IsNot Nothing Then drNewRow.Item("clc_user_name") = Me._clc_user_name
        If _modified_by_id <> Nothing Then drNewRow.Item("modified_by_id") = Me._modified_by_id
        If _created_by_id <> Nothing Then drNewRow.Item("created_by_id") = Me._created_by_id
        If _is_deleted IsNot Nothing Then drNewRow.Item("is_deleted") = Me._is_deleted
        If _user_sync_options_id <> Nothing Then drNewRow.Item("user_sync_options_id") = Me._user_sync_options_id
        If _user_hr_id <> Nothing Then drNewRow.Item("user_hr_id") = Me._user_hr_id
        If _home_screen_id <> Nothing Then drNewRow.Item("home_screen_id") = Me._home_screen_id
        If _clc_lastwk_billable_hrs IsNot Nothing Then drNewRow.Item("clc_lastwk_billable_hrs") = Me._clc_lastwk_billable_hrs
        If _clc_lastwk_efficiency IsNot Nothing Then drNewRow.Item("clc_lastwk_efficiency") = Me._clc_lastwk_efficiency
        If _clc_lastyr_billable_hrs IsNot Nothing Then drNewRow.Item("clc_lastyr_billable_hrs") = Me._clc_lastyr_billable_hrs
        If _clc_lastyr_efficiency IsNot Nothing Then drNewRow.Item("clc_lastyr_efficiency") = Me._clc_lastyr_efficiency
        If _chart_filter_restriction IsNot Nothing Then drNewRow.Item("chart_filter_restriction") = Me._chart_filter_restriction
        If _window_height IsNot Nothing Then drNewRow.Item("window_height") = Me._window_height
        If _window_width IsNot Nothing Then drNewRow.Item("window_width") = Me._window_width
        If _window_x IsNot Nothing Then drNewRow.Item("window_x") = Me._window_x
        If _window_y IsNot Nothing Then drNewRow.Item("window_y") = Me._window_y
        If _tab_number IsNot Nothing Then drNewRow.Item("tab_number") = Me._tab_number
        If _flag_show_on_eff_report IsNot Nothing Then drNewRow.Item("flag_show_on_eff_report") = Me._flag_show_on_eff_report
        If _clc_below_eff_target IsNot Nothing Then drNewRow.Item("clc_below_eff_target") = Me._clc_below_eff_target
        If _qblinkid IsNot Nothing Then drNewRow.Item("qblinkid") = Me._qblinkid
        If _cache_serialized IsNot Nothing Then drNewRow.Item("cache_serialized") = Me._cache_serialized
        If _is_licensed IsNot Nothing Then drNewRow.Item("is_licensed") = Me._is_licensed
        If _time_project_vl_format IsNot Nothing Then drNewRow.Item("time_project_vl_format") = Me._time_project_vl_format
        If _flag_update_check IsNot Nothing Then drNewRow.Item("flag_update_check") = Me._flag_update_check
        If _todo_look_ahead IsNot Nothing Then drNewRow.Item("todo_look_ahead") = Me._todo_look_ahead
        ' Reads the field directly, while Update_users reaches the same value through the
        ' property.
        If _flag_maintain_state IsNot Nothing Then drNewRow.Item("flag_maintain_state") = Me._flag_maintain_state

        drNewRow.EndEdit()
        ' Adding the row marks it Added, and that state makes Update issue an INSERT for it.
        _ds_users.Tables(0).Rows.Add(drNewRow)

        ' Sends the single added row; a constraint or connection failure throws here and the
        ' function does not return.
        _da_users.Update(_ds_users)
        ' Reached only after Update succeeds, so this function has no path that returns False.
        Insert_users = True
    End Function

    ''' <summary>
    ''' Loads the row whose user_id equals p_id, overwrites its columns with the fields that hold
    ''' values, and saves it. It returns False when no row matches. Columns whose fields are unset
    ''' keep the values just read from the database, so an object with only a few properties set
    ''' updates only those columns.
    ''' </summary>
    Public Function Update_users(ByVal p_id As Guid) As Boolean


        ' p_id is passed as a UniqueIdentifier parameter, and the query runs on the same session
        ' connection "cnGlobal" as Insert_users.
        Dim selectCommand As New SqlCommand("SELECT * FROM [user_table] WHERE user_id = @user_id;", CType(HttpContext.Current.Session.Item("cnGlobal"), SqlConnection))
        selectCommand.Parameters.Add(New SqlParameter("@user_id", System.Data.SqlDbType.UniqueIdentifier)).Value = p_id
        _da_users = New SqlDataAdapter(selectCommand)
        _ds_users = New DataSet()

        _da_users.Fill(_ds_users)
        ' The command builder derives the UPDATE from this SELECT and needs the result to carry
        ' key column information to build its WHERE clause.
        _cmdBuilder = New SqlCommandBuilder(_da_users)


        ' Zero rows means no user with that id; the adapter and command builder stay in the fields
        ' even on this path.
        If (_ds_users.Tables(0).Rows.Count = 0) Then
            Return False 'no match found
        Else

            ' Only the first returned row is edited and saved.
            Dim currentRow As DataRow = _ds_users.Tables(0).Rows(0)

            currentRow.BeginEdit()

            ' If _user_id is set and differs from p_id, this rewrites the loaded row's key column.
            ' For example, loading by id A with _user_id set to B saves the row with B.
            If _user_id <> Nothing Then currentRow.Item("user_id") = Me._user_id
            If _user_logon IsNot Nothing Then currentRow.Item("user_logon") = Me._user_logon
            If _initials <> Nothing Then currentRow.Item("initials") = Me._initials
            If _contact_id <> Nothing Then currentRow.Item("contact_id") = Me._contact_id
            If _is_active IsNot Nothing Then currentRow.Item("is_active") = Me._is_active
            If _comments IsNot Nothing Then currentRow.Item("comments") = Me._comments
            If _user_password IsNot Nothing Then currentRow.Item("user_password") = Me._user_password
            If _calendar_set_assigned IsNot Nothing Then currentRow.Item("calendar_set_assigned") = Me._calendar_set_assigned
            If _create_date IsNot Nothing Then currentRow.Item("create_date") = Me._create_date
            If _modify_date IsNot Nothing Then currentRow.Item("modify_date") = Me._modify_date
            If _calendar_view IsNot Nothing Then currentRow.Item("calendar_view") = Me._calendar_view
            If _custom_security_options IsNot Nothing Then currentRow.Item("custom_security_options") = Me._custom_security_options
            If _help_web_option IsNot Nothing Then currentRow.Item("help_web_option") = Me._help_web_option
            If _nSlip IsNot Nothing Then currentRow.Item("nSlip") = Me._nSlip
            If _principal_flag IsNot Nothing Then currentRow.Item("principal_flag") = Me._principal_flag
            If _privilege IsNot Nothing Then currentRow.Item("privilege") = Me._privilege
            If _project_default IsNot Nothing Then currentRow.Item("project_default") = Me._project_default
            If _simple_help_flag IsNot Nothing Then currentRow.Item("simple_help_flag") = Me._simple_help_flag
            If _skype_default_option IsNot Nothing Then currentRow.Item("skype_default_option") = Me._skype_default_option
            If _slip_date_default IsNot Nothing Then currentRow.Item("slip_date_default") = Me._slip_date_default
            If _slip_employee_default IsNot Nothing Then currentRow.Item("slip_employee_default") = Me._slip_employee_default
            If _status IsNot Nothing Then currentRow.Item("status") = Me._status
            If _time_slip_type_default IsNot Nothing Then currentRow.Item("time_slip_type_default") = Me._time_slip_type_default
            If _web_map_url_id IsNot Nothing Then currentRow.Item("web_map_url_id") = Me._web_map_url_id
            If _security_group_id <> Nothing Then currentRow.Item("security_group_id") = Me._security_group_id
            If _color IsNot Nothing Then currentRow.Item("color") = Me._color
            If _ol_client_id IsNot Nothing Then currentRow.Item("ol_client_id") = Me._ol_client_id
            If _clc_user_name IsNot Nothing Then currentRow.Item("clc_user_name") = Me._clc_user_name
            If _modified_by_id <> Nothing Then currentRow.Item("modified_by_id") = Me._modified_by_id
            If _created_by_id <> Nothing Then currentRow.Item("created_by_id") = Me._created_by_id
            If _is_deleted IsNot Nothing Then currentRow.Item("is_deleted") = Me._is_deleted
            If _user_sync_options_id <> Nothing Then currentRow.Item("user_sync_options_id") = Me._user_sync_options_id
            If _user_hr_id <> Nothing Then currentRow.Item("user_hr_id") = Me._user_hr_id
            If _home_screen_id <> Nothing Then currentRow.Item("home_screen_id") = Me._home_screen_id
            If _clc_lastwk_billable_hrs IsNot Nothing Then currentRow.Item("clc_lastwk_billable_hrs") = Me._clc_lastwk_billable_hrs
            If _clc_lastwk_efficiency IsNot Nothing Then currentRow.Item("clc_lastwk_efficiency") = Me._clc_lastwk_efficiency
            If _clc_lastyr_billable_hrs IsNot Nothing Then currentRow.Item("clc_lastyr_billable_hrs") = Me._clc_lastyr_billable_hrs
            If _clc_lastyr_efficiency IsNot Nothing Then currentRow.Item("clc_lastyr_efficiency") = Me._clc_lastyr_efficiency
            If _chart_filter_restriction IsNot Nothing Then currentRow.Item("chart_filter_restriction") = Me._chart_filter_restriction
            If _window_height IsNot Nothing Then currentRow.Item("window_height") = Me._window_height
            If _window_width IsNot Nothing Then currentRow.Item("window_width") = Me._window_width
            If _window_x IsNot Nothing Then currentRow.Item("window_x") = Me._window_x
            If _window_y IsNot Nothing Then currentRow.Item("window_y") = Me._window_y
            If _tab_number IsNot Nothing Then currentRow.Item("tab_number") = Me._tab_number
            If _flag_show_on_eff_report IsNot Nothing Then currentRow.Item("flag_show_on_eff_report") = Me._flag_show_on_eff_report
            If _clc_below_eff_target IsNot Nothing Then currentRow.Item("clc_below_eff_target") = Me._clc_below_eff_target
            If _qblinkid IsNot Nothing Then currentRow.Item("qblinkid") = Me._qblinkid
            If _cache_serialized IsNot Nothing Then currentRow.Item("cache_serialized") = Me._cache_serialized
            If _is_licensed IsNot Nothing Then currentRow.Item("is_licensed") = Me._is_licensed
            If _time_project_vl_format IsNot Nothing Then currentRow.Item("time_project_vl_format") = Me._time_project_vl_format
            If _flag_update_check IsNot Nothing Then currentRow.Item("flag_update_check") = Me._flag_update_check
            If _todo_look_ahead IsNot Nothing Then currentRow.Item("todo_look_ahead") = Me._todo_look_ahead
            ' Goes through the property, which returns the same Nullable value as the field, so
            ' the test matches the field test in Insert_users.
            If flag_maintain_state IsNot Nothing Then currentRow.Item("flag_maintain_state") = Me.flag_maintain_state

            currentRow.EndEdit()
            ' The row is now Modified, so Update sends the UPDATE generated by the command
            ' builder; a failure throws rather than returning False.
            _da_users.Update(_ds_users)
            Return True
        End If

    End Function

    ''' <summary>
    ''' The row is not removed, so gf_GetUserDetail still returns it afterwards. Unlike the other
    ''' write methods, this one runs through a SQLNative object instead of the session connection,
    ''' and it uses none of this instance's fields.
    ''' </summary>
    Public Function Delete_users(ByVal p_id As Guid) As Boolean


        ' Marks the user as deleted and unlicensed and clears the logon.

        Dim strSQL As String = "UPDATE [user_table] SET is_deleted = 1, is_licensed = 0, user_logon = NULL WHERE user_id = '" & p_id.ToString & "';"
        ' The id is placed in the SQL text as Guid.ToString, which gives the hyphenated form
        ' inside the quotes.
        Dim sqlnObj As New SQLNative()
        ' The value ExecuteSql returns is converted to Boolean with CType and passed straight
        ' back, so the caller's success test rests on that value.
        Return CType((sqlnObj.ExecuteSql(strSQL, False)), Boolean)

    End Function


    ''' <summary>
    ''' Shared, so it needs neither a users instance nor a web session. It builds its own
    ''' SqlConnection from SQLNative's ConnectionString and reads one user row into a DataTable
    ''' named UserDetail. A missing id gives a table with the columns and zero rows, not Nothing.
    ''' </summary>
    Public Shared Function gf_GetUserDetail(ByVal user_id As Guid) As System.Data.DataTable

        'Purpose: return specific user record

        Try
            Dim _sqlnObj As New SQLNative
            ' Using closes and disposes the connection when the Return below leaves the block, and
            ' the filled DataTable stays usable after that because it holds its own rows.
            Using sql1 As SqlConnection = New SqlConnection(_sqlnObj.ConnectionString)
                ' A newly built connection starts closed, so in practice this always opens it.
                If sql1.State <> ConnectionState.Open Then
                    sql1.Open()
                End If

                Dim selectCommand As SqlCommand = sql1.CreateCommand
                With selectCommand
                    .CommandText = "SELECT * FROM [user_table] as u WHERE u.user_id = @user_id"
                    .CommandType = CommandType.Text
                    ' No transaction is attached, so the read runs on its own.
                    .Transaction = Nothing
                    .Parameters.Add(New SqlParameter("@user_id", System.Data.SqlDbType.UniqueIdentifier)).Value = user_id
                End With

                Dim dt As New DataTable("UserDetail")
                Dim TimeSlips As New SqlDataAdapter(selectCommand)
                ' Fill runs on the already open connection and leaves it open for the Using block
                ' to close.
                TimeSlips.Fill(dt)

                Return dt

            End Using

        Catch sqlex As SqlException
            ' Both handlers rethrow the caught exception, so callers receive the same SqlException
            ' or other exception, and no table is returned on error.
            Throw sqlex
        Catch ex As Exception
            Throw ex
        End Try


    End Function


End Class
