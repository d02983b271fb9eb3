' Maps one row of the pref_milestones table onto a plain object so a caller can insert, update or
' delete it. A caller sets the properties, and each one it leaves unset stays Nothing and is
' skipped when the row is written. Insert_pref_milestones and Update_pref_milestones both use the
' SqlConnection kept in the web session under "cnGlobal". They load the table's schema, or the one
' matching row, into a fresh DataSet and let a SqlCommandBuilder generate the INSERT or UPDATE
' that the adapter sends. Delete_pref_milestones goes through SQLNative instead, with a raw DELETE
' statement.
Imports System.Data
Imports System.Data.SqlClient

Public Class pref_milestones

    ''' <summary>
    ''' The adapter, DataSet and command builder are rebuilt by every Insert or Update call, so they
    ''' only carry state between the Fill and the Update of that one call.
    ''' </summary>
    Private _ds_pref_milestones As DataSet
    Private _da_pref_milestones As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    ''' <summary>
    ''' Nothing in these Nullable and String fields means "not supplied", and Insert and Update then
    ''' leave that column untouched.
    ''' </summary>
    Private _shuffle As Nullable(Of Integer)
    Private _description As String
    Private _sort_order As Nullable(Of Integer)
    ''' <summary>
    ''' A Guid cannot hold a null reference, so Nothing here is the default Guid, and the `&lt;&gt;
    ''' Nothing` checks below treat that default as "not supplied".
    ''' </summary>
    Private _pref_milestone_id As Guid
    Private _ol_client_id As Nullable(Of Integer)
    Private _add_flag As Nullable(Of Integer)
    Private _pref_project_types_id As Guid

    Public Sub New()
        fpSetVariableToNothing()
    End Sub

    ''' <summary>
    ''' The setter always stores a real value, so once a Nullable-backed property is assigned there
    ''' is no way back to "not supplied" except a new instance.
    ''' </summary>
    Public Property shuffle As Integer
        Get
            Return _shuffle
        End Get
        Set(ByVal value As Integer)
            _shuffle = value
        End Set
    End Property
    Public Property description As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property
    Public Property sort_order As Integer
        Get
            Return _sort_order
        End Get
        Set(ByVal value As Integer)
            _sort_order = value
        End Set
    End Property
    Public Property pref_milestone_id As Guid
        Get
            Return _pref_milestone_id
        End Get
        Set(ByVal value As Guid)
            _pref_milestone_id = value
        End Set
    End Property
    Public Property ol_client_id As Integer
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As Integer)
            _ol_client_id = value
        End Set
    End Property
    Public Property add_flag As Integer
        Get
            Return _add_flag
        End Get
        Set(ByVal value As Integer)
            _add_flag = value
        End Set
    End Property
    Public Property pref_project_types_id As Guid
        Get
            Return _pref_project_types_id
        End Get
        Set(ByVal value As Guid)
            _pref_project_types_id = value
        End Set
    End Property

    ''' <summary>
    ''' Called from the constructor, it puts every field into its "not supplied" state so that a new
    ''' object writes no columns until properties are set.
    ''' </summary>
    Private Sub fpSetVariableToNothing()
        _shuffle = Nothing
        _description = Nothing
        _sort_order = Nothing
        _pref_milestone_id = Nothing
        _ol_client_id = Nothing
        _add_flag = Nothing
        _pref_project_types_id = Nothing
    End Sub

    Public Function Insert_pref_milestones() As Boolean

        ' The filter 1=2 matches no row, so Fill returns an empty table that still carries the
        ' pref_milestones column schema for NewRow.
        _da_pref_milestones = New SqlDataAdapter("SELECT * FROM pref_milestones WHERE 1=2;", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_pref_milestones = New DataSet()
        _da_pref_milestones.Fill(_ds_pref_milestones)
        ' The builder attaches itself to the adapter and derives the INSERT and UPDATE commands
        ' from the schema that Fill just loaded, so it has to exist before Update runs.
        _cmdBuilder = New SqlCommandBuilder(_da_pref_milestones)

        Dim rowNew As DataRow = _ds_pref_milestones.Tables(0).NewRow()
        rowNew.BeginEdit()

        ' Each column that is skipped here keeps the DataTable's default for that column in the
        ' new row.
        If _shuffle IsNot Nothing Then rowNew("shuffle") = _shuffle
        If _description IsNot Nothing Then rowNew("description") = _description
        If _sort_order IsNot Nothing Then rowNew("sort_order") = _sort_order
        If _pref_milestone_id <> Nothing Then rowNew("pref_milestone_id") = _pref_milestone_id
        If _ol_client_id IsNot Nothing Then rowNew("ol_client_id") = _ol_client_id
        If _add_flag IsNot Nothing Then rowNew("add_flag") = _add_flag
        If _pref_project_types_id <> Nothing Then rowNew("pref_project_types_id") = _pref_project_types_id

        rowNew.EndEdit()
        _ds_pref_milestones.Tables(0).Rows.Add(rowNew)
        ' The one row in Added state makes Update send a single INSERT; any database error is
        ' raised as an exception, so True is only reached when the insert went through.
        _da_pref_milestones.Update(_ds_pref_milestones)

        Return True
    End Function

    Public Function Update_pref_milestones(ByVal p_id As Guid) As Boolean

        ' The Guid is converted with ToString into its hyphenated text form and placed inside
        ' quotes in the filter, so the query returns the row with that pref_milestone_id if one
        ' exists.
        _da_pref_milestones = New SqlDataAdapter("SELECT * FROM pref_milestones WHERE pref_milestone_id = '" & p_id.ToString() & "';", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_pref_milestones = New DataSet()
        _da_pref_milestones.Fill(_ds_pref_milestones)
        _cmdBuilder = New SqlCommandBuilder(_da_pref_milestones)

        ' A missing id is reported as False, and nothing is sent to the database.
        If _ds_pref_milestones.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        ' Only the first returned row is edited.
        Dim row As DataRow = _ds_pref_milestones.Tables(0).Rows(0)
        row.BeginEdit()

        If _shuffle IsNot Nothing Then row("shuffle") = _shuffle
        If _description IsNot Nothing Then row("description") = _description
        If _sort_order IsNot Nothing Then row("sort_order") = _sort_order
        ' If pref_milestone_id is set, it is written into the row as well, so a different value
        ' there changes the row's key.
        If _pref_milestone_id <> Nothing Then row("pref_milestone_id") = _pref_milestone_id
        If _ol_client_id IsNot Nothing Then row("ol_client_id") = _ol_client_id
        If _add_flag IsNot Nothing Then row("add_flag") = _add_flag
        If _pref_project_types_id <> Nothing Then row("pref_project_types_id") = _pref_project_types_id

        row.EndEdit()
        ' The builder can only generate the UPDATE if the selected columns include a primary key
        ' or unique column; the edited row then becomes a single UPDATE.
        _da_pref_milestones.Update(_ds_pref_milestones)

        Return True
    End Function

    Public Function Delete_pref_milestones(ByVal p_id As Guid) As Boolean
        Dim pSql As String = ""

        pSql = "DELETE FROM pref_milestones WHERE pref_milestone_id = '" & p_id.ToString() & "';"

        Dim objNative As New SQLNative
        Dim lngResult As Long

        ' ExecuteSql receives the DELETE text and False as its second argument; its Long result is
        ' the only outcome this method checks.
        lngResult = objNative.ExecuteSql(pSql, False)

        ' True means ExecuteSql returned any value other than zero.
        Return lngResult <> 0
    End Function

End Class
