' Reads and writes one preferences_locale row, which holds formatting settings (phone, currency,
' date, time, name display) and test_ fields, for a client. Callers assign the properties they
' want stored and then insert or update. Both paths build an adapter over the session connection,
' copy only the set fields into a DataRow and let a SqlCommandBuilder produce the SQL. Inserting
' also links the new locale row to the client's preferences row, creating that row if none exists,
' so Insert must run inside a web request whose session holds the client id. Update and Delete
' touch only this table.
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient

Public Class preferences_locale

    ''' <summary>
    ''' Replaced by every Insert or Update call; between calls they keep the last loaded table and
    ''' its generated commands.
    ''' </summary>
    Private _ds_preferences_locale As DataSet
    Private _da_preferences_locale As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    ''' <summary>
    ''' Column values. Nothing, or the default Guid for the id, marks a column as unset, and unset
    ''' columns are never copied into the row.
    ''' </summary>
    Private _preferences_locale_id As Guid
    Private _phone_number_format As String
    ''' <summary>
    ''' Nullable so that "not assigned" differs from 0; Insert and Update test it with IsNot
    ''' Nothing.
    ''' </summary>
    Private _phone_number_split_extension As Nullable(Of Integer)
    Private _currency_format As String
    Private _date_format As String
    Private _time_format As String
    Private _test_phone_format As String
    ''' <summary>
    ''' Nullable Double. Assigning 0.0 through the property still counts as set and is written.
    ''' </summary>
    Private _test_currency_format As Nullable(Of Double)
    ''' <summary>
    ''' Nullable Date, following the same set-or-unset rule as the numeric fields.
    ''' </summary>
    Private _test_date_format As Nullable(Of Date)
    Private _test_time_format_hours As Nullable(Of Integer)
    Private _test_time_format_minutes As Nullable(Of Integer)
    ''' <summary>
    ''' Client column stored on this row. The preferences link made by Insert uses the session's
    ''' client id instead, so the two can differ if the caller sets another value.
    ''' </summary>
    Private _ol_client_id As Nullable(Of Integer)
    Private _contact_name_display_format As String
    Private _test_first_name As String
    Private _test_middle_initial As String
    Private _test_last_name As String
    Private _test_login_name As String
    Private _currency_locale As String
    Private _user_name_display_format As String
    ''' <summary>
    ''' Integer flag column; like every Nullable here it is written only after the property has been
    ''' assigned.
    ''' </summary>
    Private _flag_use_no_phone_format As Nullable(Of Integer)

    ''' <summary>
    ''' Starts with every column unset, so a plain New followed by Insert writes no column values of
    ''' its own.
    ''' </summary>
    Public Sub New()
        fpSetVariableToNothing()
    End Sub

    Public Property preferences_locale_id() As Guid
        Get
            Return _preferences_locale_id
        End Get
        Set(value As Guid)
            _preferences_locale_id = value
        End Set
    End Property

    Public Property phone_number_format() As String
        Get
            Return _phone_number_format
        End Get
        Set(value As String)
            _phone_number_format = value
        End Set
    End Property

    ''' <summary>
    ''' The setter turns the plain Integer into a Nullable with a value, which is how the class
    ''' records that this column should be written.
    ''' </summary>
    Public Property phone_number_split_extension() As Integer
        Get
            Return _phone_number_split_extension
        End Get
        Set(value As Integer)
            _phone_number_split_extension = value
        End Set
    End Property

    Public Property currency_format() As String
        Get
            Return _currency_format
        End Get
        Set(value As String)
            _currency_format = value
        End Set
    End Property

    Public Property date_format() As String
        Get
            Return _date_format
        End Get
        Set(value As String)
            _date_format = value
        End Set
    End Property

    Public Property time_format() As String
        Get
            Return _time_format
        End Get
        Set(value As String)
            _time_format = value
        End Set
    End Property

    Public Property test_phone_format() As String
        Get
            Return _test_phone_format
        End Get
        Set(value As String)
            _test_phone_format = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the Nullable through an implicit conversion to Double; the setter marks
    ''' the column as set.
    ''' </summary>
    Public Property test_currency_format() As Double
        Get
            Return _test_currency_format
        End Get
        Set(value As Double)
            _test_currency_format = value
        End Set
    End Property

    ''' <summary>
    ''' Same pattern for Date: assigning any date, including the type's default, marks the column
    ''' for writing.
    ''' </summary>
    Public Property test_date_format() As Date
        Get
            Return _test_date_format
        End Get
        Set(value As Date)
            _test_date_format = value
        End Set
    End Property

    Public Property test_time_format_hours() As Integer
        Get
            Return _test_time_format_hours
        End Get
        Set(value As Integer)
            _test_time_format_hours = value
        End Set
    End Property

    Public Property test_time_format_minutes() As Integer
        Get
            Return _test_time_format_minutes
        End Get
        Set(value As Integer)
            _test_time_format_minutes = value
        End Set
    End Property

    Public Property ol_client_id() As Integer
        Get
            Return _ol_client_id
        End Get
        Set(value As Integer)
            _ol_client_id = value
        End Set
    End Property

    Public Property contact_name_display_format() As String
        Get
            Return _contact_name_display_format
        End Get
        Set(value As String)
            _contact_name_display_format = value
        End Set
    End Property

    Public Property test_first_name() As String
        Get
            Return _test_first_name
        End Get
        Set(value As String)
            _test_first_name = value
        End Set
    End Property

    Public Property test_middle_initial() As String
        Get
            Return _test_middle_initial
        End Get
        Set(value As String)
            _test_middle_initial = value
        End Set
    End Property

    Public Property test_last_name() As String
        Get
            Return _test_last_name
        End Get
        Set(value As String)
            _test_last_name = value
        End Set
    End Property

    Public Property test_login_name() As String
        Get
            Return _test_login_name
        End Get
        Set(value As String)
            _test_login_name = value
        End Set
    End Property

    Public Property currency_locale() As String
        Get
            Return _currency_locale
        End Get
        Set(value As String)
            _currency_locale = value
        End Set
    End Property

    Public Property user_name_display_format() As String
        Get
            Return _user_name_display_format
        End Get
        Set(value As String)
            _user_name_display_format = value
        End Set
    End Property

    Public Property flag_use_no_phone_format() As Integer
        Get
            Return _flag_use_no_phone_format
        End Get
        Set(value As Integer)
            _flag_use_no_phone_format = value
        End Set
    End Property

    ''' <summary>
    ''' Called only by the constructor; no public member calls it, so once a field is set it stays
    ''' set for the life of the instance.
    ''' </summary>
    Private Sub fpSetVariableToNothing()

        _preferences_locale_id = CType(Nothing, Guid)
        _phone_number_format = Nothing
        _phone_number_split_extension = Nothing
        _currency_format = Nothing
        _date_format = Nothing
        _time_format = Nothing
        _test_phone_format = Nothing
        _test_currency_format = Nothing
        _test_date_format = Nothing
        _test_time_format_hours = Nothing
        _test_time_format_minutes = Nothing
        _ol_client_id = Nothing
        _contact_name_display_format = Nothing
        _test_first_name = Nothing
        _test_middle_initial = Nothing
        _test_last_name = Nothing
        _test_login_name = Nothing
        _currency_locale = Nothing
        _user_name_display_format = Nothing
        _flag_use_no_phone_format = Nothing

    End Sub

    ''' <summary>
    ''' Inserts a preferences_locale row from the set fields, then points the session client's
    ''' preferences row at this locale id, updating an existing row or inserting a new one. Returns
    ''' True when both steps finish; failures surface as exceptions.
    ''' </summary>
    Public Function Insert_preferences_locale() As Boolean

        Dim dr As DataRow
        Dim cnGlobal As SqlConnection
        Dim strExists As String
        Dim obj_preferences As preferences


        ' Session-held connection; Fill and Update open and close it themselves when it is closed.
        cnGlobal = HttpContext.Current.Session("cnGlobal")

        ' The 1=2 filter returns no rows, so the table holds only the schema; NewRow then has
        ' every column, and the builder can derive the INSERT.
        _da_preferences_locale = New SqlDataAdapter("SELECT * FROM preferences_locale WHERE 1=2;", cnGlobal)
        _ds_preferences_locale = New DataSet()
        _da_preferences_locale.Fill(_ds_preferences_locale)
        _cmdBuilder = New SqlCommandBuilder(_da_preferences_locale)

        dr = _ds_preferences_locale.Tables(0).NewRow()

        dr.BeginEdit()

	    ' Assign preferences_locale_id before inserting when the caller needs the link below to
	    ' point at this row; the same field value is later passed to preferences.
	    If _preferences_locale_id <> CType(Nothing, Guid) Then
	        dr("preferences_locale_id") = _preferences_locale_id
	    End If

	    If _phone_number_format IsNot Nothing Then
	        dr("phone_number_format") = _phone_number_format
	    End If

	    If _phone_number_split_extension IsNot Nothing Then
	        dr("phone_number_split_extension") = _phone_number_split_extension
	    End If

	    If _currency_format IsNot Nothing Then
	        dr("currency_format") = _currency_format
	    End If

	    If _date_format IsNot Nothing Then
	        dr("date_format") = _date_format
	    End If

	    If _time_format IsNot Nothing Then
	        dr("time_format") = _time_format
	    End If

	    If _test_phone_format IsNot Nothing Then
	        dr("test_phone_format") = _test_phone_format
	    End If

	    If _test_currency_format IsNot Nothing Then
	        dr("test_currency_format") = _test_currency_format
	    End If

	    If _test_date_format IsNot Nothing Then
	        dr("test_date_format") = _test_date_format
	    End If

	    If _test_time_format_hours IsNot Nothing Then
	        dr("test_time_format_hours") = _test_time_format_hours
	    End If

	    If _test_time_format_minutes IsNot Nothing Then
	        dr("test_time_format_minutes") = _test_time_format_minutes
	    End If

	    If _ol_client_id IsNot Nothing Then
	        dr("ol_client_id") = _ol_client_id
	    End If

	    If _contact_name_display_format IsNot Nothing Then
	        dr("contact_name_display_format") = _contact_name_display_format
	    End If

	    If _test_first_name IsNot Nothing Then
	        dr("test_first_name") = _test_first_name
	    End If

	    If _test_middle_initial IsNot Nothing Then
	        dr("test_middle_initial") = _test_middle_initial
	    End If

	    If _test_last_name IsNot Nothing Then
	        dr("test_last_name") = _test_last_name
	    End If

	    If _test_login_name IsNot Nothing Then
	        dr("test_login_name") = _test_login_name
	    End If

	    If _currency_locale IsNot Nothing Then
	        dr("currency_locale") = _currency_locale
	    End If

	    If _user_name_display_format IsNot Nothing Then
	        dr("user_name_display_format") = _user_name_display_format
	    End If

	    If _flag_use_no_phone_format IsNot Nothing Then
	        dr("flag_use_no_phone_format") = _flag_use_no_phone_format
	    End If


        ' EndEdit commits the proposed values so the Added row carries them when Update sends the
        ' INSERT.
        dr.EndEdit()

        _ds_preferences_locale.Tables(0).Rows.Add(dr)

        ' The locale row is saved before the preferences lookup, so it exists by the time the link
        ' is written.
        _da_preferences_locale.Update(_ds_preferences_locale)

        ' Looks up a pref_id for the client held in the session under "gs_ol_client". With a
        ' session value of 42 the text becomes SELECT TOP(1) pref_id FROM preferences WHERE
        ' ol_client_id = 42; and without ORDER BY it takes the first row the server returns.
        strExists = "SELECT TOP(1) pref_id FROM preferences WHERE ol_client_id = " & HttpContext.Current.Session("gs_ol_client") & ";"
        ' The scalar result replaces the query text in the same variable, so strExists now holds
        ' the found pref_id as text or the lookup's no-result value.
        strExists = gf_ExecuteQueryScalar(strExists, HttpContext.Current.Session("cnGlobal"))

        obj_preferences = New preferences
        ' Only preferences_locale_id is set on the preferences object before its Update or Insert
        ' call.
        obj_preferences.preferences_locale_id = _preferences_locale_id

        ' A returned pref_id is parsed with Guid.Parse, which throws if the text is not a Guid,
        ' and that row is updated; otherwise a new preferences row is inserted under a fresh Guid.
        If strExists <> "" Then
            ' The Boolean returned by Update_preferences is ignored, so a missing preferences row
            ' does not change this method's True result.
            obj_preferences.Update_preferences(Guid.Parse(strExists))
        Else
            obj_preferences.pref_id = Guid.NewGuid()
            obj_preferences.Insert_preferences()
        End If

	    Return True

    End Function

    ''' <summary>
    ''' Loads the preferences_locale row with id p_id, writes only the set fields over it and saves.
    ''' Returns False when no row matches. Unlike Insert, it leaves the preferences table alone.
    ''' </summary>
    Public Function Update_preferences_locale(ByVal p_id As Guid) As Boolean

        Dim dr As DataRow
        Dim cnGlobal As SqlConnection

        cnGlobal = HttpContext.Current.Session("cnGlobal")

        _da_preferences_locale = New SqlDataAdapter("SELECT * FROM preferences_locale WHERE preferences_locale_id = '" & p_id.ToString() & "';", cnGlobal)
        _ds_preferences_locale = New DataSet()
        _da_preferences_locale.Fill(_ds_preferences_locale)
        ' The builder can only generate an UPDATE if this SELECT returns the table's key column.
        _cmdBuilder = New SqlCommandBuilder(_da_preferences_locale)

        If _ds_preferences_locale.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        ' Only the first matching row is edited; the id filter is expected to return at most one.
        dr = _ds_preferences_locale.Tables(0).Rows(0)

        dr.BeginEdit()

	    ' Assigning preferences_locale_id before Update rewrites the row's own id, and any
	    ' preferences row still pointing at the old id is not changed here.
	    If _preferences_locale_id <> CType(Nothing, Guid) Then
	        dr("preferences_locale_id") = _preferences_locale_id
	    End If

	    If _phone_number_format IsNot Nothing Then
	        dr("phone_number_format") = _phone_number_format
	    End If

	    If _phone_number_split_extension IsNot Nothing Then
	        dr("phone_number_split_extension") = _phone_number_split_extension
	    End If

	    If _currency_format IsNot Nothing Then
	        dr("currency_format") = _currency_format
	    End If

	    If _date_format IsNot Nothing Then
	        dr("date_format") = _date_format
	    End If

	    If _time_format IsNot Nothing Then
	        dr("time_format") = _time_format
	    End If

	    If _test_phone_format IsNot Nothing Then
	        dr("test_phone_format") = _test_phone_format
	    End If

	    If _test_currency_format IsNot Nothing Then
	        dr("test_currency_format") = _test_currency_format
	    End If

	    If _test_date_format IsNot Nothing Then
	        dr("test_date_format") = _test_date_format
	    End If

	    If _test_time_format_hours IsNot Nothing Then
	        dr("test_time_format_hours") = _test_time_format_hours
	    End If

	    If _test_time_format_minutes IsNot Nothing Then
	        dr("test_time_format_minutes") = _test_time_format_minutes
	    End If

	    If _ol_client_id IsNot Nothing Then
	        dr("ol_client_id") = _ol_client_id
	    End If

	    If _contact_name_display_format IsNot Nothing Then
	        dr("contact_name_display_format") = _contact_name_display_format
	    End If

	    If _test_first_name IsNot Nothing Then
	        dr("test_first_name") = _test_first_name
	    End If

	    If _test_middle_initial IsNot Nothing Then
	        dr("test_middle_initial") = _test_middle_initial
	    End If

	    If _test_last_name IsNot Nothing Then
	        dr("test_last_name") = _test_last_name
	    End If

	    If _test_login_name IsNot Nothing Then
	        dr("test_login_name") = _test_login_name
	    End If

	    If _currency_locale IsNot Nothing Then
	        dr("currency_locale") = _currency_locale
	    End If

	    If _user_name_display_format IsNot Nothing Then
	        dr("user_name_display_format") = _user_name_display_format
	    End If

	    If _flag_use_no_phone_format IsNot Nothing Then
	        dr("flag_use_no_phone_format") = _flag_use_no_phone_format
	    End If


        dr.EndEdit()

        ' Unset columns keep the values Fill loaded, so the stored row changes only where fields
        ' were assigned.
        _da_preferences_locale.Update(_ds_preferences_locale)

	    Return True


    End Function

    ''' <summary>
    ''' Deletes the row with id p_id through SQLNative and returns ExecuteSql's result. A
    ''' preferences row linked to that id is not touched here.
    ''' </summary>
    Public Function Delete_preferences_locale(ByVal p_id As Guid) As Boolean

        Dim strSql As String
        Dim oNative As SQLNative

        strSql = "DELETE FROM preferences_locale WHERE preferences_locale_id = '" & p_id.ToString() & "';"

        oNative = New SQLNative
        Return (oNative.ExecuteSql(strSql, False))

    End Function

End Class
