' Holds one ol_client record in memory, with one property per table column, and writes it to the
' database through ADO.NET. Every backing field starts as Nothing, meaning "not set".
' Insert_ol_Client and Update_ol_Client copy only the set fields into a DataRow, then a
' SqlDataAdapter with SqlCommandBuilder-generated commands sends the INSERT or UPDATE over the
' session connection under cnGlobal. The usual order is: create the object, assign the properties
' to write, then call Insert_ol_Client, or Update_ol_Client with the row's id. ParamList lets an
' update clear eff_control_hrs to NULL, and Delete_ol_Client removes a row by id without touching
' the object's fields.
Imports System.Data.SqlClient
Imports System.Web

Public Class ol_client

    ''' <summary>
    ''' These three objects are rebuilt by every Insert_ol_Client or Update_ol_Client call and keep
    ''' only the latest call's instances. The builder attaches itself to the adapter and supplies
    ''' its INSERT or UPDATE command when Update runs.
    ''' </summary>
    Private _ds_ol_Client As DataSet
    Private _da_ol_Client As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder
    
    ''' <summary>
    ''' Returns every backing field to the unset state: strings and byte arrays become Nothing,
    ''' nullable numbers lose their value and the Guid takes its default. ParamList and the ADO.NET
    ''' objects are not reset.
    ''' </summary>
    Private Sub fpSetVariableToNothing()

        _phone = Nothing
        _state = Nothing
        _city = Nothing
        _company_name = Nothing
        _license = Nothing
        _address1 = Nothing
        _zip = Nothing
        _id = Nothing
        _address2 = Nothing
        _email = Nothing
        _ol_client_id = Nothing
        _fax = Nothing
        _url = Nothing
        _home_logo = Nothing
        _country = Nothing
        _license_count = Nothing
        _report_header = Nothing
        _report_footer = Nothing
        _invoice_header = Nothing
        _invoice_footer = Nothing
        _calcs_run_after_data_load = Nothing
        _eff_control_hrs = Nothing
        _eff_threshold = Nothing
        _eff_emp_avg_last_wk = Nothing
        _eff_emp_avg_last_yr = Nothing
        _update_version_run = Nothing
        _eo_version = Nothing
        _vl_cache = Nothing
        _major_version = Nothing
        _minor_version = Nothing
        _backup_daily_hour = Nothing
        _backup_flag_active = Nothing
        _backup_hourly_end_hour = Nothing
        _backup_hourly_frequency = Nothing
        _backup_hourly_start_hour = Nothing
        _backup_hourly_weekdays = Nothing
        _backup_path = Nothing
        _backup_server = Nothing
        _backup_type = Nothing
        _flag_secure_login = Nothing
        _productcode = Nothing


    End Sub

    ''' <summary>
    ''' Optional list of column names to write even when their field is unset. Update_ol_Client
    ''' looks only for "eff_control_hrs", using ArrayList.Contains, so the match is exact and
    ''' case-sensitive.
    ''' </summary>
    Private _ParamList As ArrayList
    Public Property ParamList() As ArrayList
        Get
            Return _ParamList
        End Get
        Set(value As ArrayList)
            _ParamList = value

        End Set
    End Property

    ''' <summary>
    ''' For string fields, Nothing means unset and the column is left alone, while an empty string
    ''' counts as set and is written as empty text.
    ''' </summary>
    Private _phone As String

    Public Property phone() As String
        Get
            Return _phone
        End Get
        Set(ByVal Value As String)
            _phone = Value

        End Set

    End Property

    Private _state As String

    Public Property state() As String
        Get
            Return _state
        End Get
        Set(ByVal Value As String)
            _state = Value

        End Set

    End Property

    Private _city As String

    Public Property city() As String
        Get
            Return _city
        End Get
        Set(ByVal Value As String)
            _city = Value

        End Set

    End Property

    Private _company_name As String

    Public Property company_name() As String
        Get
            Return _company_name
        End Get
        Set(ByVal Value As String)
            _company_name = Value

        End Set

    End Property

    Private _license As String

    Public Property license() As String
        Get
            Return _license
        End Get
        Set(ByVal Value As String)
            _license = Value

        End Set

    End Property

    Private _address1 As String

    Public Property address1() As String
        Get
            Return _address1
        End Get
        Set(ByVal Value As String)
            _address1 = Value

        End Set

    End Property

    Private _zip As String

    Public Property zip() As String
        Get
            Return _zip
        End Get
        Set(ByVal Value As String)
            _zip = Value

        End Set

    End Property

    ''' <summary>
    ''' A Guid cannot be Nothing, so both save methods treat a Guid equal to its default value as
    ''' unset.
    ''' </summary>
    Private _id As Guid

    Public Property id() As Guid
        Get
            Return _id
        End Get
        Set(ByVal Value As Guid)
            _id = Value

        End Set

    End Property

    Private _address2 As String

    Public Property address2() As String
        Get
            Return _address2
        End Get
        Set(ByVal Value As String)
            _address2 = Value

        End Set

    End Property

    Private _email As String

    Public Property email() As String
        Get
            Return _email
        End Get
        Set(ByVal Value As String)
            _email = Value

        End Set

    End Property

    ''' <summary>
    ''' Numeric backing fields are nullable so that unset can be told apart from zero, even though
    ''' the properties expose plain Integer or Double.
    ''' </summary>
    Private _ol_client_id As Integer?

    Public Property ol_client_id() As Integer
        Get
            ' Converting an empty Integer? to Integer throws InvalidOperationException, so reading
            ' this before it is assigned fails. The same holds for every numeric property in this
            ' class.
            Return _ol_client_id
        End Get
        Set(ByVal Value As Integer)
            ' Any assigned number, including 0, gives the field a value, so the property cannot be
            ' put back to unset. Only fpSetVariableToNothing or a new instance clears it.
            _ol_client_id = Value

        End Set

    End Property

    Private _fax As String

    Public Property fax() As String
        Get
            Return _fax
        End Get
        Set(ByVal Value As String)
            _fax = Value

        End Set

    End Property

    Private _url As String

    Public Property url() As String
        Get
            Return _url
        End Get
        Set(ByVal Value As String)
            _url = Value

        End Set

    End Property

    ''' <summary>
    ''' Byte array properties keep the caller's array itself, so changes made to that array before a
    ''' save show up in what gets written.
    ''' </summary>
    Private _home_logo As Byte()

    Public Property home_logo() As Byte()
        Get
            Return _home_logo
        End Get
        Set(ByVal Value As Byte())
            _home_logo = Value

        End Set

    End Property

    Private _country As String

    Public Property country() As String
        Get
            Return _country
        End Get
        Set(ByVal Value As String)
            _country = Value

        End Set

    End Property

    Private _license_count As Integer?

    Public Property license_count() As Integer
        Get
            Return _license_count
        End Get
        Set(ByVal Value As Integer)
            _license_count = Value

        End Set

    End Property

    Private _report_header As Byte()

    Public Property report_header() As Byte()
        Get
            Return _report_header
        End Get
        Set(ByVal Value As Byte())
            _report_header = Value

        End Set

    End Property

    Private _report_footer As Byte()

    Public Property report_footer() As Byte()
        Get
            Return _report_footer
        End Get
        Set(ByVal Value As Byte())
            _report_footer = Value

        End Set

    End Property

    Private _invoice_header As Byte()

    Public Property invoice_header() As Byte()
        Get
            Return _invoice_header
        End Get
        Set(ByVal Value As Byte())
            _invoice_header = Value

        End Set

    End Property

    Private _invoice_footer As Byte()

    Public Property invoice_footer() As Byte()
        Get
            Return _invoice_footer
        End Get
        Set(ByVal Value As Byte())
            _invoice_footer = Value

        End Set

    End Property

    Private _calcs_run_after_data_load As Integer?

    Public Property calcs_run_after_data_load() As Integer
        Get
            Return _calcs_run_after_data_load
        End Get
        Set(ByVal Value As Integer)
            _calcs_run_after_data_load = Value

        End Set

    End Property

    Private _eff_control_hrs As Integer?

    Public Property eff_control_hrs() As Integer
        Get
            Return _eff_control_hrs
        End Get
        Set(ByVal Value As Integer)
            _eff_control_hrs = Value

        End Set

    End Property

    Private _eff_threshold As Double?

    Public Property eff_threshold() As Double
        Get
            Return _eff_threshold
        End Get
        Set(ByVal Value As Double)
            _eff_threshold = Value

        End Set

    End Property

    Private _eff_emp_avg_last_wk As Double?

    Public Property eff_emp_avg_last_wk() As Double
        Get
            Return _eff_emp_avg_last_wk
        End Get
        Set(ByVal Value As Double)
            _eff_emp_avg_last_wk = Value

        End Set

    End Property

    Private _eff_emp_avg_last_yr As Double?

    Public Property eff_emp_avg_last_yr() As Double
        Get
            Return _eff_emp_avg_last_yr
        End Get
        Set(ByVal Value As Double)
            _eff_emp_avg_last_yr = Value

        End Set

    End Property

    Private _update_version_run As Integer?

    Public Property update_version_run() As Integer
        Get
            Return _update_version_run
        End Get
        Set(ByVal Value As Integer)
            _update_version_run = Value

        End Set

    End Property

    Private _eo_version As Integer?

    Public Property eo_version() As Integer
        Get
            Return _eo_version
        End Get
        Set(ByVal Value As Integer)
            _eo_version = Value

        End Set

    End Property

    Private _vl_cache As String

    Public Property vl_cache() As String
        Get
            Return _vl_cache
        End Get
        Set(ByVal Value As String)
            _vl_cache = Value

        End Set

    End Property

    Private _major_version As Integer?

    Public Property major_version() As Integer
        Get
            Return _major_version
        End Get
        Set(ByVal Value As Integer)
            _major_version = Value

        End Set

    End Property

    Private _minor_version As Integer?

    Public Property minor_version() As Integer
        Get
            Return _minor_version
        End Get
        Set(ByVal Value As Integer)
            _minor_version = Value

        End Set

    End Property

    Private _backup_daily_hour As Integer?

    Public Property backup_daily_hour() As Integer
        Get
            Return _backup_daily_hour
        End Get
        Set(ByVal Value As Integer)
            _backup_daily_hour = Value

        End Set

    End Property

    Private _backup_flag_active As Integer?

    Public Property backup_flag_active() As Integer
        Get
            Return _backup_flag_active
        End Get
        Set(ByVal Value As Integer)
            _backup_flag_active = Value

        End Set

    End Property

    Private _backup_hourly_end_hour As Integer?

    Public Property backup_hourly_end_hour() As Integer
        Get
            Return _backup_hourly_end_hour
        End Get
        Set(ByVal Value As Integer)
            _backup_hourly_end_hour = Value

        End Set

    End Property

    Private _backup_hourly_frequency As Integer?

    Public Property backup_hourly_frequency() As Integer
        Get
            Return _backup_hourly_frequency
        End Get
        Set(ByVal Value As Integer)
            _backup_hourly_frequency = Value

        End Set

    End Property

    Private _backup_hourly_start_hour As Integer?

    Public Property backup_hourly_start_hour() As Integer
        Get
            Return _backup_hourly_start_hour
        End Get
        Set(ByVal Value As Integer)
            _backup_hourly_start_hour = Value

        End Set

    End Property

    Private _backup_hourly_weekdays As String

    Public Property backup_hourly_weekdays() As String
        Get
            Return _backup_hourly_weekdays
        End Get
        Set(ByVal Value As String)
            _backup_hourly_weekdays = Value

        End Set

    End Property

    Private _backup_path As String

    Public Property backup_path() As String
        Get
            Return _backup_path
        End Get
        Set(ByVal Value As String)
            _backup_path = Value

        End Set

    End Property

    Private _backup_server As String

    Public Property backup_server() As String
        Get
            Return _backup_server
        End Get
        Set(ByVal Value As String)
            _backup_server = Value

        End Set

    End Property

    Private _backup_type As Integer?

    Public Property backup_type() As Integer
        Get
            Return _backup_type
        End Get
        Set(ByVal Value As Integer)
            _backup_type = Value

        End Set

    End Property

    Private _flag_secure_login As Integer?

    Public Property flag_secure_login() As Integer
        Get
            Return _flag_secure_login
        End Get
        Set(ByVal Value As Integer)
            _flag_secure_login = Value

        End Set

    End Property

    ''' <summary>
    ''' The empty-string initializer runs before the constructor body, which resets this field to
    ''' Nothing, so productcode is written only after an explicit assignment.
    ''' </summary>
    Private _productcode As String = ""

    Public Property productcode() As String
        Get
            Return _productcode
        End Get
        Set(ByVal Value As String)
            _productcode = Value

        End Set

    End Property


    ''' <summary>
    ''' Inserts a new ol_client row built from the set fields and returns True once the adapter has
    ''' sent it; failures propagate as exceptions. Columns whose fields are unset stay DBNull in the
    ''' new row.
    ''' </summary>
    Public Function Insert_ol_Client() As Boolean
        ' WHERE 1=2 matches no row, so Fill brings back only the table's columns. That empty
        ' schema gives NewRow the right column names and lets the command builder derive an INSERT
        ' from this SELECT.
        _da_ol_Client = New SqlDataAdapter("SELECT * FROM ol_client WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_ol_Client = New DataSet()
        _da_ol_Client.Fill(_ds_ol_Client)
        _cmdBuilder = New SqlCommandBuilder(_da_ol_Client)

        Dim _newRow As DataRow
        _newRow = _ds_ol_Client.Tables(0).NewRow()
        _newRow.BeginEdit()
        ' Each column is assigned only when its field is set; on a nullable number, Is Nothing
        ' tests HasValue. For example, a license_count never assigned leaves its column DBNull,
        ' while license_count = 0 writes 0.
        If Not _phone Is Nothing Then
            _newRow("phone") = _phone
        End If
        If Not _state Is Nothing Then
            _newRow("state") = _state
        End If
        If Not _city Is Nothing Then
            _newRow("city") = _city
        End If
        If Not _company_name Is Nothing Then
            _newRow("company_name") = _company_name
        End If
        If Not _license Is Nothing Then
            _newRow("license") = _license
        End If
        If Not _address1 Is Nothing Then
            _newRow("address1") = _address1
        End If
        If Not _zip Is Nothing Then
            _newRow("zip") = _zip
        End If
        ' The Guid is compared with its default value, so an id that was never assigned is left
        ' DBNull in the new row.
        If _id <> Nothing Then
            _newRow("id") = _id
        End If
        If Not _address2 Is Nothing Then
            _newRow("address2") = _address2
        End If
        If Not _email Is Nothing Then
            _newRow("email") = _email
        End If
        If Not _ol_client_id Is Nothing Then
            _newRow("ol_client_id") = _ol_client_id
        End If
        If Not _fax Is Nothing Then
            _newRow("fax") = _fax
        End If
        If Not _url Is Nothing Then
            _newRow("url") = _url
        End If
        If Not _home_logo Is Nothing Then
            _newRow("home_logo") = _home_logo
        End If
        If Not _country Is Nothing Then
            _newRow("country") = _country
        End If
        If Not _license_count Is Nothing Then
            _newRow("license_count") = _license_count
        End If
        If Not _report_header Is Nothing Then
            _newRow("report_header") = _report_header
        End If
        If Not _report_footer Is Nothing Then
            _newRow("report_footer") = _report_footer
        End If
        If Not _invoice_header Is Nothing Then
            _newRow("invoice_header") = _invoice_header
        End If
        If Not _invoice_footer Is Nothing Then
            _newRow("invoice_footer") = _invoice_footer
        End If
        If Not _calcs_run_after_data_load Is Nothing Then
            _newRow("calcs_run_after_data_load") = _calcs_run_after_data_load
        End If
        If Not _eff_control_hrs Is Nothing Then
            _newRow("eff_control_hrs") = _eff_control_hrs
        End If
        If Not _eff_threshold Is Nothing Then
            _newRow("eff_threshold") = _eff_threshold
        End If
        If Not _eff_emp_avg_last_wk Is Nothing Then
            _newRow("eff_emp_avg_last_wk") = _eff_emp_avg_last_wk
        End If
        If Not _eff_emp_avg_last_yr Is Nothing Then
            _newRow("eff_emp_avg_last_yr") = _eff_emp_avg_last_yr
        End If
        If Not _update_version_run Is Nothing Then
            _newRow("update_version_run") = _update_version_run
        End If
        If Not _eo_version Is Nothing Then
            _newRow("eo_version") = _eo_version
        End If
        If Not _vl_cache Is Nothing Then
            _newRow("vl_cache") = _vl_cache
        End If
        If Not _major_version Is Nothing Then
            _newRow("major_version") = _major_version
        End If
        If Not _minor_version Is Nothing Then
            _newRow("minor_version") = _minor_version
        End If
        If Not _backup_daily_hour Is Nothing Then
            _newRow("backup_daily_hour") = _backup_daily_hour
        End If
        If Not _backup_flag_active Is Nothing Then
            _newRow("backup_flag_active") = _backup_flag_active
        End If
        If Not _backup_hourly_end_hour Is Nothing Then
            _newRow("backup_hourly_end_hour") = _backup_hourly_end_hour
        End If
        If Not _backup_hourly_frequency Is Nothing Then
            _newRow("backup_hourly_frequency") = _backup_hourly_frequency
        End If
        If Not _backup_hourly_start_hour Is Nothing Then
            _newRow("backup_hourly_start_hour") = _backup_hourly_start_hour
        End If
        If Not _backup_hourly_weekdays Is Nothing Then
            _newRow("backup_hourly_weekdays") = _backup_hourly_weekdays
        End If
        If Not _backup_path Is Nothing Then
            _newRow("backup_path") = _backup_path
        End If
        If Not _backup_server Is Nothing Then
            _newRow("backup_server") = _backup_server
        End If
        If Not _backup_type Is Nothing Then
            _newRow("backup_type") = _backup_type
        End If
        If Not _flag_secure_login Is Nothing Then
            _newRow("flag_secure_login") = _flag_secure_login
        End If
        If Not _productcode Is Nothing Then
            _newRow("productcode") = _productcode
        End If
        ' Closes the edit so the assigned values become the row's current values before the row
        ' joins the table.
        _newRow.EndEdit()
        ' Adding the row marks it Added; a row left detached would not be sent by Update.
        _ds_ol_Client.Tables(0).Rows.Add(_newRow)

        ' Update(DataSet) works on the table named "Table", the same default name Fill gave it,
        ' and sends one INSERT for the Added row.
        _da_ol_Client.Update(_ds_ol_Client)

        ' True is the only value returned; a failure arrives as an exception from Fill or Update.
        Return True
    End Function
    
    ''' <summary>
    ''' Loads the row whose id equals p_id, overwrites the columns whose fields are set, and writes
    ''' the change back. Returns False with nothing written when no row matches, and True otherwise.
    ''' </summary>
    Public Function Update_ol_Client(ByVal p_id As Guid) As Boolean
        
        ' The command builder bases its UPDATE on this SELECT, so it must stay a single-table
        ' query that returns the key column.
        _da_ol_Client = New SqlDataAdapter("SELECT * FROM ol_client WHERE id = '" + p_id.ToString + "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_ol_Client = New DataSet()
        _da_ol_Client.Fill(_ds_ol_Client)
        ' SqlCommandBuilder can build the UPDATE only if the selected columns include a primary
        ' key or unique column. Its generated WHERE clause compares the original values, so a row
        ' changed elsewhere after Fill makes Update throw DBConcurrencyException.
        _cmdBuilder = New SqlCommandBuilder(_da_ol_Client)

        ' Nothing is changed when no row has this id.
        If (_ds_ol_Client.Tables(0).Rows.Count = 0) Then
            Return False 'do nothing. only edit client we own

        End If

        Dim _editRow As DataRow
        ' Only the first returned row is edited; any other rows with the same id are left as they
        ' are.
        _editRow = _ds_ol_Client.Tables(0).Rows(0)
        _editRow.BeginEdit()
        ' Set fields overwrite their columns and unset fields keep the stored value. Assigning
        ' city = "" blanks the column, while leaving city as Nothing keeps the existing city.
        If Not _phone Is Nothing Then
            _editRow("phone") = _phone
        End If
        If Not _state Is Nothing Then
            _editRow("state") = _state
        End If
        If Not _city Is Nothing Then
            _editRow("city") = _city
        End If
        If Not _company_name Is Nothing Then
            _editRow("company_name") = _company_name
        End If
        If Not _license Is Nothing Then
            _editRow("license") = _license
        End If
        If Not _address1 Is Nothing Then
            _editRow("address1") = _address1
        End If
        If Not _zip Is Nothing Then
            _editRow("zip") = _zip
        End If
        ' When id holds a Guid other than p_id, this overwrites the row's id column, so the row
        ' ends up under the new id.
        If _id <> Nothing Then
            _editRow("id") = _id
        End If
        If Not _address2 Is Nothing Then
            _editRow("address2") = _address2
        End If
        If Not _email Is Nothing Then
            _editRow("email") = _email
        End If
        If Not _ol_client_id Is Nothing Then
            _editRow("ol_client_id") = _ol_client_id
        End If
        If Not _fax Is Nothing Then
            _editRow("fax") = _fax
        End If
        If Not _url Is Nothing Then
            _editRow("url") = _url
        End If
        If Not _home_logo Is Nothing Then
            _editRow("home_logo") = _home_logo
        End If
        If Not _country Is Nothing Then
            _editRow("country") = _country
        End If
        If Not _license_count Is Nothing Then
            _editRow("license_count") = _license_count
        End If
        If Not _report_header Is Nothing Then
            _editRow("report_header") = _report_header
        End If
        If Not _report_footer Is Nothing Then
            _editRow("report_footer") = _report_footer
        End If
        If Not _invoice_header Is Nothing Then
            _editRow("invoice_header") = _invoice_header
        End If
        If Not _invoice_footer Is Nothing Then
            _editRow("invoice_footer") = _invoice_footer
        End If
        If Not _calcs_run_after_data_load Is Nothing Then
            _editRow("calcs_run_after_data_load") = _calcs_run_after_data_load
        End If
        ' eff_control_hrs is the one column that can be cleared: it is written when its field is
        ' set, or when ParamList names it. With ParamList = {"eff_control_hrs"} and the field
        ' never assigned, the column becomes DBNull. With the field set to 8, it is written as 8
        ' either way.
        If Not _eff_control_hrs Is Nothing Or (Not ParamList Is Nothing AndAlso ParamList.Contains("eff_control_hrs")) Then
            _editRow("eff_control_hrs") = If(_eff_control_hrs Is Nothing, DBNull.Value, _eff_control_hrs)
        End If
        If Not _eff_threshold Is Nothing Then
            _editRow("eff_threshold") = _eff_threshold
        End If
        If Not _eff_emp_avg_last_wk Is Nothing Then
            _editRow("eff_emp_avg_last_wk") = _eff_emp_avg_last_wk
        End If
        If Not _eff_emp_avg_last_yr Is Nothing Then
            _editRow("eff_emp_avg_last_yr") = _eff_emp_avg_last_yr
        End If
        If Not _update_version_run Is Nothing Then
            _editRow("update_version_run") = _update_version_run
        End If
        If Not _eo_version Is Nothing Then
            _editRow("eo_version") = _eo_version
        End If
        If Not _vl_cache Is Nothing Then
            _editRow("vl_cache") = _vl_cache
        End If
        If Not _major_version Is Nothing Then
            _editRow("major_version") = _major_version
        End If
        If Not _minor_version Is Nothing Then
            _editRow("minor_version") = _minor_version
        End If
        If Not _backup_daily_hour Is Nothing Then
            _editRow("backup_daily_hour") = _backup_daily_hour
        End If
        If Not _backup_flag_active Is Nothing Then
            _editRow("backup_flag_active") = _backup_flag_active
        End If
        If Not _backup_hourly_end_hour Is Nothing Then
            _editRow("backup_hourly_end_hour") = _backup_hourly_end_hour
        End If
        If Not _backup_hourly_frequency Is Nothing Then
            _editRow("backup_hourly_frequency") = _backup_hourly_frequency
        End If
        If Not _backup_hourly_start_hour Is Nothing Then
            _editRow("backup_hourly_start_hour") = _backup_hourly_start_hour
        End If
        If Not _backup_hourly_weekdays Is Nothing Then
            _editRow("backup_hourly_weekdays") = _backup_hourly_weekdays
        End If
        If Not _backup_path Is Nothing Then
            _editRow("backup_path") = _backup_path
        End If
        If Not _backup_server Is Nothing Then
            _editRow("backup_server") = _backup_server
        End If
        If Not _backup_type Is Nothing Then
            _editRow("backup_type") = _backup_type
        End If
        If Not _flag_secure_login Is Nothing Then
            _editRow("flag_secure_login") = _flag_secure_login
        End If
        If Not _productcode Is Nothing Then
            _editRow("productcode") = _productcode
        End If
        ' If no field was set, no column was assigned and the row stays Unchanged, so Update sends
        ' no statement, yet the method still returns True.
        _editRow.EndEdit()

        ' Sends an UPDATE only for a row marked Modified, using the command the builder generated.
        _da_ol_Client.Update(_ds_ol_Client)

        Return True
    End Function
    
    ''' <summary>
    ''' Deletes the ol_client row with id p_id and returns True when ExecuteSql gives any nonzero
    ''' result, False on zero. The object's fields are left untouched, so it can still be used for a
    ''' later insert.
    ''' </summary>
    Public Function Delete_ol_Client(ByVal p_id As Guid) As Boolean
        ' The Guid's standard text form is placed in quotes to match against the id column.
        Dim _sql As String = "DELETE FROM ol_client WHERE id = '" + p_id.ToString + "';"

        Dim sq As New SQLNative()

        Return sq.ExecuteSql(_sql, False) <> 0
    End Function
    
    ''' <summary>
    ''' Field initializers run first and then every field is reset to unset, so a fresh object
    ''' writes nothing until properties are assigned.
    ''' </summary>
    Public Sub New()
        fpSetVariableToNothing()

    End Sub

End Class
