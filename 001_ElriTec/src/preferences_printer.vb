' Stores one preferences_printer row per call: an id, a client id and three text settings for
' label, paper and envelope. Assigned properties are copied into a DataRow, and a
' SqlCommandBuilder turns the adapter's SELECT into the INSERT or UPDATE. Insert and Update need
' the session connection "cnGlobal"; Delete sends plain SQL through SQLNative.
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient

Public Class preferences_printer

    ''' <summary>
    ''' Rebuilt by each Insert or Update; they hold only the most recent call's data.
    ''' </summary>
    Private _ds_preferences_printer As DataSet
    Private _da_preferences_printer As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    ''' <summary>
    ''' Column values. Nothing, or the default Guid, marks a column as unset, and unset columns are
    ''' skipped.
    ''' </summary>
    Private _preferences_printer_id As Guid
    Private _ol_client_id As Nullable(Of Integer)
    Private _standard_label As String
    Private _standard_paper As String
    Private _standard_envelope As String

    Public Sub New()
        fpSetVariableToNothing()
    End Sub

    Public Property preferences_printer_id() As Guid
        Get
            Return _preferences_printer_id
        End Get
        Set(value As Guid)
            _preferences_printer_id = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this wraps the value in the Nullable field, which is what makes Insert and Update
    ''' write the client column.
    ''' </summary>
    Public Property ol_client_id() As Integer
        Get
            Return _ol_client_id
        End Get
        Set(value As Integer)
            _ol_client_id = value
        End Set
    End Property

    ''' <summary>
    ''' String columns count as set once assigned anything other than Nothing, so an empty string is
    ''' written.
    ''' </summary>
    Public Property standard_label() As String
        Get
            Return _standard_label
        End Get
        Set(value As String)
            _standard_label = value
        End Set
    End Property

    Public Property standard_paper() As String
        Get
            Return _standard_paper
        End Get
        Set(value As String)
            _standard_paper = value
        End Set
    End Property

    Public Property standard_envelope() As String
        Get
            Return _standard_envelope
        End Get
        Set(value As String)
            _standard_envelope = value
        End Set
    End Property

    ''' <summary>
    ''' Run only from the constructor, so a new object starts with every column unset.
    ''' </summary>
    Private Sub fpSetVariableToNothing()

        _preferences_printer_id = CType(Nothing, Guid)
        _ol_client_id = Nothing
        _standard_label = Nothing
        _standard_paper = Nothing
        _standard_envelope = Nothing

    End Sub

    ''' <summary>
    ''' Adds a row from the set fields and returns True after the adapter's Update; any database
    ''' error propagates as an exception.
    ''' </summary>
    Public Function Insert_preferences_printer() As Boolean

        Dim dr As DataRow
        Dim cnGlobal As SqlConnection


        cnGlobal = HttpContext.Current.Session("cnGlobal")

        ' The 1=2 filter yields an empty table that still has the column layout NewRow and the
        ' command builder need.
        _da_preferences_printer = New SqlDataAdapter("SELECT * FROM preferences_printer WHERE 1=2;", cnGlobal)
        _ds_preferences_printer = New DataSet()
        _da_preferences_printer.Fill(_ds_preferences_printer)
        _cmdBuilder = New SqlCommandBuilder(_da_preferences_printer)

        dr = _ds_preferences_printer.Tables(0).NewRow()

        dr.BeginEdit()

	    If _preferences_printer_id <> CType(Nothing, Guid) Then
	        dr("preferences_printer_id") = _preferences_printer_id
	    End If

	    If _ol_client_id IsNot Nothing Then
	        dr("ol_client_id") = _ol_client_id
	    End If

	    If _standard_label IsNot Nothing Then
	        dr("standard_label") = _standard_label
	    End If

	    If _standard_paper IsNot Nothing Then
	        dr("standard_paper") = _standard_paper
	    End If

	    If _standard_envelope IsNot Nothing Then
	        dr("standard_envelope") = _standard_envelope
	    End If


        dr.EndEdit()

        ' The row goes into the table in Added state, so Update issues an INSERT for it.
        _ds_preferences_printer.Tables(0).Rows.Add(dr)

        _da_preferences_printer.Update(_ds_preferences_printer)

	    Return True

    End Function

    ''' <summary>
    ''' Edits the row with id p_id. Only assigned fields replace stored values; others keep what
    ''' Fill loaded. Returns False without writing when no row matches.
    ''' </summary>
    Public Function Update_preferences_printer(ByVal p_id As Guid) As Boolean

        Dim dr As DataRow
        Dim cnGlobal As SqlConnection

        cnGlobal = HttpContext.Current.Session("cnGlobal")

        _da_preferences_printer = New SqlDataAdapter("SELECT * FROM preferences_printer WHERE preferences_printer_id = '" & p_id.ToString() & "';", cnGlobal)
        _ds_preferences_printer = New DataSet()
        _da_preferences_printer.Fill(_ds_preferences_printer)
        ' The generated UPDATE depends on this SELECT returning the table's key column.
        _cmdBuilder = New SqlCommandBuilder(_da_preferences_printer)

        If _ds_preferences_printer.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        ' The id filter should match one row; only the first returned is edited.
        dr = _ds_preferences_printer.Tables(0).Rows(0)

        dr.BeginEdit()

	    If _preferences_printer_id <> CType(Nothing, Guid) Then
	        dr("preferences_printer_id") = _preferences_printer_id
	    End If

	    If _ol_client_id IsNot Nothing Then
	        dr("ol_client_id") = _ol_client_id
	    End If

	    If _standard_label IsNot Nothing Then
	        dr("standard_label") = _standard_label
	    End If

	    If _standard_paper IsNot Nothing Then
	        dr("standard_paper") = _standard_paper
	    End If

	    If _standard_envelope IsNot Nothing Then
	        dr("standard_envelope") = _standard_envelope
	    End If


        dr.EndEdit()

        _da_preferences_printer.Update(_ds_preferences_printer)

	    Return True


    End Function

    ''' <summary>
    ''' Removes the row with id p_id and returns whatever SQLNative.ExecuteSql reports.
    ''' </summary>
    Public Function Delete_preferences_printer(ByVal p_id As Guid) As Boolean

        Dim strSql As String
        Dim oNative As SQLNative

        strSql = "DELETE FROM preferences_printer WHERE preferences_printer_id = '" & p_id.ToString() & "';"

        oNative = New SQLNative
        Return (oNative.ExecuteSql(strSql, False))

    End Function

End Class
