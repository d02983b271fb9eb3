' Persists one preferences_user_defaults row, which holds two Integer flags, a client id and four
' Double rate or salary values, through a SqlDataAdapter on the session connection "cnGlobal".
' Callers assign properties, and Insert or Update copies only those into a DataRow, leaving the
' SQL to a SqlCommandBuilder derived from the adapter's SELECT. Assigned values persist on the
' instance, so a second call writes them again. Delete sends a plain DELETE through SQLNative.
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient

Public Class preferences_user_defaults

    ''' <summary>
    ''' Replaced on every Insert or Update; afterwards they reflect only that call.
    ''' </summary>
    Private _ds_preferences_user_defaults As DataSet
    Private _da_preferences_user_defaults As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    ''' <summary>
    ''' Column values. Nothing, or the default Guid for the id, marks a column unset, and unset
    ''' columns are not copied into the row.
    ''' </summary>
    Private _preferences_user_default_id As Guid
    Private _auto_assign_workgroup As Nullable(Of Integer)
    Private _use_skype As Nullable(Of Integer)
    Private _ol_client_id As Nullable(Of Integer)
    ''' <summary>
    ''' Nullable Double: assigning 0.0 counts as set and is written; leaving it unassigned keeps the
    ''' column out of the row.
    ''' </summary>
    Private _dse_salary As Nullable(Of Double)
    Private _dpe_salary As Nullable(Of Double)
    Private _cost_rate As Nullable(Of Double)
    Private _charge_rate As Nullable(Of Double)

    ''' <summary>
    ''' Every column begins unset, so only properties assigned afterwards reach the database.
    ''' </summary>
    Public Sub New()
        fpSetVariableToNothing()
    End Sub

    Public Property preferences_user_default_id() As Guid
        Get
            Return _preferences_user_default_id
        End Get
        Set(value As Guid)
            _preferences_user_default_id = value
        End Set
    End Property

    ''' <summary>
    ''' The setter wraps the Integer in the Nullable field; that non-empty value is the signal
    ''' Insert and Update check.
    ''' </summary>
    Public Property auto_assign_workgroup() As Integer
        Get
            Return _auto_assign_workgroup
        End Get
        Set(value As Integer)
            _auto_assign_workgroup = value
        End Set
    End Property

    Public Property use_skype() As Integer
        Get
            Return _use_skype
        End Get
        Set(value As Integer)
            _use_skype = value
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

    Public Property dse_salary() As Double
        Get
            Return _dse_salary
        End Get
        Set(value As Double)
            _dse_salary = value
        End Set
    End Property

    Public Property dpe_salary() As Double
        Get
            Return _dpe_salary
        End Get
        Set(value As Double)
            _dpe_salary = value
        End Set
    End Property

    ''' <summary>
    ''' For example, setting cost_rate = 12.5 and nothing else makes Update overwrite only
    ''' cost_rate, while charge_rate keeps its stored value.
    ''' </summary>
    Public Property cost_rate() As Double
        Get
            Return _cost_rate
        End Get
        Set(value As Double)
            _cost_rate = value
        End Set
    End Property

    Public Property charge_rate() As Double
        Get
            Return _charge_rate
        End Get
        Set(value As Double)
            _charge_rate = value
        End Set
    End Property

    ''' <summary>
    ''' Constructor-only reset; nothing public calls it, so an assigned field cannot return to unset
    ''' on the same instance.
    ''' </summary>
    Private Sub fpSetVariableToNothing()

        _preferences_user_default_id = CType(Nothing, Guid)
        _auto_assign_workgroup = Nothing
        _use_skype = Nothing
        _ol_client_id = Nothing
        _dse_salary = Nothing
        _dpe_salary = Nothing
        _cost_rate = Nothing
        _charge_rate = Nothing

    End Sub

    ''' <summary>
    ''' Adds a row from the assigned fields and returns True after Update; database errors propagate
    ''' as exceptions.
    ''' </summary>
    Public Function Insert_preferences_user_defaults() As Boolean

        Dim dr As DataRow
        Dim cnGlobal As SqlConnection


        cnGlobal = HttpContext.Current.Session("cnGlobal")

        ' Matching no rows through 1=2 gives an empty table with the schema NewRow and the command
        ' builder require.
        _da_preferences_user_defaults = New SqlDataAdapter("SELECT * FROM preferences_user_defaults WHERE 1=2;", cnGlobal)
        _ds_preferences_user_defaults = New DataSet()
        _da_preferences_user_defaults.Fill(_ds_preferences_user_defaults)
        _cmdBuilder = New SqlCommandBuilder(_da_preferences_user_defaults)

        dr = _ds_preferences_user_defaults.Tables(0).NewRow()

        dr.BeginEdit()

	    ' The id is copied only when assigned; otherwise the new row keeps its own value for that
	    ' column.
	    If _preferences_user_default_id <> CType(Nothing, Guid) Then
	        dr("preferences_user_default_id") = _preferences_user_default_id
	    End If

	    If _auto_assign_workgroup IsNot Nothing Then
	        dr("auto_assign_workgroup") = _auto_assign_workgroup
	    End If

	    If _use_skype IsNot Nothing Then
	        dr("use_skype") = _use_skype
	    End If

	    If _ol_client_id IsNot Nothing Then
	        dr("ol_client_id") = _ol_client_id
	    End If

	    If _dse_salary IsNot Nothing Then
	        dr("dse_salary") = _dse_salary
	    End If

	    If _dpe_salary IsNot Nothing Then
	        dr("dpe_salary") = _dpe_salary
	    End If

	    If _cost_rate IsNot Nothing Then
	        dr("cost_rate") = _cost_rate
	    End If

	    If _charge_rate IsNot Nothing Then
	        dr("charge_rate") = _charge_rate
	    End If


        dr.EndEdit()

        ' Adding the row marks it Added, so Update sends an INSERT for it.
        _ds_preferences_user_defaults.Tables(0).Rows.Add(dr)

        _da_preferences_user_defaults.Update(_ds_preferences_user_defaults)

	    Return True

    End Function

    ''' <summary>
    ''' Edits the row whose preferences_user_default_id is p_id, changing only assigned columns;
    ''' returns False without writing when nothing matches.
    ''' </summary>
    Public Function Update_preferences_user_defaults(ByVal p_id As Guid) As Boolean

        Dim dr As DataRow
        Dim cnGlobal As SqlConnection

        cnGlobal = HttpContext.Current.Session("cnGlobal")

        _da_preferences_user_defaults = New SqlDataAdapter("SELECT * FROM preferences_user_defaults WHERE preferences_user_default_id = '" & p_id.ToString() & "';", cnGlobal)
        _ds_preferences_user_defaults = New DataSet()
        _da_preferences_user_defaults.Fill(_ds_preferences_user_defaults)
        ' The builder needs the SELECT to return the key column to generate the UPDATE it runs at
        ' Update.
        _cmdBuilder = New SqlCommandBuilder(_da_preferences_user_defaults)

        If _ds_preferences_user_defaults.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        dr = _ds_preferences_user_defaults.Tables(0).Rows(0)

        dr.BeginEdit()

	    ' An assigned id overwrites the row's key, so the update can rename the row.
	    If _preferences_user_default_id <> CType(Nothing, Guid) Then
	        dr("preferences_user_default_id") = _preferences_user_default_id
	    End If

	    If _auto_assign_workgroup IsNot Nothing Then
	        dr("auto_assign_workgroup") = _auto_assign_workgroup
	    End If

	    If _use_skype IsNot Nothing Then
	        dr("use_skype") = _use_skype
	    End If

	    If _ol_client_id IsNot Nothing Then
	        dr("ol_client_id") = _ol_client_id
	    End If

	    If _dse_salary IsNot Nothing Then
	        dr("dse_salary") = _dse_salary
	    End If

	    If _dpe_salary IsNot Nothing Then
	        dr("dpe_salary") = _dpe_salary
	    End If

	    If _cost_rate IsNot Nothing Then
	        dr("cost_rate") = _cost_rate
	    End If

	    If _charge_rate IsNot Nothing Then
	        dr("charge_rate") = _charge_rate
	    End If


        dr.EndEdit()

        ' Columns never assigned keep the values Fill loaded, so they are saved back unchanged.
        _da_preferences_user_defaults.Update(_ds_preferences_user_defaults)

	    Return True


    End Function

    ''' <summary>
    ''' Deletes the row with id p_id and returns ExecuteSql's result unchanged.
    ''' </summary>
    Public Function Delete_preferences_user_defaults(ByVal p_id As Guid) As Boolean

        Dim strSql As String
        Dim oNative As SQLNative

        strSql = "DELETE FROM preferences_user_defaults WHERE preferences_user_default_id = '" & p_id.ToString() & "';"

        oNative = New SQLNative
        Return (oNative.ExecuteSql(strSql, False))

    End Function

End Class
