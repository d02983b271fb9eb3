' Holds one row of the pref_document_template_filter table as typed fields and saves it in the
' same way as the template class. Callers set properties, then call Insert or Update; both copy
' only the set fields into a DataRow and save it through a SqlCommandBuilder on the session's
' "cnGlobal" connection. Delete removes a row by id through SQLNative.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports CrystalDecisions.CrystalReports.Engine

Public Class pref_document_template_filter

    Private _ds_pref_document_template_filter As DataSet
    Private _da_pref_document_template_filter As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    ''' <summary>
    ''' This field and its property use a shorter name than their column, which is
    ''' pref_document_template_filter_id in every SQL string and row assignment below.
    ''' </summary>
    Private _pref_doc_template_filter_id As Guid
    Private _user_id As Guid
	''' <summary>
	''' An unset Nullable or String field is skipped by Insert and Update, as is a Guid field equal
	''' to Guid.Empty. An empty string or a 0 still counts as set.
	''' </summary>
	Private _ol_client_id As Nullable(Of Integer)
	Private _use_filter As Nullable(Of Integer)
	Private _name_starts_with As String
	Private _name_contains As String
	Private _name_filter_and_or As String
	Private _is_quick_doc As Nullable(Of Integer)
	Private _pref_document_type_id As Guid

#Region " Constructor/Destructor "

    ''' <summary>
    ''' Starts with every field unset, so a new object writes no columns until its setters run.
    ''' </summary>
    Public Sub New()

        fpSetVariableToNothing()

    End Sub
#End Region

#Region " Properties "

    Public Property pref_doc_template_filter_id() As Guid
        Get
            Return _pref_doc_template_filter_id
        End Get
        Set(ByVal Value As Guid)
            _pref_doc_template_filter_id = Value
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

    Public Property ol_client_id() As Integer
        Get
            Return _ol_client_id.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _ol_client_id = Value
        End Set
    End Property

    Public Property use_filter() As Integer
        Get
            Return _use_filter.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _use_filter = Value
        End Set
    End Property

    Public Property name_starts_with() As String
        Get
            Return _name_starts_with
        End Get
        Set(ByVal Value As String)
            _name_starts_with = Value
        End Set
    End Property

    Public Property name_contains() As String
        Get
            Return _name_contains
        End Get
        Set(ByVal Value As String)
            _name_contains = Value
        End Set
    End Property

    Public Property name_filter_and_or() As String
        Get
            Return _name_filter_and_or
        End Get
        Set(ByVal Value As String)
            _name_filter_and_or = Value
        End Set
    End Property

    Public Property is_quick_doc() As Integer
        Get
            Return _is_quick_doc.GetValueOrDefault()
        End Get
        Set(ByVal Value As Integer)
            _is_quick_doc = Value
        End Set
    End Property

    Public Property pref_document_type_id() As Guid
        Get
            Return _pref_document_type_id
        End Get
        Set(ByVal Value As Guid)
            _pref_document_type_id = Value
        End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Resets every field to Nothing; for the Guid fields that is Guid.Empty.
    ''' </summary>
    Private Sub fpSetVariableToNothing()

        _pref_doc_template_filter_id = Nothing
        _user_id = Nothing
        _ol_client_id = Nothing
        _use_filter = Nothing
        _name_starts_with = Nothing
        _name_contains = Nothing
        _name_filter_and_or = Nothing
        _is_quick_doc = Nothing
        _pref_document_type_id = Nothing

    End Sub

    ''' <summary>
    ''' Adds one row from the set fields and returns True on reaching the end; failures surface as
    ''' exceptions from Fill or Update.
    ''' </summary>
    Public Function Insert_pref_document_template_filter() As Boolean

        ' WHERE 1=2 loads only the column layout, which gives NewRow its columns and the command
        ' builder a SELECT to derive the INSERT from.
        _da_pref_document_template_filter = New SqlDataAdapter("SELECT * FROM pref_document_template_filter WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

        _ds_pref_document_template_filter = New DataSet()
        _da_pref_document_template_filter.Fill(_ds_pref_document_template_filter)

        _cmdBuilder = New SqlCommandBuilder(_da_pref_document_template_filter)
        Dim r As DataRow = _ds_pref_document_template_filter.Tables(0).NewRow()
        r.BeginEdit()

        ' The value is stored under the longer column name; a Guid.Empty id leaves that column
        ' unassigned.
        If _pref_doc_template_filter_id <> Nothing Then
            r("pref_document_template_filter_id") = _pref_doc_template_filter_id
        End If
        If _user_id <> Nothing Then
            r("user_id") = _user_id
        End If
        If _ol_client_id Is Nothing = False Then
            r("ol_client_id") = _ol_client_id
        End If
        If _use_filter Is Nothing = False Then
            r("use_filter") = _use_filter
        End If
        If _name_starts_with Is Nothing = False Then
            r("name_starts_with") = _name_starts_with
        End If
        If _name_contains Is Nothing = False Then
            r("name_contains") = _name_contains
        End If
        If _name_filter_and_or Is Nothing = False Then
            r("name_filter_and_or") = _name_filter_and_or
        End If
        If _is_quick_doc Is Nothing = False Then
            r("is_quick_doc") = _is_quick_doc
        End If
        If _pref_document_type_id <> Nothing Then
            r("pref_document_type_id") = _pref_document_type_id
        End If
        r.EndEdit()

        ' Adding the row marks it as Added, so the adapter's Update sends an INSERT for it.
        _ds_pref_document_template_filter.Tables(0).Rows.Add(r)
        _da_pref_document_template_filter.Update(_ds_pref_document_template_filter)

        Return True
    End Function

    ''' <summary>
    ''' Rewrites only the set fields of the row with id p_id. Returns False when no such row exists,
    ''' and True after Update otherwise.
    ''' </summary>
    Public Function Update_pref_document_template_filter(ByVal p_id As Guid) As Boolean
        _da_pref_document_template_filter = New SqlDataAdapter("SELECT * FROM pref_document_template_filter WHERE pref_document_template_filter_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

        _ds_pref_document_template_filter = New DataSet()
        _da_pref_document_template_filter.Fill(_ds_pref_document_template_filter)

        _cmdBuilder = New SqlCommandBuilder(_da_pref_document_template_filter)

        ' The builder is already attached at this point, but no update runs when the id matched
        ' nothing.
        If _ds_pref_document_template_filter.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        Dim r As DataRow = _ds_pref_document_template_filter.Tables(0).Rows(0)
        r.BeginEdit()

        If _pref_doc_template_filter_id <> Nothing Then
            r("pref_document_template_filter_id") = _pref_doc_template_filter_id
        End If
        If _user_id <> Nothing Then
            r("user_id") = _user_id
        End If
        If _ol_client_id Is Nothing = False Then
            r("ol_client_id") = _ol_client_id
        End If
        If _use_filter Is Nothing = False Then
            r("use_filter") = _use_filter
        End If
        If _name_starts_with Is Nothing = False Then
            r("name_starts_with") = _name_starts_with
        End If
        If _name_contains Is Nothing = False Then
            r("name_contains") = _name_contains
        End If
        If _name_filter_and_or Is Nothing = False Then
            r("name_filter_and_or") = _name_filter_and_or
        End If
        If _is_quick_doc Is Nothing = False Then
            r("is_quick_doc") = _is_quick_doc
        End If
        If _pref_document_type_id <> Nothing Then
            r("pref_document_type_id") = _pref_document_type_id
        End If

        ' With no field set, the row stays Unchanged, so Update sends nothing and the method still
        ' returns True.
        r.EndEdit()

        _da_pref_document_template_filter.Update(_ds_pref_document_template_filter)

        Return True
    End Function

    ''' <summary>
    ''' Returns True exactly when SQLNative.ExecuteSql, called with False as its second argument,
    ''' returns something other than 0.
    ''' </summary>
    Public Function Delete_pref_document_template_filter(ByVal p_id As Guid) As Boolean
        Dim strPref_document_template_filter_id As String = "DELETE FROM pref_document_template_filter WHERE pref_document_template_filter_id = '" & p_id.ToString & "';"
        Dim objSql As New SQLNative

        Return objSql.ExecuteSql(strPref_document_template_filter_id, False) <> 0
    End Function
#End Region
End Class
