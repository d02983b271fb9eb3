' Reads and writes one row of the project_award table. Callers set the properties, then call
' Insert_project_award or Update_project_award. Each of those builds a SqlDataAdapter on the
' SqlConnection kept in the session under "cnGlobal", lets a SqlCommandBuilder derive the write
' command, copies every set property into a DataRow, and calls Update. A property counts as set
' when a Guid is not Guid.Empty, a string is neither Nothing nor "", or a nullable value HasValue.
' Delete_project_award instead hands a DELETE statement to SQLNative.ExecuteSql.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Public Class project_award


#Region " Attributes "
    ''' <summary>
    ''' A Guid cannot be null, so Guid.Empty, which is what Nothing means for a Guid, stands for
    ''' "not set" in both Insert and Update.
    ''' </summary>
    Private _project_award_id As Guid
    Private _project_id As Guid
    Private _description As String
    Private _name As String
    ''' <summary>
    ''' Nullable Short fields are written only when they hold a value, so 0 is stored while Nothing
    ''' leaves the column alone.
    ''' </summary>
    Private _award_year As Short?
    Private _sort_order As Short?
    Private _shuffle As Short?
    Private _ol_client_id As Short?
    Private _flag_use As Short?
    Private _award_image As String
    ''' <summary>
    ''' When these are left as Nothing, both dates get DateTime.Now on insert, and modify_date also
    ''' gets it on update.
    ''' </summary>
    Private _create_date As DateTime?
    Private _modify_date As DateTime?
    Private _create_by_id As Guid
    Private _modified_by_id As Guid
#End Region

#Region " Properties "

    Public Property project_award_id() As Guid
        Get
            Return Me._project_award_id
        End Get
        Set(ByVal Value As Guid)
            Me._project_award_id = Value
        End Set
    End Property

    Public Property project_id() As Guid
        Get
            Return Me._project_id
        End Get
        Set(ByVal Value As Guid)
            Me._project_id = Value
        End Set
    End Property

    Public Property description() As String
        Get
            Return Me._description
        End Get
        Set(ByVal Value As String)
            Me._description = Value
        End Set
    End Property

    Public Property name() As String
        Get
            Return Me._name
        End Get
        Set(ByVal Value As String)
            Me._name = Value
        End Set
    End Property
    Public Property award_year() As Short?
        Get
            Return Me._award_year
        End Get
        Set(ByVal Value As Short?)
            Me._award_year = Value
        End Set
    End Property
    Public Property sort_order() As Short?
        Get
            Return Me._sort_order
        End Get
        Set(ByVal Value As Short?)
            Me._sort_order = Value
        End Set
    End Property
    Public Property shuffle() As Short?
        Get
            Return Me._shuffle
        End Get
        Set(ByVal Value As Short?)
            Me._shuffle = Value
        End Set
    End Property
    Public Property ol_client_id() As Short?
        Get
            Return Me._ol_client_id
        End Get
        Set(ByVal Value As Short?)
            Me._ol_client_id = Value
        End Set
    End Property
    Public Property flag_use() As Short?
        Get
            Return Me._flag_use
        End Get
        Set(ByVal Value As Short?)
            Me._flag_use = Value
        End Set
    End Property

    Public Property award_image() As String
        Get
            Return Me._award_image
        End Get
        Set(ByVal Value As String)
            Me._award_image = Value
        End Set
    End Property
    Public Property create_date() As DateTime?
        Get
            Return Me._create_date
        End Get
        Set(ByVal Value As DateTime?)
            Me._create_date = Value
        End Set
    End Property
    Public Property modify_date() As DateTime?
        Get
            Return Me._modify_date
        End Get
        Set(ByVal Value As DateTime?)
            Me._modify_date = Value
        End Set
    End Property
    Public Property create_by_id() As Guid
        Get
            Return Me._create_by_id
        End Get
        Set(ByVal Value As Guid)
            Me._create_by_id = Value
        End Set
    End Property

    Public Property modified_by_id() As Guid
        Get
            Return Me._modified_by_id
        End Get
        Set(ByVal Value As Guid)
            Me._modified_by_id = Value
        End Set
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' These are working objects for one Insert or Update call, and each call replaces all three.
    ''' </summary>
    Private _ds_project_award As DataSet
    Private _da_project_award As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    ''' <summary>
    ''' The empty query supplies the column layout, a new DataRow is filled from the set properties,
    ''' and the adapter sends it as an INSERT. There is no Try block, so database or cast errors
    ''' reach the caller; otherwise the result is True.
    ''' </summary>
    Public Function Insert_project_award() As Boolean

        ' WHERE 1=2 matches no rows, so Fill creates Tables(0) with columns only, which NewRow
        ' needs.
        _da_project_award = New SqlDataAdapter("SELECT * FROM project_award WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_project_award = New DataSet
        _da_project_award.Fill(_ds_project_award)
        ' The builder must exist before Update runs, because it supplies the INSERT the adapter
        ' uses for the added row.
        _cmdBuilder = New SqlCommandBuilder(_da_project_award)

        Dim dr As DataRow
        dr = _ds_project_award.Tables(0).NewRow

        With dr
            .BeginEdit()

            ' An empty key is skipped, so the column stays DBNull in the new row.
            If Not Me.project_award_id = Nothing Then
                .Item("project_award_id") = Me.project_award_id
            End If

            If Not Me.project_id = Nothing Then
                .Item("project_id") = Me.project_id
            End If

            ' VB compares a Nothing string as equal to "", so description = "" is skipped just
            ' like Nothing.
            If Me.description <> Nothing Then
                .Item("description") = Me.description
            End If

            If Me.name <> Nothing Then
                .Item("name") = Me.name
            End If

            ' An award_year of 0 passes HasValue and is written.
            If Me.award_year.HasValue Then
                .Item("award_year") = Me.award_year
            End If

            If Me.sort_order.HasValue Then
                .Item("sort_order") = Me.sort_order
            End If

            If Me.shuffle.HasValue Then
                .Item("shuffle") = Me.shuffle
            End If

            If Me.ol_client_id.HasValue Then
                .Item("ol_client_id") = Me.ol_client_id
            End If

            If Me.flag_use.HasValue Then
                .Item("flag_use") = Me.flag_use
            End If

            If Me.award_image <> Nothing Then
                .Item("award_image") = Me.award_image
            End If

            ' An unset create_date becomes the web server's local time at the moment the row is
            ' built.
            .Item("create_date") = If(Me.create_date.HasValue, Me.create_date, DateTime.Now)

            .Item("modify_date") = If(Me.modify_date.HasValue, Me.modify_date, DateTime.Now)

            If Not Me.create_by_id = Nothing Then
                .Item("create_by_id") = Me.create_by_id
            End If

            If Not Me.modified_by_id = Nothing Then
                .Item("modified_by_id") = Me.modified_by_id
            End If

            .EndEdit()
        End With

        _ds_project_award.Tables(0).Rows.Add(dr)

        _da_project_award.Update(_ds_project_award)
        Return True
    End Function

    ''' <summary>
    ''' Loads the row whose project_award_id equals p_id, overwrites only the columns whose
    ''' properties are set, and saves it with an UPDATE. This path cannot clear a column to NULL. It
    ''' returns False only when no row matches, and database errors propagate.
    ''' </summary>
    Public Function Update_project_award(ByVal p_id As Guid) As Boolean

        _da_project_award = New SqlDataAdapter("SELECT * FROM project_award WHERE project_award_id = '" + p_id.ToString() + "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_project_award = New DataSet
        _da_project_award.Fill(_ds_project_award)
        _cmdBuilder = New SqlCommandBuilder(_da_project_award)

        If _ds_project_award.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        Dim dr As DataRow
        ' Only the first returned row is edited.
        dr = _ds_project_award.Tables(0).Rows(0)

        With dr
            .BeginEdit()

            ' A set project_award_id is written back too, replacing the key of the row loaded by
            ' p_id if the two differ.
            If Not Me.project_award_id = Nothing Then
                .Item("project_award_id") = Me.project_award_id
            End If

            If Not Me.project_id = Nothing Then
                .Item("project_id") = Me.project_id
            End If

            If Me.description <> Nothing Then
                .Item("description") = Me.description
            End If

            If Me.name <> Nothing Then
                .Item("name") = Me.name
            End If

            If Me.award_year.HasValue Then
                .Item("award_year") = Me.award_year
            End If

            If Me.sort_order.HasValue Then
                .Item("sort_order") = Me.sort_order
            End If

            If Me.shuffle.HasValue Then
                .Item("shuffle") = Me.shuffle
            End If

            If Me.ol_client_id.HasValue Then
                .Item("ol_client_id") = Me.ol_client_id
            End If

            If Me.flag_use.HasValue Then
                .Item("flag_use") = Me.flag_use
            End If

            If Me.award_image <> Nothing Then
                .Item("award_image") = Me.award_image
            End If

            ' When create_date is unset, the stored creation date is kept.
            If Me.create_date.HasValue Then
                .Item("create_date") = Me.create_date
            End If

            ' Unlike create_date, modify_date is stamped with DateTime.Now on every update that
            ' does not supply a value.
            .Item("modify_date") = If(Me.modify_date.HasValue, Me.modify_date, DateTime.Now)

            If Not Me.create_by_id = Nothing Then
                .Item("create_by_id") = Me.create_by_id
            End If

            If Not Me.modified_by_id = Nothing Then
                .Item("modified_by_id") = Me.modified_by_id
            End If

            .EndEdit()
        End With

        ' The edited row is in the Modified state, so Update sends the builder's UPDATE, which the
        ' builder can only generate when this SELECT returns a primary key or unique column.
        _da_project_award.Update(_ds_project_award)

        Return True
    End Function

    ''' <summary>
    ''' Builds a DELETE from the Guid's text and runs it through SQLNative.ExecuteSql.
    ''' </summary>
    Public Function Delete_project_award(ByVal p_id As Guid) As Boolean
        Dim sSQL As String = "DELETE FROM project_award WHERE project_award_id = '" + p_id.ToString + "';"
        Dim setData As New SQLNative
        Dim nRet As Integer = setData.ExecuteSql((sSQL), False)
        ' The Integer is converted to Boolean on return: 0 gives False and any other value gives
        ' True.
        Return (nRet)

    End Function

#End Region

End Class
