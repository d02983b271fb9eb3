' Reads and writes rows of project_function_codes, each holding a project_id, a function_code_id
' and an ol_client_id under its own key. Insert_project_function_codes and
' Update_project_function_codes both fill a DataSet through a SqlDataAdapter on the session
' connection "cnGlobal". They let a SqlCommandBuilder create the write command and copy only the
' set properties, meaning a non-empty Guid or a Short? with a value. Delete_project_function_codes
' runs a DELETE through SQLNative.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Public Class project_function_codes

#Region " Attributes "
    ''' <summary>
    ''' Guid fields use Guid.Empty to mean "not set" and are then left out of the row.
    ''' </summary>
    Private _project_function_code_id As Guid
    Private _project_id As Guid
    Private _ol_client_id As Short?
    Private _function_code_id As Guid
#End Region

#Region " Properties "

    Public Property project_function_code_id() As Guid
        Get
            Return Me._project_function_code_id
        End Get
        Set(ByVal Value As Guid)
            Me._project_function_code_id = Value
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

    Public Property function_code_id() As Guid
        Get
            Return Me._function_code_id
        End Get
        Set(ByVal Value As Guid)
            Me._function_code_id = Value
        End Set
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' Every Insert or Update call replaces these three objects.
    ''' </summary>
    Private _ds_project_function_codes As DataSet
    Private _da_project_function_codes As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    ''' <summary>
    ''' Reads no rows but gets the table schema, fills a new row from the set properties and saves
    ''' it as an INSERT. Any exception yields False.
    ''' </summary>
    Public Function Insert_project_function_codes() As Boolean
        Try
            ' WHERE 1=2 loads columns without data, so NewRow has a layout to follow.
            _da_project_function_codes = New SqlDataAdapter("SELECT * FROM project_function_codes WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            _ds_project_function_codes = New DataSet
            _da_project_function_codes.Fill(_ds_project_function_codes)
            _cmdBuilder = New SqlCommandBuilder(_da_project_function_codes)

            Dim dr As DataRow
            dr = _ds_project_function_codes.Tables(0).NewRow

            With dr
                .BeginEdit()

                If Not Me.project_function_code_id = Nothing Then
                    .Item("project_function_code_id") = Me.project_function_code_id
                End If

                If Not Me.project_id = Nothing Then
                    .Item("project_id") = Me.project_id
                End If

                If Me.ol_client_id.HasValue Then
                    .Item("ol_client_id") = Me.ol_client_id
                End If

                If Not Me.function_code_id = Nothing Then
                    .Item("function_code_id") = Me.function_code_id
                End If

                .EndEdit()
            End With

            _ds_project_function_codes.Tables(0).Rows.Add(dr)

            ' The builder attached just above supplies the INSERT that Update runs for the Added
            ' row.
            _da_project_function_codes.Update(_ds_project_function_codes)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads the row with project_function_code_id = p_id, writes only set properties, and saves
    ''' it. It returns False if no row matches; exceptions from Fill or Update are not caught.
    ''' </summary>
    Public Function Update_project_function_codes(ByVal p_id As Guid) As Boolean

        _da_project_function_codes = New SqlDataAdapter("SELECT * FROM project_function_codes WHERE project_function_code_id = '" + p_id.ToString() + "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_project_function_codes = New DataSet
        _da_project_function_codes.Fill(_ds_project_function_codes)
        _cmdBuilder = New SqlCommandBuilder(_da_project_function_codes)

        If _ds_project_function_codes.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        Dim dr As DataRow
        dr = _ds_project_function_codes.Tables(0).Rows(0)

        With dr
            .BeginEdit()

            If Not Me.project_function_code_id = Nothing Then
                .Item("project_function_code_id") = Me.project_function_code_id
            End If

            If Not Me.project_id = Nothing Then
                .Item("project_id") = Me.project_id
            End If

            If Me.ol_client_id.HasValue Then
                .Item("ol_client_id") = Me.ol_client_id
            End If

            ' Unset fields keep their stored values, so a column cannot be cleared to NULL here.
            If Not Me.function_code_id = Nothing Then
                .Item("function_code_id") = Me.function_code_id
            End If

            .EndEdit()
        End With

        _da_project_function_codes.Update(_ds_project_function_codes)

        Return True
    End Function

    ''' <summary>
    ''' Deletes by project_function_code_id; the Integer result becomes Boolean, with 0 giving False
    ''' and anything else True.
    ''' </summary>
    Public Function Delete_project_function_codes(ByVal p_id As Guid) As Boolean
        Dim sSQL As String = "DELETE FROM project_function_codes WHERE project_function_code_id = '" + p_id.ToString + "';"
        Dim setData As New SQLNative
        Dim nRet As Integer = setData.ExecuteSql((sSQL), False)
        Return (nRet)

    End Function

#End Region

End Class
