' Maps one row of the preferences table onto a plain object with insert, update and delete
' operations, and copies system default rows from a local Jet database into SQL Server. For the
' row operations, properties the caller leaves unset stay Nothing and are skipped. Insert and
' Update use the session SqlConnection "cnGlobal": they load the schema or the matching row, let a
' SqlCommandBuilder generate the SQL, and call the adapter's Update. Delete runs a raw statement
' through SQLNative. gp_LoadSystemDefaults is independent of the property fields: it reads rows
' from MasterDB.cdb with OLE DB and inserts them into the same-named table over a separate
' SqlConnection built from SQLNative's connection string.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Data.OleDb
Imports System.Web

Public Class preferences

    ''' <summary>
    ''' These three are replaced on each Insert or Update call and hold no state that matters once
    ''' that call returns.
    ''' </summary>
    Private _ds_preferences As DataSet
    Private _da_preferences As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    ''' <summary>
    ''' Both Guid fields count as unset while they hold the default Guid that Nothing gives them.
    ''' </summary>
    Private _pref_id As Guid
    ''' <summary>
    ''' Nullable integer fields use HasValue semantics: IsNot Nothing is True only after the
    ''' matching property has been assigned.
    ''' </summary>
    Private _ol_client_id As Nullable(Of Integer)
    Private _doc_storage_path_win As String
    Private _doc_storage_path_mac As String
    Private _doc_link_path_win As String
    Private _doc_link_path_mac As String
    Private _preferences_locale_id As Guid
    Private _preferences_printer_id As Nullable(Of Integer)
    Private _project_folder_prefix As String
    Private _project_document_prefix As String
    Private _project_number As String
    Private _default_area_unit_of_measure As String
    Private _data_template As String
    Private _summary_template As String
    Private _use_contact_address As Nullable(Of Integer)
    Private _rfp_number As String
    Private _use_contact_address_rfp As Nullable(Of Integer)
    Private _doc_filename_sequence_number As Nullable(Of Integer)
    Private _department As String
    Private _contact_document_prefix As String
    Private _flag_use_tasks_for_time As Nullable(Of Integer)
    Private _flag_csi_format As Nullable(Of Integer)

    Public Sub New()
        fpSetVariableToNothing()
    End Sub

    Public Property pref_id As Guid
        Get
            Return _pref_id
        End Get
        Set(ByVal value As Guid)
            _pref_id = value
        End Set
    End Property
    ''' <summary>
    ''' Assigning any integer, including 0, marks the column as supplied, so 0 is written while an
    ''' untouched field is skipped.
    ''' </summary>
    Public Property ol_client_id As Integer
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As Integer)
            _ol_client_id = value
        End Set
    End Property
    Public Property doc_storage_path_win As String
        Get
            Return _doc_storage_path_win
        End Get
        Set(ByVal value As String)
            _doc_storage_path_win = value
        End Set
    End Property
    Public Property doc_storage_path_mac As String
        Get
            Return _doc_storage_path_mac
        End Get
        Set(ByVal value As String)
            _doc_storage_path_mac = value
        End Set
    End Property
    Public Property doc_link_path_win As String
        Get
            Return _doc_link_path_win
        End Get
        Set(ByVal value As String)
            _doc_link_path_win = value
        End Set
    End Property
    Public Property doc_link_path_mac As String
        Get
            Return _doc_link_path_mac
        End Get
        Set(ByVal value As String)
            _doc_link_path_mac = value
        End Set
    End Property
    Public Property preferences_locale_id As Guid
        Get
            Return _preferences_locale_id
        End Get
        Set(ByVal value As Guid)
            _preferences_locale_id = value
        End Set
    End Property
    Public Property preferences_printer_id As Integer
        Get
            Return _preferences_printer_id
        End Get
        Set(ByVal value As Integer)
            _preferences_printer_id = value
        End Set
    End Property
    Public Property project_folder_prefix As String
        Get
            Return _project_folder_prefix
        End Get
        Set(ByVal value As String)
            _project_folder_prefix = value
        End Set
    End Property
    Public Property project_document_prefix As String
        Get
            Return _project_document_prefix
        End Get
        Set(ByVal value As String)
            _project_document_prefix = value
        End Set
    End Property
    Public Property project_number As String
        Get
            Return _project_number
        End Get
        Set(ByVal value As String)
            _project_number = value
        End Set
    End Property
    Public Property default_area_unit_of_measure As String
        Get
            Return _default_area_unit_of_measure
        End Get
        Set(ByVal value As String)
            _default_area_unit_of_measure = value
        End Set
    End Property
    Public Property data_template As String
        Get
            Return _data_template
        End Get
        Set(ByVal value As String)
            _data_template = value
        End Set
    End Property
    Public Property summary_template As String
        Get
            Return _summary_template
        End Get
        Set(ByVal value As String)
            _summary_template = value
        End Set
    End Property
    Public Property use_contact_address As Integer
        Get
            Return _use_contact_address
        End Get
        Set(ByVal value As Integer)
            _use_contact_address = value
        End Set
    End Property
    Public Property rfp_number As String
        Get
            Return _rfp_number
        End Get
        Set(ByVal value As String)
            _rfp_number = value
        End Set
    End Property
    Public Property use_contact_address_rfp As Integer
        Get
            Return _use_contact_address_rfp
        End Get
        Set(ByVal value As Integer)
            _use_contact_address_rfp = value
        End Set
    End Property
    Public Property doc_filename_sequence_number As Integer
        Get
            Return _doc_filename_sequence_number
        End Get
        Set(ByVal value As Integer)
            _doc_filename_sequence_number = value
        End Set
    End Property
    Public Property department As String
        Get
            Return _department
        End Get
        Set(ByVal value As String)
            _department = value
        End Set
    End Property
    Public Property contact_document_prefix As String
        Get
            Return _contact_document_prefix
        End Get
        Set(ByVal value As String)
            _contact_document_prefix = value
        End Set
    End Property
    Public Property flag_use_tasks_for_time As Integer
        Get
            Return _flag_use_tasks_for_time
        End Get
        Set(ByVal value As Integer)
            _flag_use_tasks_for_time = value
        End Set
    End Property
    Public Property flag_csi_format As Integer
        Get
            Return _flag_csi_format
        End Get
        Set(ByVal value As Integer)
            _flag_csi_format = value
        End Set
    End Property

    ''' <summary>
    ''' This reset is what lets Insert and Update tell untouched properties apart from assigned
    ''' ones; a field missing from this list would still start as Nothing because of its type
    ''' default.
    ''' </summary>
    Private Sub fpSetVariableToNothing()
        _pref_id = Nothing
        _ol_client_id = Nothing
        _doc_storage_path_win = Nothing
        _doc_storage_path_mac = Nothing
        _doc_link_path_win = Nothing
        _doc_link_path_mac = Nothing
        _preferences_locale_id = Nothing
        _preferences_printer_id = Nothing
        _project_folder_prefix = Nothing
        _project_document_prefix = Nothing
        _project_number = Nothing
        _default_area_unit_of_measure = Nothing
        _data_template = Nothing
        _summary_template = Nothing
        _use_contact_address = Nothing
        _rfp_number = Nothing
        _use_contact_address_rfp = Nothing
        _doc_filename_sequence_number = Nothing
        _department = Nothing
        _contact_document_prefix = Nothing
        _flag_use_tasks_for_time = Nothing
        _flag_csi_format = Nothing
    End Sub

    Public Function Insert_preferences() As Boolean

        ' 1=2 is never true, so Fill creates an empty table named after the query result, with the
        ' preferences columns available to NewRow.
        _da_preferences = New SqlDataAdapter("SELECT * FROM preferences WHERE 1=2;", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_preferences = New DataSet()
        _da_preferences.Fill(_ds_preferences)
        ' Built on the same adapter, the builder supplies the InsertCommand that Update needs
        ' below.
        _cmdBuilder = New SqlCommandBuilder(_da_preferences)

        Dim rowNew As DataRow = _ds_preferences.Tables(0).NewRow()
        rowNew.BeginEdit()

        ' The Guid key is written only when a non-default pref_id was assigned; otherwise the
        ' column keeps whatever default the DataTable gives it.
        If _pref_id <> Nothing Then rowNew("pref_id") = _pref_id
        If _ol_client_id IsNot Nothing Then rowNew("ol_client_id") = _ol_client_id
        ' A string that was set to an empty string is not Nothing, so it is written as an empty
        ' value rather than skipped.
        If _doc_storage_path_win IsNot Nothing Then rowNew("doc_storage_path_win") = _doc_storage_path_win
        If _doc_storage_path_mac IsNot Nothing Then rowNew("doc_storage_path_mac") = _doc_storage_path_mac
        If _doc_link_path_win IsNot Nothing Then rowNew("doc_link_path_win") = _doc_link_path_win
        If _doc_link_path_mac IsNot Nothing Then rowNew("doc_link_path_mac") = _doc_link_path_mac
        If _preferences_locale_id <> Nothing Then rowNew("preferences_locale_id") = _preferences_locale_id
        If _preferences_printer_id IsNot Nothing Then rowNew("preferences_printer_id") = _preferences_printer_id
        If _project_folder_prefix IsNot Nothing Then rowNew("project_folder_prefix") = _project_folder_prefix
        If _project_document_prefix IsNot Nothing Then rowNew("project_document_prefix") = _project_document_prefix
        If _project_number IsNot Nothing Then rowNew("project_number") = _project_number
        If _default_area_unit_of_measure IsNot Nothing Then rowNew("default_area_unit_of_measure") = _default_area_unit_of_measure
        If _data_template IsNot Nothing Then rowNew("data_template") = _data_template
        If _summary_template IsNot Nothing Then rowNew("summary_template") = _summary_template
        If _use_contact_address IsNot Nothing Then rowNew("use_contact_address") = _use_contact_address
        If _rfp_number IsNot Nothing Then rowNew("rfp_number") = _rfp_number
        If _use_contact_address_rfp IsNot Nothing Then rowNew("use_contact_address_rfp") = _use_contact_address_rfp
        If _doc_filename_sequence_number IsNot Nothing Then rowNew("doc_filename_sequence_number") = _doc_filename_sequence_number
        If _department IsNot Nothing Then rowNew("department") = _department
        If _contact_document_prefix IsNot Nothing Then rowNew("contact_document_prefix") = _contact_document_prefix
        If _flag_use_tasks_for_time IsNot Nothing Then rowNew("flag_use_tasks_for_time") = _flag_use_tasks_for_time
        If _flag_csi_format IsNot Nothing Then rowNew("flag_csi_format") = _flag_csi_format

        rowNew.EndEdit()
        _ds_preferences.Tables(0).Rows.Add(rowNew)
        ' Update sends one INSERT for the single added row; failures come back as exceptions, so
        ' the True below means the row was written.
        _da_preferences.Update(_ds_preferences)

        Return True
    End Function

    Public Function Update_preferences(ByVal p_id As Guid) As Boolean

        ' The id is turned into its standard Guid text and quoted into the filter, so at most the
        ' row whose pref_id equals p_id is expected back.
        _da_preferences = New SqlDataAdapter("SELECT * FROM preferences WHERE pref_id = '" & p_id.ToString() & "';", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_preferences = New DataSet()
        _da_preferences.Fill(_ds_preferences)
        _cmdBuilder = New SqlCommandBuilder(_da_preferences)

        ' No matching preferences row gives False before any change is attempted.
        If _ds_preferences.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        ' Only the first returned row is changed, even if the filter matched more than one.
        Dim row As DataRow = _ds_preferences.Tables(0).Rows(0)
        row.BeginEdit()

        ' If pref_id is set it overwrites the key column of the loaded row, so an assigned value
        ' different from p_id changes that row's id.
        If _pref_id <> Nothing Then row("pref_id") = _pref_id
        If _ol_client_id IsNot Nothing Then row("ol_client_id") = _ol_client_id
        If _doc_storage_path_win IsNot Nothing Then row("doc_storage_path_win") = _doc_storage_path_win
        If _doc_storage_path_mac IsNot Nothing Then row("doc_storage_path_mac") = _doc_storage_path_mac
        If _doc_link_path_win IsNot Nothing Then row("doc_link_path_win") = _doc_link_path_win
        If _doc_link_path_mac IsNot Nothing Then row("doc_link_path_mac") = _doc_link_path_mac
        If _preferences_locale_id <> Nothing Then row("preferences_locale_id") = _preferences_locale_id
        If _preferences_printer_id IsNot Nothing Then row("preferences_printer_id") = _preferences_printer_id
        If _project_folder_prefix IsNot Nothing Then row("project_folder_prefix") = _project_folder_prefix
        If _project_document_prefix IsNot Nothing Then row("project_document_prefix") = _project_document_prefix
        If _project_number IsNot Nothing Then row("project_number") = _project_number
        If _default_area_unit_of_measure IsNot Nothing Then row("default_area_unit_of_measure") = _default_area_unit_of_measure
        If _data_template IsNot Nothing Then row("data_template") = _data_template
        If _summary_template IsNot Nothing Then row("summary_template") = _summary_template
        If _use_contact_address IsNot Nothing Then row("use_contact_address") = _use_contact_address
        If _rfp_number IsNot Nothing Then row("rfp_number") = _rfp_number
        If _use_contact_address_rfp IsNot Nothing Then row("use_contact_address_rfp") = _use_contact_address_rfp
        If _doc_filename_sequence_number IsNot Nothing Then row("doc_filename_sequence_number") = _doc_filename_sequence_number
        If _department IsNot Nothing Then row("department") = _department
        If _contact_document_prefix IsNot Nothing Then row("contact_document_prefix") = _contact_document_prefix
        If _flag_use_tasks_for_time IsNot Nothing Then row("flag_use_tasks_for_time") = _flag_use_tasks_for_time
        If _flag_csi_format IsNot Nothing Then row("flag_csi_format") = _flag_csi_format

        row.EndEdit()
        ' The generated UPDATE needs key information in the selected columns; with it, the
        ' modified row is sent as a single UPDATE.
        _da_preferences.Update(_ds_preferences)

        Return True
    End Function

    Public Function Delete_preferences(ByVal p_id As Guid) As Boolean
        Dim pSql As String = ""

        ' The Guid is placed into the DELETE text in its string form, surrounded by quotes.
        pSql = "DELETE FROM preferences WHERE pref_id = '" & p_id.ToString() & "';"

        Dim objNative As New SQLNative
        Dim lngResult As Long

        lngResult = objNative.ExecuteSql(pSql, False)

        ' Any nonzero result from ExecuteSql is reported as True, and zero as False.
        Return lngResult <> 0
    End Function

    ''' <summary>
    ''' sTableName is used as both source and destination table name; whereClause is appended as is
    ''' after the table name, so it must bring its own WHERE keyword, and the default empty string
    ''' copies every row.
    ''' </summary>
    Public Sub gp_LoadSystemDefaults(ByRef sTableName As String, Optional ByVal whereClause As String = "")

        Dim sqlDestCmd As SqlCommand = Nothing
        Dim sqlDestConnection As SqlConnection = Nothing
        Dim sqlSelect As String
        Dim sqlDestSelect As String
        Dim sqlSchema As SqlDataAdapter
        Dim tblData As DataTable
        Dim oleDS As DataSet
        Dim cb As SqlCommandBuilder
        Dim x As Integer
        Dim arrData() As Object

        Dim oleConnection As OleDb.OleDbConnection = Nothing
        Dim strOLEDBConnection As String
        ' MapPath("..") resolves the parent of the current request's folder, so the MasterDB.cdb
        ' location depends on the page that calls this method.
        Dim dbPath As String = System.Web.HttpContext.Current.Server.MapPath("..") & "\Setting\MasterDB.cdb"

        ' The Jet 4.0 OLE DB provider is used to open the .cdb file.
        strOLEDBConnection = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dbPath & ""

        sqlDestConnection = Nothing
        sqlDestCmd = Nothing
        oleDS = Nothing
        tblData = Nothing

        ' Create the destination adapter, dataset, and command objects.
        Try
            Dim objNative As New SQLNative
            ' This destination connection is opened here and closed in Finally, separately from
            ' the session connection that the row methods use.
            sqlDestConnection = New SqlConnection(objNative.ConnectionString)
            sqlDestCmd = New SqlCommand

            sqlDestCmd.Connection = sqlDestConnection

            sqlDestConnection.Open()

            'Connect to MasterDB to retrieve data for system default tables.
            oleConnection = New OleDb.OleDbConnection(strOLEDBConnection)
            oleConnection.Open()

            sqlSelect = ""
            ' Example: sTableName "pref_milestones" with whereClause "WHERE x=1" produces "SELECT
            ' * FROM pref_milestones WHERE x=1".
            sqlSelect = "SELECT * FROM " & sTableName & " " & whereClause & ""

            ' The source rows are read into a DataTable by mdlData.gf_GetDataTableOLEDB over the
            ' open OLE DB connection.
            tblData = mdlData.gf_GetDataTableOLEDB(sqlSelect, oleConnection)

            ' 1=2 fetches only the SQL Server table's columns, giving an empty table that the
            ' copied rows are added to.
            sqlDestSelect = "SELECT * FROM " & sTableName & " WHERE 1=2;"

            oleDS = New DataSet
            sqlSchema = New SqlDataAdapter(sqlDestSelect, sqlDestConnection)
            ' The builder gives sqlSchema the InsertCommand used by the Update below.
            cb = New SqlCommandBuilder(sqlSchema)

            ' Naming the filled table sTableName lets the loop and the Update address it by that
            ' name.
            sqlSchema.Fill(oleDS, sTableName)

            x = 0
            ' With 0 source rows the range is 0 To -1 and the loop body never runs; with 3 rows x
            ' takes 0, 1 and 2 and three rows are added.
            For x = 0 To tblData.Rows.Count - 1
                ' ItemArray holds the values in source column order, and Rows.Add fills the
                ' destination columns by position, so both tables need the same column order, and
                ' the source may have no more columns than the destination.
                arrData = tblData.Rows(x).ItemArray
                oleDS.Tables(sTableName).Rows.Add(arrData)
                arrData = Nothing
            Next

            ' Every added row becomes one INSERT into SQL Server, so rows already present there
            ' are inserted again rather than matched.
            sqlSchema.Update(oleDS, sTableName)
            oleDS.Clear()
        Catch ex As Exception
            ' Any error from opening, reading or inserting is passed to the caller after the
            ' Finally block runs.
            Throw ex
        Finally
            ' The Finally block closes and disposes each object that was created, and the null
            ' checks cover a failure that happened before an object was assigned.
            If sqlDestConnection IsNot Nothing Then
                sqlDestConnection.Close()
                sqlDestConnection.Dispose()
            End If

            If sqlDestCmd IsNot Nothing Then
                sqlDestCmd.Dispose()
            End If

            If oleConnection IsNot Nothing Then
                oleConnection.Dispose()
            End If

            If sqlDestConnection IsNot Nothing Then
                sqlDestConnection.Dispose()
            End If

            If oleDS IsNot Nothing Then
                oleDS.Dispose()
            End If

            If tblData IsNot Nothing Then
                tblData.Dispose()
            End If
        End Try

    End Sub
End Class
