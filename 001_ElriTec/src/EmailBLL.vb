' Holds one e-mail's fields and saves it as a document record, with links to contacts, a project
' and attachments. gf_save drives the whole flow: it resolves addresses, appends the sender's
' signature, clears the Outlook landing folder, and builds either a reply or forward body and
' subject, or a project-tagged subject. It then creates the Document through CreateDocument, links
' contacts and the project, inserts or updates the email row according to state, and saves
' attachments. Helpers share instance fields rather than parameters: gf_GetUserEmailAddress sets
' FromContactID, lf_AddSignature turns a missing Email_From_id into Guid.Empty, and modified_by_id
' must be copied before CreateDocument reads it. Most helpers catch their own exceptions, so a
' failure inside them does not stop the save.
Imports System.Data.SqlClient
Imports System.Web

Public Class EmailBLL

    Public Property email_id() As Guid
    Public Property category() As String
    Public Property created_by_id() As Guid?
    Public Property create_date() As DateTime?
    Public Property document_id() As Guid?
    Public Property email_bcc() As String
    Public Property email_cc() As String
    Public Property email_date() As DateTime?
    Public Property email_format_type() As String
    Public Property email_from() As String
    ''' <summary>
    ''' The setter stores the raw text and the getter HTML-decodes it on every read, so encoded
    ''' content such as "&amp;lt;br/&amp;gt;" comes back as "&lt;br/&gt;". If decoding throws, the
    ''' plain text body is returned instead.
    ''' </summary>
    Public Property email_html_body() As String
        Get
            Try
                Return HttpUtility.HtmlDecode(_emailHtmlBody)
            Catch ex As Exception
                Return email_text_body
            End Try
        End Get
        Set(ByVal value As String)
            _emailHtmlBody = value
        End Set
    End Property
    ''' <summary>
    ''' Backing store for email_html_body in its stored, undecoded form. lf_AddSignature appends to
    ''' this field directly so the value is not decoded before it is stored again.
    ''' </summary>
    Private _emailHtmlBody As String
    Public Property email_sent_on() As DateTime?
    Public Property email_status() As String
    Public Property email_subject() As String
    Public Property email_text_body() As String
    Public Property email_to() As String
    Public Property modify_date() As DateTime?
    Public Property modified_by_id() As Guid?
    Public Property not_in_email() As Int32?
    Public Property receive_date() As DateTime?
    Public Property ol_client_id() As Int32
    Public Property email_path() As String
    Public Property clc_project_name() As String
    Public Property state() As BoState
    Public Property project_id() As Guid?
    Public Property project_number() As String
    Public Property Email_From_id() As Guid?
    Public Property contact_id() As Guid?
    ''' <summary>
    ''' Selects the path taken in gf_save and buildOriginalMessageBody. Any value other than New
    ''' needs oldEmailId to name the original email's document.
    ''' </summary>
    Public Enum EmailType
        [New] = 0
        Forward = 1
        Reply = 2
        ReplyAll = 3
    End Enum
    Public Property type() As EmailType
    Public Property oldEmailId() As Guid?
    Public Property Attachments() As List(Of EmailAttactmentBLL)
    Public Property EmailContacts() As DataTable = Nothing
    Public Property isOutlookMail() As Boolean = False
    ''' <summary>
    ''' Filled as a side effect of gf_GetUserEmailAddress with the contact that owns the sender's
    ''' address. gf_save uses it to link the sender to the new document.
    ''' </summary>
    Public Property FromContactID() As Guid
    ''' <summary>
    ''' A new instance is always an insert (state New) of a new email (type New), with a fresh id,
    ''' client 1 and an empty attachment list, so gf_save can loop over Attachments without a null
    ''' check.
    ''' </summary>
    Public Sub New()
        state = ElriTec.BoState.[New]
        ol_client_id = 1
        email_id = Guid.NewGuid()
        type = EmailType.New
        Attachments = New List(Of EmailAttactmentBLL)()
    End Sub

    Public Function gf_save() As Integer
        Try
            ' The Basic product flavour saves nothing. The function returns 0 on every path, and
            ' errors reach the caller.
            If TimeLockRegLic.gs_ProdFlavorFullName.ToUpper = "BASIC" Then

                Return 0
            End If
            ' Only the email row and the attachment rows are written through cn. Document rows,
            ' link rows and lookups go through their own helpers.
            Using cn As New SqlConnection(New SQLNative().ConnectionString)
                If cn.State <> ConnectionState.Open Then cn.Open()
                ' Not applies after the comparison, so the contact's address is looked up only
                ' when email_to is empty and a non-empty contact_id is set.
                If Not String.IsNullOrEmpty(email_to) = False AndAlso contact_id.HasValue AndAlso contact_id <> Guid.Empty Then

                    email_to = lf_GetContactEmailAddress(contact_id.ToString())
                End If
                ' gf_GetUserEmailAddress also sets FromContactID, which the non-reply contact
                ' branch below relies on.
                If Email_From_id.HasValue AndAlso Email_From_id <> Guid.Empty Then
                    email_from = gf_GetUserEmailAddress(Email_From_id.ToString())
                    created_by_id = Email_From_id
                End If
                ' The signature is appended before buildOriginalMessageBody runs, so in replies
                ' and forwards it sits above the quoted original message.
                lf_AddSignature()
                lf_DeleteFilesInLandingFolder()

                If type <> EmailType.New AndAlso oldEmailId.HasValue AndAlso oldEmailId <> Guid.Empty Then
                    buildOriginalMessageBody()
                Else
                    ' For a new email with a project and no subject, the subject becomes the
                    ' project tag. For example, number P-100 and name Bridge give
                    ' "[P-100][Bridge]". If several rows come back, the last one wins.
                    If project_id.HasValue AndAlso project_id <> Guid.Empty Then
                        If (email_subject & "") = "" Then
                            Dim strSelOrderProject As String = "Select Project_Number,Project_name FROM project where  project_id='" & project_id.Value.ToString & "'"

                            Dim dtOrderProject As DataTable = TypeHelper.gf_GetDataTable(strSelOrderProject)

                            For Each rowOrderProject As Object In dtOrderProject.Rows
                                email_subject = "[" & rowOrderProject("Project_number") & "][" & rowOrderProject("Project_Name") & "]"
                            Next
                        End If
                    End If
                End If

                ' Must precede CreateDocument, which takes the document's creator and modifier
                ' from modified_by_id.
                modified_by_id = created_by_id
                document_id = CreateDocument()
                ' Replies and forwards copy every contact of the original document, keeping its
                ' default flag, and then make sure the sender is linked too.
                If type <> EmailType.New AndAlso oldEmailId.HasValue AndAlso oldEmailId <> Guid.Empty Then
                    Dim strDocContact As String = "Select contact_id,is_default_contact FROM document_contact where  document_id='" & oldEmailId.Value.ToString & "'"
                    Dim dtDocContact As DataTable = TypeHelper.gf_GetDataTable(strDocContact)
                    Dim isdefault As Byte = 1
                    Dim guiContactId As Guid
                    Dim addedFrom As Boolean = False
                    For Each rowContact As Object In dtDocContact.Rows

                        ' Each row starts at 0. A non-null is_default_contact that parses as a
                        ' byte overwrites it, so a stored 1 stays 1, while DBNull or an unparsable
                        ' value leaves 0.
                        If Guid.TryParse(rowContact("contact_id").ToString, guiContactId) = True Then
                            isdefault = 0
                            If rowContact("is_default_contact") IsNot Nothing AndAlso rowContact("is_default_contact") IsNot DBNull.Value AndAlso Byte.TryParse(rowContact("is_default_contact"), isdefault) = False Then
                                isdefault = 0
                            End If
                            lf_CreteConatctDoc(guiContactId, document_id, isdefault)
                            If guiContactId = Email_From_id Then
                                addedFrom = True
                            End If
                        End If
                    Next
                    ' lf_AddSignature already replaced a missing Email_From_id with Guid.Empty, so
                    ' the conversion here does not fail. An empty id makes lf_CreteConatctDoc
                    ' return without inserting.
                    If addedFrom = False Then
                        lf_CreteConatctDoc(Email_From_id, document_id)
                    End If
                Else
                    ' The first contact whose id parses becomes the default (1), and the rest are
                    ' linked with 0. Rows with unparsable ids are skipped and do not use up the
                    ' default.
                    If EmailContacts IsNot Nothing Then
                        Dim addedto As Boolean = False
                        For Each row As Object In EmailContacts.Rows
                            Dim guiContactId As Guid
                            If Guid.TryParse(row("contact_id").ToString, guiContactId) Then
                                If addedto = False Then
                                    lf_CreteConatctDoc(guiContactId, document_id, 1)
                                    addedto = True
                                Else
                                    lf_CreteConatctDoc(guiContactId, document_id)
                                End If
                            End If
                        Next

                    Else
                        ' With no contact_id, GetValueOrDefault gives Guid.Empty and no link is
                        ' made. If contact_id is null, the comparison below is not True, so the
                        ' From contact is not added either.
                        lf_CreteConatctDoc(contact_id.GetValueOrDefault(), document_id, 1)
                        If contact_id <> FromContactID AndAlso FromContactID <> Guid.Empty Then
                            lf_CreteConatctDoc(FromContactID, document_id)
                        End If
                    End If
                End If
                modified_by_id = created_by_id

                ' CreateDocument has already run, so for an unsent email the document got its own
                ' Date.Now and this only stamps the email row.
                If Not email_sent_on.HasValue Then email_sent_on = Date.Now


                If project_id.HasValue AndAlso project_id <> Guid.Empty Then
                    lf_CreteProjectDoc(project_id, document_id)
                End If

                ' State New inserts and Dirty updates. Any other state writes no email row,
                ' although the document and link rows above have already been created.
                If state = ElriTec.BoState.[New] Then

                    EmailDAL.gf_save(Me, cn, Nothing)

                ElseIf state = ElriTec.BoState.Dirty Then


                    EmailDAL.gf_Update(Me, cn, Nothing)

                End If

                ' The original's attachments are copied only when the sender's sync options hold
                ' flag_upload_attachment_on_server = 1. A missing sender is queried as Guid.Empty.
                If type <> EmailType.New AndAlso oldEmailId.HasValue AndAlso oldEmailId <> Guid.Empty Then
                    If Email_From_id.HasValue = False Then
                        Email_From_id = Guid.Empty
                    End If
                    Dim flagsyncAtt As String = gf_ExecuteQueryScalar("select top(1) isnull(flag_upload_attachment_on_server,0) from user_sync_options where user_id='" & Email_From_id.Value.ToString & "'", System.Web.HttpContext.Current.Session("cnGlobal"))
                    If flagsyncAtt.ToString.Trim = "1" Then
                        lf_CreateEmailAttachment()
                    End If
                End If

                ' Each attachment is tied to this email and its new document before being saved on
                ' the open connection.
                For Each att As EmailAttactmentBLL In Attachments
                    att.email_id = email_id
                    att.document_id = document_id

                    Call EmailAttachmentDAL.gf_save(att, cn, Nothing)
                Next

            End Using

        Catch ex As SqlException
            Throw
        Catch ex As Exception
            Throw
        End Try

        Return 0
    End Function
    ''' <summary>
    ''' Inserts the Document row that represents this email and returns its new id. Dates come from
    ''' email_sent_on, or from Date.Now when it is not set.
    ''' </summary>
    Public Function CreateDocument() As Guid
        Dim clsDoc As New Document
        With clsDoc
            .document_id = Guid.NewGuid
            If Not email_sent_on.HasValue Then
                .create_date = Date.Now
                .document_date = Date.Now
            Else
                .create_date = email_sent_on
                .document_date = email_sent_on
            End If

            .modify_date = .create_date


            .pref_document_type_id = Guid.NewGuid

            .title = email_subject
            .ol_client_id = 1
            .clc_file_type_id = Guid.NewGuid
            .clc_file_type = "Email"
            .clc_file_ext = "eml"

            .created_by_id = modified_by_id
            .modified_by_id = modified_by_id
            .clc_project_number = clc_project_name
            .clc_project_name = clc_project_name
            ' Without a project the document stores Guid.Empty. With one, the project row
            ' overrides the number and name and builds the full label, e.g. "P-100: Bridge".
            .clc_project_id = If(project_id.HasValue = False, Guid.Empty, project_id)
            If project_id.HasValue Then
                Dim strProjSelect As String = "SELECT project_name,project_number FROM project WHERE project_id='" & project_id.ToString & "';"
                Dim dtProj As DataTable = TypeHelper.gf_GetDataTable(strProjSelect)
                If dtProj IsNot Nothing AndAlso dtProj.Rows.Count > 0 Then
                    .clc_project_number = dtProj.Rows(0)("project_number").ToString
                    .clc_project_name = dtProj.Rows(0)("project_name").ToString


                    .clc_project_name_full = .clc_project_number & ": " & .clc_project_name
                End If
            End If

            .parent_id = Guid.Parse("00000001-0000-0000-0000-000000000000")
            Dim strtype As String = "SELECT top (1) isnull(clc_image_scaled,'') as clc_image_scaled ,pref_document_type_id  from pref_document_type where upper(ext_type)='EMAIL'"
            Dim dtType = mdlData.gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), strtype)

            ' The lookup's row replaces clc_file_type_id. If the id does not parse, Guid.TryParse
            ' sets it to Guid.Empty. The icon set here is replaced a few lines below.
            If dtType IsNot Nothing Then
                For Each rowType As Object In dtType.Rows
                    .clc_file_type_icon = rowType("clc_image_scaled")
                    Guid.TryParse(rowType("pref_document_type_id").ToString, .clc_file_type_id)
                Next

            End If
            .document_status = "Active"
            .is_email = 1
            ' Replaces the earlier fixed parent: it becomes the project's Emails folder document,
            ' or Guid.Empty when there is no project or no folder is found.
            .parent_id = lf_GetEmailFolder(Me)
            .clc_file_type_icon = "../AO_Images/EMail.jpg"
            .doc_path = "Email\"
            If project_id.HasValue Then
                .clc_project_folder = gf_ExecuteQueryScalar("SELECT  folder from project where project_id='" & project_id.ToString & "';", System.Web.HttpContext.Current.Session("cnGlobal"))
            End If
            .Insert_document()

        End With
        Return clsDoc.document_id
    End Function
    ''' <summary>
    ''' Tries three queries in turn and stops at the first hit: an address flagged for mailing with
    ''' a communication type whose item_image is 1 or 2, then the same without the mailing flag,
    ''' then any communication of a contact whose user_id matches. Each hit also sets FromContactID.
    ''' Any failure or no match returns an empty string.
    ''' </summary>
    Public Function gf_GetUserEmailAddress(ByVal userid As String) As String
        Try
            Dim strsql As String = "select top(1) co.description,a.contact_id from user_table ut  INNER JOIN address A ON ut.contact_id = A.contact_id   INNER JOIN communications CO ON A.address_id = CO.address_id  INNER JOIN pref_communication_types pc on pc.communication_type_id=co.communication_type_id  where  (pc.item_image=1 or pc.item_image=2)  and a.mailing_flag=1 And  co.description is not null And  	ut.user_id = '" & Replace(userid, "'", "''") & "'"
            Dim dt As DataTable = TypeHelper.gf_GetDataTable(strsql)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso Not String.IsNullOrEmpty(dt(0)("description").ToString) Then
                Guid.TryParse(dt(0)("contact_id").ToString, FromContactID)
                Return dt(0)("description").ToString
            End If
            strsql = "select top(1) co.description,a.contact_id from user_table ut  INNER JOIN address A ON ut.contact_id = A.contact_id   INNER JOIN communications CO ON A.address_id = CO.address_id  INNER JOIN pref_communication_types pc on pc.communication_type_id=co.communication_type_id  where  (pc.item_image=1 or pc.item_image=2)  And  co.description is not null And  	ut.user_id = '" & Replace(userid, "'", "''") & "'"
            dt = TypeHelper.gf_GetDataTable(strsql)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso Not String.IsNullOrEmpty(dt(0)("description").ToString) Then

                Guid.TryParse(dt(0)("contact_id").ToString, FromContactID)
                Return dt(0)("description").ToString
            End If
            ' Unlike the first two queries, this one also accepts communications attached directly
            ' to the contact and does not check that the description is non-empty.
            strsql = "select top(1) co.description,c.contact_id from contact C  inner join address a on a.contact_id=c.contact_id  inner join communications co on co.address_id=a.address_id or co.contact_id=c.contact_id  where c.user_id='" & Replace(userid.Trim, "'", "''") & "'"
            dt = TypeHelper.gf_GetDataTable(strsql)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Guid.TryParse(dt(0)("contact_id").ToString, FromContactID)
                Return dt(0)("description").ToString
            End If


        Catch ex As Exception

        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Same first two tiers as gf_GetUserEmailAddress, but keyed by contact and with no exception
    ''' handling, so query errors reach gf_save. Returns an empty string when nothing matches.
    ''' </summary>
    Public Shared Function lf_GetContactEmailAddress(ByVal contactid As String) As String

        Dim strsql As String = "select top(1) co.description from  contact c   INNER JOIN address A ON C.contact_id = A.contact_id   INNER JOIN communications CO ON A.address_id = CO.address_id  INNER JOIN pref_communication_types pc on pc.communication_type_id=co.communication_type_id  where  (pc.item_image=1 or pc.item_image=2) and a.mailing_flag=1  and co.description is not null  And 	c.contact_id = '" & Replace(contactid, "'", "''") & "'"
        Dim dt As DataTable = TypeHelper.gf_GetDataTable(strsql)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso Not String.IsNullOrEmpty(dt(0)("description").ToString) Then

            Return dt(0)("description").ToString
        End If
        strsql = "select top(1) co.description from  contact c   INNER JOIN address A ON C.contact_id = A.contact_id   INNER JOIN communications CO ON A.address_id = CO.address_id  INNER JOIN pref_communication_types pc on pc.communication_type_id=co.communication_type_id  where  (pc.item_image=1 or pc.item_image=2)   and co.description is not null  And 	c.contact_id = '" & Replace(contactid, "'", "''") & "'"
        dt = TypeHelper.gf_GetDataTable(strsql)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso Not String.IsNullOrEmpty(dt(0)("description").ToString) Then

            Return dt(0)("description").ToString
        End If

        Return String.Empty
    End Function
    ''' <summary>
    ''' Inserts one document_project link with a new id. Errors are ignored, so a failed link does
    ''' not stop the save.
    ''' </summary>
    Public Sub lf_CreteProjectDoc(ByVal Projectid As Guid, ByVal docid As Guid)
        Try

            Dim tmpfol As New document_project()
            With tmpfol
                .project_id = Projectid
                .ol_client_id = 1
                .document_id = docid
                .document_project_id = Guid.NewGuid
            End With
            tmpfol.Insert_document_project()

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Inserts one document_contact link. Guid.Empty is ignored, which lets callers pass missing
    ''' contacts without checking. isdefault 1 marks the default contact.
    ''' </summary>
    Public Sub lf_CreteConatctDoc(ByVal contactid As Guid, ByVal docid As Guid, Optional ByVal isdefault As Integer = 0)
        Try
            If contactid = Guid.Empty Then Return
            Dim tmpConatctDoc As New document_contact()
            With tmpConatctDoc
                .contact_id = contactid
                .ol_client_id = 1
                .document_id = docid
                .document_contact_id = Guid.NewGuid
                .is_default_contact = isdefault
            End With
            tmpConatctDoc.Insert_document_contact()

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Loads the original email by its document id, with its project if any, and rewrites
    ''' addresses, bodies and subject for a reply, reply-all or forward.
    ''' </summary>
    Public Sub buildOriginalMessageBody()
        Try

            Dim strOriginalMessageHeader As String


            Dim strOldProject As String = String.Empty


            Dim dtOriginalMessage As DataTable = TypeHelper.gf_GetDataTable("select e.*,p.project_number,p.project_name,p.project_id from email e  left join document_project dp on dp.document_id=e.document_id  left join project p on p.project_id=dp.project_id  where e.document_id='" & oldEmailId.Value.ToString & "'")
            If dtOriginalMessage IsNot Nothing AndAlso dtOriginalMessage.Rows.Count > 0 Then
                ' In both reply types, the current to address becomes the sender, but for
                ' reply-all only when it is not empty. The original's sender then becomes the
                ' recipient.
                If type = EmailType.Reply OrElse (type = EmailType.ReplyAll AndAlso Not String.IsNullOrEmpty(email_to)) Then

                    email_from = email_to

                End If
                If type = EmailType.Reply Then

                    email_to = lf_GetFieldValue(dtOriginalMessage(0)("email_from"))
                ElseIf type = EmailType.ReplyAll Then
                    ' Semicolons are removed from the original sender before it is joined to the
                    ' original recipient list with a single ";".
                    email_to = lf_GetFieldValue(dtOriginalMessage(0)("email_from")).Replace(";", "") & ";" & lf_GetFieldValue(dtOriginalMessage(0)("email_to"))

                    email_cc = lf_GetFieldValue(dtOriginalMessage(0)("email_cc"))
                    email_bcc = lf_GetFieldValue(dtOriginalMessage(0)("email_bcc"))
                End If
                strOriginalMessageHeader = Environment.NewLine.ToString & "-----Original Message-----" & Environment.NewLine.ToString
                strOriginalMessageHeader = strOriginalMessageHeader & "From: " & lf_GetFieldValue(dtOriginalMessage(0)("email_from")) & Environment.NewLine.ToString
                strOriginalMessageHeader = strOriginalMessageHeader & "Sent: " & lf_GetFieldValue(dtOriginalMessage(0)("email_sent_on")) & Environment.NewLine.ToString
                strOriginalMessageHeader = strOriginalMessageHeader & "To: " & lf_GetFieldValue(dtOriginalMessage(0)("email_to")) & Environment.NewLine.ToString

                If Not String.IsNullOrEmpty(lf_GetFieldValue(dtOriginalMessage(0)("email_cc"))) Then
                    strOriginalMessageHeader = strOriginalMessageHeader & "CC: " & lf_GetFieldValue(dtOriginalMessage(0)("email_cc")) & Environment.NewLine.ToString
                End If
                If Not String.IsNullOrEmpty(lf_GetFieldValue(dtOriginalMessage(0)("email_bcc"))) Then
                    strOriginalMessageHeader = strOriginalMessageHeader & "BCC: " & lf_GetFieldValue(dtOriginalMessage(0)("email_bcc")) & Environment.NewLine.ToString
                End If
                strOriginalMessageHeader = strOriginalMessageHeader & "Subject: " & lf_GetFieldValue(dtOriginalMessage(0)("email_subject")) & Environment.NewLine.ToString & Environment.NewLine.ToString
                strOriginalMessageHeader = strOriginalMessageHeader & lf_GetFieldValue(dtOriginalMessage(0)("email_text_body"))
                ' Builds a "[number][name]" prefix from the original's project, skipping empty
                ' parts.
                If dtOriginalMessage(0)("project_number") IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(dtOriginalMessage(0)("project_number").ToString) AndAlso Not strOldProject.Contains("[" & dtOriginalMessage(0)("project_number").ToString & "]") Then
                    strOldProject = "[" & dtOriginalMessage(0)("project_number").ToString & "]"

                End If
                If dtOriginalMessage(0)("project_name") IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(dtOriginalMessage(0)("project_name")) AndAlso Not strOldProject.Contains("[" & dtOriginalMessage(0)("project_name").ToString & "]") Then
                    strOldProject = strOldProject & "[" & dtOriginalMessage(0)("project_name").ToString & "]"

                End If

                Dim strOldSubject As String = lf_GetFieldValue(dtOriginalMessage(0)("email_subject"))

                ' An empty prefix is contained in any subject, so without a project the old
                ' subject is used as is. With one, e.g. "[P-1][Bridge]" and "Status", the prefix
                ' is placed before " RE: " and the old subject.
                If Not strOldSubject.Contains(strOldProject) Then
                    strOldProject = strOldProject & " RE: " & strOldSubject
                Else
                    strOldProject = strOldSubject
                End If

            End If
            Dim tmp As String = email_text_body


            email_text_body = email_text_body & Environment.NewLine.ToString & strOriginalMessageHeader
            ' New lines become "<br/>" before encoding, so the stored tags are encoded too. The
            ' email_html_body getter decodes them back into real line breaks.
            email_html_body = tmp & "<br/>" & HttpUtility.HtmlEncode(strOriginalMessageHeader.Replace(Environment.NewLine, "<br/>"))
            ' Existing "RE:" and "FW: " markers are removed before the new one is added, so
            ' prefixes do not pile up. For example, "RE: Status" answered again becomes "RE:
            ' Status".
            strOldProject = strOldProject.Replace("RE:", "").Trim

            strOldProject = strOldProject.Replace("FW: ", "").Trim
            If type = EmailType.Forward Then
                strOldProject = "FW: " & strOldProject
                email_subject = strOldProject
            ElseIf type = EmailType.Reply OrElse type = EmailType.ReplyAll Then
                email_subject = "RE: " & strOldProject
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Turns a DBNull column into an empty string and any other value into its string form.
    ''' </summary>
    Private Function lf_GetFieldValue(ByVal fild As Object) As String
        On Error Resume Next
        If (fild IsNot DBNull.Value) Then
            lf_GetFieldValue = fild.ToString
            Exit Function
        End If
        lf_GetFieldValue = String.Empty
    End Function
    ''' <summary>
    ''' Returns the document id of the project's Emails folder, creating both the directory and its
    ''' folder document the first time. With no project, an unlinked existing folder or an error,
    ''' the result is Guid.Empty.
    ''' </summary>
    Public Function lf_GetEmailFolder(ByVal _email As EmailBLL) As Guid
        Try
            If Not _email.project_id.HasValue OrElse _email.project_id = Guid.Empty Then
                Return Guid.Empty
            End If
            Dim prof As String = Document.DocumentPath(_email.project_id.ToString, 0)
            Dim strEmailFolder As String = prof & "Emails"
            ' The folder document is created only when the directory itself is new. An existing
            ' directory is instead matched to a document titled Emails with is_folder = 1 that is
            ' linked to this project.
            If Not System.IO.Directory.Exists(prof & "Emails") Then
                Dim tmpInfo As System.IO.DirectoryInfo = System.IO.Directory.CreateDirectory(prof & "Emails")
                If System.IO.Directory.Exists(strEmailFolder) Then
                    Dim doc As New Document()
                    With doc
                        .document_id = Guid.NewGuid
                        .create_date = Date.Now
                        .modify_date = Date.Now
                        .document_date = Date.Now
                        .pref_document_type_id = Guid.Parse("00000016-0000-0000-0000-000000000000")
                        .title = "Emails"
                        .ol_client_id = 1
                        .clc_file_type_id = Guid.Parse("00000016-0000-0000-0000-000000000000")
                        .clc_file_type = "Email"
                        .clc_file_ext = "eml"
                        .created_by_id = _email.modified_by_id
                        .modified_by_id = _email.modified_by_id
                        .clc_project_number = _email.clc_project_name
                        .clc_project_name = _email.clc_project_name
                        .clc_project_id = If(_email.project_id.HasValue = False, Guid.Empty, _email.project_id)
                        .document_status = "Active"
                        .is_email = 1
                        .is_folder = 1
                        .doc_path = "Email\"
                        .file_unc_path = strEmailFolder.Replace("/", "\")
                        .Insert_document()

                    End With
                    lf_CreteProjectDoc(_email.project_id, doc.document_id)
                    Return doc.document_id
                End If
            Else
                Dim strSql As String = "select d.document_id from document d inner join document_project dp on dp.document_id=d.document_id  where upper(title) = 'EMAILS'  and is_folder=1 and dp.project_id='" & _email.project_id.ToString & "'"
                Dim dt As DataTable = TypeHelper.gf_GetDataTable(strSql)

                Dim tmp As Guid = Guid.Empty
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    Guid.TryParse(dt(0)("document_id").ToString, tmp)
                    Return tmp
                End If
            End If
            Return Guid.Empty
        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Only for Outlook mail: deletes every file in the Sync/Landings folder resolved against the
    ''' current request. Errors are ignored.
    ''' </summary>
    Public Sub lf_DeleteFilesInLandingFolder()
        Try
            If Me.isOutlookMail Then
                Try
                    If System.IO.Directory.Exists(HttpContext.Current.Server.MapPath("../Sync/Landings")) Then
                        For Each strFile As String In System.IO.Directory.GetFiles(HttpContext.Current.Server.MapPath("../Sync/Landings"))
                            System.IO.File.Delete(strFile)
                        Next
                    End If

                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Copies every attachment row of the original email onto this email, giving each copy a new
    ''' attachment id and its own document before saving it.
    ''' </summary>
    Public Function lf_CreateEmailAttachment()
        Try

            Dim dtAttachment As DataTable = TypeHelper.gf_GetDataTable("select ea.* from email_attachment ea inner join email e on e.email_id=ea.email_id where e.document_id='" & oldEmailId.Value.ToString & "'")
            For Each row As Object In dtAttachment.Rows
                Dim att As New EmailAttactmentBLL()
                TypeHelper.gf_FillObjectProperties(att, row)
                att.email_id = email_id
                att.document_id = lf_CreateAttachmentDocument(att)
                att.email_attachment_id = Guid.NewGuid
                att.gf_save()
                If isOutlookMail Then
                    AOAjax.fp_AddToDownloadFolder(att.email_id.ToString, oldEmailId.Value.ToString, att.filename_original, att.email_attachment_id.ToString, att.filepath, True)
                End If
            Next
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' The extension is the text after the last dot, e.g. "report.final.pdf" gives "pdf". A name
    ''' without a dot is used whole. Returns Guid.Empty if anything fails.
    ''' </summary>
    Public Function lf_CreateAttachmentDocument(ByVal attachment As EmailAttactmentBLL) As Guid

        Try
            Dim doc As New Document()
            Dim ext As String = attachment.filename_original
            If ext.IndexOf(".") > -1 AndAlso ext.LastIndexOf(".") + 1 <= ext.Length Then
                ext = ext.Substring(ext.LastIndexOf(".") + 1)
            End If
            With doc
                .document_id = Guid.NewGuid
                .create_date = Date.Now
                .modify_date = Date.Now
                .document_date = Date.Now
                .title = attachment.filename_original
                .ol_client_id = 1
                .clc_file_type_id = Guid.NewGuid
                .clc_file_type = "EmailAttachment"
                .clc_file_ext = ext
                .created_by_id = Me.modified_by_id
                .modified_by_id = Me.modified_by_id
                ' The file type shown becomes the ext_type of the first document type whose ext_pc
                ' contains the extension in upper case.
                Dim strselect = "select top(1) ext_type from pref_document_type where upper( ext_pc) like '%" & ext.ToUpper.Replace("'", "''") & "%'"

                .clc_file_type = gf_ExecuteQueryScalar(strselect, System.Web.HttpContext.Current.Session("cnGlobal"))
                .document_status = "Active"
                .is_email = 1
                .is_attachment = 1
                ' Attachment documents are parented to the email id, not to the email's document
                ' id.
                .parent_id = Me.email_id
                .Insert_document()
            End With
            Return doc.document_id
        Catch ex As Exception
            Return Guid.Empty
        End Try

    End Function
    ''' <summary>
    ''' Appends the sender's stored signature, if the sync options hold one: two new lines to the
    ''' text body and "&lt;br/&gt;&lt;br/&gt;" to the HTML body. For example, text "Hi" and
    ''' signature "Regards" become "Hi", a blank line, then "Regards".
    ''' </summary>
    Public Sub lf_AddSignature()
        Try
            ' This defaulting is what later lets gf_save pass Email_From_id to lf_CreteConatctDoc
            ' without a null check.
            If Not Email_From_id.HasValue Then
                Email_From_id = Guid.Empty
            End If
            Dim dtOptions As DataTable = TypeHelper.gf_GetDataTable("select top(1) ISNULL(email_signature,'') as email_signature, isnull(email_signature_type,'') as email_signature_type from user_sync_options where user_id='" & Email_From_id.Value.ToString & "'")
            For Each row As Object In dtOptions.Rows

                email_text_body = email_text_body & Environment.NewLine.ToString & Environment.NewLine.ToString
                email_text_body = email_text_body & row("email_signature")

                email_html_body = _emailHtmlBody & "<br/><br/>" & row("email_signature")


            Next

        Catch ex As Exception

        End Try
    End Sub


End Class
