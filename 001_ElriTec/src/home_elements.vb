' Stores the elements placed on a home, one row per element, each linked to its home through
' home_id and ordered by sort_order. An object gathers column values in its properties.
' Insert_home_elements and Update_home_elements then copy only the set values into a DataRow that
' a SqlCommandBuilder persists over the session connection "cnGlobal". Insert clears the
' properties afterwards, while update leaves them as they are. Rows can be deleted singly by
' element key, or all at once for one home.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

Public Class home_elements


    ''' <summary>
    ''' These are recreated on every insert or update and are not shared between calls.
    ''' </summary>
    Private _ds_home_elements As DataSet
    Private _da_home_elements As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

#Region "PROPERTIES DECLARATION"
    ''' <summary>
    ''' Guid.Empty means unset for every Guid field here, so an empty Guid can never be written
    ''' through this class.
    ''' </summary>
    Private _home_element_id As Guid
    Private _element_name As String
    Private _element_desc As String
    Private _element_form_name As String
    Private _element_type As String
    Private _chart_id As Guid
    Private _home_id As Guid
    ''' <summary>
    ''' sort_order and shuffle are Nullable, so an explicit 0 is stored while a never-assigned value
    ''' is skipped.
    ''' </summary>
    Private _sort_order As Nullable(Of Integer)
    Private _shuffle As Nullable(Of Integer)
    ''' <summary>
    ''' element_form_id is a String rather than a Guid, so it is tested with IsNot Nothing, and an
    ''' empty string still counts as set.
    ''' </summary>
    Private _element_form_id As String
    Private _master_item_id As Guid
#End Region

    Public Sub New()
        fpSetVariableToNothing()
    End Sub

#Region "PROPERTIES"

    Public Property home_element_id() As Guid
        Get
            Return _home_element_id
        End Get
        Set(ByVal Value As Guid)
            _home_element_id = Value
        End Set
    End Property

    Public Property element_name() As String
        Get
            Return _element_name
        End Get
        Set(ByVal Value As String)
            _element_name = Value
        End Set
    End Property

    Public Property element_desc() As String
        Get
            Return _element_desc
        End Get
        Set(ByVal Value As String)
            _element_desc = Value
        End Set
    End Property

    Public Property element_form_name() As String
        Get
            Return _element_form_name
        End Get
        Set(ByVal Value As String)
            _element_form_name = Value
        End Set
    End Property

    Public Property element_type() As String
        Get
            Return _element_type
        End Get
        Set(ByVal Value As String)
            _element_type = Value
        End Set
    End Property

    Public Property chart_id() As Guid
        Get
            Return _chart_id
        End Get
        Set(ByVal Value As Guid)
            _chart_id = Value
        End Set
    End Property

    Public Property home_id() As Guid
        Get
            Return _home_id
        End Get
        Set(ByVal Value As Guid)
            _home_id = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter always gives the Nullable a value, so the only way back to unset is
    ''' fpSetVariableToNothing.
    ''' </summary>
    Public Property sort_order() As Integer
        Get
            Return _sort_order
        End Get
        Set(ByVal Value As Integer)
            _sort_order = Value
        End Set
    End Property

    Public Property shuffle() As Integer
        Get
            Return _shuffle
        End Get
        Set(ByVal Value As Integer)
            _shuffle = Value
        End Set
    End Property

    Public Property element_form_id() As String
        Get
            Return _element_form_id
        End Get
        Set(ByVal Value As String)
            _element_form_id = Value
        End Set
    End Property

    Public Property master_item_id() As Guid
        Get
            Return _master_item_id
        End Get
        Set(ByVal Value As Guid)
            _master_item_id = Value
        End Set
    End Property

#End Region

#Region "FORM METHODS"
    ''' <summary>
    ''' Returns every field to its unset state. It runs when the object is constructed and after
    ''' each successful insert.
    ''' </summary>
    Private Sub fpSetVariableToNothing()
        _home_element_id = Nothing
        _element_name = Nothing
        _element_desc = Nothing
        _element_form_name = Nothing
        _element_type = Nothing
        _chart_id = Nothing
        _home_id = Nothing
        _sort_order = Nothing
        _shuffle = Nothing
        _element_form_id = Nothing
        _master_item_id = Nothing

    End Sub

    ''' <summary>
    ''' Returns True unless an exception escapes; a failing Fill or Update is not turned into False.
    ''' </summary>
    Public Function Insert_home_elements() As Boolean
        'create data adapter and dataset
        _da_home_elements = New SqlDataAdapter("SELECT * FROM home_elements WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_home_elements = New DataSet
        ' The query matches nothing (1=2), so Fill yields an empty table that has the real
        ' columns. That table is the shape NewRow copies and the builder needs.
        _da_home_elements.Fill(_ds_home_elements)
        _cmdBuilder = New SqlCommandBuilder(_da_home_elements)
        'add a new record
        Dim drnewrow As DataRow = _ds_home_elements.Tables(0).NewRow
        drnewrow.BeginEdit()

        ' Each line writes a column only when its value is set. Columns that are skipped stay
        ' DBNull in the new row rather than being given 0 or an empty Guid.
        If home_element_id <> Nothing Then drnewrow("home_element_id") = home_element_id
        If element_name IsNot Nothing Then drnewrow("element_name") = element_name
        If element_desc IsNot Nothing Then drnewrow("element_desc") = element_desc
        If element_form_name IsNot Nothing Then drnewrow("element_form_name") = element_form_name
        If element_type IsNot Nothing Then drnewrow("element_type") = element_type
        If chart_id <> Nothing Then drnewrow("chart_id") = chart_id
        If home_id <> Nothing Then drnewrow("home_id") = home_id
        ' The check reads _sort_order, not sort_order, because the Integer property cannot show
        ' that no value was ever assigned.
        If _sort_order IsNot Nothing Then drnewrow("sort_order") = _sort_order
        If _shuffle IsNot Nothing Then drnewrow("shuffle") = _shuffle
        If element_form_id IsNot Nothing Then drnewrow("element_form_id") = element_form_id
        If master_item_id <> Nothing Then drnewrow("master_item_id") = master_item_id
        drnewrow.EndEdit()

        ' Update sends an INSERT only for rows in the Added state, so the row must be added here
        ' first.
        _ds_home_elements.Tables(0).Rows.Add(drnewrow)
        'Update data adapter
        _da_home_elements.Update(_ds_home_elements)


        ' Clears the properties so the next element added with this object starts blank.
        fpSetVariableToNothing()



        Return True
    End Function

    ''' <summary>
    ''' Returns False when no element has p_id as its key, leaving the table untouched.
    ''' </summary>
    Public Function Update_home_elements(ByVal p_id As Guid) As Boolean
        'create data adapter and dataset
        _da_home_elements = New SqlDataAdapter("SELECT * FROM home_elements WHERE home_element_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_home_elements = New DataSet
        _da_home_elements.Fill(_ds_home_elements)
        ' Generating the UPDATE requires the selected columns to include a primary key or unique
        ' column of home_elements.
        _cmdBuilder = New SqlCommandBuilder(_da_home_elements)

        If _ds_home_elements.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        ' Only the loaded row is changed, and only in the columns whose properties are set. For
        ' example, setting sort_order = 3 alone moves the element without altering its name or
        ' form.
        Dim drnewrow As DataRow = _ds_home_elements.Tables(0).Rows(0)
        drnewrow.BeginEdit()
        If home_element_id <> Nothing Then drnewrow("home_element_id") = home_element_id
        If element_name IsNot Nothing Then drnewrow("element_name") = element_name
        If element_desc IsNot Nothing Then drnewrow("element_desc") = element_desc
        If element_form_name IsNot Nothing Then drnewrow("element_form_name") = element_form_name
        If element_type IsNot Nothing Then drnewrow("element_type") = element_type
        If chart_id <> Nothing Then drnewrow("chart_id") = chart_id
        If home_id <> Nothing Then drnewrow("home_id") = home_id
        If _sort_order IsNot Nothing Then drnewrow("sort_order") = _sort_order
        If _shuffle IsNot Nothing Then drnewrow("shuffle") = _shuffle
        If element_form_id IsNot Nothing Then drnewrow("element_form_id") = element_form_id
        If master_item_id <> Nothing Then drnewrow("master_item_id") = master_item_id
        drnewrow.EndEdit()

        'Update data adapter
        _da_home_elements.Update(_ds_home_elements)

        ' The properties are not cleared here, so values set for this update remain on the object.
        Return True
    End Function

    Public Function Delete_home_elements(ByVal p_id As Guid) As Boolean
        Dim strSql As String = "DELETE FROM home_elements WHERE home_element_id = '" & p_id.ToString & "';"
        Dim cnn As New SQLNative
        Return cnn.ExecuteSql(strSql, False)
    End Function

    ''' <summary>
    ''' Removes all elements of one home in a single statement, whatever their number.
    ''' </summary>
    Public Function Delete_home_elements_by_home_id(ByVal p_id As Guid) As Boolean
        Dim strSql As String = "DELETE FROM home_elements WHERE home_id = '" & p_id.ToString & "';"
        Dim cnn As New SQLNative
        Return cnn.ExecuteSql(strSql, False)
    End Function

#End Region

End Class
