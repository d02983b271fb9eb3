' The Contacts module's data work (Contact.vb, ContactAddressdetails, ContactCommunicationDetails,
' ContactMiscellaneousDetails and the sp_Contact* procedures) through SQLNative, on a new company
' file (CompanyDatabase) with the administrator's session open.
Public Class ContactTests
    Implements IClassFixture(Of CompanyDatabase)

    Private ReadOnly f_Db As CompanyDatabase

    Public Sub New(ByVal pDb As CompanyDatabase)
        f_Db = pDb
    End Sub

    ' A contact as ContactEdit's save creates it: the contact, address tab 1 and one phone.
    Private Function fp_AddContact(ByVal pFirst As String, ByVal pLast As String, ByVal pCity As String, ByVal pPhone As String) As ContactCommunicationDetails
        Dim lo_Contact As New Contact
        lo_Contact.contact_id = Guid.NewGuid()
        lo_Contact.contact_name = pFirst & " " & pLast
        lo_Contact.first_name = pFirst
        lo_Contact.last_name = pLast
        lo_Contact.clc_contact_name_display = pFirst & " " & pLast
        lo_Contact.ol_client_id = 1
        lo_Contact.clc_flag_active = 1
        lo_Contact.clc_flag_billing = "white"
        lo_Contact.create_date = Date.UtcNow
        lo_Contact.modify_date = Date.UtcNow
        lo_Contact.created_by_id = New Guid(CompanyDatabase.AdminID)
        lo_Contact.Create()

        Dim lo_Address As New ContactAddressdetails
        lo_Address.address_id = Guid.NewGuid()
        lo_Address.contact_id = lo_Contact.contact_id
        lo_Address.ol_client_id = 1
        lo_Address.tab_number = 1
        lo_Address.tab_name = "Work"
        lo_Address.first_name = pFirst
        lo_Address.last_name = pLast
        lo_Address.city = pCity
        lo_Address.create_date = Now
        lo_Address.modify_date = Now
        lo_Address.InsertAddressDetails()

        Dim lo_Phone As New ContactCommunicationDetails
        lo_Phone.communication_id = Guid.NewGuid()
        lo_Phone.communication_type_id = New Guid("00000001-0000-0000-0000-000000000000")
        lo_Phone.contact_id = lo_Contact.contact_id
        lo_Phone.address_id = lo_Address.address_id
        lo_Phone.ol_client_id = 1
        lo_Phone.sort_order = 1
        lo_Phone.system_type_id = 1
        lo_Phone.description = pPhone
        lo_Phone.InsertCommunicatDetails()
        Return lo_Phone
    End Function

    <Fact>
    Public Sub AddContact_WithAddressAndPhone_IsReadBack()
        f_Db.NewSession(CompanyDatabase.AdminID)

        Dim lo_Phone = fp_AddContact("Anna", "Berg", "Springfield", "(217) 555-0100")

        Assert.Equal("Anna Berg", New Contact(lo_Phone.contact_id).contact_name)
        Assert.Equal("Springfield", New ContactAddressdetails(lo_Phone.address_id).city)
        Assert.Equal("(217) 555-0100", New ContactCommunicationDetails(lo_Phone.communication_id).description)
    End Sub

    <Fact>
    Public Sub EditContact_TitleCityAndPhone_AreSaved()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Phone = fp_AddContact("Bob", "Stone", "Denver", "(303) 555-0142")

        Dim lo_Contact As New Contact(lo_Phone.contact_id)
        lo_Contact.job_title = "Principal"
        lo_Contact.Update()
        Dim lo_Address As New ContactAddressdetails(lo_Phone.address_id)
        lo_Address.city = "Boulder"
        lo_Address.UpdateAddressDetails()
        lo_Phone.description = "(303) 555-0199"
        lo_Phone.UpdateCommunicationDetails()

        Assert.Equal("Principal", New Contact(lo_Phone.contact_id).job_title)
        Assert.Equal("Bob Stone", New Contact(lo_Phone.contact_id).contact_name)
        Assert.Equal("Boulder", New ContactAddressdetails(lo_Phone.address_id).city)
        Assert.Equal("(303) 555-0199", New ContactCommunicationDetails(lo_Phone.communication_id).description)
    End Sub

    <Fact>
    Public Sub AddressTabFlags_BillingFlagOfTheTab_IsSet()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Phone = fp_AddContact("Cleo", "Marsh", "Austin", "")

        Dim lo_Address As New ContactAddressdetails
        lo_Address.Update_AddressBillingFlag(lo_Phone.contact_id, 1, 1)

        Assert.Equal(1, New ContactAddressdetails(lo_Phone.address_id).billing_flag)
    End Sub

    <Fact>
    Public Sub DeleteContact_WithALinkedDocument_IsRefusedWithTheMessage()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Phone = fp_AddContact("Dana", "Ruiz", "Reno", "")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO document_contact (document_contact_id, document_id, contact_id, ol_client_id) VALUES (NEWID(), NEWID(), '" & lo_Phone.contact_id.ToString & "', 1);")

        Assert.StartsWith("This Contact can not be deleted.", Contact.Delete(lo_Phone.contact_id))
        Assert.Equal("1", gf_ExecuteQueryScalar("SELECT COUNT(*) FROM contact WHERE contact_id = '" & lo_Phone.contact_id.ToString & "';", f_Db.Connection))

        gf_ExecuteQuery(f_Db.Connection, "DELETE FROM document_contact WHERE contact_id = '" & lo_Phone.contact_id.ToString & "';")
        Assert.Equal("", Contact.Delete(lo_Phone.contact_id))
        Assert.Equal("0", gf_ExecuteQueryScalar("SELECT COUNT(*) FROM contact WHERE contact_id = '" & lo_Phone.contact_id.ToString & "';", f_Db.Connection))
    End Sub

    <Fact>
    Public Sub DeleteContact_WhoseUserIsOnATask_IsRefusedWithTheMessage()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Phone = fp_AddContact("Gus", "Hale", "Provo", "")
        Dim ls_User As String = Guid.NewGuid().ToString
        Dim ls_Task As String = Guid.NewGuid().ToString
        gf_ExecuteQuery(f_Db.Connection, "UPDATE contact SET user_id = '" & ls_User & "' WHERE contact_id = '" & lo_Phone.contact_id.ToString & "';")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_task (project_task_id, ol_client_id) VALUES ('" & ls_Task & "', 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_task_user (project_task_user_id, ol_client_id, task_id, user_id) VALUES (NEWID(), 1, '" & ls_Task & "', '" & ls_User & "');")

        Assert.Contains("This Contact has contributed Tasks to the system.", Contact.Delete(lo_Phone.contact_id))
        Assert.Equal("1", gf_ExecuteQueryScalar("SELECT COUNT(*) FROM contact WHERE contact_id = '" & lo_Phone.contact_id.ToString & "';", f_Db.Connection))
    End Sub

    ' Add on the contact's Log tab (Contact_Log's bt_add): the note is saved on the contact with the date typed in.
    <Fact>
    Public Sub LogTab_AddNote_IsSavedWithTheEnteredDate()
        Dim lo_Session = f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Phone = fp_AddContact("Hana", "Ito", "Salem", "")
        lo_Session("ContactId") = lo_Phone.contact_id.ToString
        lo_Session("ClientDate") = Now
        lo_Session("SecContact") = Enumerable.Repeat("1", 40).ToArray()
        Dim lo_Page = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(Contact_Log)), Contact_Log)
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        For Each lo_Box In New Dictionary(Of String, String) From {{"date_notes", "11/20/2026"}, {"txt_description_notes", "Called about the site visit"}, {"txt_type_notes", ""}, _
                {"txt_Proj_Name_notes", ""}, {"txt_project_notes", ""}, {"datefrom_notesflter", ""}, {"dateTo_Notesfilter", ""}}
            GetType(Contact_Log).GetProperty(lo_Box.Key, lo_Flags).SetValue(lo_Page, New Web.UI.WebControls.TextBox With {.Text = lo_Box.Value})
        Next
        For Each ls_Name In {"Hidden_type_notes", "Hidden_Proj_Name_notes"}
            GetType(Contact_Log).GetProperty(ls_Name, lo_Flags).SetValue(lo_Page, New Web.UI.WebControls.HiddenField)
        Next
        For Each ls_Name In {"dd_byfilter_notes", "dd_projectfilter_notes", "dd_typefilter_notes"}
            GetType(Contact_Log).GetProperty(ls_Name, lo_Flags).SetValue(lo_Page, New Web.UI.WebControls.DropDownList)
        Next
        GetType(Contact_Log).GetField("_grid_notes", lo_Flags).SetValue(lo_Page, New Web.UI.WebControls.GridView With {.ID = "grid_notes"}) ' the list's row buttons are left out
        GetType(Contact_Log).GetMethod("bt_add_Click", lo_Flags).Invoke(lo_Page, New Object() {Nothing, EventArgs.Empty})

        Assert.Equal("2026-11-20|Called about the site visit", gf_ExecuteQueryScalar("SELECT CONVERT(VARCHAR(10), N.create_date, 120) + '|' + CAST(N.note_comment AS NVARCHAR(MAX)) FROM note N INNER JOIN note_contact NC ON N.note_id = NC.note_id WHERE NC.contact_id = '" & lo_Phone.contact_id.ToString & "';", f_Db.Connection))
    End Sub

    ' The contact's Projects tab (contact_projects.fp_getprojectdetails) lists a project the contact is assigned to
    ' whose own contact is someone else.
    <Fact>
    Public Sub ProjectsTab_ListsAnAssignedProjectOfAnotherContact()
        Dim lo_Session = f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Client = fp_AddContact("Ivo", "Lund", "Reno", ""), lo_Engineer = fp_AddContact("Jana", "Kral", "Reno", "")
        Dim ls_Project As String = Guid.NewGuid.ToString
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project (project_id, project_number, project_name, contact_id, ol_client_id) VALUES ('" & ls_Project & "', 'CP-1', 'Quay', '" & lo_Client.contact_id.ToString & "', 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_contact (project_contact_id, project_id, contact_id, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', '" & ls_Project & "', '" & lo_Engineer.contact_id.ToString & "', 1);")
        lo_Session("ContactId") = lo_Engineer.contact_id.ToString
        Dim lo_Page = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(contact_projects)), contact_projects)
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Grid As New Web.UI.WebControls.DataGrid
        For Each lo_Control In New Dictionary(Of String, Object) From {{"_gridproject", lo_Grid}, {"_DDcategory", New Web.UI.WebControls.DropDownList}, {"_DDproj_status", New Web.UI.WebControls.DropDownList}}
            GetType(contact_projects).GetField(lo_Control.Key, lo_Flags).SetValue(lo_Page, lo_Control.Value) ' the grid's row events are left out
        Next
        GetType(contact_projects).GetMethod("fp_getprojectdetails", lo_Flags).Invoke(lo_Page, Nothing)

        Assert.Equal({"CP-1"}, CType(lo_Grid.DataSource, DataTable).Rows.Cast(Of DataRow).Select(Function(r) r("project_number").ToString).ToArray())
    End Sub

    ' The contact's Documents tab, Remove with its file (contact_documents' "Both" post-back): a user without the Documents
    ' delete right keeps the document, one with it deletes it.
    <Fact>
    Public Sub DocumentsTab_Remove_WithoutTheDeleteRight_KeepsTheDocument()
        Dim lo_Session = f_Db.NewSession(CompanyDatabase.AdminID)
        Dim ls_Contact As String = fp_AddContact("Kai", "Roth", "Boise", "").contact_id.ToString, ls_Doc As String = Guid.NewGuid.ToString
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO document (document_id, title, created_by_id, ol_client_id) VALUES ('" & ls_Doc & "', 'Survey', '" & CompanyDatabase.AdminID & "', 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO document_contact (document_contact_id, document_id, contact_id, ol_client_id) VALUES (NEWID(), '" & ls_Doc & "', '" & ls_Contact & "', 1);")
        lo_Session("ContactId") = ls_Contact
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As contact_documents = CompanyDatabase.NewPage(Of contact_documents)() ' the grid's row events are left out
        CType(GetType(Web.UI.Control).GetProperty("ViewState", lo_Flags).GetValue(lo_Page), Web.UI.StateBag)("orderby") = "description ASC" ' as the page's load sets it

        For Each ls_Right In {"0", "1"}
            lo_Session("SecContact") = Enumerable.Repeat(ls_Right, 50).ToArray()
            CType(GetType(contact_documents).GetProperty("hdnDocumentId", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.HiddenField).Value = ls_Doc & "^"
            GetType(contact_documents).GetMethod("fp_DeleteDocumentFromGrid", lo_Flags).Invoke(lo_Page, {"Both"})
            Assert.Equal(If(ls_Right = "0", "1", "0"), gf_ExecuteQueryScalar("SELECT COUNT(*) FROM document WHERE document_id = '" & ls_Doc & "';", f_Db.Connection))
        Next
    End Sub

    ' The contact's Documents tab sorted by Title, then a page change (a post-back): the grid keeps the Title order.
    <Fact>
    Public Sub DocumentsTab_SortedByTitle_PageChangeKeepsTheOrder()
        Dim lo_Session = f_Db.NewSession(CompanyDatabase.AdminID)
        Dim ls_Contact As String = fp_AddContact("Lea", "Berg", "Boise", "").contact_id.ToString
        For li_Doc As Integer = 1 To 3
            Dim ls_Doc As String = Guid.NewGuid.ToString
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO document (document_id, title, description, created_by_id, ol_client_id) VALUES ('" & ls_Doc & "', 'T" & li_Doc & "', 'D" & (4 - li_Doc) & "', '" & CompanyDatabase.AdminID & "', 1);")
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO document_contact (document_contact_id, document_id, contact_id, ol_client_id) VALUES (NEWID(), '" & ls_Doc & "', '" & ls_Contact & "', 1);")
        Next
        lo_Session("ContactId") = ls_Contact
        lo_Session("SecContact") = Enumerable.Repeat("1", 50).ToArray()
        lo_Session("ID") = lo_Session.SessionID
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As contact_documents = CompanyDatabase.NewPage(Of contact_documents)() ' the grid's row events are left out
        GetType(Web.UI.Page).GetField("_context", lo_Flags).SetValue(lo_Page, Web.HttpContext.Current)
        GetType(Web.UI.Page).GetField("_request", lo_Flags).SetValue(lo_Page, Web.HttpContext.Current.Request)
        GetType(Web.UI.Page).GetField("isPostBack", lo_Flags).SetValue(lo_Page, True)
        CType(GetType(Web.UI.Control).GetProperty("ViewState", lo_Flags).GetValue(lo_Page), Web.UI.StateBag)("orderby") = "title ASC" ' as the Title header's sort left it

        GetType(contact_documents).GetMethod("Page_Load", lo_Flags).Invoke(lo_Page, {Nothing, EventArgs.Empty})
        GetType(contact_documents).GetMethod("gridDocument_PageIndexChanged", lo_Flags).Invoke(lo_Page, {Nothing, New Web.UI.WebControls.DataGridPageChangedEventArgs(Nothing, 0)})
        Dim lo_Grid = CType(GetType(contact_documents).GetProperty("gridDocument", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.DataGrid)
        Assert.Equal({"T1", "T2", "T3"}, CType(lo_Grid.DataSource, DataTable).Rows.Cast(Of DataRow).Select(Function(r) r("title").ToString).ToArray())
    End Sub

    ' The contact's Documents tab, project filter, for a contact linked to a document of a project of another client:
    ' it lists that project, and not a project whose documents are not the contact's.
    <Fact>
    Public Sub DocumentsTab_ProjectFilter_ListsOnlyTheProjectsOfTheContactsDocuments()
        Dim lo_Session = f_Db.NewSession(CompanyDatabase.AdminID)
        Dim ls_Contact As String = fp_AddContact("Max", "Frey", "Boise", "").contact_id.ToString
        For Each ls_Number In {"F-1", "F-2"}
            Dim ls_Doc As String = Guid.NewGuid.ToString, ls_Project As String = Guid.NewGuid.ToString
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project (project_id, project_number, project_name, contact_id, ol_client_id) VALUES ('" & ls_Project & "', '" & ls_Number & "', 'Farm', '" & Guid.NewGuid.ToString & "', 1);")
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO document (document_id, title, clc_file_type, clc_project_id, clc_project_number, clc_project_name, created_by_id, ol_client_id) VALUES ('" & ls_Doc & "', 'Plan', 'Drawing', '" & ls_Project & "', '" & ls_Number & "', 'Farm', '" & CompanyDatabase.AdminID & "', 1);")
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO document_project (document_project_id, document_id, project_id, ol_client_id) VALUES (NEWID(), '" & ls_Doc & "', '" & ls_Project & "', 1);")
            If ls_Number = "F-1" Then gf_ExecuteQuery(f_Db.Connection, "INSERT INTO document_contact (document_contact_id, document_id, contact_id, ol_client_id) VALUES (NEWID(), '" & ls_Doc & "', '" & ls_Contact & "', 1);")
        Next
        lo_Session("ContactId") = ls_Contact
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As contact_documents = CompanyDatabase.NewPage(Of contact_documents)()

        GetType(contact_documents).GetMethod("fp_populatefilterdropdowns", lo_Flags).Invoke(lo_Page, Nothing)
        Dim lo_List = CType(GetType(contact_documents).GetProperty("DDproj", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.DropDownList)
        Assert.Equal({"", "F-1: Farm"}, lo_List.Items.Cast(Of Web.UI.WebControls.ListItem).Select(Function(i) i.Text).ToArray())
    End Sub

    ' Saving an address tab that another user has deleted meanwhile: its load fails, rather than giving an empty address.
    <Fact>
    Public Sub AddressEdit_OfADeletedTab_FailsToLoad()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Phone = fp_AddContact("Ida", "Voss", "Reno", "")
        gf_ExecuteQuery(f_Db.Connection, "DELETE FROM address WHERE address_id = '" & lo_Phone.address_id.ToString & "';")

        Assert.Throws(Of ApplicationException)(Function() New ContactAddressdetails(lo_Phone.address_id))
    End Sub

    <Fact>
    Public Sub ContactCheckBox_InsertThenUpdate_KeepsTheSelection()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Phone = fp_AddContact("Eli", "Park", "Tulsa", "")
        Dim lo_Contact As New Contact
        lo_Contact.contact_check_box_id = Guid.NewGuid()
        lo_Contact.contact_id = lo_Phone.contact_id
        lo_Contact.vl_values_id = Guid.NewGuid()
        lo_Contact.ol_client_id = 1
        lo_Contact.is_visible = 1
        lo_Contact.sort_order = 1
        lo_Contact.InsertCheckBoxDtails()

        lo_Contact.is_selected = 1
        lo_Contact.UpdateCheckBoxDtails()

        Assert.Equal("1", gf_ExecuteQueryScalar("SELECT is_selected FROM contact_checkbox WHERE contact_check_box_id = '" & lo_Contact.contact_check_box_id.ToString & "';", f_Db.Connection))
    End Sub

    <Fact>
    Public Sub MiscellaneousField_AddChangeDelete()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Phone = fp_AddContact("Fay", "Lund", "Omaha", "")
        Dim lo_Misc As New ContactMiscellaneousDetails
        lo_Misc.contacts_misc_id = Guid.NewGuid()
        lo_Misc.contact_id = lo_Phone.contact_id
        lo_Misc.ol_client_id = 1
        lo_Misc.field_name = "Parking"
        lo_Misc.field_value = "Lot B"
        lo_Misc.InsertMiscellaneousDetails()

        Dim lo_Loaded As New ContactMiscellaneousDetails(lo_Misc.contacts_misc_id)
        lo_Loaded.field_value = "Lot C"
        lo_Loaded.UpdateMiscellaneousDetails()
        Assert.Equal("Lot C", New ContactMiscellaneousDetails(lo_Misc.contacts_misc_id).field_value)

        lo_Loaded.DeleteMiscellaneousDetails(lo_Misc.contacts_misc_id)
        Assert.Equal("0", gf_ExecuteQueryScalar("SELECT COUNT(*) FROM contact_misc WHERE contact_id = '" & lo_Phone.contact_id.ToString & "';", f_Db.Connection))
    End Sub

    ' Contact > Misc tab: the tab opens with the contact's terms, their id included, so a Save that changes only the
    ' keywords keeps them.
    <Fact>
    Public Sub MiscTabSave_OfOtherFields_KeepsTheTerms()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim lo_Contact As Guid = fp_AddContact("Gus", "Moor", "Tulsa", "").contact_id
        gf_ExecuteQuery(f_Db.Connection, "UPDATE contact SET terms = '00000602-0000-0000-0000-000000000000' WHERE contact_id = '" & lo_Contact.ToString & "';")
        Web.HttpContext.Current.Session("ContactId") = lo_Contact.ToString
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As Contact_Miscellaneous = CompanyDatabase.NewPage(Of Contact_Miscellaneous)()
        GetType(Contact_Miscellaneous).GetMethod("fp_GetContactMiscellaneousInfo", lo_Flags).Invoke(lo_Page, Nothing)
        Assert.Equal("30", CType(GetType(Contact_Miscellaneous).GetProperty("txt_Terms", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.TextBox).Text)

        CType(GetType(Contact_Miscellaneous).GetProperty("txt_Keywords", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.TextBox).Text = "harbour"
        GetType(Contact_Miscellaneous).GetMethod("fp_SaveMiscellaneousDetails", lo_Flags).Invoke(lo_Page, Nothing)
        Assert.Equal("00000602-0000-0000-0000-000000000000", gf_ExecuteQueryScalar("SELECT terms FROM contact WHERE contact_id = '" & lo_Contact.ToString & "';", f_Db.Connection).ToString)
    End Sub

End Class
