' Reads and writes one row of the home table through an object whose properties mirror its
' columns. Callers set only the properties they want stored, then call Insert_home, or call
' Update_home with a row key. Both write methods fill a DataSet through a SqlDataAdapter that uses
' the SqlConnection kept in the ASP.NET session under "cnGlobal". A SqlCommandBuilder then turns
' the edited DataRow into the INSERT or UPDATE statement. An empty Guid, a Nothing string and a
' Nullable with no value all count as unset and are skipped. The delete methods send DELETE text
' through SQLNative.ExecuteSql.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Public Class home


    ''' <summary>
    ''' Every insert or update call replaces these three, so they hold only the most recent call's
    ''' adapter, data and builder.
    ''' </summary>
    Private _ds_home As DataSet
    Private _da_home As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

#Region "PROPERTIES DECLARATION"
    Private _home_id As Guid
    Private _home_name As String
    Private _home_desc As String
    ''' <summary>
    ''' The Nullable fields let "never set" be told apart from 0, even though the public properties
    ''' expose them as plain Integer.
    ''' </summary>
    Private _ol_client_id As Nullable(Of Integer)
    Private _user_id As Guid
    Private _flag_system As Nullable(Of Integer)
    Private _home_master_formname As String
    Private _home_master_id As Guid
    Private _home_divider_location As Nullable(Of Integer)
#End Region

    Public Sub New()
        fpSetVariableToNothing()
    End Sub

#Region "PROPERTIES"

    Public Property home_id() As Guid
        Get
            Return _home_id
        End Get
        Set(ByVal Value As Guid)
            _home_id = Value
        End Set
    End Property

    Public Property home_name() As String
        Get
            Return _home_name
        End Get
        Set(ByVal Value As String)
            _home_name = Value
        End Set
    End Property

    Public Property home_desc() As String
        Get
            Return _home_desc
        End Get
        Set(ByVal Value As String)
            _home_desc = Value
        End Set
    End Property

    Public Property ol_client_id() As Integer
        Get
            Return _ol_client_id
        End Get
        Set(ByVal Value As Integer)
            _ol_client_id = Value
        End Set
    End Property

    Public Property user_id() As Guid
        Get
            Return _user_id
        End Get
        Set(ByVal Value As Guid)
            _user_id = Value
        End Set
    End Property

    Public Property flag_system() As Integer
        Get
            Return _flag_system
        End Get
        Set(ByVal Value As Integer)
            _flag_system = Value
        End Set
    End Property

    Public Property home_master_formname() As String
        Get
            Return _home_master_formname
        End Get
        Set(ByVal Value As String)
            _home_master_formname = Value
        End Set
    End Property

    Public Property home_master_id() As Guid
        Get
            Return _home_master_id
        End Get
        Set(ByVal Value As Guid)
            _home_master_id = Value
        End Set
    End Property

    Public Property home_divider_location() As Integer
        Get
            Return _home_divider_location
        End Get
        Set(ByVal Value As Integer)
            _home_divider_location = Value
        End Set
    End Property

#End Region

#Region "FORM METHODS"
    ''' <summary>
    ''' Sets every field back to unset. Nothing for a Guid is Guid.Empty, and for a Nullable it
    ''' means no value.
    ''' </summary>
    Private Sub fpSetVariableToNothing()
        _home_id = Nothing
        _home_name = Nothing
        _home_desc = Nothing
        _ol_client_id = Nothing
        _user_id = Nothing
        _flag_system = Nothing
        _home_master_formname = Nothing
        _home_master_id = Nothing
        _home_divider_location = Nothing

    End Sub

    ''' <summary>
    ''' Returns True whenever no exception occurs, so failures from Fill or Update reach the caller
    ''' as exceptions rather than as False.
    ''' </summary>
    Public Function Insert_home() As Boolean
        'create data adapter and dataset
        _da_home = New SqlDataAdapter("SELECT * FROM home WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_home = New DataSet
        ' Because 1=2 matches no rows, Fill loads only the column layout, and the builder bases
        ' its INSERT on that same SELECT.
        _da_home.Fill(_ds_home)
        _cmdBuilder = New SqlCommandBuilder(_da_home)
        'add a new record
        Dim drnewrow As DataRow = _ds_home.Tables(0).NewRow
        drnewrow.BeginEdit()

        ' A Guid compared with Nothing is compared with Guid.Empty, so an empty home_id leaves the
        ' column DBNull in the new row.
        If home_id <> Nothing Then drnewrow("home_id") = home_id
        If home_name IsNot Nothing Then drnewrow("home_name") = home_name
        If home_desc IsNot Nothing Then drnewrow("home_desc") = home_desc
        ' This tests the Nullable field rather than the Integer property, because only the field
        ' can be unset. An assigned 0 passes and is written.
        If _ol_client_id IsNot Nothing Then drnewrow("ol_client_id") = _ol_client_id
        If user_id <> Nothing Then drnewrow("user_id") = user_id
        If _flag_system IsNot Nothing Then drnewrow("flag_system") = _flag_system
        If home_master_formname IsNot Nothing Then drnewrow("home_master_formname") = home_master_formname
        If home_master_id <> Nothing Then drnewrow("home_master_id") = home_master_id
        If _home_divider_location IsNot Nothing Then drnewrow("home_divider_location") = _home_divider_location
        drnewrow.EndEdit()

        ' The row must be added to the table before Update; otherwise the adapter finds no Added
        ' row and sends nothing.
        _ds_home.Tables(0).Rows.Add(drnewrow)
        'Update data adapter
        _da_home.Update(_ds_home)


        ' Clearing the fields after the insert lets the object be reused without carrying old
        ' values into the next row.
        fpSetVariableToNothing()



        Return True
    End Function

    ''' <summary>
    ''' Returns False only when no row has p_id as its key. The builder can generate an UPDATE only
    ''' if the SELECT returns a primary key or unique column.
    ''' </summary>
    Public Function Update_home(ByVal p_id As Guid) As Boolean
        'create data adapter and dataset
        _da_home = New SqlDataAdapter("SELECT * FROM home WHERE home_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_home = New DataSet
        _da_home.Fill(_ds_home)
        _cmdBuilder = New SqlCommandBuilder(_da_home)

        If _ds_home.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        ' This is a partial update: fields left unset keep their stored values. For example, with
        ' only home_name set, only home_name changes. A set home_id is also written and replaces
        ' the key.
        Dim drnewrow As DataRow = _ds_home.Tables(0).Rows(0)
        drnewrow.BeginEdit()
        If home_id <> Nothing Then drnewrow("home_id") = home_id
        If home_name IsNot Nothing Then drnewrow("home_name") = home_name
        If home_desc IsNot Nothing Then drnewrow("home_desc") = home_desc
        If _ol_client_id IsNot Nothing Then drnewrow("ol_client_id") = _ol_client_id
        If user_id <> Nothing Then drnewrow("user_id") = user_id
        If _flag_system IsNot Nothing Then drnewrow("flag_system") = _flag_system
        If home_master_formname IsNot Nothing Then drnewrow("home_master_formname") = home_master_formname
        If home_master_id <> Nothing Then drnewrow("home_master_id") = home_master_id
        If _home_divider_location IsNot Nothing Then drnewrow("home_divider_location") = _home_divider_location
        drnewrow.EndEdit()

        'Update data adapter
        _da_home.Update(_ds_home)

        ' Unlike Insert_home, the fields are not cleared here, so calling it again on the same
        ' object reapplies the same values.
        Return True
    End Function

    Public Function Delete_home(ByVal p_id As Guid) As Boolean
        Dim strSql As String = "DELETE FROM home WHERE home_id = '" & p_id.ToString & "';"
        Dim cnn As New SQLNative
        Return cnn.ExecuteSql(strSql, False)
    End Function

    ''' <summary>
    ''' Deletes every home row owned by the given user, which may be zero, one or many rows.
    ''' </summary>
    Public Function Delete_homeUserDetails(ByVal p_id As Guid) As Boolean
        Dim strSql As String = "DELETE FROM home WHERE user_id = '" & p_id.ToString & "';"
        Dim cnn As New SQLNative
        Return cnn.ExecuteSql(strSql, False)
    End Function


#End Region

End Class
