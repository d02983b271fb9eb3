' Records which home master items belong to which user, one link row per pairing in the
' user_home_master_items table. An object holds the link's columns, and
' Insert_user_home_master_items or Update_user_home_master_items persists the set ones. They do
' this through a SqlDataAdapter on the session connection "cnGlobal" and a SqlCommandBuilder.
' Links can be deleted by their own key, or all at once for a given master item.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Public Class user_home_master_item


    ''' <summary>
    ''' These are rebuilt by every insert or update call, so no state carries over between calls.
    ''' </summary>
    Private _ds_user_home_master_item As DataSet
    Private _da_user_home_master_item As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

#Region "PROPERTIES DECLARATION"
    Private _user_home_master_item_id As Guid
    Private _home_master_item_id As Guid
    Private _user_id As Guid
    ''' <summary>
    ''' The Nullable field keeps "unset" separate from a client id of 0, which would otherwise be
    ''' indistinguishable.
    ''' </summary>
    Private _ol_client_id As Nullable(Of Integer)
#End Region

    Public Sub New()
        fpSetVariableToNothing()
    End Sub

#Region "PROPERTIES"

    Public Property user_home_master_item_id() As Guid
        Get
            Return _user_home_master_item_id
        End Get
        Set(ByVal Value As Guid)
            _user_home_master_item_id = Value
        End Set
    End Property

    Public Property home_master_item_id() As Guid
        Get
            Return _home_master_item_id
        End Get
        Set(ByVal Value As Guid)
            _home_master_item_id = Value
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

    ''' <summary>
    ''' Assigning any Integer, including 0, marks the value as set, so it will be written.
    ''' </summary>
    Public Property ol_client_id() As Integer
        Get
            Return _ol_client_id
        End Get
        Set(ByVal Value As Integer)
            _ol_client_id = Value
        End Set
    End Property

#End Region

#Region "FORM METHODS"
    ''' <summary>
    ''' Returns all four fields to unset: Guid.Empty for the keys and no value for the client id.
    ''' </summary>
    Private Sub fpSetVariableToNothing()
        _user_home_master_item_id = Nothing
        _home_master_item_id = Nothing
        _user_id = Nothing
        _ol_client_id = Nothing

    End Sub

    ''' <summary>
    ''' Returns True whenever it completes; an exception from Fill or Update propagates instead of
    ''' producing False.
    ''' </summary>
    Public Function Insert_user_home_master_items() As Boolean
        'create data adapter and dataset
        _da_user_home_master_item = New SqlDataAdapter("SELECT * FROM user_home_master_items WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_user_home_master_item = New DataSet
        ' The WHERE 1=2 query fetches no rows, only the column layout that NewRow and the
        ' builder's INSERT depend on.
        _da_user_home_master_item.Fill(_ds_user_home_master_item)
        _cmdBuilder = New SqlCommandBuilder(_da_user_home_master_item)
        'add a new record
        Dim drnewrow As DataRow = _ds_user_home_master_item.Tables(0).NewRow
        drnewrow.BeginEdit()

        ' Any Guid left as Guid.Empty is skipped, so a link inserted without home_master_item_id
        ' or user_id has those columns DBNull.
        If user_home_master_item_id <> Nothing Then drnewrow("user_home_master_item_id") = user_home_master_item_id
        If home_master_item_id <> Nothing Then drnewrow("home_master_item_id") = home_master_item_id
        If user_id <> Nothing Then drnewrow("user_id") = user_id
        If _ol_client_id IsNot Nothing Then drnewrow("ol_client_id") = _ol_client_id
        drnewrow.EndEdit()

        ' Adding the row marks it Added, which is what makes Update send the INSERT.
        _ds_user_home_master_item.Tables(0).Rows.Add(drnewrow)
        'Update data adapter
        _da_user_home_master_item.Update(_ds_user_home_master_item)


        ' Clears the fields so the object can be reused for another link.
        fpSetVariableToNothing()



        Return True
    End Function

    ''' <summary>
    ''' Returns False if no link has p_id as its key. The builder's UPDATE needs the selected
    ''' columns to contain a primary key or unique column.
    ''' </summary>
    Public Function Update_user_home_master_items(ByVal p_id As Guid) As Boolean
        'create data adapter and dataset
        _da_user_home_master_item = New SqlDataAdapter("SELECT * FROM user_home_master_items WHERE user_home_master_item_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_user_home_master_item = New DataSet
        _da_user_home_master_item.Fill(_ds_user_home_master_item)
        _cmdBuilder = New SqlCommandBuilder(_da_user_home_master_item)

        If _ds_user_home_master_item.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        ' Only the columns whose values are set are overwritten; for example, setting only user_id
        ' reassigns the link to another user.
        Dim drnewrow As DataRow = _ds_user_home_master_item.Tables(0).Rows(0)
        drnewrow.BeginEdit()
        If user_home_master_item_id <> Nothing Then drnewrow("user_home_master_item_id") = user_home_master_item_id
        If home_master_item_id <> Nothing Then drnewrow("home_master_item_id") = home_master_item_id
        If user_id <> Nothing Then drnewrow("user_id") = user_id
        If _ol_client_id IsNot Nothing Then drnewrow("ol_client_id") = _ol_client_id
        drnewrow.EndEdit()

        'Update data adapter
        _da_user_home_master_item.Update(_ds_user_home_master_item)

        Return True
    End Function

    Public Function Delete_user_home_master_items(ByVal p_id As Guid) As Boolean
        Dim strSql As String = "DELETE FROM user_home_master_items WHERE user_home_master_item_id = '" & p_id.ToString & "';"
        Dim cnn As New SQLNative
        Return cnn.ExecuteSql(strSql, False)
    End Function

    ''' <summary>
    ''' Removes every user's link to the given master item, so no user keeps that item afterwards.
    ''' </summary>
    Public Function Delete_user_home_master_items_by_home_master_item_id(ByVal p_id As Guid) As Boolean
        Dim strSql As String = "DELETE FROM user_home_master_items WHERE home_master_item_id = '" & p_id.ToString & "';"
        Dim cnn As New SQLNative
        Return cnn.ExecuteSql(strSql, False)
    End Function
#End Region

End Class
