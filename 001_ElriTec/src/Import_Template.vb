Imports System.Data.SqlClient
''' <summary>
''' Data class for one import_template row. Only assigned fields are written. Reading sort_order or
''' ol_client_id before assigning them throws InvalidOperationException.
''' </summary>
Public Class import_template
    ''' <summary>
    ''' Insert and Update each replace this adapter, data set and command builder, so nothing loaded
    ''' by one call carries over to the next. The builder must stay attached to the adapter until
    ''' Update, because it derives the INSERT or UPDATE command from the adapter's SELECT.
    ''' </summary>
    Private _ds_import_template As DataSet
    Private _da_import_template As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    Private _import_template_id As Guid
    Private _description As String
    ''' <summary>
    ''' Nullable so that HasValue can tell an assigned value from an unassigned one. Assigning 0 is
    ''' therefore still written, unlike a Guid field left at Nothing.
    ''' </summary>
    Private _sort_order As Integer?
    Private _ol_client_id As Integer?
    Private _title As String
    Private _import_type_id As Guid
    Public Property import_template_id() As Guid
        Get
            Return _import_template_id
        End Get
        Set(ByVal Value As Guid)
            _import_template_id = Value
        End Set
    End Property

    Public Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property


    Public Property sort_order() As Integer
        Get
            Return (_sort_order)
        End Get
        Set(ByVal Value As Integer)
            _sort_order = Value
        End Set
    End Property

    Public Property ol_client_id() As Integer
        Get
            Return (_ol_client_id)
        End Get
        Set(ByVal Value As Integer)
            _ol_client_id = Value
        End Set
    End Property
    Public Property title() As String
        Get
            Return _title
        End Get
        Set(ByVal Value As String)
            _title = Value
        End Set
    End Property

    Public Property import_type_id() As Guid
        Get
            Return _import_type_id
        End Get
        Set(ByVal Value As Guid)
            _import_type_id = Value
        End Set
    End Property
    ''' <summary>
    ''' No method resets the fields after Insert or Update, so a reused instance writes its earlier
    ''' assignments again.
    ''' </summary>
    Public Sub New()
        fpSetVariableToNothing()
    End Sub


    Private Sub fpSetVariableToNothing()
        ' For the Guid fields, Nothing is the Guid default that Insert and Update compare against
        ' to skip the column. The nullable fields become empty, and the strings become Nothing.
        _import_template_id = Nothing
        _description = Nothing
        _sort_order = Nothing
        _ol_client_id = Nothing
        _title = Nothing
        _import_type_id = Nothing
    End Sub


    Public Function Insert_import_template() As Boolean
        ' WHERE 1=2 supplies the table's columns for NewRow and the command builder without
        ' reading any rows. If "cnGlobal" holds another type, CType throws InvalidCastException.
        ' If it is missing, Fill throws.
        _da_import_template = New SqlDataAdapter("SELECT * FROM import_template WHERE 1=2;", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_import_template = New DataSet
        _da_import_template.Fill(_ds_import_template)

        ' SqlCommandBuilder builds commands only for a single-table SELECT. Update also needs the
        ' result to carry a primary key or unique column.
        _cmdBuilder = New SqlCommandBuilder(_da_import_template)

        ' Columns that are never assigned stay at the table's column defaults in this row.
        Dim drNew As DataRow = _ds_import_template.Tables(0).NewRow

        drNew.BeginEdit()

        If _import_template_id <> Nothing Then
            drNew("import_template_id") = _import_template_id
        End If

        If Not _description Is Nothing Then
            drNew("description") = _description
        End If

        If _sort_order.HasValue Then
            drNew("sort_order") = _sort_order
        End If

        If _ol_client_id.HasValue Then
            drNew("ol_client_id") = _ol_client_id
        End If

        If Not _title Is Nothing Then
            drNew("title") = _title
        End If
        ' import_type_id left at the Guid default is skipped.
        If _import_type_id <> Nothing Then
            drNew("import_type_id") = _import_type_id
        End If
        drNew.EndEdit()
        ' Adding the row marks it Added. Without this, Update would find no changed row and send
        ' nothing.
        _ds_import_template.Tables(0).Rows.Add(drNew)

        ' Failures surface as exceptions from Update, so the True below is reached only after the
        ' INSERT ran.
        _da_import_template.Update(_ds_import_template)

        Return True
    End Function

    ''' <summary>
    ''' Returns False when no template has id p_id. Otherwise returns True after Update, including
    ''' when nothing was assigned.
    ''' </summary>
    Public Function Update_import_template(ByVal p_id As Guid) As Boolean

        ' The adapter opens the session connection for Fill and Update if it is closed, and closes
        ' it again afterwards.
        _da_import_template = New SqlDataAdapter("SELECT * FROM import_template WHERE import_template_id = '" & p_id.ToString & "';", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_import_template = New DataSet
        _da_import_template.Fill(_ds_import_template)

        _cmdBuilder = New SqlCommandBuilder(_da_import_template)

        ' An empty result returns False before any edit, so no UPDATE is sent.
        If _ds_import_template.Tables(0).Rows.Count = 0 Then Return False

        ' Only the first returned row is edited.
        Dim drNew As DataRow = _ds_import_template.Tables(0).Rows(0)

        drNew.BeginEdit()

        ' Setting import_template_id to another Guid rewrites the loaded row's key.
        If _import_template_id <> Nothing Then
            drNew("import_template_id") = _import_template_id
        End If

        If Not _description Is Nothing Then
            drNew("description") = _description
        End If

        If _sort_order.HasValue Then
            drNew("sort_order") = _sort_order
        End If

        If _ol_client_id.HasValue Then
            drNew("ol_client_id") = _ol_client_id
        End If

        If Not _title Is Nothing Then
            drNew("title") = _title
        End If
        If _import_type_id <> Nothing Then
            drNew("import_type_id") = _import_type_id
        End If
        ' If no field was assigned, the row stays Unchanged, so the following Update sends no
        ' command.
        drNew.EndEdit()


        _da_import_template.Update(_ds_import_template)

        Return True

    End Function

    ''' <summary>
    ''' Deletes the template row only. p_id.ToString gives the hyphenated 36-character form.
    ''' </summary>
    Public Function Delete_import_template(ByVal p_id As Guid) As Boolean

        Dim l_sql As String = "DELETE FROM import_template WHERE import_template_id = '" & p_id.ToString & "';"
        ' Delete uses its own SQLNative executor rather than the adapter, so it depends on none of
        ' the fields set on this instance.
        Dim cnnNative As New SQLNative
        ' The result reflects only whether ExecuteSql returned a nonzero value.
        Return cnnNative.ExecuteSql(l_sql, False) <> 0
    End Function

End Class
