Imports System.IO
''' <summary>
''' Page that shows one stored email, picked by the "id" query string, together with its linked
''' contacts and its attachments. It lets the user remove contact links, delete the email document,
''' or download an attachment.
''' </summary>
Public Class EmailInfo
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Holds Guid.Empty unless the "id" query string parses as a GUID. It is parsed again on every
    ''' request, including postbacks, so the fill methods that run after a postback still see the
    ''' email id.
    ''' </summary>
    Dim emaiid As Guid = Guid.Empty
    Dim str As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' When the session's stored "ID" does not match the current SessionID, the expiry message
        ' is written and Response.End stops the request, so none of the loading or deleting below
        ' runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        ' Registers two hidden form fields that carry values from
        ' TimeLockRegLic.gs_ProdFlavorFullName and gs_ProductMode to the rendered page.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        Try

            If Page.Request.QueryString("id") IsNot Nothing Then
                ' TryParse sets emaiid to Guid.Empty when parsing fails. For example, "id=abc"
                ' leaves it empty, and the loading step below is skipped.
                Guid.TryParse(Page.Request.QueryString("id"), emaiid)
            End If
            ' Data is loaded only on the first request and only when a valid id was given. On
            ' postbacks the controls keep their values, and hdnEmail_id carries the id that
            ' fp_DeleteDocument reads.
            If Not Page.IsPostBack AndAlso emaiid <> Guid.Empty Then
                hdnEmail_id.Value = emaiid.ToString
                hdnContact_id.Value = Session("ContactId")
                fp_Fillcontacts()
                fp_FillEmailData()
                fp_FillAttachmentGrid()
            End If

            'If selected Linkbutton then Delete using button press event
            If Page.IsPostBack AndAlso Not IsNothing(Request.Form(postEventSourceID)) Then
                ' Only the exact values "Link" and "Both" (after trimming) trigger a delete. Any
                ' other posted value leaves the page as it is.
                If Request.Form(postEventSourceID).Trim = "Link" Or Request.Form(postEventSourceID).Trim = "Both" Then
                    fp_DeleteDocument(Request.Form(postEventSourceID).Trim)
                End If

            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' With "LINK" (compared upper-cased), removes only the document's link to the session contact
    ''' or the session project, chosen by hdnopner. Any other value, here "Both", deletes the
    ''' document, its project and contact links, the email's attachments and the email row. Either
    ''' way the page then closes itself.
    ''' </summary>
    Private Sub fp_DeleteDocument(ByVal DocType As String)
        Dim document_id As String
        Dim valcut As String
        Try
            document_id = hdnEmail_id.Value
            valcut = Request.QueryString("docPath")
            ' An empty hidden id skips every delete, but the closing script below is still
            ' registered.
            If document_id <> "" Then
                If DocType.ToUpper = "LINK" Then
                    If hdnopner.Value.ToUpper = "CONTACT" Then
                        ' Guid.Parse throws when the session value is not a GUID. The Catch below
                        ' absorbs the exception, so the window still closes without any delete.
                        Document.Delete_document_Link(Guid.Parse(document_id), Guid.Parse(Session("ContactId").ToString), "CONTACT")
                    Else
                        Document.Delete_document_Link(Guid.Parse(document_id), Guid.Parse(Session("pid").ToString), "PROJECT")
                    End If
                    ' Dont delete the file system file if it is only linked.
                    ' Delete the Document Cabinet 'link' only.
                Else
                    ' Inside this block, Document names the new local instance rather than the
                    ' type that the Link branch calls.
                    Dim Document As New Document
                    Dim document_project As New document_project
                    Dim document_contact As New document_contact
                    Document.Delete_document(Guid.Parse(document_id))
                    document_project.Delete_document_project(Guid.Parse(document_id), document_id)
                    document_contact.Delete_document_contact(Guid.Parse(document_id), document_id)

                    ' The raw deletes run after the object-level deletes and share the session
                    ' connection "cnGlobal". Attachments are found through the email row's
                    ' document_id, so they must be deleted before the email row at the last step.
                    ' Otherwise the subquery would match nothing.
                    Dim query As String = "DELETE FROM document WHERE document_id = '" & document_id & "';"
                    Dim nrows As String = gf_ExecuteQueryScalar(query, Web.HttpContext.Current.Session("cnGlobal"))
                    query = "DELETE FROM email_attachment where email_id in (select email_id from email  WHERE document_id = '" & document_id.ToString() & "');"
                    nrows = gf_ExecuteQueryScalar(query, Web.HttpContext.Current.Session("cnGlobal"))
                    query = "DELETE FROM document_contact where document_id = '" & document_id.ToString() & "';"
                    nrows = gf_ExecuteQueryScalar(query, Web.HttpContext.Current.Session("cnGlobal"))
                    'deleting email
                    query = "DELETE FROM email WHERE document_id = '" & document_id & "';"
                    nrows = gf_ExecuteQueryScalar(query, Web.HttpContext.Current.Session("cnGlobal"))

                End If


            End If
        Catch ex As Exception

        End Try
        ' Placed outside the Try so that it runs on success and on failure. It closes this window
        ' and reloads the page that opened it.
        ClientScript.RegisterStartupScript(Page.GetType(), "closeme", "<script> window.close();parent.window.opener.document.location.reload();</script>")
    End Sub
    ''' <summary>
    ''' Binds the contacts linked to the email. The column aliased contact_id actually holds
    ''' document_contact_id, and the row handlers pass that value to Delete_document_contact to
    ''' remove the link row, not the contact itself.
    ''' </summary>
    Private Sub fp_Fillcontacts()
        Try
            Dim dt As New DataTable
            Dim ssql As String
            ssql = "Select DC.document_contact_id as contact_id,C.contact_name,C.company_name FROM document_contact DC INNER JOIN contact C ON DC.contact_id=C.contact_id AND DC.document_id='" & emaiid.ToString() & "' order by contact_name "
            dt = gf_GetDataTable(ssql)
            grd_Contacts.DataSource = dt
            grd_Contacts.DataBind()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Binds the email's attachments. Each icon comes from pref_document_type, matched
    ''' case-insensitively on the file type. When no type matches, the left join yields NULL and
    ''' '../AO_Images/Close.gif' is used. The inner join on document drops attachments whose
    ''' document_id has no document row.
    ''' </summary>
    Private Sub fp_FillAttachmentGrid()
        Try
            Dim dt As New DataTable
            Dim ssql As String
            ssql = "select  isnull(clc_image_scaled,'../AO_Images/Close.gif') as clc_image_scaled,ea.* from email_attachment ea " & _
                " inner join email e on e.email_id=ea.email_id " & _
                "inner join  document d on d.document_id=ea.document_id " & _
                " left join pref_document_type on upper(ext_type)=upper(clc_file_type) where e.document_id='" & emaiid.ToString & "'"
            dt = gf_GetDataTable(ssql)
            grid_attachment.DataSource = dt
            grid_attachment.DataBind()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The left joins keep an email that has no project, and the project fields then come back as
    ''' DBNull, which ToString turns into empty text. If the email links to several projects, only
    ''' the first returned row is shown.
    ''' </summary>
    Private Sub fp_FillEmailData()
        Try
            Dim dt As New DataTable
            dt = gf_GetDataTable("select e.*,p.project_number,p.project_name,p.project_id from email e " & _
                                 " left join document_project dp on dp.document_id=e.document_id " & _
                                 " left join project p on p.project_id=dp.project_id " & _
                                 " where e.document_id='" & emaiid.ToString & "'")
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim dtime As Date
                ' Splits the sent time into two boxes. For a time of 14:05, txtTime shows
                ' "14:05:00", while txtDate still carries a midnight time until Page_PreRender
                ' formats it.
                If Date.TryParse(dt(0)("email_sent_on").ToString(), dtime) Then
                    txtDate.Text = dtime.Date().ToString()
                    txtTime.Text = dtime.TimeOfDay.ToString()
                End If
                txtType.Text = "Email"
                txtprojectnumber.Text = dt.Rows(0)("project_number").ToString()
                txtprojectName.Text = dt.Rows(0)("project_name").ToString()
                txtTo.Text = dt.Rows(0)("email_to").ToString()
                txtCCC.Text = dt.Rows(0)("email_cc").ToString()
                txtBCC.Text = dt.Rows(0)("email_bcc").ToString()
                txtsubject.Text = dt.Rows(0)("email_subject").ToString()
                txtFrom.Text = dt.Rows(0)("email_from").ToString()
                txtBody.Text = dt.Rows(0)("email_text_body").ToString()
                hdnProject_id.Value = dt.Rows(0)("project_id").ToString()

            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Deleting a grid row removes that document_contact link and rebinds the grid. The rebind
    ''' works on a postback because emaiid was parsed again in Page_Load.
    ''' </summary>
    Protected Sub grd_Contacts_RowDeleting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewDeleteEventArgs) Handles grd_Contacts.RowDeleting
        Try
            Dim doccont_id As String = grd_Contacts.DataKeys(e.RowIndex).Value.ToString()

            If Not String.IsNullOrEmpty(doccont_id) Then

                Dim document_contact As New document_contact
                document_contact.Delete_document_contact(Guid.Parse(doccont_id), "")
                fp_Fillcontacts()
            End If

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Selecting a contact row performs the same link removal as deleting it. A missing
    ''' SelectedDataKey throws, and the Catch absorbs the exception.
    ''' </summary>
    Private Sub grd_Contacts_SelectedIndexChanged(sender As Object, e As EventArgs) Handles grd_Contacts.SelectedIndexChanged
        Try
            If Not String.IsNullOrEmpty(grd_Contacts.SelectedDataKey.Value.ToString()) Then
                Dim document_contact As New document_contact
                document_contact.Delete_document_contact(Guid.Parse(grd_Contacts.SelectedDataKey.Value.ToString()), "")
                fp_Fillcontacts()

            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Builds the disk path of one email attachment. With delete True it removes that file;
    ''' otherwise it sends the file as a download. On Error Resume Next makes any failing statement
    ''' fall through to the next line instead of stopping the method.
    ''' </summary>
    Sub gf_GetAttachment(ByVal attachment As Guid, Optional ByVal delete As Boolean = False)
        On Error Resume Next
        Dim folder, folderpath As String
        Dim Projectfolderpath As String
        Dim dtPath, dt As DataTable
        Dim dr As DataRow
        Dim querySQL, projectfolder, ProjectfolderPrefix As String
        Dim filepath As String
        Dim drw As Object
        Dim arr As String()
        Projectfolderpath = ""
        ProjectfolderPrefix = "Project Docs"
        querySQL = "select p.folder from email_attachment ea " &
                   "inner join email e on e.email_id=ea.email_id " &
                   "inner join document_project dp on dp.document_id=e.document_id " &
                   "inner join project p on p.project_id =dp.project_id where ea.email_attachment_id ='" + attachment.ToString() + "'"
        ' The project folder is taken from the project linked to the attachment's email. If there
        ' is none, the email's contact links are used instead, and with no contact links either
        ' the method exits.
        projectfolder = gf_ExecuteQueryScalar(querySQL, Web.HttpContext.Current.Session("cnGlobal"))
        Dim IsContactFolder As Boolean = False
        Dim dt2 As DataTable = Nothing
        If projectfolder IsNot DBNull.Value AndAlso projectfolder IsNot Nothing AndAlso Not String.IsNullOrEmpty(projectfolder) Then
            folder = projectfolder.ToString()
            ProjectfolderPrefix = "Project Docs"
        Else
            querySQL = "select dp.contact_id,dp.is_default_contact from email_attachment ea " &
                    "inner join email e on e.email_id=ea.email_id " &
                    "inner join document_contact dp on dp.document_id=e.document_id " &
                    "where ea.email_attachment_id ='" + attachment.ToString() + "'"
            dt2 = gf_GetDataTable(querySQL)
            If dt2 Is Nothing OrElse dt2.Rows.Count = 0 Then
                Exit Sub
            End If
            IsContactFolder = True
            ProjectfolderPrefix = "Contact Docs"

        End If
        querySQL = "SELECT doc_storage_path_win, doc_storage_path_mac, doc_link_path_win, doc_link_path_mac,project_folder_prefix FROM [preferences] ;"
        dtPath = gf_GetDataTable(querySQL)

        If (dtPath IsNot Nothing AndAlso dtPath.Rows.Count > 0) Then
            ' Example: a doc_link_path_win of "D:\Docs\" becomes "D:/Docs/", and then "D:/Docs"
            ' after the trailing slash is trimmed.
            Projectfolderpath = dtPath.Rows(0)("doc_link_path_win").ToString().Replace("\", "/")
            If Projectfolderpath.EndsWith("/") Then
                Projectfolderpath = Projectfolderpath.Substring(0, Projectfolderpath.Length - 1)
            End If
            If Projectfolderpath.EndsWith("\") Then
                Projectfolderpath = Projectfolderpath.Substring(0, Projectfolderpath.Length - 1)
            End If
        End If
        Dim p1 As String
        If IsContactFolder Then
            ' For contacts, [DocTypeNO] is a placeholder that the loop below replaces for each
            ' contact. Continuing the example with project folder "P100", the project branch gives
            ' "D:/Docs/Storage/Project Docs/P100".
            folderpath = Projectfolderpath + "/Storage/" + ProjectfolderPrefix + "/[DocTypeNO]"
        Else
            folderpath = Projectfolderpath + "/Storage/" + ProjectfolderPrefix + "/" + folder
        End If

        querySQL = "SELECT * FROM EMAIL_ATTACHMENT EA  WHERE EA.EMAIL_ATTACHMENT_id  ='" + attachment.ToString() + "'"
        dt = gf_GetDataTable(querySQL)
        dr = Nothing
        If (dt IsNot Nothing AndAlso dt.Rows.Count > 0) Then
            dr = dt(0)
        End If

        ' Converts to backslashes with a trailing separator, giving "D:\Docs\Storage\Project
        ' Docs\P100\". p1 keeps this template so that each contact iteration starts again from it.
        folderpath = folderpath.Replace("/", "\") + "\"
        p1 = folderpath
        If (dr IsNot Nothing) Then
            filepath = dr("filepath")
            If (Not String.IsNullOrEmpty(filepath)) Then
                ' A stored filepath of "mail/att" becomes "mail\att\", so it can be appended
                ' straight to folderpath.
                filepath = filepath.Replace("/", "\")
                If Not filepath.Trim().EndsWith("\") Then
                    filepath = filepath + "\"
                End If
                If (IsContactFolder) Then
                    ' Each contact substitutes "C" plus its contact_id. The default contact ("1")
                    ' gets its directory created and ends the loop. Non-default contacts only list
                    ' files when their directory exists, and later contacts overwrite the listing
                    ' and folderpath.
                    For Each drw In dt2.Rows
                        folderpath = p1
                        'combine project folder + contact folder + contact folder to get full path
                        folderpath = folderpath.Replace("[DocTypeNO]", "C" & drw("contact_id").ToString())

                        If drw("is_default_contact").ToString().Equals("1") Then
                            ' Every file-system call goes through TimeLockRegLic.ff_LocalPath
                            ' rather than using the built path directly.
                            If Not Directory.Exists(TimeLockRegLic.ff_LocalPath(folderpath + filepath)) Then
                                Directory.CreateDirectory(TimeLockRegLic.ff_LocalPath(folderpath + filepath))
                            End If
                            arr = Directory.GetFiles(TimeLockRegLic.ff_LocalPath(folderpath + filepath))
                            Exit For
                        Else
                            If (Directory.Exists(TimeLockRegLic.ff_LocalPath(folderpath + filepath))) Then
                                arr = Directory.GetFiles(TimeLockRegLic.ff_LocalPath(folderpath + filepath))
                            End If

                        End If
                    Next
                Else
                    If (Directory.Exists(TimeLockRegLic.ff_LocalPath(folderpath + filepath))) Then


                        arr = Directory.GetFiles(TimeLockRegLic.ff_LocalPath(folderpath + filepath))

                    End If

                End If
                Dim ext As String = dr("filename_original")
                filepath = filepath + ext

                ' Full path in the example: "D:\Docs\Storage\Project Docs\P100\mail\att\" plus
                ' filename_original, for instance "a.pdf".
                filepath = folderpath + filepath
                If delete = True Then

                    ' Deletes only the file on disk; no database rows are touched here.
                    If Not String.IsNullOrEmpty(filepath) Then
                        If File.Exists(TimeLockRegLic.ff_LocalPath(filepath)) Then
                            File.Delete(TimeLockRegLic.ff_LocalPath(filepath))
                        Else
                            Exit Sub
                        End If
                    End If
                Else


                    ' The download needs the exact path to exist. The name passed on is the first
                    ' entry in the directory listing whose path contains filename_original, with
                    ' its backslashes turned into forward slashes.
                    If File.Exists(TimeLockRegLic.ff_LocalPath(filepath)) Then

                        Dim fileName1 As String = Nothing
                        For Each t As String In arr
                            If t.Contains(ext) Then fileName1 = t : Exit For
                        Next
                        If fileName1 IsNot Nothing Then
                            fileName1 = fileName1.Replace("\", "/")
                            Document.gf_DownloadFile(Me, fileName1, ext)
                        End If
                    End If
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' The attachment grid's selected key is an email_attachment_id. Selecting a row therefore
    ''' downloads that attachment through gf_GetAttachment.
    ''' </summary>
    Protected Sub grid_attachment_SelectedIndexChanged(sender As Object, e As EventArgs) Handles grid_attachment.SelectedIndexChanged
        Try
            If Not String.IsNullOrEmpty(grid_attachment.SelectedDataKey.Value.ToString()) Then


                gf_GetAttachment(New Guid(grid_attachment.SelectedDataKey.Value.ToString()))

            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Runs after Page_Load has filled txtDate, so the date format is applied to the loaded value
    ''' on every request.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        AOCulture.gf_ApplyFormat(AOCulture.Format.FormatDate, txtDate)
    End Sub

    ''' <summary>
    ''' Creates a bare page instance only to reuse the path logic with delete set to True.
    ''' gf_GetAttachment reads the connection from HttpContext.Current.Session, so it needs a
    ''' current request.
    ''' </summary>
    Public Shared Function DeleteAttachment(attachment_id As Guid) As Boolean
        Try
            Dim objinstance As New EmailInfo
            objinstance.gf_GetAttachment(attachment_id, True)

        Catch ex As Exception

        End Try

    End Function
End Class
