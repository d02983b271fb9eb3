' Maps one row of the pref_project_custom_field table onto nullable fields and writes it back
' through ADO.NET. Callers set the properties they want, then call Insert or Update. Both build a
' data adapter on the connection kept in the web session under "cnGlobal", let a SqlCommandBuilder
' produce the write command, and copy only fields that hold a value. Delete instead sends a plain
' DELETE statement through SQLNative. No method here reads a row back into the fields.
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Data.SqlClient
Public Class pref_project_custom_field
    ''' <summary>
    ''' Adapter, data set and command builder are replaced on every Insert or Update call, so they
    ''' only reflect the most recent write.
    ''' </summary>
    Dim _ds_pref_project_custom_field As System.Data.DataSet
    Dim _da_pref_project_custom_field As SqlDataAdapter
    Dim _cmdBuilder As SqlCommandBuilder

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'property variable
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''Private variables


    Private _pref_project_custom_field_id As System.Guid

    ''' <summary>
    ''' A nullable field left as Nothing means "not set": Insert and Update skip it, so that column
    ''' keeps its default or stored database value.
    ''' </summary>
    Private _ol_client_id As System.Nullable(Of Integer)

    Private _sort_order As System.Nullable(Of Integer)

    Private _shuffle As System.Nullable(Of Integer)

    Private _field_name As String

    Private _flag_use As System.Nullable(Of Integer)

    ''Public properties



    Public Property pref_project_custom_field_id() As System.Guid
        Get
            Return _pref_project_custom_field_id
        End Get
        Set(ByVal Value As System.Guid)
            _pref_project_custom_field_id = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter narrows the nullable field to a plain Integer, so reading the property before any
    ''' value is set throws InvalidOperationException instead of returning zero.
    ''' </summary>
    Public Property ol_client_id() As Integer
        Get
            Return _ol_client_id
        End Get
        Set(ByVal Value As Integer)
            _ol_client_id = Value
        End Set
    End Property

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

    Public Property field_name() As String
        Get
            Return _field_name
        End Get
        Set(ByVal Value As String)
            _field_name = Value
        End Set
    End Property

    Public Property flag_use() As Integer
        Get
            Return _flag_use
        End Get
        Set(ByVal Value As Integer)
            _flag_use = Value
        End Set
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' public sub: class initialize
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Sub New()
        Call fpSetVariableToNothing()
    End Sub
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' private sub: set properties value to nothing
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub fpSetVariableToNothing()
        ' For a Guid, Nothing is Guid.Empty, which is the value Insert and Update test against to
        ' decide whether to write the key.
        _pref_project_custom_field_id = Nothing
        _ol_client_id = Nothing
        _sort_order = Nothing
        _shuffle = Nothing
        _field_name = Nothing
        _flag_use = Nothing
    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' public function Insert()
    ' no params
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function Insert() As Boolean
        ' WHERE 1=2 matches no row, so Fill loads only the column schema, which NewRow and the
        ' command builder need to shape the INSERT. HttpContext.Current must exist, so this only
        ' works inside a web request.
        _da_pref_project_custom_field = _
                New SqlDataAdapter("SELECT * FROM pref_project_custom_field WHERE 1=2;" _
                , CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_pref_project_custom_field = New System.Data.DataSet
        _da_pref_project_custom_field.Fill(_ds_pref_project_custom_field)
        ' The builder generates the INSERT from the SELECT above when the adapter's Update runs,
        ' so it has to be attached before that call.
        _cmdBuilder = New SqlCommandBuilder(_da_pref_project_custom_field)

        Dim rowNew As DataRow = _
            _ds_pref_project_custom_field.Tables(0).NewRow

        rowNew.BeginEdit()
        ' An id equal to Guid.Empty is left out, so the column gets whatever the table supplies
        ' for it.
        If _pref_project_custom_field_id <> Nothing Then
            rowNew("pref_project_custom_field_id") = _pref_project_custom_field_id
        End If
        If Not _ol_client_id Is Nothing Then
            rowNew("ol_client_id") = _ol_client_id
        End If
        If Not _sort_order Is Nothing Then
            rowNew("sort_order") = _sort_order
        End If
        If Not _shuffle Is Nothing Then
            rowNew("shuffle") = _shuffle
        End If
        If Not _field_name Is Nothing Then
            rowNew("field_name") = _field_name
        End If
        If Not _flag_use Is Nothing Then
            rowNew("flag_use") = _flag_use
        End If
        rowNew.EndEdit()
        _ds_pref_project_custom_field.Tables(0).Rows.Add(rowNew)
        _da_pref_project_custom_field.Update(_ds_pref_project_custom_field)
        ' True is returned whenever the adapter's Update does not throw; database errors reach the
        ' caller as exceptions, not as False.
        Return True
    End Function


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' public function Update()
    ' 1 param  
    '       (ByVal p_id As Guid)
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function Update(ByVal p_id As Guid) As Boolean
        _da_pref_project_custom_field = _
            New SqlDataAdapter("SELECT * FROM pref_project_custom_field WHERE " _
            & "pref_project_custom_field_id" & " = '" & p_id.ToString() & "';" _
            , CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_pref_project_custom_field = New DataSet
        _da_pref_project_custom_field.Fill(_ds_pref_project_custom_field)
        _cmdBuilder = New SqlCommandBuilder(_da_pref_project_custom_field)
        ' An unknown id loads zero rows, and the method returns False without writing anything.
        If _ds_pref_project_custom_field.Tables(0).Rows.Count = 0 Then

            Return False
        End If

        Dim rowEdit As DataRow = _
            _ds_pref_project_custom_field.Tables(0).Rows(0)

        rowEdit.BeginEdit()
        ' Fields still unset keep the row's stored values, so this is a partial update; a set id
        ' also rewrites the key column itself.
        If _pref_project_custom_field_id <> Nothing Then
            rowEdit("pref_project_custom_field_id") = _pref_project_custom_field_id
        End If
        If Not _ol_client_id Is Nothing Then
            rowEdit("ol_client_id") = _ol_client_id
        End If
        If Not _sort_order Is Nothing Then
            rowEdit("sort_order") = _sort_order
        End If
        If Not _shuffle Is Nothing Then
            rowEdit("shuffle") = _shuffle
        End If
        If Not _field_name Is Nothing Then
            rowEdit("field_name") = _field_name
        End If
        If Not _flag_use Is Nothing Then
            rowEdit("flag_use") = _flag_use
        End If
        rowEdit.EndEdit()
        _da_pref_project_custom_field.Update(_ds_pref_project_custom_field)
        Return True
    End Function


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' public function Delete()
    ' 1 param  
    '       (ByVal p_id As Guid)
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function Delete(ByVal p_id As Guid) As Boolean
        ' Deletion bypasses the adapter. The result of ExecuteSql is treated as a count of
        ' affected rows, so an id matching nothing yields False.
        Dim l_sSQL As String = "DELETE FROM pref_project_custom_field WHERE " _
            & "pref_project_custom_field_id" & " = '" & p_id.ToString() & "';"
        Dim l_nRecordAffected As Integer
        Dim l_oSQL As New SQLNative
        l_nRecordAffected = l_oSQL.ExecuteSql(l_sSQL, False)
        If l_nRecordAffected = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

End Class
