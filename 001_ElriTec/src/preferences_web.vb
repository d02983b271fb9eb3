' Maps one row of the preferences_web table onto a plain object so callers can insert, update or
' delete it by its preferences_web_id. Properties left unset stay Nothing and are not written.
' Insert and Update share the session connection "cnGlobal". Each fills a new DataSet with the
' schema or the matching row and attaches a SqlCommandBuilder, so the adapter's Update produces
' the INSERT or UPDATE. Delete sends a raw statement through SQLNative and reports whether its
' result was nonzero.
Imports System.Data
Imports System.Data.SqlClient

Public Class preferences_web

    Private _ds_preferences_web As DataSet
    Private _da_preferences_web As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    ''' <summary>
    ''' Both Guid fields stay at the default Guid until assigned, and that default is what the
    ''' &lt;&gt; Nothing checks treat as not supplied.
    ''' </summary>
    Private _preferences_web_id As Guid
    ''' <summary>
    ''' Unlike the Guid fields, this Nullable field can be distinguished from 0, so an assigned 0 is
    ''' still written.
    ''' </summary>
    Private _ol_client_id As Nullable(Of Integer)
    Private _extranet_username As String
    Private _extranet_password As String
    Private _flash_help_url As String
    Private _pdf_help_url As String
    Private _default_preferences_web_map_id As Guid

    Public Sub New()
        fpSetVariableToNothing()
    End Sub

    Public Property preferences_web_id As Guid
        Get
            Return _preferences_web_id
        End Get
        Set(ByVal value As Guid)
            _preferences_web_id = value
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
    Public Property extranet_username As String
        Get
            Return _extranet_username
        End Get
        Set(ByVal value As String)
            _extranet_username = value
        End Set
    End Property
    Public Property extranet_password As String
        Get
            Return _extranet_password
        End Get
        Set(ByVal value As String)
            _extranet_password = value
        End Set
    End Property
    Public Property flash_help_url As String
        Get
            Return _flash_help_url
        End Get
        Set(ByVal value As String)
            _flash_help_url = value
        End Set
    End Property
    Public Property pdf_help_url As String
        Get
            Return _pdf_help_url
        End Get
        Set(ByVal value As String)
            _pdf_help_url = value
        End Set
    End Property
    Public Property default_preferences_web_map_id As Guid
        Get
            Return _default_preferences_web_map_id
        End Get
        Set(ByVal value As Guid)
            _default_preferences_web_map_id = value
        End Set
    End Property

    ''' <summary>
    ''' Run by the constructor so every column starts as not supplied and nothing is written for
    ''' properties the caller never touches.
    ''' </summary>
    Private Sub fpSetVariableToNothing()
        _preferences_web_id = Nothing
        _ol_client_id = Nothing
        _extranet_username = Nothing
        _extranet_password = Nothing
        _flash_help_url = Nothing
        _pdf_help_url = Nothing
        _default_preferences_web_map_id = Nothing
    End Sub

    Public Function Insert_preferences_web() As Boolean

        ' No row satisfies 1=2, so Fill yields only the column layout of preferences_web for
        ' building a new row.
        _da_preferences_web = New SqlDataAdapter("SELECT * FROM preferences_web WHERE 1=2;", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_preferences_web = New DataSet()
        _da_preferences_web.Fill(_ds_preferences_web)
        ' The builder has to be attached before Update so the adapter has an InsertCommand derived
        ' from the loaded schema.
        _cmdBuilder = New SqlCommandBuilder(_da_preferences_web)

        Dim rowNew As DataRow = _ds_preferences_web.Tables(0).NewRow()
        rowNew.BeginEdit()

        ' A columns is filled only when its field was supplied; every other column keeps the
        ' DataTable default.
        If _preferences_web_id <> Nothing Then rowNew("preferences_web_id") = _preferences_web_id
        If _ol_client_id IsNot Nothing Then rowNew("ol_client_id") = _ol_client_id
        If _extranet_username IsNot Nothing Then rowNew("extranet_username") = _extranet_username
        If _extranet_password IsNot Nothing Then rowNew("extranet_password") = _extranet_password
        If _flash_help_url IsNot Nothing Then rowNew("flash_help_url") = _flash_help_url
        If _pdf_help_url IsNot Nothing Then rowNew("pdf_help_url") = _pdf_help_url
        If _default_preferences_web_map_id <> Nothing Then rowNew("default_preferences_web_map_id") = _default_preferences_web_map_id

        rowNew.EndEdit()
        _ds_preferences_web.Tables(0).Rows.Add(rowNew)
        ' The added row is sent as one INSERT; errors surface as exceptions, which is why the
        ' method has no False path.
        _da_preferences_web.Update(_ds_preferences_web)

        Return True
    End Function

    Public Function Update_preferences_web(ByVal p_id As Guid) As Boolean

        ' p_id is written into the filter as its quoted Guid string, selecting the row with that
        ' preferences_web_id.
        _da_preferences_web = New SqlDataAdapter("SELECT * FROM preferences_web WHERE preferences_web_id = '" & p_id.ToString() & "';", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_preferences_web = New DataSet()
        _da_preferences_web.Fill(_ds_preferences_web)
        _cmdBuilder = New SqlCommandBuilder(_da_preferences_web)

        ' When no row has that id, the method returns False without touching the database.
        If _ds_preferences_web.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        ' Only the first row of the result is edited.
        Dim row As DataRow = _ds_preferences_web.Tables(0).Rows(0)
        row.BeginEdit()

        ' An assigned preferences_web_id replaces the loaded row's key, so setting it to something
        ' other than p_id moves the row to a new id.
        If _preferences_web_id <> Nothing Then row("preferences_web_id") = _preferences_web_id
        If _ol_client_id IsNot Nothing Then row("ol_client_id") = _ol_client_id
        If _extranet_username IsNot Nothing Then row("extranet_username") = _extranet_username
        If _extranet_password IsNot Nothing Then row("extranet_password") = _extranet_password
        If _flash_help_url IsNot Nothing Then row("flash_help_url") = _flash_help_url
        If _pdf_help_url IsNot Nothing Then row("pdf_help_url") = _pdf_help_url
        If _default_preferences_web_map_id <> Nothing Then row("default_preferences_web_map_id") = _default_preferences_web_map_id

        row.EndEdit()
        ' Update turns the modified row into an UPDATE, which the builder can only generate when
        ' the selected columns identify the row by a key.
        _da_preferences_web.Update(_ds_preferences_web)

        Return True
    End Function

    Public Function Delete_preferences_web(ByVal p_id As Guid) As Boolean
        Dim pSql As String = ""

        ' The DELETE targets rows whose preferences_web_id matches the quoted Guid text.
        pSql = "DELETE FROM preferences_web WHERE preferences_web_id = '" & p_id.ToString() & "';"

        Dim objNative As New SQLNative
        Dim lngResult As Long

        lngResult = objNative.ExecuteSql(pSql, False)

        ' The method returns True for any nonzero ExecuteSql result and False for zero.
        Return lngResult <> 0
    End Function

End Class
