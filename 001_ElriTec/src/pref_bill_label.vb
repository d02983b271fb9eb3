' Maps one pref_bill_label row onto properties and writes it back through a SqlDataAdapter on the
' connection stored in Session("cnGlobal"). Callers first set only the properties they want
' stored. They then call Insert_pref_bill_label, or Update_pref_bill_label with the row's id. Each
' copies just the fields that were set into a DataRow and lets a SqlCommandBuilder generate the
' INSERT or UPDATE. Delete_pref_bill_label skips the adapter and passes a DELETE statement to
' SQLNative.ExecuteSql.
Imports System.Data.SqlClient
Imports System.Web
Public Class pref_bill_label

    Private _ds_pref_bill_label As DataSet
    Private _da_pref_bill_label As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder
    ''' <summary>
    ''' The nullable backing fields let the writers tell "never set" from a real value. After
    ''' ol_client_id = 0 the field HasValue and 0 is written, while an untouched field leaves its
    ''' column alone.
    ''' </summary>
    Private _ol_client_id As Integer?
    Private _sort_order As Integer?
    Private _shuffle As Integer?

    Public Sub New()

        fpSetVariableToNothing()

    End Sub
    Property paramname() As String
    Property paramvalue() As String
    Property ol_client_id() As Integer
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As Integer)
            _ol_client_id = value
        End Set
    End Property
    Property description() As String
    Property display_label() As String
    Property pref_bill_label_id() As Guid
    Property rep_section() As String
    Property sort_order() As Integer
        Get
            Return _sort_order
        End Get
        Set(ByVal value As Integer)
            _sort_order = value
        End Set
    End Property
    Property shuffle() As Integer
        Get
            Return _shuffle
        End Get
        Set(ByVal value As Integer)
            _shuffle = value
        End Set
    End Property

    ''' <summary>
    ''' Clears every backing field, including those behind the auto-implemented properties, so a new
    ''' object starts with nothing marked for writing.
    ''' </summary>
    Private Sub fpSetVariableToNothing()
        _paramname = Nothing
        _paramvalue = Nothing
        _ol_client_id = Nothing
        _description = Nothing
        _display_label = Nothing
        _pref_bill_label_id = Nothing
        _rep_section = Nothing
        _sort_order = Nothing
        _shuffle = Nothing
    End Sub

    Public Function Insert_pref_bill_label() As Boolean

        ' WHERE 1=2 matches no rows, so Fill loads only the table's column schema. NewRow then has
        ' every column, and the command builder can derive an INSERT from this SELECT.
        _da_pref_bill_label = New SqlDataAdapter("SELECT * FROM pref_bill_label WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_pref_bill_label = New DataSet
        _da_pref_bill_label.Fill(_ds_pref_bill_label)
        ' The builder must be attached before Update, because the adapter has no insert or update
        ' command of its own.
        _cmdBuilder = New SqlCommandBuilder(_da_pref_bill_label)

        Dim drw As DataRow = _ds_pref_bill_label.Tables(0).NewRow
        drw.BeginEdit()
        If _paramname IsNot Nothing Then drw("paramname") = _paramname
        If _paramvalue IsNot Nothing Then drw("paramvalue") = _paramvalue
        If _ol_client_id.HasValue Then drw("ol_client_id") = _ol_client_id
        If _description IsNot Nothing Then drw("description") = _description
        If _display_label IsNot Nothing Then drw("display_label") = _display_label
        ' A Guid cannot be a null reference, so this compares against its default value and leaves
        ' an unset id out of the row.
        If _pref_bill_label_id <> Nothing Then drw("pref_bill_label_id") = _pref_bill_label_id
        If _rep_section IsNot Nothing Then drw("rep_section") = _rep_section
        If _sort_order.HasValue Then drw("sort_order") = _sort_order
        If _shuffle.HasValue Then drw("shuffle") = _shuffle
        drw.EndEdit()
        _ds_pref_bill_label.Tables(0).Rows.Add(drw)
        ' Only the added row is pending, so Update issues a single INSERT. Errors from Fill or
        ' Update surface as exceptions rather than as a False result.
        _da_pref_bill_label.Update(_ds_pref_bill_label)

        Return True

    End Function
    Public Function Update_pref_bill_label(ByVal p_id As Guid) As Boolean

        _da_pref_bill_label = New SqlDataAdapter("SELECT * FROM pref_bill_label WHERE pref_bill_label_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_pref_bill_label = New DataSet
        _da_pref_bill_label.Fill(_ds_pref_bill_label)
        _cmdBuilder = New SqlCommandBuilder(_da_pref_bill_label)

        ' No row with p_id means there is nothing to change, which is reported as False.
        If _ds_pref_bill_label.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        ' Fields left unset keep the values already stored in the row, so this is a partial
        ' update.
        Dim drw As DataRow = _ds_pref_bill_label.Tables(0).Rows(0)
        drw.BeginEdit()
        If _paramname IsNot Nothing Then drw("paramname") = _paramname
        If _paramvalue IsNot Nothing Then drw("paramvalue") = _paramvalue
        If _ol_client_id.HasValue Then drw("ol_client_id") = _ol_client_id
        If _description IsNot Nothing Then drw("description") = _description
        If _display_label IsNot Nothing Then drw("display_label") = _display_label
        If _pref_bill_label_id <> Nothing Then drw("pref_bill_label_id") = _pref_bill_label_id
        If _rep_section IsNot Nothing Then drw("rep_section") = _rep_section
        If _sort_order.HasValue Then drw("sort_order") = _sort_order
        If _shuffle.HasValue Then drw("shuffle") = _shuffle
        drw.EndEdit()
        _da_pref_bill_label.Update(_ds_pref_bill_label)

        Return True

    End Function
    Public Function Delete_pref_bill_label(ByVal p_id As Guid) As Boolean

        Dim sSQL As String = "DELETE FROM pref_bill_label WHERE pref_bill_label_id = '" & p_id.ToString & "';"

        Dim s As New SQLNative
        Return s.ExecuteSql(sSQL, False)

    End Function

End Class
