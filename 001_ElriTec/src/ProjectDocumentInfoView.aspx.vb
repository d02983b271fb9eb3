Imports System.Web
Imports System.Web.UI

Public Class ProjectDocumentInfoView
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents Links As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents LnkDel As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents Label5 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txttype As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblDocumentPath As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtDescription As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label21 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnRotateLeft As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnRotateHorizontal As Global.System.Web.UI.WebControls.Button
    Protected WithEvents loadThumbnailBtn As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnRotateVertical As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnRotateRight As Global.System.Web.UI.WebControls.Button
    Protected WithEvents imageDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents imgLoadDoc As Global.System.Web.UI.WebControls.Image
    Protected WithEvents btnLaunch As Global.System.Web.UI.WebControls.Button
    Protected WithEvents donBtn4 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnDone As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtdate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label22 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtprojNumber As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTitle As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtprojName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtdocPath As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label24 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtDocName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label25 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents grd_Contacts As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents Label26 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtViewBy As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label27 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtViewOn As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ImgType As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents ddlprojectContact As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnContactSearch As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnAddAllContact As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnAddContact As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Image1 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents btnCancelDoc As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnLinkDoc As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnBothDoc As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Hidden_Project_Name As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdn_contact As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnCallFrom As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnDocDel As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnopner As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnProject_id As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnIsDocExists As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnDocPath As Global.System.Web.UI.WebControls.HiddenField

    ''' <summary>
    ''' Runs on every request, including postbacks. When the session's stored ID no longer matches
    ''' the current session, it writes the expiry message and ends the response, so none of the
    ''' loading or event handling below runs.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        If Not Page.IsPostBack Then
            ' The Documents security result is cached in the session on the first load only. When
            ' its first element is 0, the page is told through hdnDocDel that deleting is not
            ' allowed.
            Session("DOCSec") = Security.gf_getSecurity(Security.SecModules.Documents)
            If Session("DOCSec")(0) = 0 Then
                hdnDocDel.Value = "false"
            End If

            ' Without a docId in the query string nothing is loaded, and the form renders empty.
            If Not Request.QueryString("docId") Is Nothing Then
                ViewState("docId") = Request.QueryString("docId")
                ' Order matters here. fp_FillDocData sets ViewState("projectId"), and
                ' fp_bind_grdcontacts reads it when it fills the project contact dropdown.
                ' Swapping the two calls would leave the dropdown empty on the first load.
                fp_FillDocData()
                fp_bind_grdcontacts()
                fp_GetImageType()
            End If
        End If
        If Page.IsPostBack Then
            ' A delete arrives as a postback whose event source is "Link" or "Both". Rights are
            ' fetched again here instead of read from the cached session value, so a user without
            ' delete rights cannot trigger it by posting the value directly.
            If Not IsNothing(Request.Form(postEventSourceID)) Then
                If (Request.Form(postEventSourceID).Trim = "Link" Or Request.Form(postEventSourceID).Trim = "Both") AndAlso Security.gf_getSecurity(Security.SecModules.Documents)(0) <> 0 Then
                    fp_DeleteDocument(Request.Form(postEventSourceID).Trim)
                End If
            End If
        End If

        AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)
        ' Date text is unformatted during load, before the click handlers read it. Page_PreRender
        ' puts the display format back.
        AOCulture.gf_RemoveFormat(0, txtdate, txtViewOn)

        If Session("Mode") = "HOST" Then
            Links.Visible = False
        End If
        ' A "DownloadFile" event source streams the stored file path and ends the response, so no
        ' click handler or page rendering follows the download.
        If Request.Form(postEventSourceID) <> Nothing Then
            If Request.Form(postEventSourceID).ToString().Trim() = "DownloadFile" Then
                Document.gf_DownloadFile(Me, fp_DocPath(), "")
                Response.End()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Pairs with gf_RemoveFormat in Page_Load: txtdate gets format 0 and txtViewOn gets format 1
    ''' just before rendering.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        AOCulture.gf_ApplyFormat(0, txtdate)
        AOCulture.gf_ApplyFormat(1, txtViewOn)
    End Sub
    Private Sub fp_GetImageType()
        Dim sqlStr, attach As String
        attach = ""
        ' Joins the document to its type to get that type's scaled icon path. Quotes in the id are
        ' doubled by fp_SqlText.
        sqlStr = "Select clc_image_scaled from pref_document_type pd INNER JOIN document d on pd.pref_document_type_id=d.pref_document_type_id where d.document_id='" & fp_SqlText(ViewState("docId")) & "'"
        attach = gf_ExecuteQueryScalar(sqlStr, Session("cnGlobal"))
        ' An empty result means the document's type has no icon. A generic icon and an explanatory
        ' tooltip are shown instead.
        If attach = "" Then
            ImgType.ImageUrl = "../AO_Images/about16.png"
            ImgType.ToolTip = "TALRETO cannot evaluate this file format.Please contact technical support!"
        Else
            ImgType.ImageUrl = attach
        End If
    End Sub
    ''' <summary>
    ''' DocType "Link" removes only the link between this document and the opener's record. Any
    ''' other value deletes the document row together with its project and contact links. "Both"
    ''' also removes the file from disk.
    ''' </summary>
    Private Sub fp_DeleteDocument(ByVal DocType As String)
        ' The id comes from the query string, not from ViewState, so it still works on postbacks
        ' after the first load.
        Dim docId As String = Request.QueryString("docId")
        ' The UNC path is resolved before any rows are deleted, so the lookup runs while the
        ' document record still exists.
        Dim docPath = Document.getdocFileUNCPath(docId, False, "")
        If Not docId = "" Then
            If DocType.ToUpper = "LINK" Then
                ' hdnopner tells the two callers apart. "CONTACT" unlinks from the session's
                ' ContactId; anything else unlinks from the session's project id "pid". Guid.Parse
                ' throws if that session value is missing or malformed.
                If hdnopner.Value.ToUpper = "CONTACT" Then
                    Document.Delete_document_Link(Guid.Parse(docId), Guid.Parse(Session("ContactId").ToString()), "CONTACT")
                Else
                    Document.Delete_document_Link(Guid.Parse(docId), Guid.Parse(Session("pid").ToString()), "PROJECT")
                End If
            Else
                Dim doc As New Document
                Dim document_project As New document_project
                Dim document_contact As New document_contact
                doc.Delete_document(Guid.Parse(docId))
                document_project.Delete_document_project(Guid.Parse(docId), docId)
                document_contact.Delete_document_contact(Guid.Parse(docId), docId)
                If (DocType = "Both" And docPath.ToString() <> Nothing) Then
                    If System.IO.File.Exists(docPath) Then
                        System.IO.File.Delete(docPath)
                    End If
                End If
            End If
        End If
        ' After a delete the popup closes itself and asks the opener to refresh with 'DocDeleted'.
        ' The script's try/catch keeps a closed or unrelated opener from raising a script error.
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "closeme", "window.close();try{window.opener.window.refreshPage('DocDeleted');}catch(e){}", True)
    End Sub
    Private Sub fp_FillDocData()
        Try
            Dim Docdr As New DataTable
            Dim sqlDoc As String
            ' The left join to document_project can return one row per linked project. Only the
            ' first row is used.
            sqlDoc = "SELECT d.*,ut.clc_user_name,dp.project_id FROM document d left join user_table ut on d.created_by_id = ut.user_id Left join document_project dp on d.document_id=dp.document_id WHERE d.document_id='" & fp_SqlText(ViewState("docId")) & "'"
            Docdr = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sqlDoc)
            If Docdr.Rows.Count > 0 Then
                If Not Docdr.Rows(0).Item("document_date").ToString = "" Then
                    txtdate.Text = CDate(Docdr.Rows(0).Item("document_date").ToString).Date.ToString
                End If
                txtDescription.Text = Docdr.Rows(0).Item("description").ToString
                txtTitle.Text = Docdr.Rows(0).Item("Title")
                txtViewOn.Text = Docdr.Rows(0).Item("last_viewed_date").ToString
                txttype.Text = Docdr.Rows(0).Item("clc_file_type").ToString
                txtprojNumber.Text = Docdr.Rows(0).Item("clc_project_number").ToString
                txtprojName.Text = Docdr.Rows(0).Item("clc_project_name").ToString
                txtdocPath.Text = Docdr.Rows(0).Item("file_unc_path").ToString
                ' The path is kept in ViewState because later postbacks have no database read.
                ' fp_DocPath reads it back for saving, downloading and thumbnails.
                ViewState("docPath") = txtdocPath.Text
                txtDocName.Text = Docdr.Rows(0).Item("file_name").ToString
                ' A thumbnail flag of "1" is set by loadThumbnailBtn_Click, so once a preview has
                ' been generated it is rebuilt automatically on every later open.
                If Docdr.Rows(0).Item("thumbnail").ToString = "1" Then
                    fp_LoadThumbnail()
                End If
                Dim fi2 As New System.IO.FileInfo(Docdr.Rows(0).Item("file_unc_path").ToString)
                ' Only the containing folder is exposed to the client, through hdnDocPath.
                hdnDocPath.Value = fi2.Directory.FullName
                Hidden_Project_Name.Value = Docdr.Rows(0).Item("project_id").ToString
                sqlDoc = "SELECT clc_user_name FROM user_table WHERE user_id='" & fp_SqlText(Docdr.Rows(0).Item("last_viewed_by_id").ToString) & "';"
                sqlDoc = gf_ExecuteQueryScalar(sqlDoc, HttpContext.Current.Session("cnGlobal"))
                txtViewBy.Text = sqlDoc
                ' The project used for the contact dropdown comes from the session project "pid"
                ' first, then from the document's own clc_project_id, and otherwise is Nothing,
                ' which makes fp_Fill_Project_Contact_Dropdownlist skip filling.
                If Not Session("pid") Is Nothing Then
                    ViewState("projectId") = Session("pid")
                ElseIf Docdr.Rows(0).Item("clc_project_id").ToString() <> "" Then
                    ViewState("projectId") = Docdr.Rows(0).Item("clc_project_id")
                Else
                    ViewState("projectId") = Nothing
                End If
                ' hdnIsDocExists tells the client whether the file is reachable at load time. An
                ' empty or invalid path lands in the Catch, which also reports False.
                Dim docFile As New System.IO.FileInfo(txtdocPath.Text)
                If docFile.Exists = True Then
                    hdnIsDocExists.Value = True
                Else
                    hdnIsDocExists.Value = False
                End If

            End If
        Catch ex As Exception
            hdnIsDocExists.Value = False
        End Try

    End Sub
    Private Sub fp_bind_grdcontacts()
        Dim docContactDt As New DataTable
        ' Column 0 of the result, document_contact_id, is what grd_Contacts_DeleteCommand reads
        ' from the row's first cell, so the column order must stay.
        Dim sqlcontact As String = "Select DC.document_contact_id,C.contact_name,C.company_name FROM document_contact DC INNER JOIN contact C ON DC.contact_id=C.contact_id AND DC.document_id='" & fp_SqlText(ViewState("docId")) & "' ORDER BY C.contact_name;"
        docContactDt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sqlcontact)

        grd_Contacts.DataSource = docContactDt
        grd_Contacts.DataBind()
        ' The dropdown is refilled on every rebind, so adds and deletes show up in both lists.
        fp_Fill_Project_Contact_Dropdownlist()
    End Sub
    Private Sub fp_UpdateDocData()
        Try
            Dim docCls As New Document
            With docCls
                .description = txtDescription.Text
                .title = txtTitle.Text
                .last_viewed_by_id = Guid.Parse(CStr(Session("gs_user_id")))
                ' The last-viewed date is stamped only when one was already shown. It uses the
                ' client's date from the session when present, otherwise the server clock, and the
                ' viewer is always set to the current user.
                If txtViewOn.Text <> "" Then
                    If Not Session("ClientDate") Is Nothing Then
                        .last_viewed_date = CType(Session("ClientDate").Date, Date)
                    Else
                        .last_viewed_date = Date.Now
                    End If
                End If

                ' An empty type box leaves the stored file type unchanged instead of blanking it.
                If txttype.Text <> "" Then
                    .clc_file_type = txttype.Text
                End If
                .clc_project_number = txtprojNumber.Text
                .clc_project_name = txtprojName.Text
                ' The path is saved from ViewState, not from the txtdocPath box.
                .doc_path = fp_DocPath()
                .file_name = txtDocName.Text

                .Update_document(Guid.Parse(ViewState("docId")))
            End With
        Catch ex As Exception
            ' Rethrows unchanged, so a failed save surfaces in btnDone_Click and the
            ' window-closing script is never registered.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Saves first. The popup closes and refreshes its opener only if the save did not throw.
    ''' </summary>
    Protected Sub btnDone_Click(sender As Object, e As EventArgs) Handles btnDone.Click
        fp_UpdateDocData()
        ClientScript.RegisterStartupScript(Me.Page.GetType(), "closeme", "<script> window.close();try{window.opener.window.refreshPage();}catch(e){}</script>")
    End Sub
    Private Sub fp_Fill_Project_Contact_Dropdownlist()
        ' No project means no project contacts to offer. The dropdown keeps whatever items it
        ' already had.
        If ViewState("projectId") Is Nothing Then
            Exit Sub
        End If

        Dim Project_Id As String = ViewState("projectId").ToString()
        If Project_Id = "" Then
            Exit Sub
        End If

        Dim sqlStr As String = ""

        ' Only active project contacts are listed. When a role exists it is appended to the name
        ' after " - ", for example a contact with a role shows as "name - role".
        sqlStr = "SELECT contact.contact_id,case when contact_role is null then contact.contact_name else contact.contact_name + ' - ' + contact_role end as contact_name" & _
                     " FROM project_contact, contact" & _
                     " WHERE project_contact.project_id = '" & fp_SqlText(Project_Id) & "' AND project_contact.is_active = 1 AND contact.contact_id = project_contact.contact_id" & _
                     " ORDER BY contact.contact_name "

        ' The query text is kept in ViewState under "_SQLContacts".
        ViewState("_SQLContacts") = sqlStr
        Dim dt As New DataTable
        Dim dr As DataRow = dt.NewRow
        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sqlStr)
        ' A blank first row with Guid.Empty as its value gives the list an empty choice.
        ' btnAddAllContact_Click skips it by its empty text.
        dr = dt.NewRow
        dr(1) = ""
        dr(0) = Guid.Empty
        dt.Rows.InsertAt(dr, 0)
        ddlprojectContact.Items.Add("")
        ddlprojectContact.DataSource = dt
        ddlprojectContact.DataTextField = "Contact_Name"
        ddlprojectContact.DataValueField = "contact_id"
        ddlprojectContact.DataBind()
        dt.Dispose()

    End Sub
    Private Sub downLoadFile()
        Try
            Dim filePath As String = fp_DocPath()
            Document.gf_DownloadFile(Me, filePath, "")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub grd_Contacts_DeleteCommand(source As Object, e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles grd_Contacts.DeleteCommand
        Dim documents As New document_contact
        ' The first cell holds document_contact_id from the grid query. The grid is rebound
        ' afterwards so the removed row disappears.
        documents.Delete_document_contact(Guid.Parse(e.Item.Cells(0).Text), "")
        fp_bind_grdcontacts()
    End Sub

    Protected Sub btnAddContact_Click(sender As Object, e As EventArgs) Handles btnAddContact.Click
        Try
            ' hdn_contact is expected to carry the chosen contact's id as a GUID string.
            Dim drCt As String    'count of existing links to the contact
            Dim dcCt As document_contact    'document contact object
            Dim sqlStr As String 'sql command string

            dcCt = New document_contact
            sqlStr = ""

            ' Counts existing links for this document and contact under ol_client_id 1. A new link
            ' is inserted only when the count is 0, so adding the same contact twice leaves one
            ' link.
            sqlStr = "SELECT COUNT(dc.document_id) FROM document_contact dc WHERE dc.ol_client_id = 1 AND dc.document_id = '" & fp_SqlText(ViewState("docId").ToString) & "' AND dc.contact_id = '" & fp_SqlText(hdn_contact.Value.ToString) & "'"
            drCt = gf_ExecuteQueryScalar(sqlStr, HttpContext.Current.Session("cnGlobal"))
            If CInt(drCt) = 0 Then
                dcCt.document_contact_id = Guid.NewGuid
                dcCt.contact_id = Guid.Parse(hdn_contact.Value)
                dcCt.ol_client_id = 1
                dcCt.document_id = Guid.Parse(ViewState("docId").ToString)
                dcCt.Insert_document_contact()
            End If
            fp_Fill_Project_Contact_Dropdownlist()
            fp_bind_grdcontacts()
        Catch ex As Exception

        End Try
    End Sub

    Protected Sub btnAddAllContact_Click(sender As Object, e As EventArgs) Handles btnAddAllContact.Click
        Try
            Dim drCt As String    'count of existing links to the contact
            Dim dcCt As document_contact    'document contact object
            Dim sqlStr As String 'sql command string

            ' One document_contact object is reused across the loop. Each insert gets a fresh
            ' document_contact_id, so the rows stay distinct.
            dcCt = New document_contact
            sqlStr = ""
            For i = 0 To ddlprojectContact.Items.Count - 1
                ' Skips the blank placeholder entry inserted at index 0. Every other item goes
                ' through the same duplicate check as btnAddContact_Click.
                If ddlprojectContact.Items(i).Text = "" Then

                Else
                    sqlStr = "SELECT COUNT(dc.document_id) FROM document_contact dc WHERE dc.ol_client_id = 1 AND dc.document_id = '" & fp_SqlText(ViewState("docId").ToString) & "' AND dc.contact_id = '" & fp_SqlText(ddlprojectContact.Items(i).Value) & "'"
                    drCt = gf_ExecuteQueryScalar(sqlStr, HttpContext.Current.Session("cnGlobal"))
                    If CInt(drCt) = 0 Then
                        dcCt.document_contact_id = Guid.NewGuid
                        dcCt.contact_id = Guid.Parse(ddlprojectContact.Items(i).Value)
                        dcCt.ol_client_id = 1
                        dcCt.document_id = Guid.Parse(ViewState("docId").ToString)
                        dcCt.Insert_document_contact()
                    End If
                End If
            Next

            fp_Fill_Project_Contact_Dropdownlist()
            fp_bind_grdcontacts()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds the preview now and sets the document's thumbnail flag, so fp_FillDocData rebuilds it
    ''' automatically on later opens.
    ''' </summary>
    Protected Sub loadThumbnailBtn_Click(sender As Object, e As EventArgs) Handles loadThumbnailBtn.Click
        fp_LoadThumbnail()
        Dim sqlDoc As String = "UPDATE document SET thumbnail='1' WHERE document_id='" & fp_SqlText(ViewState("docId").ToString) & "'"
        gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), sqlDoc)
    End Sub

    ''' <summary>
    ''' Works only when the document's type box reads "IMAGE", ignoring case and surrounding spaces.
    ''' The thumbnail is always rebuilt from the original file, so rotations do not add up: pressing
    ''' Right twice still yields a single 90 degree turn.
    ''' </summary>
    Private Sub fp_LoadThumbnail(Optional ByVal flipval As String = "")
        Try
            If txttype.Text.Trim.ToUpper = "IMAGE" Then
                If fp_DocPath().Trim <> "" Then
                    Document.gf_Create_Directory(Server.MapPath("~\AOPhotos\Thumbnails"))
                    Dim ext As String = System.IO.Path.GetExtension(fp_DocPath().Trim)
                    ' The name is "thumbnail_" followed by the document GUID as 32 hex digits
                    ' without dashes (format "N") and the source extension. Each document
                    ' therefore has exactly one thumbnail file, which is replaced on each call.
                    Dim thumbName As String = "thumbnail_" + Guid.Parse(ViewState("docId").ToString).ToString("N") + ext
                    If System.IO.File.Exists(Server.MapPath("~\AOPhotos\Thumbnails") + "\" + thumbName) = True Then
                        System.IO.File.Delete(Server.MapPath("~\AOPhotos\Thumbnails") + "\" + thumbName)
                    End If
                    ' The Using block releases the source file handle after the thumbnail has been
                    ' saved.
                    Using img As System.Drawing.Image = System.Drawing.Image.FromFile(fp_DocPath().Trim)
                    If flipval = "Left" Then
                        img.RotateFlip(Drawing.RotateFlipType.Rotate270FlipNone)
                    ElseIf flipval = "Right" Then
                        img.RotateFlip(Drawing.RotateFlipType.Rotate90FlipNone)
                    ElseIf flipval = "Vertical" Then
                        ' Rotating 180 degrees and then flipping on X gives the same result as a
                        ' plain vertical flip.
                        img.RotateFlip(Drawing.RotateFlipType.Rotate180FlipX)
                    ElseIf flipval = "Horizontal" Then
                        img.RotateFlip(Drawing.RotateFlipType.RotateNoneFlipX)
                    End If
                    img.Save(Server.MapPath("~\AOPhotos\Thumbnails") + "\" + thumbName)
                    ' Sized from the dimensions after rotation, so a quarter turn swaps which side
                    ' gets limited.
                    fp_SetProportion(img.Width, img.Height)
                    End Using
                    imgLoadDoc.ImageUrl = "..\AOPhotos\Thumbnails\" + thumbName
                End If

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Scales the preview to fit within 502 by 338 while keeping the aspect ratio, width first and
    ''' then height. For example, 1004x800 becomes 502x400 at ratio 0.5. Height 400 is still over
    ''' 338, so ratio 338/400 = 0.845 gives 338x424. An image already within both limits keeps its
    ''' natural size.
    ''' </summary>
    Private Sub fp_SetProportion(ByVal width As Double, ByVal height As Double)
        Try
            Dim maxWidth As Double = 502
            Dim maxHeight As Double = 338
            Dim newSizeRatio As Double = 0
            If width > maxWidth Then
                newSizeRatio = maxWidth / width
                imgLoadDoc.Width = CInt(maxWidth)
                imgLoadDoc.Height = CInt(height * newSizeRatio)
                ' The scaled height is carried into the height check below, so it tests the
                ' already-shrunk size.
                height = height * newSizeRatio
                width = width * newSizeRatio
            End If
            If height > maxHeight Then
                newSizeRatio = maxHeight / height
                imgLoadDoc.Height = CInt(maxHeight)
                imgLoadDoc.Width = CInt(width * newSizeRatio)
                width = width * newSizeRatio
            End If
        Catch ex As Exception

        End Try
    End Sub

    Protected Sub btnRotateRight_Click(sender As Object, e As EventArgs) Handles btnRotateRight.Click
        fp_LoadThumbnail("Right")
    End Sub

    Protected Sub btnRotateLeft_Click(sender As Object, e As EventArgs) Handles btnRotateLeft.Click
        fp_LoadThumbnail("Left")
    End Sub

    Protected Sub btnRotateHorizontal_Click(sender As Object, e As EventArgs) Handles btnRotateHorizontal.Click
        fp_LoadThumbnail("Horizontal")
    End Sub

    Protected Sub btnRotateVertical_Click(sender As Object, e As EventArgs) Handles btnRotateVertical.Click
        fp_LoadThumbnail("Vertical")
    End Sub

    'file path of the document as loaded from the database
    Private Function fp_DocPath() As String
        ' Returns an empty string when no path has been loaded into ViewState, which makes
        ' fp_LoadThumbnail skip.
        Return Convert.ToString(ViewState("docPath"))
    End Function

    'escapes a value for use inside a quoted SQL string literal
    Private Function fp_SqlText(ByVal value As Object) As String
        ' For example, a'b becomes a''b. Nothing becomes an empty string.
        Return Convert.ToString(value).Replace("'", "''")
    End Function
End Class
