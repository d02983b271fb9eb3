' Reads and writes rows of project_profile_code, each linking a project_id to a profile_code_id
' with an ol_client_id. Insert_project_profile_code and Update_project_profile_code fill a DataSet
' through a SqlDataAdapter on the session connection "cnGlobal". They have a SqlCommandBuilder
' generate the write command and copy only properties that are set, meaning a non-empty Guid or a
' Short? with a value. Delete_project_profile_code sends a DELETE through SQLNative. Every method
' here wraps its work in Try, so a failure comes back as False instead of an exception.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Public Class project_profile_code

#Region " Attributes "
    ''' <summary>
    ''' Guid.Empty marks a Guid field as not set, and such fields are skipped when writing.
    ''' </summary>
    Private _project_profile_code_id As Guid
    Private _project_id As Guid
    ''' <summary>
    ''' A value of 0 still counts as set because only Nothing is skipped.
    ''' </summary>
    Private _ol_client_id As Short?
    Private _profile_code_id As Guid
#End Region

#Region " Properties "

    Public Property project_profile_code_id() As Guid
        Get
            Return Me._project_profile_code_id
        End Get
        Set(ByVal Value As Guid)
            Me._project_profile_code_id = Value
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

    Public Property ol_client_id() As Short?
        Get
            Return Me._ol_client_id
        End Get
        Set(ByVal Value As Short?)
            Me._ol_client_id = Value
        End Set
    End Property

    Public Property profile_code_id() As Guid
        Get
            Return Me._profile_code_id
        End Get
        Set(ByVal Value As Guid)
            Me._profile_code_id = Value
        End Set
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' Each Insert or Update call replaces these objects with new ones.
    ''' </summary>
    Private _ds_project_profile_code As DataSet
    Private _da_project_profile_code As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    ''' <summary>
    ''' Reads the schema through a query with no rows, fills a new row from the set properties, and
    ''' inserts it; any exception gives False.
    ''' </summary>
    Public Function Insert_project_profile_code() As Boolean
        Try
            ' WHERE 1=2 fetches no data but provides the columns that NewRow needs.
            _da_project_profile_code = New SqlDataAdapter("SELECT * FROM project_profile_code WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            _ds_project_profile_code = New DataSet
            _da_project_profile_code.Fill(_ds_project_profile_code)
            _cmdBuilder = New SqlCommandBuilder(_da_project_profile_code)

            Dim dr As DataRow
            dr = _ds_project_profile_code.Tables(0).NewRow

            With dr
                .BeginEdit()

                If Not Me.project_profile_code_id = Nothing Then
                    .Item("project_profile_code_id") = Me.project_profile_code_id
                End If

                If Not Me.project_id = Nothing Then
                    .Item("project_id") = Me.project_id
                End If

                If Me.ol_client_id.HasValue Then
                    .Item("ol_client_id") = Me.ol_client_id
                End If

                If Not Me.profile_code_id = Nothing Then
                    .Item("profile_code_id") = Me.profile_code_id
                End If

                .EndEdit()
            End With

            _ds_project_profile_code.Tables(0).Rows.Add(dr)

            ' Update finds the row in the Added state and runs the INSERT built by the command
            ' builder.
            _da_project_profile_code.Update(_ds_project_profile_code)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads the row whose project_profile_code_id equals p_id, overwrites only set columns, and
    ''' saves it. Both "no such row" and any exception return False, so the caller cannot tell them
    ''' apart.
    ''' </summary>
    Public Function Update_project_profile_code(ByVal p_id As Guid) As Boolean
        Try
            _da_project_profile_code = New SqlDataAdapter("SELECT * FROM project_profile_code WHERE project_profile_code_id = '" + p_id.ToString() + "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            _ds_project_profile_code = New DataSet
            _da_project_profile_code.Fill(_ds_project_profile_code)
            _cmdBuilder = New SqlCommandBuilder(_da_project_profile_code)

            If _ds_project_profile_code.Tables(0).Rows.Count = 0 Then
                Return False
            End If

            Dim dr As DataRow
            ' Only the first returned row is edited.
            dr = _ds_project_profile_code.Tables(0).Rows(0)

            With dr
                .BeginEdit()

                If Not Me.project_profile_code_id = Nothing Then
                    .Item("project_profile_code_id") = Me.project_profile_code_id
                End If

                If Not Me.project_id = Nothing Then
                    .Item("project_id") = Me.project_id
                End If

                If Me.ol_client_id.HasValue Then
                    .Item("ol_client_id") = Me.ol_client_id
                End If

                If Not Me.profile_code_id = Nothing Then
                    .Item("profile_code_id") = Me.profile_code_id
                End If

                .EndEdit()
            End With

            ' The Modified row is written with the builder's UPDATE, which depends on the SELECT
            ' returning a primary key or unique column.
            _da_project_profile_code.Update(_ds_project_profile_code)

            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by project_profile_code_id. The Integer from ExecuteSql converts to Boolean, with 0
    ''' giving False and any other value True, and an exception also gives False.
    ''' </summary>
    Public Function Delete_project_profile_code(ByVal p_id As Guid) As Boolean
        Try
            Dim sSQL As String = "DELETE FROM project_profile_code WHERE project_profile_code_id = '" + p_id.ToString + "';"
            Dim setData As New SQLNative
            Dim nRet As Integer = setData.ExecuteSql((sSQL), False)
            Return (nRet)
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

End Class
