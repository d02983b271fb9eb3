' Reads and writes rows of the project_contact table, whose rows pair a project_id with a
' contact_id and carry role, ordering and is_default values. Callers set the properties and call
' an Insert or Update method. Each such method fills a DataSet through a SqlDataAdapter on the
' session connection "cnGlobal", has a SqlCommandBuilder generate the write command, and copies
' only the set properties into the row. Updates can target a row by project_contact_id or by the
' project/contact pair. Unchecked_project_contact clears is_default across a project. The two
' Delete overloads send a DELETE through SQLNative by the same two keys.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Public Class project_contact

#Region " Attributes "
    ''' <summary>
    ''' Guid fields use Guid.Empty as "not set" and are skipped when writing.
    ''' </summary>
    Private _project_contact_id As Guid
    ''' <summary>
    ''' Nullable Short fields are written whenever HasValue is True, so an is_active or is_default
    ''' of 0 is stored, while Nothing leaves the column untouched.
    ''' </summary>
    Private _is_active As Short?
    Private _contact_id As Guid
    Private _is_default As Short?
    Private _project_number As String
    Private _project_id As Guid
    Private _contact_role As String
    Private _sort_order As Short?
    Private _shuffle As Short?
    Private _ol_client_id As Short?
    Private _role_id As Guid
    Private _qblinkid As String

#End Region

#Region " Properties "


    Public Property project_contact_id() As Guid
        Get
            Return Me._project_contact_id
        End Get
        Set(ByVal Value As Guid)
            Me._project_contact_id = Value
        End Set
    End Property

    Public Property is_active() As Short?
        Get
            Return Me._is_active
        End Get
        Set(ByVal Value As Short?)
            Me._is_active = Value
        End Set
    End Property

    Public Property contact_id() As Guid
        Get
            Return Me._contact_id
        End Get
        Set(ByVal Value As Guid)
            Me._contact_id = Value
        End Set
    End Property

    Public Property is_default() As Short?
        Get
            Return Me._is_default
        End Get
        Set(ByVal Value As Short?)
            Me._is_default = Value
        End Set
    End Property

    Public Property project_number() As String
        Get
            Return Me._project_number
        End Get
        Set(ByVal Value As String)
            Me._project_number = Value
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

    Public Property contact_role() As String
        Get
            Return Me._contact_role
        End Get
        Set(ByVal Value As String)
            Me._contact_role = Value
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
    Public Property role_id() As Guid
        Get
            Return Me._role_id
        End Get
        Set(ByVal Value As Guid)
            Me._role_id = Value
        End Set
    End Property
    Public Property qblinkid() As String
        Get
            Return Me._qblinkid
        End Get
        Set(ByVal Value As String)
            Me._qblinkid = Value
        End Set
    End Property


#End Region

#Region " Methods "
    ''' <summary>
    ''' These are replaced by every Insert and Update call and only hold the state of the latest
    ''' call.
    ''' </summary>
    Private _ds_project_contact As DataSet
    Private _da_project_contact As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    ''' <summary>
    ''' Builds an empty table from a no-row query, fills a new row from the set properties, and
    ''' sends it as an INSERT. Any exception turns into False, including a missing session
    ''' connection or a failed insert, so the caller cannot tell the causes apart.
    ''' </summary>
    Public Function Insert_project_contact() As Boolean
        Try
            ' WHERE 1=2 returns no data but gives Fill the table's columns, which NewRow depends
            ' on.
            _da_project_contact = New SqlDataAdapter("SELECT * FROM project_contact WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            _ds_project_contact = New DataSet
            _da_project_contact.Fill(_ds_project_contact)
            ' The builder has to be attached before Update so the adapter has an INSERT command
            ' for the added row.
            _cmdBuilder = New SqlCommandBuilder(_da_project_contact)

            Dim dr As DataRow
            dr = _ds_project_contact.Tables(0).NewRow

            With dr
                .BeginEdit()

                ' A Guid equal to Nothing is Guid.Empty; such a key is left DBNull in the new row.
                If Not Me.project_contact_id = Nothing Then
                    .Item("project_contact_id") = Me.project_contact_id
                End If

                If Me.is_active.HasValue Then
                    .Item("is_active") = Me.is_active
                End If

                If Not Me.contact_id = Nothing Then
                    .Item("contact_id") = Me.contact_id
                End If

                If Me.is_default.HasValue Then
                    .Item("is_default") = Me.is_default
                End If

                ' A string equal to Nothing also matches "", so an empty project_number is not
                ' written.
                If Me.project_number <> Nothing Then
                    .Item("project_number") = Me.project_number
                End If

                If Not Me.project_id = Nothing Then
                    .Item("project_id") = Me.project_id
                End If

                If Me.contact_role <> Nothing Then
                    .Item("contact_role") = Me.contact_role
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

                If Not Me.role_id = Nothing Then
                    .Item("role_id") = Me.role_id
                End If

                If Me.qblinkid <> Nothing Then
                    .Item("qblinkid") = Me.qblinkid
                End If

                .EndEdit()
            End With

            ' Rows.Add puts the row in the Added state, which is what makes Update issue an
            ' INSERT.
            _ds_project_contact.Tables(0).Rows.Add(dr)

            _da_project_contact.Update(_ds_project_contact)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads the row whose project_contact_id is p_id and overwrites only the columns whose
    ''' properties are set, so unset values keep their stored data. It returns False when no row
    ''' matches. There is no Try block, so errors from Fill or Update propagate.
    ''' </summary>
    Public Function Update_project_contact(ByVal p_id As Guid) As Boolean

        _da_project_contact = New SqlDataAdapter("SELECT * FROM project_contact WHERE project_contact_id = '" + p_id.ToString() + "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_project_contact = New DataSet
        _da_project_contact.Fill(_ds_project_contact)
        _cmdBuilder = New SqlCommandBuilder(_da_project_contact)

        ' No matching row means nothing is written and the result is False.
        If _ds_project_contact.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        Dim dr As DataRow
        dr = _ds_project_contact.Tables(0).Rows(0)

        With dr
            .BeginEdit()

            If Not Me.project_contact_id = Nothing Then
                .Item("project_contact_id") = Me.project_contact_id
            End If

            If Me.is_active.HasValue Then
                .Item("is_active") = Me.is_active
            End If

            If Not Me.contact_id = Nothing Then
                .Item("contact_id") = Me.contact_id
            End If

            If Me.is_default.HasValue Then
                .Item("is_default") = Me.is_default
            End If

            If Me.project_number <> Nothing Then
                .Item("project_number") = Me.project_number
            End If

            If Not Me.project_id = Nothing Then
                .Item("project_id") = Me.project_id
            End If

            If Me.contact_role <> Nothing Then
                .Item("contact_role") = Me.contact_role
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

            If Not Me.role_id = Nothing Then
                .Item("role_id") = Me.role_id
            End If

            If Me.qblinkid <> Nothing Then
                .Item("qblinkid") = Me.qblinkid
            End If

            .EndEdit()
        End With

        ' The row is now Modified, so Update sends the builder's UPDATE, which requires the SELECT
        ' to return a primary key or unique column.
        _da_project_contact.Update(_ds_project_contact)

        Return True
    End Function
    ''' <summary>
    ''' Finds a row by the pair of project_id and contact_id rather than by its own key. It edits
    ''' only the first row returned; any further rows with the same pair stay unchanged. It returns
    ''' False when the pair has no row.
    ''' </summary>
    Public Function Update_project_contact(ByVal p_id As Guid, ByVal contactId As Guid) As Boolean

        _da_project_contact = New SqlDataAdapter("SELECT * FROM project_contact WHERE project_id = '" + p_id.ToString() + "' AND contact_id = '" + contactId.ToString() + "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_project_contact = New DataSet
        _da_project_contact.Fill(_ds_project_contact)
        _cmdBuilder = New SqlCommandBuilder(_da_project_contact)

        If _ds_project_contact.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        Dim dr As DataRow
        dr = _ds_project_contact.Tables(0).Rows(0)

        With dr
            .BeginEdit()

            If Not Me.project_contact_id = Nothing Then
                .Item("project_contact_id") = Me.project_contact_id
            End If

            If Me.is_active.HasValue Then
                .Item("is_active") = Me.is_active
            End If

            ' Setting contact_id or project_id here rewrites the very columns used to find the
            ' row, so the saved row can end up under a different pair.
            If Not Me.contact_id = Nothing Then
                .Item("contact_id") = Me.contact_id
            End If

            If Me.is_default.HasValue Then
                .Item("is_default") = Me.is_default
            End If

            If Me.project_number <> Nothing Then
                .Item("project_number") = Me.project_number
            End If

            If Not Me.project_id = Nothing Then
                .Item("project_id") = Me.project_id
            End If

            If Me.contact_role <> Nothing Then
                .Item("contact_role") = Me.contact_role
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

            If Not Me.role_id = Nothing Then
                .Item("role_id") = Me.role_id
            End If

            If Me.qblinkid <> Nothing Then
                .Item("qblinkid") = Me.qblinkid
            End If

            .EndEdit()
        End With

        _da_project_contact.Update(_ds_project_contact)

        Return True
    End Function


    ''' <summary>
    ''' Sets is_default to 0 on every project_contact row of project p_id in one statement. It
    ''' returns True when gf_ExecuteQuery does not throw, and False when it does.
    ''' </summary>
    Public Function Unchecked_project_contact(ByVal p_id As Guid) As Boolean
        Try
            Dim sSQL As String = "UPDATE project_contact SET is_default= 0 WHERE project_id = '" + p_id.ToString + "';"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQL)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes the row with the given project_contact_id; the Integer from ExecuteSql becomes
    ''' Boolean, with 0 giving False.
    ''' </summary>
    Public Function Delete_project_contact(ByVal p_id As Guid) As Boolean
        Dim sSQL As String = "DELETE FROM project_contact WHERE project_contact_id = '" + p_id.ToString + "';"
        Dim setData As New SQLNative
        Dim nRet As Integer = setData.ExecuteSql((sSQL), False)
        Return (nRet)

    End Function

    ''' <summary>
    ''' Removes every row matching both project_id and contact_id, not just one.
    ''' </summary>
    Public Function Delete_project_contact(ByVal p_id As Guid, ByVal c_id As Guid) As Boolean
        Dim sSQL As String = "DELETE FROM project_contact WHERE project_id = '" + p_id.ToString + "' AND contact_id = '" + c_id.ToString + "';"
        Dim setData As New SQLNative
        Dim nRet As Integer = setData.ExecuteSql((sSQL), False)
        ' The count-like Integer is converted on return, so 0 gives False and any other value
        ' gives True.
        Return (nRet)

    End Function
#End Region

End Class
