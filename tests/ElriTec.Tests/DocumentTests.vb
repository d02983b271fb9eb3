' The Documents module's data and file work (Document.vb, Linker's document_contact, project_doc_mergefield)
' on a new company file (CompanyDatabase) with the administrator's session open; the document folders
' (preferences.doc_link_path_win, doc_storage_path_win) in a temporary folder on this machine's disk. The code keeps
' paths with "\" (as stored in the company file) and turns them into this machine's paths where it opens a file.

Public Class DocumentTests
    Implements IClassFixture(Of CompanyDatabase)

    Private ReadOnly f_Db As CompanyDatabase
    Private ReadOnly f_Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "ElriTecDocs_" & Guid.NewGuid.ToString("N"))

    Public Sub New(ByVal pDb As CompanyDatabase)
        f_Db = pDb
    End Sub

    Private Shared Function fp_Local(ByVal pPath As String) As String
        Return TimeLockRegLic.ff_LocalPath(pPath)
    End Function

    Private Function fp_Scalar(ByVal pSQL As String) As String
        Return gf_ExecuteQueryScalar(pSQL, f_Db.Connection) & ""
    End Function

    ' A session on the company file whose document folders are under f_Root, and a project (Session("pid")).
    Private Function fp_Project(ByVal pNumber As String, ByVal pName As String) As Guid
        f_Db.NewSession(CompanyDatabase.AdminID)
        gf_ExecuteQuery(f_Db.Connection, "UPDATE preferences SET doc_link_path_win = '" & f_Root & "', doc_storage_path_win = '" & f_Root & "\Templates', project_document_prefix = '<3> <2>';")
        Dim lo_Id As Guid = Guid.NewGuid()
        Dim lo_Client As Guid = Guid.NewGuid()
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO contact (contact_id, contact_name, ol_client_id) VALUES ('" & lo_Client.ToString & "', '" & pName & " Client', 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO address (address_id, contact_id, tab_number, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', '" & lo_Client.ToString & "', 1, 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project (project_id, project_number, project_name, folder, contact_id, ol_client_id) VALUES ('" & lo_Id.ToString & "', '" & pNumber & "', '" & pName & "', '" & pNumber & "', '" & lo_Client.ToString & "', 1);")
        Web.HttpContext.Current.Session("pid") = lo_Id.ToString
        Web.HttpContext.Current.Session("pnum") = pNumber
        Web.HttpContext.Current.Session("pname") = pName
        Return lo_Id
    End Function

    ' The page gf_SaveDocument reads the session from (Mono's Page constructor needs a hosted runtime).
    Private Function fp_Page() As Web.UI.Page
        Return CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(Web.UI.Page)), Web.UI.Page)
    End Function

    ' Upload into a folder made in the project: the project's folder is on disk under the link path, the
    ' folder's row holds the file's row as its child, and both are linked to the project.
    <Fact>
    Public Sub UploadIntoNewProjectFolder()
        Dim lo_Project As Guid = fp_Project("D-1", "Depot")
        Dim ls_ProjectPath As String = Document.DocumentPath(lo_Project, 0)
        Assert.Equal(f_Root.Replace("/", "\") & "\Storage\Project Docs\D-1\", ls_ProjectPath)

        Dim ls_Folder As String = ls_ProjectPath & "Drawings"
        Document.gf_Create_Directory(ls_Folder)
        Dim lo_Page As Web.UI.Page = fp_Page()
        Dim lo_FolderId As Guid = Document.gf_SaveDocument(lo_Page, "Drawings", ls_Folder, ls_ProjectPath, "Folder")
        Dim ls_File As String = ls_Folder & "\plan.txt"
        IO.File.WriteAllText(fp_Local(ls_File), "ground floor")
        Dim lo_FileId As Guid = Document.gf_SaveDocument(lo_Page, "plan.txt", ls_File, ls_Folder, "File")

        Assert.True(IO.Directory.Exists(fp_Local(ls_Folder)))
        Assert.Equal(lo_FolderId.ToString, fp_Scalar("SELECT parent_id FROM document WHERE document_id = '" & lo_FileId.ToString & "'").ToLower)
        Assert.Equal("1", fp_Scalar("SELECT is_folder FROM document WHERE document_id = '" & lo_FolderId.ToString & "'"))
        Assert.Equal("2", fp_Scalar("SELECT COUNT(*) FROM document_project WHERE project_id = '" & lo_Project.ToString & "'"))
        Assert.Equal(lo_FileId.ToString, Document.gf_GetIdFromPath(ls_File, lo_Project.ToString).ToLower)
        Assert.Equal(ls_File, Document.getdocFileUNCPath(lo_FileId.ToString, False, ""))
    End Sub

    ' Photos uploaded on the General tab (png and jpg) go into Project_Photos\<pid> as the page builds the path: the
    ' folder gets its row, and each photo is an Image file (is_folder NULL) under it, as the photo grid selects them.
    <Fact>
    Public Sub UploadedPhotosAreImagesUnderThePhotoFolder()
        Dim lo_Project As Guid = fp_Project("D-6", "Delta")
        Dim ls_Folder As String = (Document.DocumentPath(lo_Project, 0) & "/Project_Photos\" & lo_Project.ToString).Replace("/", "\")
        Document.gf_Create_Directory(ls_Folder)
        Dim lo_Photo As Guid = Document.gf_SaveDocument(fp_Page(), "site.png", ls_Folder & "\site.png", ls_Folder, "File")
        Document.gf_SaveDocument(fp_Page(), "gate.jpg", ls_Folder & "\gate.jpg", ls_Folder, "File")

        Dim ls_FolderId As String = fp_Scalar("SELECT parent_id FROM document WHERE document_id = '" & lo_Photo.ToString & "'")
        Assert.Equal("1", fp_Scalar("SELECT is_folder FROM document WHERE document_id = '" & ls_FolderId & "'"))
        Assert.Equal(ls_FolderId.ToLower, Document.gf_GetIdFromPath(ls_Folder.Replace("\\", "\"), lo_Project.ToString).ToLower)
        Assert.Equal("2", fp_Scalar("SELECT COUNT(*) FROM document WHERE parent_id = '" & ls_FolderId & "' AND is_folder IS NULL AND clc_file_type = 'Image'"))
    End Sub

    ' Two files attached to a project as the attach page (NewContactDocument) saves them (is_folder 0, linked to the
    ' project) are listed on the project's Documents tab with "Show all documents" (Project_Documents.fp_FillGrid).
    <Fact>
    Public Sub AttachedFilesAreListedOnTheDocumentsTab()
        Dim lo_Project As Guid = fp_Project("D-7", "Delft")
        For Each ls_Name As String In {"survey.pdf", "brief.txt"}
            Dim lo_Doc As New Document With {.document_id = Guid.NewGuid(), .file_name = ls_Name, .title = ls_Name, .document_status = "Active", .is_folder = 0,
                                             .ol_client_id = 1, .clc_project_id = lo_Project, .created_by_id = New Guid(CompanyDatabase.AdminID)}
            lo_Doc.Insert_document()
            Dim lo_Link As New document_project With {.document_project_id = Guid.NewGuid(), .document_id = lo_Doc.document_id, .project_id = lo_Project, .ol_client_id = 1}
            lo_Link.Insert_document_project()
        Next
        Web.HttpContext.Current.Session("DocSec") = Security.gf_getSecurity(Security.SecModules.Documents)

        Dim lo_Page As New Project_Documents
        Dim lo_Rows As New Web.UI.WebControls.DropDownList
        lo_Rows.Items.Add("20")
        Dim lo_Tree As New Web.UI.WebControls.TreeView
        lo_Tree.Nodes.Add(New Web.UI.WebControls.TreeNode("Delft"))
        For Each lo_Control In {("ddrowsel", CObj(lo_Rows)), ("grid", New Web.UI.WebControls.DataGrid), ("tvDocuments", lo_Tree),
                                ("chkShowAll", New Web.UI.WebControls.CheckBox With {.Checked = True}), ("chkUseFilter", New Web.UI.WebControls.CheckBox)}
            GetType(Project_Documents).GetProperty(lo_Control.Item1, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(lo_Page, lo_Control.Item2)
        Next
        Dim ldt As DataTable = GetType(Project_Documents).GetMethod("fp_FillGrid", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lo_Page, New Object() {""})

        Assert.Equal({"brief.txt", "survey.pdf"}, ldt.AsEnumerable.Select(Function(r) r("Title").ToString).OrderBy(Function(t) t).ToArray)
    End Sub

    ' Unlinking a document from one contact keeps its other contact and its project.
    <Fact>
    Public Sub UnlinkFromOneContactKeepsTheOthers()
        Dim lo_Project As Guid = fp_Project("D-2", "Dock")
        Dim ls_File As String = Document.DocumentPath(lo_Project, 0) & "letter.txt"
        Document.gf_Create_Directory(Document.DocumentPath(lo_Project, 0))
        IO.File.WriteAllText(fp_Local(ls_File), "dear client")
        Dim lo_Doc As Guid = Document.gf_SaveDocument(fp_Page(), "letter.txt", ls_File, Document.DocumentPath(lo_Project, 0), "File")
        Dim lo_Contacts As Guid() = {Guid.NewGuid(), Guid.NewGuid()}
        For Each lo_Contact As Guid In lo_Contacts
            Dim lo_Link As New document_contact
            lo_Link.document_contact_id = Guid.NewGuid()
            lo_Link.document_id = lo_Doc
            lo_Link.contact_id = lo_Contact
            lo_Link.ol_client_id = 1
            lo_Link.Insert_document_contact()
        Next

        Assert.True(Document.Delete_document_Link(lo_Doc, lo_Contacts(0), "CONTACT"))
        Assert.False(Document.Delete_document_Link(lo_Doc, lo_Contacts(0), "CONTACT"))
        Assert.Equal(lo_Contacts(1).ToString, fp_Scalar("SELECT contact_id FROM document_contact WHERE document_id = '" & lo_Doc.ToString & "'").ToLower)
        Assert.Equal("1", fp_Scalar("SELECT COUNT(*) FROM document_project WHERE document_id = '" & lo_Doc.ToString & "'"))
        Assert.True(IO.File.Exists(fp_Local(ls_File)))
    End Sub

    ' A new document from a template: its name takes the project prefix, and its merge fields the project's values.
    <Fact>
    Public Sub NewDocumentFromTemplateFillsMergeFields()
        Dim lo_Project As Guid = fp_Project("D-3", "Dam")
        Dim ls_Name As String = Document.getDocumentPrefix("Letter.rtf", "", "D-3^Dam", "")
        Assert.Equal("D-3 Dam Letter.rtf", ls_Name)

        Dim ls_File As String = Document.DocumentPath(lo_Project, 0) & ls_Name
        Document.gf_Create_Directory(Document.DocumentPath(lo_Project, 0))
        IO.File.WriteAllText(fp_Local(ls_File), "{\rtf1 Project <<ProjectName>> (<<ProjectNumber>>)\par}")
        Dim lo_Merge As New project_doc_mergefield
        lo_Merge.pProjID = lo_Project.ToString
        lo_Merge.pUserID = CompanyDatabase.AdminID

        Assert.Equal(0S, lo_Merge.gf_ReplaceMergeFields(ls_File))
        Dim ls_Text As String = IO.File.ReadAllText(fp_Local(ls_File))
        Assert.Contains("Project Dam (D-3)", ls_Text)
        Assert.DoesNotContain("<<", ls_Text)
    End Sub

    ' Another project's manager and report due date, under the spaced role and event names, stay out of a project's
    ' merge fields: a project with neither merges them empty.
    <Fact>
    Public Sub MergeFieldsTakeNoManagerOrDueDateOfAnotherProject()
        Dim lo_Other As Guid = fp_Project("D-4", "Dock")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_member (project_member_id, project_id, user_id, member_role, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', '" & lo_Other.ToString & "', '" & CompanyDatabase.AdminID & "', 'Project Manager', 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO [event] (project_id, event_type_id, name, event_date, ol_client_id) VALUES ('" & lo_Other.ToString & "', '00000001-0000-0000-0000-000000000000', 'Report Due', '2026-03-05', 1);")
        Dim lo_Project As Guid = fp_Project("D-5", "Dyke")
        Dim ls_File As String = Document.DocumentPath(lo_Project, 0) & "Memo.rtf"
        Document.gf_Create_Directory(Document.DocumentPath(lo_Project, 0))
        IO.File.WriteAllText(fp_Local(ls_File), "{\rtf1 <<ProjectName>> manager [<<ProjectManager>>] due [<<ReportDue>>]\par}")
        Dim lo_Merge As New project_doc_mergefield With {.pProjID = lo_Project.ToString, .pUserID = CompanyDatabase.AdminID}

        Assert.Equal(0S, lo_Merge.gf_ReplaceMergeFields(ls_File))
        Assert.Contains("Dyke manager [] due []", IO.File.ReadAllText(fp_Local(ls_File)))
    End Sub

    ' A phase whose hourly flag was never set is listed with the non-hourly phases, as a phase with the flag 0.
    <Fact>
    Public Sub MergeFieldsListAPhaseWithoutHourlyFlagAsNonHourly()
        Dim lo_Project As Guid = fp_Project("D-6", "Dune")
        Dim ls_Survey As String = Guid.NewGuid.ToString, ls_Visits As String = Guid.NewGuid.ToString
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_phase (project_phase_id, project_id, phase_name, flag_hourly_fee, invoice_sort_order, ol_client_id) VALUES " & _
            "('" & ls_Survey & "', '" & lo_Project.ToString & "', 'Survey', NULL, 1, 1), ('" & ls_Visits & "', '" & lo_Project.ToString & "', 'Site visits', 1, 2, 1); " & _
            "INSERT INTO invoice_lineitems (invoice_lineitem_id, project_phase_id, amount) VALUES (NEWID(), '" & ls_Survey & "', 100), (NEWID(), '" & ls_Visits & "', 200);")
        Dim ls_File As String = Document.DocumentPath(lo_Project, 0) & "Phases.rtf"
        Document.gf_Create_Directory(Document.DocumentPath(lo_Project, 0))
        IO.File.WriteAllText(fp_Local(ls_File), "{\rtf1 non-hourly [<<ProjectPhasesNonHourly>>]\par}")

        Assert.Equal(0S, New project_doc_mergefield With {.pProjID = lo_Project.ToString}.gf_ReplaceMergeFields(ls_File))
        Assert.Contains("non-hourly [Survey]", IO.File.ReadAllText(fp_Local(ls_File)))
    End Sub

    ' A document without a document date merges DocDate empty.
    <Fact>
    Public Sub MergeFieldDocDateOfADocumentWithoutDateIsEmpty()
        Dim lo_Project As Guid = fp_Project("D-7", "Delta")
        Dim lo_Doc As Guid = Guid.NewGuid
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO document (document_id, title, ol_client_id) VALUES ('" & lo_Doc.ToString & "', 'Memo', 1);")
        Dim ls_File As String = Document.DocumentPath(lo_Project, 0) & "Memo.rtf"
        Document.gf_Create_Directory(Document.DocumentPath(lo_Project, 0))
        IO.File.WriteAllText(fp_Local(ls_File), "{\rtf1 <<DocTitle>> dated [<<DocDate>>]\par}")

        Assert.Equal(0S, New project_doc_mergefield With {.pProjID = lo_Project.ToString, .pDocID = lo_Doc.ToString}.gf_ReplaceMergeFields(ls_File))
        Assert.Contains("Memo dated []", IO.File.ReadAllText(fp_Local(ls_File)))
    End Sub

    ' An e-mail recorded for a contact and a project with two attachments: its document is linked to both, the
    ' attachments to the e-mail, and an empty subject takes the project's number and name.
    <Fact>
    Public Sub RecordedEmailIsOnTheContactWithItsAttachments()
        Dim lo_Project As Guid = fp_Project("D-4", "Dyke")
        Dim lo_Contact As New Guid(fp_Scalar("SELECT contact_id FROM project WHERE project_id = '" & lo_Project.ToString & "'"))
        Dim lo_Mail As New EmailBLL
        lo_Mail.contact_id = lo_Contact
        lo_Mail.Email_From_id = New Guid(CompanyDatabase.AdminID)
        lo_Mail.modified_by_id = lo_Mail.Email_From_id
        lo_Mail.create_date = Date.Now
        lo_Mail.project_id = lo_Project
        lo_Mail.email_to = "client@example.com"
        lo_Mail.email_text_body = "Minutes attached."
        For Each ls_Name As String In {"minutes.pdf", "photo.jpg"}
            Dim lo_Att As New EmailAttactmentBLL
            lo_Att.email_attachment_id = Guid.NewGuid()
            lo_Att.filename_original = ls_Name
            lo_Att.ol_client_id = 1
            lo_Mail.Attachments.Add(lo_Att)
        Next
        lo_Mail.gf_save()

        Dim ls_Doc As String = fp_Scalar("SELECT document_id FROM email WHERE email_id = '" & lo_Mail.email_id.ToString & "'")
        Assert.NotEqual("", ls_Doc)
        Assert.Equal("[D-4][Dyke]", fp_Scalar("SELECT email_subject FROM email WHERE email_id = '" & lo_Mail.email_id.ToString & "'"))
        Assert.Equal("1", fp_Scalar("SELECT COUNT(*) FROM document_contact WHERE document_id = '" & ls_Doc & "' AND contact_id = '" & lo_Contact.ToString & "'"))
        Assert.Equal("1", fp_Scalar("SELECT COUNT(*) FROM document_project WHERE document_id = '" & ls_Doc & "' AND project_id = '" & lo_Project.ToString & "'"))
        Assert.Equal("2", fp_Scalar("SELECT COUNT(*) FROM email_attachment WHERE email_id = '" & lo_Mail.email_id.ToString & "' AND document_id = '" & ls_Doc & "'"))
    End Sub

    ' An e-mail recorded with no contact is saved all the same, and keeps the text typed above the sender's signature.
    <Fact>
    Public Sub RecordedEmailWithoutAContactKeepsItsText()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Mail As New EmailBLL
        lo_Mail.Email_From_id = New Guid(CompanyDatabase.AdminID)
        lo_Mail.modified_by_id = lo_Mail.Email_From_id
        lo_Mail.email_to = "site@example.com"
        lo_Mail.email_subject = "Access"
        lo_Mail.email_text_body = "Gate code 4711."
        lo_Mail.gf_save()

        Assert.StartsWith("Gate code 4711.", fp_Scalar("SELECT email_text_body FROM email WHERE email_id = '" & lo_Mail.email_id.ToString & "'"))
    End Sub

    ' EmailInfo's contacts grid, a row's delete (grd_Contacts' RowDeleting): that contact's link to the
    ' e-mail is removed, the other contact's stays.
    <Fact>
    Public Sub EmailInfoContactsGrid_DeleteRow_RemovesThatContactsLink()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim ls_Doc As String = Guid.NewGuid.ToString
        For Each ls_Name In {"Ada Hill", "Ben Vos"}
            Dim ls_Contact As String = Guid.NewGuid.ToString
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO contact (contact_id, contact_name, ol_client_id) VALUES ('" & ls_Contact & "', '" & ls_Name & "', 1);")
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO document_contact (document_contact_id, document_id, contact_id, ol_client_id) VALUES (NEWID(), '" & ls_Doc & "', '" & ls_Contact & "', 1);")
        Next
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As New EmailInfo
        Dim lo_Grid As New Web.UI.WebControls.GridView With {.ID = "grd_Contacts", .AutoGenerateColumns = False, .DataKeyNames = {"contact_id"}}
        GetType(EmailInfo).GetField("_grd_Contacts", lo_Flags).SetValue(lo_Page, lo_Grid)
        GetType(EmailInfo).GetField("emaiid", lo_Flags).SetValue(lo_Page, New Guid(ls_Doc))
        GetType(EmailInfo).GetMethod("fp_Fillcontacts", lo_Flags).Invoke(lo_Page, Nothing)

        GetType(EmailInfo).GetMethod("grd_Contacts_RowDeleting", lo_Flags).Invoke(lo_Page, {lo_Grid, New Web.UI.WebControls.GridViewDeleteEventArgs(1)})
        Assert.Equal("Ada Hill", fp_Scalar("SELECT C.contact_name FROM document_contact DC INNER JOIN contact C ON DC.contact_id = C.contact_id WHERE DC.document_id = '" & ls_Doc & "'"))
        Assert.Equal("1", fp_Scalar("SELECT COUNT(*) FROM document_contact WHERE document_id = '" & ls_Doc & "'"))
    End Sub

    ' Deleting a folder's documents by its path removes its rows and project links, and no other document's.
    <Fact>
    Public Sub DeleteByPathRemovesOnlyThatDocument()
        Dim lo_Project As Guid = fp_Project("D-5", "Dune")
        Dim ls_Path As String = Document.DocumentPath(lo_Project, 0)
        Document.gf_Create_Directory(ls_Path & "Old")
        Document.gf_Create_Directory(ls_Path & "Kept")
        Dim lo_Old As Guid = Document.gf_SaveDocument(fp_Page(), "Old", ls_Path & "Old", ls_Path, "Folder")
        Dim lo_Kept As Guid = Document.gf_SaveDocument(fp_Page(), "Kept", ls_Path & "Kept", ls_Path, "Folder")

        Assert.True(New Document().Delete_document_Template(ls_Path & "Old"))
        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM document WHERE document_id = '" & lo_Old.ToString & "'"))
        Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM document_project WHERE document_id = '" & lo_Old.ToString & "'"))
        Assert.Equal("1", fp_Scalar("SELECT COUNT(*) FROM document_project WHERE document_id = '" & lo_Kept.ToString & "'"))
        Assert.False(New Document().Delete_document_Template(ls_Path & "Old"))
    End Sub

    ' A new project gets the company's folder templates (ProjectAddNewProject.Add_Project_Documents): a template
    ' subfolder's row hangs under its parent template's folder of the same project, also for the second project.
    <Fact>
    Public Sub NewProjectsFolderTemplates_SubfolderHangsUnderItsOwnProjectsFolder()
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        For Each ls_Number In {"D-20", "D-21"}
            Dim lo_Project As New Project With {.project_id = fp_Project(ls_Number, "Pier " & ls_Number), .project_number = ls_Number, .project_name = "Pier " & ls_Number}
            If ls_Number = "D-20" Then
                IO.Directory.CreateDirectory(fp_Local(f_Root & "\Templates\Plans\Sheets"))
                For Each la_Row In {({"0000d101-0000-0000-0000-000000000000", "NULL", "Plans"}), ({"0000d102-0000-0000-0000-000000000000", "'0000d101-0000-0000-0000-000000000000'", "Plans\Sheets"})}
                    gf_ExecuteQuery(f_Db.Connection, "INSERT INTO pref_document_template (pref_document_template_id, parent_id, file_unc_path, file_path_pc, add_to_projects, clc_file_type_id, is_system_folder, create_date, modify_date, sort_order, ol_client_id) VALUES ('" & _
                        la_Row(0) & "', " & la_Row(1) & ", '" & (f_Root & "\Templates\" & la_Row(2)).Replace("/", "\") & "', '', 1, '00000016-0000-0000-0000-000000000000', 0, '2026-01-05', '2026-01-05', 1, 1);")
                Next
            End If
            Dim lo_Page As Object = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(ProjectAddNewProject))
            GetType(Web.UI.Control).GetConstructor(Type.EmptyTypes).Invoke(lo_Page, Nothing)
            GetType(ProjectAddNewProject).GetField("obj", lo_Flags).SetValue(lo_Page, lo_Project)
            GetType(ProjectAddNewProject).GetProperty("hdnDocErr", lo_Flags).SetValue(lo_Page, New Web.UI.WebControls.HiddenField)

            Assert.True(CBool(GetType(ProjectAddNewProject).GetMethod("Add_Project_Documents", lo_Flags).Invoke(lo_Page, New Object() {lo_Project.project_id, ls_Number})))

            Dim ls_Of As String = " FROM document D INNER JOIN document_project DP ON DP.document_id = D.document_id WHERE DP.project_id = '" & lo_Project.project_id.ToString & "' AND D.pref_document_template_id = "
            Dim ls_Plans As String = fp_Scalar("SELECT D.document_id" & ls_Of & "'0000d101-0000-0000-0000-000000000000'")
            Assert.NotEqual("", ls_Plans)
            Assert.Equal(ls_Plans, fp_Scalar("SELECT D.parent_id" & ls_Of & "'0000d102-0000-0000-0000-000000000000'"))
        Next
    End Sub

    ' Documents tab: "New folder" (cmdAddRoot_Click) writes the folder's row, and "Save folder" on it after the post-back
    ' (Page_Load reads the project's rows again) writes no second row; a folder on disk with no row gets its row.
    <Fact>
    Public Sub SaveFolderWritesOnlyAFolderWithNoRow()
        Dim lo_Project As Guid = fp_Project("D-8", "Doon")
        Dim ls_Path As String = Document.DocumentPath(lo_Project, 0)
        Document.gf_Create_Directory(ls_Path & "Survey")
        Web.HttpContext.Current.Session("DocSec") = Security.gf_getSecurity(Security.SecModules.Documents)
        Dim lo_Page As New Project_Documents
        Dim lo_Rows As New Web.UI.WebControls.DropDownList
        lo_Rows.Items.Add("20")
        Dim lo_Tree As New Web.UI.WebControls.TreeView
        lo_Tree.Nodes.Add(New Web.UI.WebControls.TreeNode("Project Documents"))
        lo_Tree.Nodes(0).ChildNodes.Add(New Web.UI.WebControls.TreeNode("Survey", "folder^^" & ls_Path & "Survey^Survey^" & Now & "^0"))
        lo_Tree.Nodes(0).Selected = True
        For Each lo_Control In {("ddrowsel", CObj(lo_Rows)), ("grid", New Web.UI.WebControls.DataGrid), ("tvDocuments", lo_Tree), ("chkShowAll", New Web.UI.WebControls.CheckBox),
                                ("chkUseFilter", New Web.UI.WebControls.CheckBox), ("lblUnsavedNode", New Web.UI.WebControls.Label), ("hdnNewFolder", New Web.UI.WebControls.HiddenField With {.Value = "Drawings"}),
                                ("hdnParentID", New Web.UI.WebControls.HiddenField), ("hdnSelectedMoveFolder", New Web.UI.WebControls.HiddenField), ("hdnhasNode", New Web.UI.WebControls.HiddenField)}
            GetType(Project_Documents).GetProperty(lo_Control.Item1, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(lo_Page, lo_Control.Item2)
        Next
        CType(GetType(Web.UI.Control).GetProperty("ViewState", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(lo_Page), Web.UI.StateBag)("StoragePathWin") = ls_Path
        Dim lo_PostBack As Action(Of String) = Sub(m)
                                                   GetType(Project_Documents).GetMethod("fp_GetDocumentIds", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lo_Page, Nothing)
                                                   GetType(Project_Documents).GetMethod(m, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lo_Page, New Object() {Nothing, EventArgs.Empty})
                                               End Sub
        Dim ls_Count As Func(Of String, String) = Function(n) fp_Scalar("SELECT COUNT(*) FROM document WHERE file_unc_path = '" & (ls_Path & n).Replace("/", "\") & "' AND clc_project_id = '" & lo_Project.ToString & "'")

        lo_PostBack("cmdAddRoot_Click")
        Assert.Equal("Drawings", lo_Tree.SelectedNode.Text)
        Assert.Equal("1", ls_Count("Drawings"))
        lo_PostBack("lnkSaveNode_Click")
        Assert.Equal("1", ls_Count("Drawings"))

        lo_Tree.Nodes(0).ChildNodes(0).Select()
        lo_PostBack("lnkSaveNode_Click")
        Assert.Equal("1", ls_Count("Survey"))
    End Sub

    ' Preferences > Documents > Templates (DocumentsTemplate) with each of its controls made, as its markup would.
    Private Function fp_TemplatesPage() As DocumentsTemplate
        Dim lo_Page As New DocumentsTemplate
        For Each lo_Prop In GetType(DocumentsTemplate).GetProperties(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If GetType(Web.UI.Control).IsAssignableFrom(lo_Prop.PropertyType) AndAlso lo_Prop.CanWrite AndAlso Not lo_Prop.PropertyType.IsAbstract Then lo_Prop.SetValue(lo_Page, Activator.CreateInstance(lo_Prop.PropertyType))
        Next
        Return lo_Page
    End Function

    ' Preferences > Documents > Templates: a file uploaded into a template folder (btnUploadDoc_Click) is saved
    ' there and gets one template row.
    <Fact>
    Public Sub UploadedTemplateFileGetsOneRow()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim ls_Folder As String = IO.Path.Combine(f_Root, "Templates", "Letters")
        IO.Directory.CreateDirectory(fp_Local(ls_Folder))
        Dim lo_Page As DocumentsTemplate = fp_TemplatesPage()
        Dim lo_Tree As Web.UI.WebControls.TreeView = GetType(DocumentsTemplate).GetProperty("tvTemplate", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(lo_Page)
        lo_Tree.Nodes.Add(New Web.UI.WebControls.TreeNode("Letters", "folder^^" & ls_Folder & "^Letters^" & Now & "^0"))
        lo_Tree.Nodes(0).Selected = True
        Dim lo_Upload As Web.UI.WebControls.FileUpload = GetType(DocumentsTemplate).GetProperty("dlgFileUpload", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(lo_Page)
        lo_Page.Controls.Add(lo_Upload)
        Dim lo_Data() As Byte = Text.Encoding.ASCII.GetBytes("Dear client")
        Dim lo_File = GetType(Web.HttpPostedFile).GetConstructors(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)(0).Invoke(New Object() {"Cover.rtf", "text/rtf", New IO.MemoryStream(lo_Data), 0L, CLng(lo_Data.Length)})
        GetType(Web.HttpFileCollection).GetMethod("AddFile", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Web.HttpContext.Current.Request.Files, New Object() {lo_Upload.UniqueID, lo_File})
        GetType(Web.UI.Page).GetField("isPostBack", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(lo_Page, True)
        GetType(Web.UI.Page).GetField("_context", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(lo_Page, Web.HttpContext.Current)

        GetType(DocumentsTemplate).GetMethod("btnUploadDoc_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lo_Page, New Object() {Nothing, EventArgs.Empty})
        Assert.True(IO.File.Exists(fp_Local(IO.Path.Combine(ls_Folder, "Cover.rtf"))))
        Assert.Equal("1", fp_Scalar("SELECT COUNT(*) FROM pref_document_template WHERE file_name = 'Cover.rtf';"))
    End Sub

    ' Templates: a folder added under the selected template folder (post-back fp_AddNewRootFolder) gets its row under that folder's row.
    <Fact>
    Public Sub FolderAddedUnderSelectedTemplateFolderGetsItsRow()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim ls_Folder As String = IO.Path.Combine(f_Root, "Templates", "Forms")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO pref_document_template (pref_document_template_id, file_title, file_unc_path, ol_client_id) VALUES ('0000d201-0000-0000-0000-000000000000', 'Forms', '" & ls_Folder.Replace("/", "\") & "', 1);")
        Dim lo_Page As DocumentsTemplate = fp_TemplatesPage()
        Dim lo_Tree As Web.UI.WebControls.TreeView = GetType(DocumentsTemplate).GetProperty("tvTemplate", lo_Flags).GetValue(lo_Page)
        lo_Tree.Nodes.Add(New Web.UI.WebControls.TreeNode("Templates", "folder^^" & IO.Path.Combine(f_Root, "Templates") & "^Templates^" & Now & "^"))
        lo_Tree.Nodes(0).ChildNodes.Add(New Web.UI.WebControls.TreeNode("Forms", "folder^^" & ls_Folder & "^Forms^" & Now & "^0"))
        lo_Tree.Nodes(0).ChildNodes(0).Selected = True
        CType(GetType(DocumentsTemplate).GetProperty("pnlTopControls", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.Panel).Style.Add("display", "block")

        lo_Page.fp_AddNewRootFolder("Archive")
        Assert.Equal("0000d201-0000-0000-0000-000000000000", fp_Scalar("SELECT parent_id FROM pref_document_template WHERE file_title = 'Archive';").ToLower)
    End Sub

    ' Templates: saving a template file (cmdSaveAs_Click) with words for its sequence number stores nothing and tells
    ' the user so, for a file that has no row yet (ff_New) as for one that has (the update).
    <Fact>
    Public Sub TemplateSavedWithWordsForItsSequenceNumberTellsTheUserItWasNotSaved()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim ls_Folder As String = IO.Path.Combine(f_Root, "Templates", "Memos")
        For Each lb_Saved In {False, True}
            Dim lo_Page As DocumentsTemplate = fp_TemplatesPage()
            Dim lo_Tree As Web.UI.WebControls.TreeView = GetType(DocumentsTemplate).GetProperty("tvTemplate", lo_Flags).GetValue(lo_Page)
            lo_Tree.Nodes.Add(New Web.UI.WebControls.TreeNode("Memos", "folder^^" & ls_Folder & "^Memos^" & Now & "^0"))
            lo_Tree.Nodes(0).ChildNodes.Add(New Web.UI.WebControls.TreeNode("Memo.doc", "file^.doc^" & ls_Folder & "\Memo.doc^Memo.doc^" & Now & "^0"))
            lo_Tree.Nodes(0).ChildNodes(0).Selected = True
            If lb_Saved Then
                gf_ExecuteQuery(f_Db.Connection, "INSERT INTO pref_document_template (pref_document_template_id, file_title, file_name, file_unc_path, ol_client_id) VALUES ('0000d202-0000-0000-0000-000000000000', 'Memo', 'Memo.doc', '" & (ls_Folder & "\Memo.doc").Replace("/", "\") & "', 1);")
                CType(GetType(DocumentsTemplate).GetProperty("hdnPrefDocID", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.HiddenField).Value = "0000d202-0000-0000-0000-000000000000"
            End If
            CType(GetType(DocumentsTemplate).GetProperty("divDetails", lo_Flags).GetValue(lo_Page), Web.UI.HtmlControls.HtmlGenericControl).Style.Add("display", "block")
            CType(GetType(DocumentsTemplate).GetProperty("txtDescription", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.TextBox).Text = "Site memo"
            CType(GetType(DocumentsTemplate).GetProperty("chkUseSequenceNumber", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.CheckBox).Checked = True
            CType(GetType(DocumentsTemplate).GetProperty("txtSequence", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.TextBox).Text = "twelve"
            CompanyDatabase.AddScriptManager(lo_Page)

            GetType(DocumentsTemplate).GetMethod("cmdSaveAs_Click", lo_Flags).Invoke(lo_Page, {Nothing, Nothing})

            Assert.True(lo_Page.ClientScript.IsStartupScriptRegistered(GetType(DocumentsTemplate), "saveError"))
            Assert.Equal(If(lb_Saved, "1", "0"), fp_Scalar("SELECT COUNT(*) FROM pref_document_template WHERE file_name = 'Memo.doc';"))
            Assert.Equal("0", fp_Scalar("SELECT COUNT(*) FROM pref_document_template WHERE file_description = 'Site memo';"))
        Next
    End Sub

    ' A page that sends a file (Document.gf_DownloadFile) in the current request; True when it started the download.
    Private Function fp_Downloads(ByVal pPage As Web.UI.Page, ByVal pMethod As String) As Boolean
        GetType(Web.UI.Page).GetField("_context", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(pPage, Web.HttpContext.Current)
        GetType(Web.UI.Page).GetField("_response", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(pPage, Web.HttpContext.Current.Response)
        Web.HttpContext.Current.Response.ContentType = "text/html"
        pPage.GetType.GetMethod(pMethod, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(pPage, Nothing)
        Return Web.HttpContext.Current.Response.ContentType = "application/octet-stream"
    End Function

    ' ProjectAjax.ashx?LaungFunction=CheckDocIsAvailable answers for a file in the project's folder, and not for a
    ' file outside the company's document folders.
    <Fact>
    Public Sub CheckDocIsAvailableAnswersOnlyForDocumentFolders()
        Dim lo_Project As Guid = fp_Project("D-9", "Dover")
        Dim ls_File As String = Document.DocumentPath(lo_Project, 0) & "note.txt"
        Document.gf_Create_Directory(Document.DocumentPath(lo_Project, 0))
        IO.File.WriteAllText(fp_Local(ls_File), "note")
        Dim ls_Other As String = IO.Path.GetTempFileName()
        Dim lf_Ask As Func(Of String, String) = Function(f)
                                                    Dim lo_Out As New IO.StringWriter()
                                                    Dim lo_Context As New Web.HttpContext(New Web.HttpRequest("ProjectAjax.ashx", "http://127.0.0.1/Project/ProjectAjax.ashx", "LaungFunction=CheckDocIsAvailable&FileLocation=" & Web.HttpUtility.UrlEncode(f)), New Web.HttpResponse(lo_Out))
                                                    Web.SessionState.SessionStateUtility.AddHttpSessionStateToContext(lo_Context, Web.SessionState.SessionStateUtility.GetHttpSessionStateFromContext(Web.HttpContext.Current))
                                                    Call New ProjectAjax().ProcessRequest(lo_Context)
                                                    Return lo_Out.ToString()
                                                End Function
        Assert.Equal("true", lf_Ask(ls_File))
        Assert.Equal("false", lf_Ask(ls_Other))
        IO.File.Delete(ls_Other)
    End Sub

    ' Documents tab, post-back "OpenDoc": a file in the project's folder is sent, a file of another project's folder is not.
    <Fact>
    Public Sub OpenDocSendsOnlyTheProjectsFiles()
        Dim lo_Other As Guid = fp_Project("D-10", "Derby")
        Dim ls_Other As String = Document.DocumentPath(lo_Other, 0) & "fee.txt"
        Document.gf_Create_Directory(Document.DocumentPath(lo_Other, 0))
        IO.File.WriteAllText(fp_Local(ls_Other), "fee")
        Dim lo_Project As Guid = fp_Project("D-11", "Dublin")
        Dim ls_File As String = Document.DocumentPath(lo_Project, 0) & "plan.txt"
        Document.gf_Create_Directory(Document.DocumentPath(lo_Project, 0))
        IO.File.WriteAllText(fp_Local(ls_File), "plan")
        Dim lo_Page As New Project_Documents
        Dim lo_Path As New Web.UI.WebControls.HiddenField
        GetType(Project_Documents).GetProperty("hdnStoreDocPath", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(lo_Page, lo_Path)
        GetType(Project_Documents).GetMethod("fp_GetDocumentIds", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lo_Page, Nothing)

        lo_Path.Value = ls_File
        Assert.True(fp_Downloads(lo_Page, "downLoadFile"))
        lo_Path.Value = ls_Other
        Assert.False(fp_Downloads(lo_Page, "downLoadFile"))
    End Sub

    ' Documents tab of a project with a folder linked under its Drawings folder, opened twice: the linked folder's
    ' sub-folder and the file in it are saved once each, and so is a file directly in the linked folder.
    <Fact>
    Public Sub DocumentsTreeSavesALinkedFoldersItemsOnce()
        Dim lo_Project As Guid = fp_Project("D-13", "Dundee")
        Dim ls_Folder As String = Document.DocumentPath(lo_Project, 0) & "Drawings"
        Document.gf_Create_Directory(ls_Folder)
        Dim lo_FolderId As Guid = Document.gf_SaveDocument(fp_Page(), "Drawings", ls_Folder, Document.DocumentPath(lo_Project, 0), "Folder")
        Dim ls_Link As String = f_Root.Replace("/", "\") & "\Survey"
        Document.gf_Create_Directory(ls_Link & "\North")
        IO.File.WriteAllText(fp_Local(ls_Link & "\North\n.txt"), "north")
        IO.File.WriteAllText(fp_Local(ls_Link & "\survey.txt"), "survey")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO document (document_id, title, file_unc_path, is_link, is_folder, clc_project_id, parent_id, ol_client_id) VALUES (NEWID(), 'Survey', '" & ls_Link & "', 1, 1, '" & lo_Project.ToString & "', '" & lo_FolderId.ToString & "', 1);")
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        For li_Load As Integer = 1 To 2
            Dim lo_Page As Project_Documents = CompanyDatabase.NewPage(Of Project_Documents)()
            GetType(Project_Documents).GetMethod("fp_GetDocumentIds", lo_Flags).Invoke(lo_Page, Nothing)
            GetType(Project_Documents).GetMethod("fp_PopulateRootLevel", lo_Flags).Invoke(lo_Page, Nothing)
        Next

        Assert.Equal("2", fp_Scalar("SELECT COUNT(*) FROM document WHERE file_unc_path IN ('" & ls_Link & "\North', '" & ls_Link & "\North\n.txt')"))
        Assert.Equal("1", fp_Scalar("SELECT COUNT(*) FROM document WHERE file_unc_path = '" & ls_Link & "\survey.txt'"))
    End Sub

    ' Documents tab, Template folders, Create with "All" (CreateTemplateDirectory): a listed template's sub-folder that
    ' is not listed itself is made with its own sub-folder. The template rows keep the paths as this machine lists its
    ' folders, as the sub-folder's row is looked up by them.
    <Fact>
    Public Sub CreateAllTemplatesMakesASubFoldersOwnSubFolder()
        Dim lo_Project As Guid = fp_Project("D-15", "Dumfries")
        Dim ls_Templates As String = IO.Path.Combine(f_Root, "Templates")
        IO.Directory.CreateDirectory(IO.Path.Combine(ls_Templates, "Survey", "Levels", "Ground"))
        For Each la_Row In {({"0000d301-0000-0000-0000-000000000000", "NULL", "Survey", "1"}), ({"0000d302-0000-0000-0000-000000000000", "'0000d301-0000-0000-0000-000000000000'", "Survey/Levels", "0"}),
                            ({"0000d303-0000-0000-0000-000000000000", "'0000d302-0000-0000-0000-000000000000'", "Survey/Levels/Ground", "0"})}
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO pref_document_template (pref_document_template_id, parent_id, file_title, file_name, file_unc_path, file_path_pc, add_to_projects, clc_file_type_id, pref_document_type_id, is_system_folder, create_date, modify_date, sort_order, ol_client_id) VALUES ('" & _
                la_Row(0) & "', " & la_Row(1) & ", '" & IO.Path.GetFileName(la_Row(2)) & "', '" & IO.Path.GetFileName(la_Row(2)) & "', '" & IO.Path.Combine(ls_Templates, la_Row(2)) & "', '', " & la_Row(3) & ", '00000016-0000-0000-0000-000000000000', '00000016-0000-0000-0000-000000000000', 0, '2026-01-06', '2026-01-06', 1, 1);")
        Next
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As Project_Documents = CompanyDatabase.NewPage(Of Project_Documents)()
        GetType(Project_Documents).GetMethod("fp_getDocumentTemplates", lo_Flags).Invoke(lo_Page, Nothing)
        CType(GetType(Project_Documents).GetProperty("hdn_PrefDocId", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.HiddenField).Value = Guid.Empty.ToString
        GetType(Project_Documents).GetMethod("CreateTemplateDirectory", lo_Flags).Invoke(lo_Page, New Object() {"All"})

        Dim ls_Ground As String = Document.DocumentPath(lo_Project, 0) & "Survey\Levels\Ground"
        Assert.True(IO.Directory.Exists(fp_Local(ls_Ground)))
        Assert.Equal("1", fp_Scalar("SELECT COUNT(*) FROM document WHERE file_unc_path = '" & ls_Ground & "' AND pref_document_template_id = '0000d303-0000-0000-0000-000000000000'"))
    End Sub

    ' An e-mail whose row can't be written (its id is on file already, as on a second save of the same e-mail) is not
    ' taken as saved: the save fails.
    <Fact>
    Public Sub RecordedEmailThatCannotBeWrittenFails()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Mail As New EmailBLL
        lo_Mail.Email_From_id = New Guid(CompanyDatabase.AdminID)
        lo_Mail.email_subject = "Access"
        lo_Mail.gf_save()

        Assert.Throws(Of SqlClient.SqlException)(Function() lo_Mail.gf_save())
    End Sub

    ' New document, Attach a file: Open sends the attached file from the folder's _Temp, and not a file beside _Temp.
    <Fact>
    Public Sub AttachedFileOpenStaysInTheTempFolder()
        Dim lo_Project As Guid = fp_Project("D-12", "Durham")
        Dim ls_Temp As String = Document.DocumentPath(lo_Project, 0) & "_Temp\"
        Document.gf_Create_Directory(ls_Temp)
        IO.File.WriteAllText(fp_Local(ls_Temp & "memo.txt"), "memo")
        IO.File.WriteAllText(fp_Local(Document.DocumentPath(lo_Project, 0) & "plan.txt"), "plan")
        Dim lo_Page As New NewContactDocument
        Dim lo_Text As New Web.UI.WebControls.TextBox
        GetType(NewContactDocument).GetProperty("txt_pathdesc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(lo_Page, lo_Text)
        CType(GetType(Web.UI.Control).GetProperty("ViewState", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(lo_Page), Web.UI.StateBag)("TempDoc") = ls_Temp

        lo_Text.Text = "memo.txt"
        Assert.True(fp_Downloads(lo_Page, "downLoadFile"))
        lo_Text.Text = "..\plan.txt"
        Assert.False(fp_Downloads(lo_Page, "downLoadFile"))
    End Sub

End Class
