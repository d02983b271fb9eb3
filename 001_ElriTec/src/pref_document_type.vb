' Maps one row of the pref_document_type table to an object and writes it back through the session
' connection stored under "cnGlobal". A caller sets the properties and then calls Insert or
' Update. Each of these calls rebuilds the adapter, dataset and command builder, so that state
' lasts only for one call. Only fields that differ from Nothing reach the row, so unset values
' leave columns untouched on update. The shared gf_GetDocType looks up a type id from a file
' extension or the folder entry without needing an instance.
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Web

Public Class pref_document_type

    ''' <summary>
    ''' Replaced on every Insert and Update call, so these keep only the last call's adapter, rows
    ''' and generated commands.
    ''' </summary>
    Private _ds_pref_document_type As DataSet
    Private _da_pref_document_type As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    Dim _pref_document_type_id As Guid
    Dim _ext_type As String
    Dim _ext_pc As String
    Dim _ext_mac As String
    Dim _image As String
    ''' <summary>
    ''' Nullable so that "never set" differs from 0: Insert and Update write ol_client_id only when
    ''' it has a value, so setting 0 still writes 0.
    ''' </summary>
    Dim _ol_client_id As Int32?
    Dim _clc_image_scaled As String

    Public Property pref_document_type_id As Guid
        Get
            Return _pref_document_type_id
        End Get
        Set(value As Guid)
            _pref_document_type_id = value
        End Set
    End Property

    Public Property ext_type As String
        Get
            Return _ext_type
        End Get
        Set(value As String)
            _ext_type = value
        End Set
    End Property

    Public Property ext_pc As String
        Get
            Return _ext_pc
        End Get
        Set(value As String)
            _ext_pc = value
        End Set
    End Property

    Public Property ext_mac As String
        Get
            Return _ext_mac
        End Get
        Set(value As String)
            _ext_mac = value
        End Set
    End Property

    Public Property image As String
        Get
            Return _image
        End Get
        Set(value As String)
            _image = value
        End Set
    End Property

    Public Property ol_client_id As Int32
        Get
            Return _ol_client_id
        End Get
        Set(value As Int32)
            _ol_client_id = value
        End Set
    End Property

    Public Property clc_image_scaled As String
        Get
            Return _clc_image_scaled
        End Get
        Set(value As String)
            _clc_image_scaled = value
        End Set
    End Property



    ''' <summary>
    ''' Guids become Guid.Empty, strings become Nothing and the nullable client id loses its value,
    ''' which are exactly the states the data-access methods treat as "skip this column".
    ''' </summary>
    Private Sub fpSetVariableToNothing()
        '---SET ALL PRIVATE VARIABLE TO NOTHING
        _pref_document_type_id = Nothing
        _ext_type = Nothing
        _ext_pc = Nothing
        _ext_mac = Nothing
        _image = Nothing
        _ol_client_id = Nothing
        _clc_image_scaled = Nothing
    End Sub

    Public Sub New()
        '---CLASS NEW
        Call fpSetVariableToNothing()
    End Sub

    ''' <summary>
    ''' Returns the id as text. With isFolder True, pExt is ignored and the row whose ext_type is
    ''' 'Folder' is read. Otherwise pExt is lowercased, has its apostrophes doubled, and is matched
    ''' as a substring of ext_pc or ext_mac. For "doc", a row listing "docx" matches too, and Max
    ''' picks the highest id text when several rows match. In this case pExt must not be Nothing,
    ''' since ToLower is called on it.
    ''' </summary>
    Public Shared Function gf_GetDocType(ByVal pExt As String, Optional isFolder As Boolean = False) As String

        Dim lsSQL As String

        If isFolder Then

            lsSQL = "SELECT CAST(pref_document_type_id AS VARCHAR(100)) FROM pref_document_type WHERE ext_type = 'Folder'"

        Else

            lsSQL = "SELECT Max(CAST(pref_document_type_id AS VARCHAR(100))) FROM pref_document_type WHERE LOWER(ext_pc) LIKE '%" & pExt.ToLower.Replace("'", "''") & "%' OR LOWER(ext_mac) LIKE '%" & pExt.ToLower.Replace("'", "''") & "%'"

        End If

        ' The query runs on the session's "cnGlobal" connection, so this works only inside a
        ' request that has that session value set.
        gf_GetDocType = gf_ExecuteQueryScalar(lsSQL, HttpContext.Current.Session("cnGlobal"))

    End Function

#Region "DATA ACCESS METHODS"

    Public Function Insert_pref_document_type() As Boolean

        '---insert into pref_document_type table
        _da_pref_document_type = New SqlDataAdapter("SELECT * FROM pref_document_type WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_pref_document_type = New DataSet
        ' WHERE 1=2 returns no rows, so Fill only loads the column schema; the command builder
        ' derives the INSERT command from that schema when Update runs.
        _da_pref_document_type.Fill(_ds_pref_document_type)
        _cmdBuilder = New SqlCommandBuilder(_da_pref_document_type)

        Dim _r As DataRow
        _r = _ds_pref_document_type.Tables(0).NewRow
        _r.BeginEdit()
        ' These checks skip columns: a Guid.Empty id, a Nothing or empty string (VB compares them
        ' as equal here) or a client id without a value leaves that column unassigned in the new
        ' row.
        If _pref_document_type_id <> Nothing Then _r("pref_document_type_id") = _pref_document_type_id
        If _ext_type <> Nothing Then _r("ext_type") = _ext_type
        If _ext_pc <> Nothing Then _r("ext_pc") = _ext_pc
        If _ext_mac <> Nothing Then _r("ext_mac") = _ext_mac
        If _image <> Nothing Then _r("image") = _image
        If _ol_client_id.HasValue Then _r("ol_client_id") = _ol_client_id
        If _clc_image_scaled <> Nothing Then _r("clc_image_scaled") = _clc_image_scaled
        _r.EndEdit()
        _ds_pref_document_type.Tables(0).Rows.Add(_r)
        ' Sends the added row as an INSERT; a database error propagates as an exception, so True
        ' only means no exception occurred.
        _da_pref_document_type.Update(_ds_pref_document_type)

        Return True

    End Function


    Public Function Update_pref_document_type(ByVal p_id As Guid) As Boolean

        '---update pref_document_type table
        _da_pref_document_type = New SqlDataAdapter("SELECT * FROM pref_document_type WHERE pref_document_type_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_pref_document_type = New DataSet
        _da_pref_document_type.Fill(_ds_pref_document_type)
        _cmdBuilder = New SqlCommandBuilder(_da_pref_document_type)

        ' No row for p_id means there is nothing to edit, so False is returned before any write.
        If _ds_pref_document_type.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        Dim _r As DataRow
        _r = _ds_pref_document_type.Tables(0).Rows(0)
        _r.BeginEdit()

        ' Only set fields overwrite the fetched values, so an update can change a subset of
        ' columns but can never set a string to empty. A set id also overwrites the key column
        ' itself.
        If _pref_document_type_id <> Nothing Then _r("pref_document_type_id") = _pref_document_type_id
        If _ext_type <> Nothing Then _r("ext_type") = _ext_type
        If _ext_pc <> Nothing Then _r("ext_pc") = _ext_pc
        If _ext_mac <> Nothing Then _r("ext_mac") = _ext_mac
        If _image <> Nothing Then _r("image") = _image
        If _ol_client_id.HasValue Then _r("ol_client_id") = _ol_client_id
        If _clc_image_scaled <> Nothing Then _r("clc_image_scaled") = _clc_image_scaled

        _r.EndEdit()
        _da_pref_document_type.Update(_ds_pref_document_type)
        Return True

    End Function

    Public Function Delete_pref_document_type(ByVal p_id As Guid) As Boolean

        '---delete from pref_document_type table
        Dim _sql As String
        ' p_id is a Guid, so its ToString text holds only hex digits and dashes inside the quotes.
        _sql = "DELETE FROM pref_document_type WHERE pref_document_type_id = '" & p_id.ToString & "';"

        Dim _nat As New SQLNative
        ' The Boolean from SQLNative.ExecuteSql is passed back unchanged as this method's result.
        If _nat.ExecuteSql(_sql, False) Then
            Return True
        Else
            Return False
        End If

    End Function

#End Region


End Class
