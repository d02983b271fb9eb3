Imports System.IO
Imports System.Web
Imports System.Data.SqlClient

''' <summary>
''' One row of the document table, plus the Shared helpers for the document folders on disk.
''' Insert and Update write only the properties that are set (Guid.Empty, Nothing and unset
''' nullables are skipped), through a DataSet built on Session("cnGlobal"), as the other row classes do.
''' Folders: preferences.doc_storage_path_win holds the templates; under preferences.doc_link_path_win,
''' "Storage\Project Docs\" + project.folder holds a project's documents (project.project_folder_path
''' overrides it) and "Storage\Contact Docs\C" + contact id a contact's.
''' </summary>
Public Class Document

    Public Property document_id As Guid
    Public Property parent_id As Guid
    Public Property pref_document_type_id As Guid
    Public Property pref_document_template_id As Guid
    Public Property clc_file_type_id As Guid
    Public Property clc_project_id As Guid?
    Public Property created_by_id As Guid
    Public Property modified_by_id As Guid
    Public Property last_viewed_by_id As Guid
    Public Property ol_client_id As Integer?
    Public Property create_date As Date?
    Public Property modify_date As Date?
    Public Property document_date As Date?
    Public Property last_viewed_date As Date?
    Public Property title As String
    Public Property description As String
    Public Property file_name As String
    Public Property file_unc_path As String
    Public Property doc_path As String
    Public Property document_status As String
    Public Property file_storage_structure As String
    Public Property record_type As String
    Public Property sequence_nr As String
    Public Property clc_file_type As String
    Public Property clc_file_ext As String
    Public Property clc_file_type_icon As String
    Public Property clc_project_name As String
    Public Property clc_project_name_full As String
    Public Property clc_project_number As String
    Public Property clc_project_folder As String
    Public Property is_folder As Integer?
    Public Property is_link As Integer?
    Public Property is_email As Integer?
    Public Property is_attachment As Integer?
    Public Property flag_use As Integer?
    Public Property use_v9filepath As Integer?
    Public Property sort_order As Integer?

    Private _ds_document As DataSet
    Private _da_document As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    Public Function Insert_document() As Boolean
        _da_document = New SqlDataAdapter("SELECT * FROM document WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_document = New DataSet
        _da_document.Fill(_ds_document)
        _cmdBuilder = New SqlCommandBuilder(_da_document)
        Dim dr_new As DataRow = _ds_document.Tables(0).NewRow
        lp_SetColumns(dr_new)
        _ds_document.Tables(0).Rows.Add(dr_new)
        _da_document.Update(_ds_document)
        Return True
    End Function

    ''' <summary>False when no document has the id p_id; nothing is written then.</summary>
    Public Function Update_document(ByVal p_id As Guid) As Boolean
        Dim cmdSelect As New SqlCommand("SELECT * FROM document WHERE document_id = @document_id;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        cmdSelect.Parameters.AddWithValue("@document_id", p_id)
        _da_document = New SqlDataAdapter(cmdSelect)
        _ds_document = New DataSet
        _da_document.Fill(_ds_document)
        _cmdBuilder = New SqlCommandBuilder(_da_document)
        If _ds_document.Tables(0).Rows.Count = 0 Then Return False
        lp_SetColumns(_ds_document.Tables(0).Rows(0))
        _da_document.Update(_ds_document)
        Return True
    End Function

    Private Sub lp_SetColumns(ByVal dr As DataRow)
        dr.BeginEdit()
        If document_id <> Guid.Empty Then dr("document_id") = document_id
        If parent_id <> Guid.Empty Then dr("parent_id") = parent_id
        If pref_document_type_id <> Guid.Empty Then dr("pref_document_type_id") = pref_document_type_id
        If pref_document_template_id <> Guid.Empty Then dr("pref_document_template_id") = pref_document_template_id
        If clc_file_type_id <> Guid.Empty Then dr("clc_file_type_id") = clc_file_type_id
        If clc_project_id.HasValue AndAlso clc_project_id.Value <> Guid.Empty Then dr("clc_project_id") = clc_project_id.Value
        If created_by_id <> Guid.Empty Then dr("created_by_id") = created_by_id
        If modified_by_id <> Guid.Empty Then dr("modified_by_id") = modified_by_id
        If last_viewed_by_id <> Guid.Empty Then dr("last_viewed_by_id") = last_viewed_by_id
        If ol_client_id.HasValue Then dr("ol_client_id") = ol_client_id.Value
        If create_date.HasValue Then dr("create_date") = create_date.Value
        If modify_date.HasValue Then dr("modify_date") = modify_date.Value
        If document_date.HasValue Then dr("document_date") = document_date.Value
        If last_viewed_date.HasValue Then dr("last_viewed_date") = last_viewed_date.Value
        If title IsNot Nothing Then dr("title") = title
        If description IsNot Nothing Then dr("description") = description
        If file_name IsNot Nothing Then dr("file_name") = file_name
        If file_unc_path IsNot Nothing Then dr("file_unc_path") = file_unc_path
        If doc_path IsNot Nothing Then dr("doc_path") = doc_path
        If document_status IsNot Nothing Then dr("document_status") = document_status
        If file_storage_structure IsNot Nothing Then dr("file_storage_structure") = file_storage_structure
        If record_type IsNot Nothing Then dr("record_type") = record_type
        If sequence_nr IsNot Nothing Then dr("sequence_nr") = sequence_nr
        If clc_file_type IsNot Nothing Then dr("clc_file_type") = clc_file_type
        If clc_file_ext IsNot Nothing Then dr("clc_file_ext") = clc_file_ext
        If clc_file_type_icon IsNot Nothing Then dr("clc_file_type_icon") = clc_file_type_icon
        If clc_project_name IsNot Nothing Then dr("clc_project_name") = clc_project_name
        If clc_project_name_full IsNot Nothing Then dr("clc_project_name_full") = clc_project_name_full
        If clc_project_number IsNot Nothing Then dr("clc_project_number") = clc_project_number
        If clc_project_folder IsNot Nothing Then dr("clc_project_folder") = clc_project_folder
        If is_folder.HasValue Then dr("is_folder") = is_folder.Value
        If is_link.HasValue Then dr("is_link") = is_link.Value
        If is_email.HasValue Then dr("is_email") = is_email.Value
        If is_attachment.HasValue Then dr("is_attachment") = is_attachment.Value
        If flag_use.HasValue Then dr("flag_use") = flag_use.Value
        If use_v9filepath.HasValue Then dr("use_v9filepath") = use_v9filepath.Value
        If sort_order.HasValue Then dr("sort_order") = sort_order.Value
        dr.EndEdit()
    End Sub

    ''' <summary>Deletes the document row only; its project and contact links are deleted by their own classes.</summary>
    Public Function Delete_document(ByVal p_id As Guid) As Boolean
        Dim nativeSql As New SQLNative
        nativeSql.AddParameter("@document_id", SqlDbType.UniqueIdentifier, p_id)
        Return nativeSql.ExecuteSql("DELETE FROM document WHERE document_id = @document_id;", False) <> 0
    End Function

    ''' <summary>Deletes the document rows of a folder or file path, and their project links.</summary>
    Public Function Delete_document_Template(ByVal pPath As String) As Boolean
        Dim nativeSql As New SQLNative
        nativeSql.AddParameter("@file_unc_path", SqlDbType.NVarChar, pPath.Replace("/", "\"))
        nativeSql.ExecuteSql("DELETE FROM document_project WHERE document_id IN (SELECT document_id FROM document WHERE file_unc_path = @file_unc_path);", False)
        nativeSql = New SQLNative
        nativeSql.AddParameter("@file_unc_path", SqlDbType.NVarChar, pPath.Replace("/", "\"))
        Return nativeSql.ExecuteSql("DELETE FROM document WHERE file_unc_path = @file_unc_path;", False) <> 0
    End Function

    ''' <summary>Removes only the link of a document to one contact ("CONTACT") or project ("PROJECT").</summary>
    Public Shared Function Delete_document_Link(ByVal pDocumentId As Guid, ByVal pParentId As Guid, ByVal pType As String) As Boolean
        Dim nativeSql As New SQLNative
        nativeSql.AddParameter("@document_id", SqlDbType.UniqueIdentifier, pDocumentId)
        nativeSql.AddParameter("@parent_id", SqlDbType.UniqueIdentifier, pParentId)
        If pType.ToUpper = "CONTACT" Then
            Return nativeSql.ExecuteSql("DELETE FROM document_contact WHERE document_id = @document_id AND contact_id = @parent_id;", False) <> 0
        End If
        Return nativeSql.ExecuteSql("DELETE FROM document_project WHERE document_id = @document_id AND project_id = @parent_id;", False) <> 0
    End Function

    ''' <summary>
    ''' pMode 0: the folder of project pId; 1: the templates folder; 2: the folder that holds the
    ''' contacts' "C" + contact id folders. Each ends with "\"; "" when the path is not set or the project is not found.
    ''' </summary>
    Public Shared Function DocumentPath(ByVal pId As Object, ByVal pMode As Integer) As String
        Dim dtPref As DataTable = lf_GetDataTable("SELECT doc_storage_path_win, doc_link_path_win FROM preferences;", Nothing)
        If dtPref Is Nothing OrElse dtPref.Rows.Count = 0 Then Return ""
        Dim lsPath As String
        If pMode = 1 Then
            lsPath = dtPref.Rows(0)("doc_storage_path_win").ToString
        ElseIf pMode = 2 Then
            lsPath = lf_JoinPath(dtPref.Rows(0)("doc_link_path_win").ToString, "Storage\Contact Docs")
        Else
            Dim lgProjectId As Guid
            If Not Guid.TryParse(Convert.ToString(pId), lgProjectId) Then Return ""
            Dim dtProject As DataTable = lf_GetDataTable("SELECT folder, project_folder_path FROM project WHERE project_id = @id;", lgProjectId)
            If dtProject Is Nothing OrElse dtProject.Rows.Count = 0 Then Return ""
            lsPath = dtProject.Rows(0)("project_folder_path").ToString
            If lsPath.Trim = "" AndAlso dtProject.Rows(0)("folder").ToString <> "" Then
                lsPath = lf_JoinPath(dtPref.Rows(0)("doc_link_path_win").ToString, "Storage\Project Docs\" & dtProject.Rows(0)("folder").ToString)
            End If
        End If
        lsPath = lsPath.Trim.Replace("/", "\")
        If lsPath = "" Then Return ""
        Return lsPath.TrimEnd("\"c) & "\"
    End Function

    Public Shared Function get_DocumentPath(ByVal pId As Object, ByVal pMode As Integer) As String
        Return DocumentPath(pId, pMode)
    End Function

    ''' <summary>The project's document folder without the closing "\"; "" when it has none.</summary>
    Public Shared Function gf_GetProjectDocPath(ByVal pProjectId As Object) As String
        Return DocumentPath(pProjectId, 0).TrimEnd("\"c)
    End Function

    ''' <summary>
    ''' file_unc_path of the document pId; with pIsTemplate, pId is a pref_document_template_id and the
    ''' document made from that template for project pProjectId is meant. "" when none is found.
    ''' </summary>
    Public Shared Function getdocFileUNCPath(ByVal pId As String, ByVal pIsTemplate As Boolean, ByVal pProjectId As String) As String
        Dim lgId, lgProjectId As Guid
        If Not Guid.TryParse(pId, lgId) Then Return ""
        Dim nativeSql As New SQLNative
        Dim lsSQL As String = "SELECT file_unc_path FROM document WHERE " & If(pIsTemplate, "pref_document_template_id", "document_id") & " = @id"
        nativeSql.AddParameter("@id", SqlDbType.UniqueIdentifier, lgId)
        If Guid.TryParse(Convert.ToString(pProjectId), lgProjectId) Then
            lsSQL = lsSQL & " AND clc_project_id = @project_id"
            nativeSql.AddParameter("@project_id", SqlDbType.UniqueIdentifier, lgProjectId)
        End If
        Return Convert.ToString(nativeSql.ExecuteScalar(lsSQL & ";"))
    End Function

    ''' <summary>document_id (as text) of the document stored at pPath, within project pProjectId when given; "" when none.</summary>
    Public Shared Function gf_GetIdFromPath(ByVal pPath As String, ByVal pProjectId As String) As String
        Dim lgProjectId As Guid
        Dim nativeSql As New SQLNative
        Dim lsSQL As String = "SELECT document_id FROM document WHERE file_unc_path = @file_unc_path"
        nativeSql.AddParameter("@file_unc_path", SqlDbType.NVarChar, Convert.ToString(pPath).Replace("/", "\"))
        If Guid.TryParse(Convert.ToString(pProjectId), lgProjectId) Then
            lsSQL = lsSQL & " AND clc_project_id = @project_id"
            nativeSql.AddParameter("@project_id", SqlDbType.UniqueIdentifier, lgProjectId)
        End If
        Return Convert.ToString(nativeSql.ExecuteScalar(lsSQL & ";"))
    End Function

    Public Shared Sub gf_Create_Directory(ByVal pPath As String)
        If Not String.IsNullOrEmpty(pPath) AndAlso Not Directory.Exists(TimeLockRegLic.ff_LocalPath(pPath)) Then Directory.CreateDirectory(TimeLockRegLic.ff_LocalPath(pPath))
    End Sub

    ''' <summary>Stores pPath as the project's own document folder (project.project_folder_path).</summary>
    Public Shared Sub gf_UpdateProjectCustomFolderPath(ByVal pProjectId As Object, ByVal pPath As String)
        Dim nativeSql As New SQLNative
        nativeSql.AddParameter("@project_folder_path", SqlDbType.NVarChar, pPath.Replace("/", "\").TrimEnd("\"c))
        nativeSql.AddParameter("@project_id", SqlDbType.UniqueIdentifier, Guid.Parse(Convert.ToString(pProjectId)))
        nativeSql.ExecuteSql("UPDATE project SET project_folder_path = @project_folder_path WHERE project_id = @project_id;", False)
    End Sub

    ''' <summary>Sends the file as a download; nothing happens when it does not exist.</summary>
    Public Shared Sub gf_DownloadFile(ByVal pResponse As HttpResponse, ByVal pFilePath As String)
        gf_DownloadFile(pResponse, pFilePath, "")
    End Sub

    ''' <summary>pFileName is the name the browser saves it under; "" keeps the file's own name.</summary>
    Public Shared Sub gf_DownloadFile(ByVal pPage As System.Web.UI.Page, ByVal pFilePath As String, ByVal pFileName As String)
        gf_DownloadFile(pPage.Response, pFilePath, pFileName)
    End Sub

    Private Shared Sub gf_DownloadFile(ByVal pResponse As HttpResponse, ByVal pFilePath As String, ByVal pFileName As String)
        pFilePath = TimeLockRegLic.ff_LocalPath(pFilePath)
        If String.IsNullOrEmpty(pFilePath) OrElse Not File.Exists(pFilePath) Then Exit Sub
        If String.IsNullOrEmpty(pFileName) Then pFileName = Path.GetFileName(pFilePath)
        pResponse.Clear()
        pResponse.ContentType = "application/octet-stream"
        pResponse.AppendHeader("Content-Disposition", "attachment; filename=""" & pFileName.Replace("""", "") & """")
        pResponse.TransmitFile(pFilePath)
        pResponse.Flush()
        pResponse.End()
    End Sub

    ''' <summary>The user's "show documents in colour" option (UsersOtherOptions writes it).</summary>
    Public Shared Function Show_document_colorScheme(ByVal pUserId As String) As Boolean
        Dim lsMessage As String = ""
        Return Convert.ToString(gf_GetSettings(lsMessage, "DocumentColorScheme|" & pUserId, "", "String")) = "1"
    End Function

    ''' <summary>
    ''' File name of a new document made from template file pTemplateName: the preference prefix
    ''' (project_document_prefix when pProjectPrefix, "number^name", is given, else contact_document_prefix),
    ''' whose &lt;1&gt; is today's date, &lt;2&gt; the project name and &lt;3&gt; the project number, then the title
    ''' (the template's name when empty) and the template's extension.
    ''' </summary>
    Public Shared Function getDocumentPrefix(ByVal pTemplateName As String, ByVal pTitle As String, ByVal pProjectPrefix As String, ByVal pNodePath As String) As String
        Dim lsExt As String = Path.GetExtension(pTemplateName)
        Dim lsName As String = If(String.IsNullOrEmpty(pTitle) OrElse pTitle.Trim = "", Path.GetFileNameWithoutExtension(pTemplateName), pTitle.Trim)
        Dim lsProject() As String = (Convert.ToString(pProjectPrefix) & "^").Split("^"c)
        Dim dtPref As DataTable = lf_GetDataTable("SELECT project_document_prefix, contact_document_prefix FROM preferences;", Nothing)
        Dim lsPrefix As String = ""
        If dtPref IsNot Nothing AndAlso dtPref.Rows.Count > 0 Then
            lsPrefix = dtPref.Rows(0)(If(lsProject(0) <> "", "project_document_prefix", "contact_document_prefix")).ToString
        End If
        lsPrefix = lsPrefix.Replace("<1>", Date.Today.ToString("yyyy-MM-dd")).Replace("<2>", lsProject(1)).Replace("<3>", lsProject(0)).Trim
        For Each c As Char In Path.GetInvalidFileNameChars()
            lsPrefix = lsPrefix.Replace(c, "-"c)
            lsName = lsName.Replace(c, "-"c)
        Next
        If lsPrefix <> "" Then lsName = lsPrefix & " " & lsName
        If lsExt <> "" AndAlso Not lsName.EndsWith(lsExt, StringComparison.OrdinalIgnoreCase) Then lsName = lsName & lsExt
        Return lsName
    End Function

    ''' <summary>True when the template is marked restrict_users.</summary>
    Public Shared Function gf_ValidateDocumentforRestrictUser(ByVal pTemplateId As String) As Boolean
        Dim dt As DataTable = lf_GetDataTable("SELECT restrict_users FROM pref_document_template WHERE pref_document_template_id = @id;", Guid.Parse(pTemplateId))
        Return dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso dt.Rows(0)(0).ToString = "1"
    End Function

    ''' <summary>True when project pProjectId already has a document made from the template.</summary>
    Public Shared Function gf_ValidateDocumentUniqueforProject(ByVal pTemplateId As String, ByVal pProjectId As String) As Boolean
        Dim nativeSql As New SQLNative
        nativeSql.AddParameter("@template_id", SqlDbType.UniqueIdentifier, Guid.Parse(pTemplateId))
        nativeSql.AddParameter("@project_id", SqlDbType.UniqueIdentifier, Guid.Parse(pProjectId))
        Return Val(nativeSql.ExecuteScalar("SELECT COUNT(*) FROM document d INNER JOIN document_project dp ON dp.document_id = d.document_id " &
                                           "WHERE d.pref_document_template_id = @template_id AND dp.project_id = @project_id;")) > 0
    End Function

    ''' <summary>
    ''' Records a file (pType "File") or folder saved into the current project's folders: a document
    ''' row under the folder pFolderPath's document (a file's folder gets its row when it has none), linked to Session("pid").
    ''' </summary>
    Public Shared Function gf_SaveDocument(ByVal pPage As System.Web.UI.Page, ByVal pFileName As String, ByVal pFilePath As String, ByVal pFolderPath As String, ByVal pType As String) As Guid
        Dim loSession As System.Web.SessionState.HttpSessionState = pPage.Session
        Dim lgProjectId As Guid = Guid.Parse(loSession("pid").ToString)
        Dim lgUserId As Guid = Guid.Parse(loSession("gs_user_id").ToString)
        Dim doc As New Document
        With doc
            .document_id = Guid.NewGuid
            .create_date = Date.Now
            .modify_date = Date.Now
            .document_date = Date.Now
            .last_viewed_date = Date.Now
            .created_by_id = lgUserId
            .modified_by_id = lgUserId
            .last_viewed_by_id = lgUserId
            .ol_client_id = 1
            .title = pFileName
            .file_name = pFileName
            .file_unc_path = lf_UncPath(pFilePath)
            .doc_path = .file_unc_path
            .document_status = "Active"
            .clc_project_id = lgProjectId
            .clc_project_number = Convert.ToString(loSession("pnum"))
            .clc_project_name = Convert.ToString(loSession("pname"))
            Dim lgParentId As Guid
            Dim lsFolder As String = lf_UncPath(pFolderPath).TrimEnd("\"c)
            If Guid.TryParse(gf_GetIdFromPath(lsFolder, lgProjectId.ToString), lgParentId) Then
                .parent_id = lgParentId
            ElseIf pType <> "Folder" AndAlso lsFolder.Contains("\") Then
                ' a folder the page made on disk only (Project_Photos\<pid>): its row first, so the file has a parent
                .parent_id = gf_SaveDocument(pPage, lsFolder.Substring(lsFolder.LastIndexOf("\"c) + 1), lsFolder, lsFolder.Substring(0, lsFolder.LastIndexOf("\"c)), "Folder")
            End If
            Dim lsTypeId As String
            If pType = "Folder" Then
                .is_folder = 1
                lsTypeId = pref_document_type.gf_GetDocType(pType, True)
            Else
                .clc_file_ext = Path.GetExtension(pFileName)
                lsTypeId = pref_document_type.gf_GetDocType(.clc_file_ext.TrimStart("."c), False)
            End If
            Dim lgTypeId As Guid
            If Guid.TryParse(lsTypeId, lgTypeId) Then
                .clc_file_type_id = lgTypeId
                .pref_document_type_id = lgTypeId
                Dim dtType As DataTable = lf_GetDataTable("SELECT ext_type, clc_image_scaled FROM pref_document_type WHERE pref_document_type_id = @id;", lgTypeId)
                If dtType IsNot Nothing AndAlso dtType.Rows.Count > 0 Then
                    .clc_file_type = dtType.Rows(0)("ext_type").ToString
                    .clc_file_type_icon = dtType.Rows(0)("clc_image_scaled").ToString
                End If
            End If
            .Insert_document()
        End With
        Dim docProject As New document_project
        docProject.document_project_id = Guid.NewGuid
        docProject.document_id = doc.document_id
        docProject.project_id = lgProjectId
        docProject.ol_client_id = 1
        docProject.Insert_document_project()
        Return doc.document_id
    End Function

    Private Shared Function lf_GetDataTable(ByVal pSQL As String, ByVal pId As Guid?) As DataTable
        Dim nativeSql As New SQLNative
        If pId.HasValue Then nativeSql.AddParameter("@id", SqlDbType.UniqueIdentifier, pId.Value)
        Return nativeSql.ExecuteSqlDatatable(pSQL)
    End Function

    ' "/" as "\", and no doubled "\" after a UNC path's leading "\\" (as "...\" & "/Project_Photos\" gives).
    Private Shared Function lf_UncPath(ByVal pPath As String) As String
        Dim lsPath As String = pPath.Replace("/", "\")
        Return Left(lsPath, 1) & Mid(lsPath, 2).Replace("\\", "\")
    End Function

    Private Shared Function lf_JoinPath(ByVal pRoot As String, ByVal pSub As String) As String
        If pRoot.Trim = "" Then Return ""
        Return pRoot.Trim.Replace("/", "\").TrimEnd("\"c) & "\" & pSub
    End Function

End Class
