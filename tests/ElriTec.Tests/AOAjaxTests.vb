' The AJAX handler AOAjax.ashx (?CustomCall=) behind the licence gate: each test opens the Admin
' user's session with the login's session routine (gp_OpenUserSession) on a new company file and
' calls the handler in-process, as the pages' scripts and the desktop sync utility call it.
Public Class AOAjaxTests
    Implements IClassFixture(Of CompanyDatabase)

    Private Const fc_Project As String = "0000c100-0000-0000-0000-000000000001"
    Private Const fc_Phase As String = "0000c200-0000-0000-0000-000000000001"
    Private ReadOnly f_Db As CompanyDatabase

    Public Sub New(ByVal pDb As CompanyDatabase)
        f_Db = pDb
        f_Db.NewSession(CompanyDatabase.AdminID)
        If fp_Scalar("SELECT COUNT(*) FROM project WHERE project_id = '" & fc_Project & "';") = "0" Then
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project (project_id, project_number, project_name, status, ol_client_id) VALUES ('" & fc_Project & "', 'T-100', 'Harbor Library', 'Active', 1);")
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_phase (project_phase_id, project_id, phase_name, flag_active, node_has_children, sort_order, ol_client_id) VALUES " & _
                            "('" & fc_Phase & "', '" & fc_Project & "', 'Schematic Design', 1, 0, 1, 1), ('0000c200-0000-0000-0000-000000000002', '" & fc_Project & "', 'Construction Docs', 1, 0, 2, 1);")
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_job_code (project_job_code_id, project_id, job_code_name, flag_active, bill_rate, ol_client_id) VALUES ('0000c300-0000-0000-0000-000000000001', '" & fc_Project & "', 'Design', 1, 140, 1);")
        End If
    End Sub

    ' A request from a browser on a PC (the e-mail calls read the user agent), or an upload from the
    ' sync utility: a POST with a file body and the header naming it.
    Private Class lc_BrowserRequest
        Inherits Web.Hosting.SimpleWorkerRequest
        Public Header() As String, Body() As Byte
        Public Sub New(ByVal pQuery As String, ByVal pOut As IO.TextWriter)
            MyBase.New("Main/AOAjax.ashx", pQuery, pOut)
        End Sub
        Public Overrides Function GetKnownRequestHeader(ByVal pIndex As Integer) As String
            If pIndex = HeaderUserAgent Then Return "Mozilla/5.0 (Windows NT 10.0)"
            If pIndex = HeaderContentLength AndAlso Body IsNot Nothing Then Return CStr(Body.Length)
            Return MyBase.GetKnownRequestHeader(pIndex)
        End Function
        Public Overrides Function GetUnknownRequestHeaders() As String()()
            Return If(Header Is Nothing, MyBase.GetUnknownRequestHeaders(), New String()() {Header})
        End Function
        Public Overrides Function GetHttpVerbName() As String
            Return If(Body Is Nothing, "GET", "POST")
        End Function
        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return Body
        End Function
        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return Body IsNot Nothing
        End Function
    End Class

    ' One AOAjax.ashx request in the current session; gives what the handler wrote.
    Private Function fp_Ajax(ByVal pQuery As String, Optional ByVal pFromBrowser As Boolean = False, Optional ByVal pHeader() As String = Nothing, Optional ByVal pBody() As Byte = Nothing) As String
        Dim lo_Out As New IO.StringWriter()
        Dim lo_Context As Web.HttpContext = If(pFromBrowser, New Web.HttpContext(New lc_BrowserRequest(pQuery, lo_Out) With {.Header = pHeader, .Body = pBody}), _
            New Web.HttpContext(New Web.HttpRequest("AOAjax.ashx", "http://127.0.0.1/Main/AOAjax.ashx", pQuery), New Web.HttpResponse(lo_Out)))
        Dim lo_Previous = Web.HttpContext.Current
        Web.SessionState.SessionStateUtility.AddHttpSessionStateToContext(lo_Context, Web.SessionState.SessionStateUtility.GetHttpSessionStateFromContext(lo_Previous))
        Web.HttpContext.Current = lo_Context
        Try
            Call New AOAjax().ProcessRequest(lo_Context)
            If pFromBrowser Then lo_Context.Response.Flush()
        Finally
            Web.HttpContext.Current = lo_Previous
        End Try
        Return lo_Out.ToString()
    End Function

    Private Function fp_Scalar(ByVal pSQL As String) As String
        Return gf_ExecuteQueryScalar(pSQL, f_Db.Connection)
    End Function

    ' A MER text as the Mac sync utility sends it back: a header row, then rows of "|<|"-separated fields.
    Private Shared Function fp_Mer(ByVal pFieldCount As Integer, ParamArray pRows As Dictionary(Of Integer, String)()) As String
        Dim lo_Rows As New List(Of String) From {String.Join("|<|", Enumerable.Repeat("h", pFieldCount))}
        For Each lo_Row In pRows
            lo_Rows.Add(String.Join("|<|", Enumerable.Range(0, pFieldCount).Select(Function(i) If(lo_Row.ContainsKey(i), lo_Row(i), ""))))
        Next
        Return Web.HttpUtility.UrlEncode(String.Join("|^|", lo_Rows))
    End Function

    Private Shared Function fp_Contact(ByVal pSyncID As String, ByVal pFirst As String, ByVal pLast As String, ByVal pCity As String, ByVal pEmail As String) As Dictionary(Of Integer, String)
        Return New Dictionary(Of Integer, String) From {{0, "0"}, {1, pSyncID}, {9, pLast & " Ltd"}, {10, pLast & ", " & pFirst}, {12, pFirst}, {13, pLast}, {17, pCity}, {25, "555-0100"}, {28, pEmail}}
    End Function

    Private Shared Function fp_Items(ByVal pMer As String) As Integer
        Return pMer.Split(New String() {"|^|"}, StringSplitOptions.None).Length - 1
    End Function

    <Fact>
    Public Sub UpdateSessions_KeepsTheCalendarViewAndDate()
        fp_Ajax("CustomCall=UpdateSessions&pView=agendaWeek&pDate=03/16/2026")
        Assert.Equal("agendaWeek", Web.HttpContext.Current.Session("HiddenLastView"))
        Assert.Equal("Session refreshed successfully", fp_Ajax("CustomCall=KeepSessionAlive"))
    End Sub

    <Fact>
    Public Sub SetSessionsFromAJAX_SetsTheCalendarViewButNotTheUser()
        fp_Ajax("CustomCall=SetSessionsFromAJAX&Sessions=HiddenLastView=month^gs_user_id=00000002-0000-0000-0000-000000000000")
        Assert.Equal("month", Web.HttpContext.Current.Session("HiddenLastView"))
        Assert.Equal(CompanyDatabase.AdminID, Web.HttpContext.Current.Session("gs_user_id"))
    End Sub

    <Fact>
    Public Sub TypeAhead_ListsTheProjectsPhasesInOrder()
        Dim ls_Json As String = fp_Ajax("CustomCall=typeAhead&tableName=Project_Phase_ajax&ID=" & fc_Project)
        Assert.StartsWith("{""Key"":""project_Phase""", ls_Json)
        Assert.True(ls_Json.IndexOf("Schematic Design") < ls_Json.IndexOf("Construction Docs"))
    End Sub

    ' The slips' job-code picker (Time, Expense, TEDetail, TEFilter, calendar slips) hands the phase as ID:
    ' the phase's own job codes come back, each as "<id> |. <flag_cap>".
    <Fact>
    Public Sub TypeAhead_ListsThePhasesJobCodes()
        If fp_Scalar("SELECT COUNT(*) FROM project_phase_job_code WHERE project_phase_id = '" & fc_Phase & "';") = "0" Then
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_job_code (project_job_code_id, project_id, job_code_name, flag_active, flag_cap, ol_client_id) VALUES ('0000c300-0000-0000-0000-000000000002', '" & fc_Project & "', 'Drafting', 1, 0, 1);")
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_phase_job_code (project_phase_job_code_id, project_job_code_id, project_phase_id, ol_client_id) VALUES " & _
                            "('0000c400-0000-0000-0000-000000000001', '0000c300-0000-0000-0000-000000000002', '" & fc_Phase & "', 1), ('0000c400-0000-0000-0000-000000000002', '0000c300-0000-0000-0000-000000000001', '0000c200-0000-0000-0000-000000000002', 1);")
        End If
        Dim ls_Json As String = fp_Ajax("CustomCall=typeAhead&tableName=ProjectJob_Code_ajax&ID=" & fc_Phase).ToLower
        Assert.Contains("""text"":""drafting"",""value"":""0000c300-0000-0000-0000-000000000002 |. 0""", ls_Json)
        Assert.DoesNotContain("design", ls_Json)
    End Sub

    ' The slips' task picker (Time, TEDetail) hands the phase as ID: its task types with open tasks come back, and a type
    ' handed back as Parent_ID gives its open tasks; the other phase has none.
    <Fact>
    Public Sub TypeAhead_ListsThePhasesTasksUnderTheirType()
        If fp_Scalar("SELECT COUNT(*) FROM project_task_type WHERE project_task_type_id = '0000c500-0000-0000-0000-000000000001';") = "0" Then
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_task_type (project_task_type_id, description, project_phase_id, ol_client_id) VALUES ('0000c500-0000-0000-0000-000000000001', 'Permits', '" & fc_Phase & "', 1);")
            gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_task (project_task_id, task, status, phase_id, project_id, project_task_type_id, sort_order, ol_client_id) VALUES " & _
                            "('0000c600-0000-0000-0000-000000000001', 'File zoning form', 'Pending', '" & fc_Phase & "', '" & fc_Project & "', '0000c500-0000-0000-0000-000000000001', 1, 1), " & _
                            "('0000c600-0000-0000-0000-000000000002', 'Site survey', 'Completed', '" & fc_Phase & "', '" & fc_Project & "', '0000c500-0000-0000-0000-000000000001', 2, 1);")
        End If

        Assert.Contains("""text"":""permits"",""value"":""0000c500-0000-0000-0000-000000000001""", fp_Ajax("CustomCall=typeAhead&tableName=ProjectJob_Task&ID=" & fc_Phase).ToLower)
        Dim ls_Tasks As String = fp_Ajax("CustomCall=typeAhead&tableName=ProjectJob_Task&ID=" & fc_Phase & "&Parent_ID=0000c500-0000-0000-0000-000000000001").ToLower
        Assert.Contains("""text"":""file zoning form"",""value"":""0000c600-0000-0000-0000-000000000001""", ls_Tasks)
        Assert.DoesNotContain("site survey", ls_Tasks)
        Assert.DoesNotContain("""text""", fp_Ajax("CustomCall=typeAhead&tableName=ProjectJob_Task&ID=0000c200-0000-0000-0000-000000000002"))
    End Sub

    <Fact>
    Public Sub TypeAhead_SessionList_GivesTheRowsStartingWithTheTextAsNameAndId()
        ' A page's type-ahead box (GetItems) lists the rows of its session table that start with the
        ' text typed, each "name |. id": ProjectLogs' note types, whose id the page saves as the note's type.
        Web.HttpContext.Current.Session("Note_Description_ajax") = gf_GetDataTable2(f_Db.Connection, _
            "SELECT distinct description + ' |. ' +  CAST(vl_values_id AS VARCHAR(100))  as ID From value_lists_values where vl_id='7';")
        Dim ls_Json As String = fp_Ajax("SnName=Note_Description_ajax&ids=Mee&matchbyname=false")
        Assert.Equal("[{""ID"":""Meeting |. 00000703-0000-0000-0000-000000000000""}]", ls_Json)
        Assert.Equal("[]", fp_Ajax("SnName=Note_Description_ajax&ids=eet&matchbyname=false"))
    End Sub

    <Fact>
    Public Sub RateLookup_JobCodeGivesItsBillRate()
        Assert.Contains("""billRate"":""140""", fp_Ajax("CustomCall=true&RateType=JOBCODE&userID=" & CompanyDatabase.AdminID & "&job_code_id=0000c300-0000-0000-0000-000000000001"))
    End Sub

    <Fact>
    Public Sub InvoiceNumber_IsHandedOutOnceAndOnlyTheLastOneGoesBack()
        Dim ls_First As String = fp_Ajax("CustomCall=getInvNo").Trim(""""c)
        Dim ls_Second As String = fp_Ajax("CustomCall=getInvNo").Trim(""""c)
        Assert.Equal(CInt(ls_First) + 1, CInt(ls_Second))

        ' Only the number just below the stored one can be given back.
        fp_Ajax("CustomCall=DecrementInvNum&invNum=" & ls_First)
        Assert.Equal(CStr(CInt(ls_Second) + 1), fp_Scalar("SELECT invoice_number FROM invoice_defaults;"))
        fp_Ajax("CustomCall=DecrementInvNum&invNum=" & ls_Second)
        Assert.Equal(ls_Second, fp_Scalar("SELECT invoice_number FROM invoice_defaults;"))
    End Sub

    <Fact>
    Public Sub ValidateNewProjectNumber_TellsANumberInUse()
        Assert.Equal("True", fp_Ajax("CustomCall=ValidateNewProjectNumber&ProjectNumber=T-100"))
        Assert.Equal("False", fp_Ajax("CustomCall=ValidateNewProjectNumber&ProjectNumber=T-999"))
    End Sub

    <Fact>
    Public Sub TaskTypes_AddRenameAndDeleteUnlessTimeIsBookedOnIt()
        Dim ls_Free As String = fp_Ajax("CustomCall=addTaskType&phase_id=" & fc_Phase).Trim(""""c)
        Dim ls_Used As String = fp_Ajax("CustomCall=addTaskType&phase_id=" & fc_Phase).Trim(""""c)
        fp_Ajax("CustomCall=updateTaskType&task_type_id=" & ls_Used & "&desc=Site%20visits")
        Assert.Equal("Site visits", fp_Scalar("SELECT description FROM project_task_type WHERE project_task_type_id = '" & ls_Used & "';"))
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project_task (project_task_id, project_id, phase_id, project_task_type_id, task, ol_client_id) VALUES ('0000c400-0000-0000-0000-000000000001', '" & fc_Project & "', '" & fc_Phase & "', '" & ls_Used & "', 'Walk-through', 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO time_expense (time_expense_id, project_id, task_id, hours, ol_client_id) VALUES ('0000c500-0000-0000-0000-000000000001', '" & fc_Project & "', '0000c400-0000-0000-0000-000000000001', 2, 1);")

        Assert.Equal("true", fp_Ajax("CustomCall=delTaskType&task_type_id=" & ls_Free))
        Assert.Equal("false", fp_Ajax("CustomCall=delTaskType&task_type_id=" & ls_Used))
        Assert.Equal("1", fp_Scalar("SELECT COUNT(*) FROM project_task_type WHERE project_task_type_id IN ('" & ls_Free & "', '" & ls_Used & "');"))
    End Sub

    <Fact>
    Public Sub ChangePassword_NeedsTheOldPassword()
        Assert.Equal("false", fp_Ajax("CustomCall=changepassword&oldPwd=wrong&newPwd=Secret1&userName="))
        Assert.Equal("true", fp_Ajax("CustomCall=changepassword&oldPwd=Admin&newPwd=Secret1&userName=Admin"))
        Assert.Equal("Secret1", fp_Scalar("SELECT user_password FROM user_table WHERE user_id = '" & CompanyDatabase.AdminID & "';"))
        fp_Ajax("CustomCall=changepassword&oldPwd=Secret1&newPwd=Admin&userName=Admin")
    End Sub

    <Fact>
    Public Sub EmailCreation_SavesTheEmailForTheContact()
        Dim ls_Id As String = fp_Ajax("CustomCall=EmailCreation&contactid=&Projectid=&MailType=NEW&oldMailID=&mailTo=ann@example.com", True).Trim(""""c)
        Assert.Equal("ann@example.com", fp_Scalar("SELECT email_to FROM email WHERE email_id = '" & ls_Id & "';"))
    End Sub

    <Fact>
    Public Sub EmailAttachment_UploadIsStoredWithTheContactsDocuments()
        Dim ls_Root As String = IO.Path.Combine(IO.Path.GetTempPath(), f_Db.Name)
        gf_ExecuteQuery(f_Db.Connection, "UPDATE preferences SET doc_link_path_win = '" & ls_Root & "';")
        fp_Ajax("CustomCall=FinalizeAOSync&Type=Contacts&SyncApp=Apple&MERFileString=" & fp_Mer(35, fp_Contact("MAC-20", "Dora", "Dune", "Salem", "dora@example.com")))
        ' An e-mail from the contact, with one attachment, comes from the Mac; its file follows.
        fp_Ajax("CustomCall=FinalizeAOSync&Type=Emails&SyncApp=Apple&MERFileString=" & fp_Mer(19, New Dictionary(Of Integer, String) From _
                {{0, "0"}, {1, "MAC-M-20"}, {2, "03/19/2026"}, {3, "09:00:00 AM"}, {6, "plan.pdf"}, {7, "enc-1"}, {11, "Plan attached"}, {14, "dora@example.com"}, {15, "03/19/2026 9:00:00 AM"}, {16, "Site plan"}, {17, "office@example.com"}}), True)
        Dim ls_Email As String = fp_Scalar("SELECT email_id FROM user_sync_email WHERE sync_id_apple = 'MAC-M-20';")
        Dim ls_Contact As String = fp_Scalar("SELECT contact_id FROM user_sync_contact WHERE sync_id_apple = 'MAC-20';")

        fp_Ajax("CustomCall=HandleUploadedEamilAttachment", True, New String() {"Email_ID", "EmailID_" & ls_Email & "^plan.pdf"}, Text.Encoding.ASCII.GetBytes("PDF-1"))

        Dim ls_File As String = IO.Path.Combine(ls_Root, "Storage", "Contact Docs", "C" & ls_Contact, "EmailAttachments", "EmailID_" & ls_Email, "plan.pdf")
        Assert.Equal("PDF-1", IO.File.ReadAllText(ls_File))
        IO.Directory.Delete(ls_Root, True)
    End Sub

    ' An e-mail written in the program has no sync row: a Mac's e-mail sync run leaves it and its document in place.
    <Fact>
    Public Sub EmailSync_KeepsTheEmailsWrittenInTheProgram()
        Dim ls_Id As String = fp_Ajax("CustomCall=EmailCreation&contactid=&Projectid=&MailType=NEW&oldMailID=&mailTo=bob@example.com", True).Trim(""""c)
        fp_Ajax("CustomCall=FinalizeAOSync&Type=Emails&SyncApp=Apple&MERFileString=" & fp_Mer(19, New Dictionary(Of Integer, String) From _
                {{0, "0"}, {1, "MAC-M-21"}, {2, "03/20/2026"}, {3, "10:00:00 AM"}, {11, "Agenda"}, {14, "office@example.com"}, {15, "03/20/2026 10:00:00 AM"}, {16, "Weekly agenda"}, {17, "bob@example.com"}}), True)

        Assert.NotEqual("", fp_Scalar("SELECT email_id FROM user_sync_email WHERE sync_id_apple = 'MAC-M-21';"))
        Assert.Equal("1", fp_Scalar("SELECT COUNT(*) FROM email E INNER JOIN document D ON D.document_id = E.document_id WHERE E.email_id = '" & ls_Id & "';"))
    End Sub

    ' A Mac's e-mail sync run with an item it can't use, then an e-mail: a delete of an e-mail the company file doesn't
    ' hold, or an e-mail filed in the Project eMails folder itself, under no "<number>: <name>" folder. The e-mail after it is saved.
    <Fact>
    Public Sub EmailSync_AnItemItCannotUseIsSkippedAndTheNextIsSaved()
        Dim lo_Next = Function(ps_SyncID As String) New Dictionary(Of Integer, String) From _
                {{0, "0"}, {1, ps_SyncID}, {2, "03/21/2026"}, {3, "11:00:00 AM"}, {11, "Minutes"}, {14, "office@example.com"}, {15, "03/21/2026 11:00:00 AM"}, {16, "Minutes"}, {17, "cal@example.com"}}
        fp_Ajax("CustomCall=FinalizeAOSync&Type=Emails&SyncApp=Apple&MERFileString=" & fp_Mer(19, New Dictionary(Of Integer, String) From {{0, Guid.NewGuid.ToString}, {1, "4711"}}, lo_Next("MAC-M-22")), True)
        Assert.NotEqual("", fp_Scalar("SELECT email_id FROM user_sync_email WHERE sync_id_apple = 'MAC-M-22';"))

        fp_Ajax("CustomCall=FinalizeAOSync&Type=Emails&SyncApp=Apple&MERFileString=" & fp_Mer(19, New Dictionary(Of Integer, String) From _
                {{0, "0"}, {1, "MAC-M-23"}, {2, "03/21/2026"}, {4, "ElriTec\Project eMails"}, {16, "Loose"}}, lo_Next("MAC-M-24")), True)
        Assert.NotEqual("", fp_Scalar("SELECT email_id FROM user_sync_email WHERE sync_id_apple = 'MAC-M-24';"))
    End Sub

    ' A Mac contact with a first name only, under the company's "{lastname}, {firstname}" format: the
    ' comma left in front goes with its space. The contact leaves the sync list after, as the other sync tests count it.
    <Fact>
    Public Sub ContactSync_FirstNameOnly_DisplayNameHasNoLeadingCommaOrSpace()
        gf_ExecuteQuery(f_Db.Connection, "UPDATE preferences_locale SET contact_name_display_format = '{lastname}, {firstname}';")
        Try
            fp_Ajax("CustomCall=FinalizeAOSync&Type=Contacts&SyncApp=Apple&MERFileString=" & fp_Mer(35, New Dictionary(Of Integer, String) From {{0, "0"}, {1, "MAC-30"}, {10, "Cher"}, {12, "Cher"}, {17, "Salem"}, {28, "cher@example.com"}}))
            Assert.Equal("Cher", fp_Scalar("SELECT C.clc_contact_name_display FROM contact C INNER JOIN user_sync_contact U ON U.contact_id = C.contact_id WHERE U.sync_id_apple = 'MAC-30';"))
        Finally
            gf_ExecuteQuery(f_Db.Connection, "UPDATE preferences_locale SET contact_name_display_format = '{firstname} {lastname}';")
            gf_ExecuteQuery(f_Db.Connection, "DELETE FROM user_sync_contact WHERE sync_id_apple = 'MAC-30';")
        End Try
    End Sub

    <Fact>
    Public Sub ContactSync_MacContactsAreCreatedThenOnlyChangesAreFound()
        gf_ExecuteQuery(f_Db.Connection, "UPDATE user_sync_options SET use_sync_flag = 1, sync_contacts_flag = 1 WHERE user_id = '" & CompanyDatabase.AdminID & "';")
        fp_Ajax("CustomCall=FinalizeAOSync&Type=Contacts&SyncApp=Apple&MERFileString=" & _
                fp_Mer(35, fp_Contact("MAC-1", "Alan", "Stone", "Boston", "alan@example.com"), fp_Contact("MAC-2", "Beth", "Birch", "Albany", "beth@example.com")))

        ' Each new contact gets address tab 1 under the first address label, and its e-mail.
        Assert.Equal("2", fp_Scalar("SELECT COUNT(*) FROM address A INNER JOIN user_sync_contact U ON U.contact_id = A.contact_id WHERE A.tab_name = 'Work';"))
        Dim ls_Mer As String = fp_Ajax("CustomCall=FindItemsToSync&Type=Contacts&SyncApp=Apple&AttachmentsPath=&LastSyncDate=&TimeDiffInSeconds=0")
        Assert.Equal(2, fp_Items(ls_Mer))
        Assert.Contains("""beth@example.com""", ls_Mer)

        Assert.Equal("True", fp_Ajax("CustomCall=UpdateLastSyncDate&Type=Contacts"))
        Threading.Thread.Sleep(1100)
        Assert.Equal(0, fp_Items(fp_Ajax("CustomCall=FindItemsToSync&Type=Contacts&SyncApp=Apple&AttachmentsPath=&LastSyncDate=" & Date.Today.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) & "&TimeDiffInSeconds=0")))

        ' The Mac sends a contact back with three e-mails: the third is kept as an e-mail too.
        fp_Ajax("CustomCall=FinalizeAOSync&Type=Contacts&SyncApp=Apple&MERFileString=" & fp_Mer(35, New Dictionary(Of Integer, String) From {{0, "0"}, {1, "MAC-1"}, {28, "alan@example.com"}, {29, "alan2@example.com"}, {30, "alan3@example.com"}}))
        Assert.Equal("4", fp_Scalar("SELECT system_type_id FROM communications WHERE description = 'alan3@example.com';"))
    End Sub

    <Fact>
    Public Sub EventSync_MacEventsAreCreatedWithTheirHours()
        fp_Ajax("CustomCall=FinalizeAOSync&Type=Events&SyncApp=Apple&MERFileString=" & fp_Mer(16, _
                New Dictionary(Of Integer, String) From {{0, "0"}, {1, "MAC-E-1"}, {9, "Site visit"}, {10, "03/16/2026 9:00:00 AM"}, {11, "03/16/2026 11:00:00 AM"}, {13, "Walk the site"}, {14, "0"}}))

        Assert.Equal("2", fp_Scalar("SELECT E.duration FROM event E INNER JOIN user_sync_event U ON U.event_id = E.event_id WHERE U.sync_id_apple = 'MAC-E-1';"))
        Assert.Contains("""Site visit"",""03/16/2026 9:00:00 AM""", fp_Ajax("CustomCall=FindItemsToSync&Type=Events&SyncApp=Apple&AttachmentsPath=&LastSyncDate=&TimeDiffInSeconds=0"))
    End Sub

    <Fact>
    Public Sub DeletedItems_ADeletedContactIsReportedOnceForTheMac()
        fp_Ajax("CustomCall=FinalizeAOSync&Type=Contacts&SyncApp=Apple&MERFileString=" & fp_Mer(35, fp_Contact("MAC-9", "Cleo", "Gone", "Dover", "")))
        Contact.Delete(New Guid(fp_Scalar("SELECT contact_id FROM user_sync_contact WHERE sync_id_apple = 'MAC-9';")))
        Dim ls_Query As String = "CustomCall=writeDeletedItems&Type=Contacts&ContactSyncID=sync_id_apple&EventSyncID=sync_id_apple&EmailSyncID=sync_id_apple&ContextSyncApp=Apple"

        Assert.Contains("""MAC-9"",""Contact""", fp_Ajax(ls_Query))
        fp_Ajax("CustomCall=DeleteDeletedItems&Type=Contacts&ContextSyncApp=Apple")
        Assert.Equal(0, fp_Items(fp_Ajax(ls_Query)))
    End Sub

    ' A MER text read back gives its header once, then each record.
    <Fact>
    Public Sub ReadMERFile_GivesTheHeaderOnceThenTheRecords()
        Dim lo_Read = GetType(AOAjax).GetMethod("fp_ReadMERFile", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim lo_Rows = CType(lo_Read.Invoke(New AOAjax(), {"ID,Subject|^|""7"",""Site visit"""}), Collections.ArrayList)
        Assert.Equal(New Object() {"ID,Subject", """7"",""Site visit"""}, lo_Rows.ToArray())
    End Sub

    ' An event that the Mac sync sends with an attachment gets the attachment as its document, under the file name sent.
    <Fact>
    Public Sub EventSync_AttachmentIsKeptAsTheEventsDocument()
        Dim ls_Row As String = String.Join("|<|", {"0", "MAC-E-7", "", "", "", "", "plan.pdf", "plan.pdf", "", "Site visit", "03/16/2026 9:00:00 AM", "03/16/2026 11:00:00 AM", "", "", "0", ""})
        fp_Ajax("CustomCall=FinalizeAOSync&Type=Events&SyncApp=Apple&MERFileString=" & Web.HttpUtility.UrlEncode("h|^|" & ls_Row))
        Assert.Equal("plan.pdf", fp_Scalar("SELECT D.file_name FROM document D INNER JOIN event_document ED ON ED.document_id = D.document_id " & _
            "INNER JOIN user_sync_event U ON U.event_id = ED.event_id WHERE U.sync_id_apple = 'MAC-E-7';"))

        ' Two events in one sync: only the first names project T-100, so only its attachment goes with the project.
        fp_Ajax("CustomCall=FinalizeAOSync&Type=Events&SyncApp=Apple&MERFileString=" & fp_Mer(16, _
                New Dictionary(Of Integer, String) From {{0, "0"}, {1, "MAC-E-8"}, {6, "survey.pdf"}, {7, "survey.pdf"}, {9, "[T-100]:Survey"}, {10, "03/17/2026 9:00:00 AM"}, {11, "03/17/2026 10:00:00 AM"}, {14, "0"}}, _
                New Dictionary(Of Integer, String) From {{0, "0"}, {1, "MAC-E-9"}, {6, "menu.pdf"}, {7, "menu.pdf"}, {9, "Lunch"}, {10, "03/17/2026 12:00:00 PM"}, {11, "03/17/2026 1:00:00 PM"}, {14, "0"}}))
        Assert.Equal("1", fp_Scalar("SELECT COUNT(*) FROM document_project DP INNER JOIN event_document ED ON ED.document_id = DP.document_id " & _
            "INNER JOIN user_sync_event U ON U.event_id = ED.event_id WHERE U.sync_id_apple IN ('MAC-E-8', 'MAC-E-9');"))
    End Sub

End Class
