' Backs a page that edits a contact's miscellaneous data: the comment, keyword, referral,
' assigned-user, account and terms fields on the contact record, one main picture, and a grid of
' titled line items that can each carry a picture. Page_Load checks the session, loads everything
' on the first request and sends custom postbacks named UploadDoc, UploadLineItemPic, ChangePic
' and DeletePic to UploadImage. Each edit path writes through Contact or
' ContactMiscellaneousDetails and then calls fp_GetContactMiscellaneousInfo to query and bind
' again, so the grid shows stored state. Pictures are saved under ~\AOPhotos\ContactMisc, named by
' a record Guid plus the uploaded extension, and file deletions are limited to that folder by
' IsInContactMiscFolder. The session keys ContactId, cnGlobal and gs_ol_client are read
' throughout.
Imports System.Linq
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports System.Data.SqlClient
Imports System.IO
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Public Class Contact_Miscellaneous
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Page-level scratch shared by the loading methods; a page instance lives for one request, so
    ''' each handler sets these before use.
    ''' </summary>
    Dim sqlNativeHelper As SQLNative
    Dim dt As DataTable = Nothing
    Dim ds As DataSet = Nothing
    ''' <summary>
    ''' Holds whichever query was built last; fp_GetContactMiscellaneousInfo also reuses it to hold
    ''' the assigned user's name returned by the scalar query.
    ''' </summary>
    Dim ls_SQL As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A request whose session marker ID differs from the current SessionID is treated as
        ' expired: the timeout message is written and Response.End stops the page before any data
        ' is read.
        If Not Session("ID") = Session.SessionID Then
            Page.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' Hidden fields give client script the product flavor and mode.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        ' First load only: caches the Contacts security array in session, fills the fields and
        ' grid, and caches the terms list for autocomplete; postbacks keep control values from
        ' view state instead.
        If Not Page.IsPostBack Then
            Session("SecContact") = Security.gf_getSecurity(Security.SecModules.Contacts)
            fp_GetContactMiscellaneousInfo()
            fp_GetDatForAjaxSearch()
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Contacts, "Contact_Miscellaneous", Session("Contactid"))
        End If
        ' Client script raises postbacks with these names as the event target; for ChangePic and
        ' DeletePic the event argument carries the grid row index, which is converted to the Int32
        ' rowIndex parameter.
        If Request.Form(postEventSourceID) = "UploadDoc" OrElse Request.Form(postEventSourceID) = "UploadLineItemPic" OrElse Request.Form(postEventSourceID) = "ChangePic" OrElse Request.Form(postEventSourceID) = "DeletePic" Then
            If Request.Form(postEventSourceID) = "UploadLineItemPic" Then
                ' The new line item must be inserted first: bnnSave_Click stores its fresh Guid in
                ' ViewState("contacts_misc_id"), which UploadImage then uses to name the file and
                ' find the record.
                bnnSave_Click(Nothing, Nothing)
                UploadImage(Request.Form(postEventSourceID))
                ' Clearing the image path after each upload stops a later header save from writing
                ' this file name into the contact's misc_image.
                hdn_imgpath.Value = ""
                hdnBufferState.Value = "0"
            ElseIf Request.Form(postEventSourceID) = "UploadDoc" Then
                UploadImage(Request.Form(postEventSourceID))
                hdn_imgpath.Value = ""
                hdnBufferState.Value = "0"
            ElseIf Request.Form(postEventSourceID) = "ChangePic" Then
                UploadImage(Request.Form(postEventSourceID), Request.Form(postEventArgumentID))
                hdn_imgpath.Value = ""
                hdnBufferState.Value = "0"
            Else
                UploadImage(Request.Form(postEventSourceID), Request.Form(postEventArgumentID))
                hdn_imgpath.Value = ""
                hdnBufferState.Value = "0"
            End If
        End If
    End Sub

    'Function to upload Image
    Private Sub UploadImage(isLineItem As String, Optional rowIndex As Int32 = 0)
        ' Handles all four picture actions. For every action except DeletePic, the upload must
        ' have a name with a dot and an extension from the list, otherwise the method returns
        ' without saving; the extension keeps its dot and case, e.g. photo.JPG gives .JPG.
        Dim extension As String = Nothing
        Try
            If isLineItem <> "DeletePic" Then
                If fileUploaddocument.FileName.Contains(".") = False Then
                    Exit Sub
                Else
                    ' Both lower and upper case are listed, and Contains ignores case, so mixed
                    ' case such as ".Png" is accepted.
                    Dim ImageArray() As String = {".png", ".jpg", ".jpeg", ".bmp", ".gif", ".tif", ".tiff", ".psd", ".PNG", ".JPG", ".JPEG", ".BMP", ".GIF", ".TIF", ".TIFF", ".PSD"}

                    Dim fi As New FileInfo(Me.fileUploaddocument.FileName)
                    Dim FileName As String = Me.fileUploaddocument.FileName
                    extension = fi.Extension
                    If ImageArray.Contains(extension, StringComparer.OrdinalIgnoreCase) = False Then
                        Exit Sub
                    Else
                        ' The ContactMisc folder is created on the first upload so SaveAs has a
                        ' target.
                        If System.IO.Directory.Exists(TimeLockRegLic.ff_LocalPath(Server.MapPath("~\AOPhotos\ContactMisc"))) = False Then
                            System.IO.Directory.CreateDirectory(TimeLockRegLic.ff_LocalPath(Server.MapPath("~\AOPhotos\ContactMisc")))
                        End If
                    End If
                End If
            End If
            ' UploadDoc replaces the contact's main picture: the file is named by ContactId, so a
            ' later upload with the same extension overwrites it, and fp_SaveMiscellaneousDetails
            ' then stores the name with the other header fields. Example: ContactId G and file
            ' logo.png give G.png.
            If isLineItem = "UploadDoc" Then
                Dim path As String
                path = Server.MapPath("~\AOPhotos\ContactMisc\" & Session("ContactId") & extension)
                Me.fileUploaddocument.SaveAs(TimeLockRegLic.ff_LocalPath(Server.MapPath("~\AOPhotos\ContactMisc\" & Session("ContactId") & extension)))
                LogoPic.ImageUrl = "..\AOPhotos\ContactMisc\" & Session("ContactId") & extension
                hdn_imgpath.Value = Session("ContactId") & extension
                fp_SaveMiscellaneousDetails()
            ElseIf isLineItem = "UploadLineItemPic" Then
                ' The line-item file is named by the Guid that bnnSave_Click just inserted, and
                ' that record's image column is updated to match before the grid is reloaded.
                Dim path As String
                path = Server.MapPath("~\AOPhotos\ContactMisc\" & Me.ViewState("contacts_misc_id").ToString() & extension)
                Me.fileUploaddocument.SaveAs(TimeLockRegLic.ff_LocalPath(Server.MapPath("~\AOPhotos\ContactMisc\" & Me.ViewState("contacts_misc_id").ToString() & extension)))
                hdn_imgpath.Value = Me.ViewState("contacts_misc_id").ToString() & extension
                Dim contacts_misc_id As Guid = Me.ViewState("contacts_misc_id")
                Dim updatedata As New ContactMiscellaneousDetails(contacts_misc_id)
                updatedata.image = hdn_imgpath.Value
                updatedata.UpdateMiscellaneousDetails()
                fp_GetContactMiscellaneousInfo()
            ElseIf isLineItem = "ChangePic" Then
                ' The row index from the postback argument selects the grid row; cell 0 holds the
                ' line item's Guid, which names the file and identifies the record whose image
                ' column is rewritten.
                Dim rowidx As Int32 = rowIndex
                Dim row = gridContactMiscellaneous.Rows(rowidx)
                Dim strId As String = gridContactMiscellaneous.Rows(rowidx).Cells(0).Text.ToString()
                Dim path As String
                path = Server.MapPath("~\AOPhotos\ContactMisc\" & strId & extension)
                Me.fileUploaddocument.SaveAs(TimeLockRegLic.ff_LocalPath(Server.MapPath("~\AOPhotos\ContactMisc\" & strId & extension)))
                hdn_imgpath.Value = strId.ToString() & extension
                Dim contacts_misc_id As Guid = Guid.Parse(strId)
                Dim updatedata As New ContactMiscellaneousDetails(contacts_misc_id)
                updatedata.image = hdn_imgpath.Value
                updatedata.UpdateMiscellaneousDetails()
                fp_GetContactMiscellaneousInfo()
            Else
                ' DeletePic: rows whose picture is still the placeholder set in RowDataBound are
                ' skipped, so only rows with a stored image reach DeleteLineItemPicture.
                Dim rowidx As Int32 = rowIndex
                Dim row = gridContactMiscellaneous.Rows(rowidx)
                Dim strId As String = gridContactMiscellaneous.Rows(rowidx).Cells(0).Text.ToString()
                Dim imageUrl As String = CType(gridContactMiscellaneous.Rows(rowidx).FindControl("LogoPicLineItem"), Image).ImageUrl
                If (imageUrl <> "~\images\LogoError.png") Then
                    DeleteLineItemPicture(strId, rowidx)
                    CType(gridContactMiscellaneous.Rows(rowidx).FindControl("LogoPicLineItem"), Image).ImageUrl = "../images/LogoError.png"
                    fp_GetContactMiscellaneousInfo()
                End If
            End If
        Catch ex As Exception
            ' Any failure in these branches, including Guid parsing, file IO and the exception
            ' rethrown by DeleteLineItemPicture, is shown to the user as one alert instead of an
            ' error page.
            ClientScript.RegisterStartupScript(Me.GetType(), "UploadImageError", "alert('The picture could not be updated.');", True)
        End Try
    End Sub

    'function to save miscellaneous
    Private Sub fp_SaveMiscellaneousDetails()
        ' Writes the header fields back to the contact record; does nothing if no ContactId is in
        ' session.
        hdnBufferState.Value = "0"
        If Not Session("ContactId") Is Nothing Then
            Dim MiscUpdateContact As New Contact(Guid.Parse(Session("ContactId")))
            MiscUpdateContact.misc_comments = txt_Comments.Text.Trim()
            MiscUpdateContact.misc_keywords = txt_Keywords.Text.Trim()
            MiscUpdateContact.misc_referred = txt_Referred.Text.Trim()
            If (Not String.IsNullOrEmpty(hdnAssignedToID.Value)) Then
                ' On an unparsable value TryParse yields Guid.Empty, which is what misc_assignedto
                ' receives.
                Guid.TryParse(hdnAssignedToID.Value, MiscUpdateContact.misc_assignedto)
            End If
            ' The image name is only written when an upload has set it, so saving the text fields
            ' keeps the existing picture.
            If (hdn_imgpath.Value <> "") Then
                MiscUpdateContact.misc_image = hdn_imgpath.Value
            End If
            MiscUpdateContact.account_number = txt_Acct.Text.Trim()
            ' An empty hidden terms value stores Guid.Empty; a non-empty value must be a Guid or
            ' Guid.Parse throws.
            MiscUpdateContact.terms = If((Hidden_Terms.Value <> ""), Guid.Parse(Hidden_Terms.Value), Guid.Empty)
            MiscUpdateContact.Update()
        End If
    End Sub

    'function get details from contacts and contact_misc to bind in textboxes and grid
    Private Sub fp_GetContactMiscellaneousInfo()
        ' Reloads the header fields and the grid from the database.
        sqlNativeHelper = New SQLNative()
        If Not (Session("ContactId") Is Nothing) OrElse Session("ContactId") <> "" Then

            ' Terms come from a left join, so a contact with no matching value list entry still
            ' returns its row with a null description; single quotes in the id are doubled for the
            ' SQL literal.
            ls_SQL = "SELECT misc_assignedto,misc_comments,misc_keywords,misc_referred,contact_name,misc_image,account_number,vl.description as terms,contact.terms as terms_id FROM contact LEFT JOIN value_lists_values vl ON contact.terms =  vl.vl_values_id WHERE contact_id = '" & Session("ContactId").ToString().Replace("'", "''") & "' "
            ds = sqlNativeHelper.ExecuteSqlDataSet(ls_SQL)
            If Not ds Is Nothing Then
                If ds.Tables(0).Rows.Count > 0 Then
                    txt_Comments.Text = Convert.ToString(ds.Tables(0).Rows(0)("misc_comments"))
                    txt_Keywords.Text = Convert.ToString(ds.Tables(0).Rows(0)("misc_keywords"))
                    txt_Referred.Text = Convert.ToString(ds.Tables(0).Rows(0)("misc_referred"))
                    ' misc_assignedto is matched against Contact.user_id so the box shows the
                    ' assigned person's name rather than the stored Guid.
                    ls_SQL = "SELECT Contact_name FROM Contact WHERE user_id ='" & Convert.ToString(ds.Tables(0).Rows(0)("misc_assignedto")).Replace("'", "''") & "';"
                    ls_SQL = gf_ExecuteQueryScalar(ls_SQL, CType(Session("cnGlobal"), SqlConnection))
                    txt_AssignedTo.Text = ls_SQL
                    txt_Acct.Text = Convert.ToString(ds.Tables(0).Rows(0)("account_number"))
                    txt_Terms.Text = ds.Tables(0).Rows(0)("terms") & ""
                    Hidden_Terms.Value = Convert.ToString(ds.Tables(0).Rows(0)("terms_id"))
                    ' The stored file name becomes a URL relative to this page's folder.
                    LogoPic.ImageUrl = "..\AOPhotos\ContactMisc\" & Convert.ToString(ds.Tables(0).Rows(0)("misc_image"))
                End If
            End If
        End If

        If Not (Session("ContactId") Is Nothing) OrElse Session("ContactId") <> "" Then
            ' Line items for the same contact; column order matters because RowDataBound reads the
            ' image by position 5.
            ls_SQL = "select contacts_misc_id,field_name,field_value,contact_id,notes_secure,image FROM contact_misc where contact_id = '" & Session("ContactId").ToString().Replace("'", "''") & "' "
        End If

        gridContactMiscellaneous.DataSource = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), ls_SQL)
        gridContactMiscellaneous.DataBind()
        ' An empty result is replaced by a placeholder row carrying "No Miscellaneous details!" in
        ' cell 0, which the delete command and PreRender test for.
        If Not (Session("ContactId") Is Nothing) OrElse Session("ContactId") <> "" Then
            If (gridContactMiscellaneous.Rows.Count <= 0) Then
                Dim nowork As New Contact()
                nowork.ShowNoResultFound(DirectCast(gridContactMiscellaneous.DataSource, DataTable), gridContactMiscellaneous, "No Miscellaneous details!")
            End If
        End If
    End Sub

    'function performed on RowCommand i.e update, delete
    Private Sub gridContactMiscellaneous_RowCommand(sender As Object, e As GridViewCommandEventArgs) Handles gridContactMiscellaneous.RowCommand
        ' Insert reads the footer row text boxes; sort_order is SelectedIndex + 1, so with no
        ' selected row (-1) a new item gets 0.
        If e.CommandName = "Insert" Then
            Dim insertdata As New ContactMiscellaneousDetails()
            Dim txt_TitleFooter As TextBox = CType(gridContactMiscellaneous.FooterRow.Cells(0).FindControl("txt_TitleFooter"), TextBox)
            Dim txt_DescriptionFooter As TextBox = CType(gridContactMiscellaneous.FooterRow.Cells(0).FindControl("txt_DescriptionFooter"), TextBox)
            Dim txt_SecurityNotesFooter As TextBox = CType(gridContactMiscellaneous.FooterRow.Cells(0).FindControl("txt_SecurityNotesFooter"), TextBox)
            Dim LogoPicFooter As Image = CType(gridContactMiscellaneous.FooterRow.Cells(0).FindControl("LogoPicFooter"), Image)
            insertdata.contacts_misc_id = Guid.NewGuid
            insertdata.field_name = txt_TitleFooter.Text.Trim()
            insertdata.field_value = txt_DescriptionFooter.Text.Trim()
            insertdata.sort_order = gridContactMiscellaneous.SelectedIndex + 1
            insertdata.shuffle = 0
            insertdata.ol_client_id = Session("gs_ol_client")
            insertdata.contact_id = Guid.Parse(Session("ContactId"))
            insertdata.notes_secure = txt_SecurityNotesFooter.Text.Trim()
            insertdata.InsertMiscellaneousDetails()
            CType(gridContactMiscellaneous.FooterRow.FindControl("txt_TitleFooter"), TextBox).Focus()
        End If

        ' UpdateRow takes the row index from CommandArgument and uses row 0 when the argument is
        ' empty.
        If e.CommandName = "UpdateRow" Then
            Dim rowidx As Int32
            If e.CommandArgument <> "" Then
                rowidx = e.CommandArgument.ToString()
            End If
            Dim row = gridContactMiscellaneous.Rows(rowidx)
            Dim txt_Title As TextBox = CType(row.FindControl("txt_Title"), TextBox)
            Dim txt_Description As TextBox = CType(row.FindControl("txt_Description"), TextBox)
            Dim txt_SecurityNotes As TextBox = CType(row.FindControl("txt_SecurityNotes"), TextBox)
            Dim updatedata As ContactMiscellaneousDetails = Nothing
            Try
                ' A cell that does not hold a Guid, such as the placeholder row, ends the command
                ' without saving and without binding again.
                updatedata = New ContactMiscellaneousDetails(Guid.Parse(gridContactMiscellaneous.Rows(rowidx).Cells(0).Text.ToString()))
            Catch ex As Exception
                Exit Sub
            End Try
            updatedata.field_name = txt_Title.Text.Trim()
            updatedata.field_value = txt_Description.Text.Trim()
            updatedata.sort_order = gridContactMiscellaneous.SelectedIndex
            updatedata.shuffle = 0
            updatedata.ol_client_id = Session("gs_ol_client")
            updatedata.contact_id = Guid.Parse(Session("ContactId"))
            updatedata.notes_secure = txt_SecurityNotes.Text.Trim()
            updatedata.UpdateMiscellaneousDetails()
            CType(row.FindControl("txt_Title"), TextBox).Focus()
        End If

        If e.CommandName = "deleterow" Then
            Dim dltData As New ContactMiscellaneousDetails()
            ' The clicked button's NamingContainer is its GridViewRow, so the row is found without
            ' a command argument; the placeholder row is skipped.
            Dim cmdsrc As GridViewRow = CType(CType(e.CommandSource, Control).NamingContainer, GridViewRow)
            Dim rowid As String = CType(cmdsrc.Cells(0), DataControlFieldCell).Text
            If rowid <> "No Miscellaneous details!" Then
                dltData.DeleteMiscellaneousDetails(Guid.Parse(rowid))
            End If
        End If
        ' After any command, editing ends and the grid is queried again so it matches the
        ' database.
        gridContactMiscellaneous.EditIndex = -1

        hdnBufferState.Value = "0"
        fp_GetContactMiscellaneousInfo()

    End Sub

    'call save function on click
    Private Sub cmdSave_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles cmdSave.Click
        fp_SaveMiscellaneousDetails()
    End Sub

    'call save function on click
    Private Sub lnkSave_Click(sender As Object, e As System.EventArgs) Handles lnkSave.Click
        ' The link reuses the image button's handler, so both controls save the header fields the
        ' same way.
        cmdSave_Click(Nothing, Nothing)
    End Sub

    'call save function on adding new miscellaneous into grid
    Protected Sub bnnSave_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles bnnSave.Click
        ' Adds a line item from the page-level title, description and security notes boxes; it
        ' exits when the grid has no footer row.
        Dim insertdata As New ContactMiscellaneousDetails()
        If (gridContactMiscellaneous.FooterRow Is Nothing) Then
            Exit Sub
        End If
        Dim txt_TitleFooter As TextBox = CType(gridContactMiscellaneous.FooterRow.Cells(0).FindControl("txt_TitleFooter"), TextBox)
        Dim txt_DescriptionFooter As TextBox = CType(gridContactMiscellaneous.FooterRow.Cells(0).FindControl("txt_DescriptionFooter"), TextBox)
        Dim txt_SecurityNotesFooter As TextBox = CType(gridContactMiscellaneous.FooterRow.Cells(0).FindControl("txt_SecurityNotesFooter"), TextBox)
        Dim LogoPicFooter As Image = CType(gridContactMiscellaneous.FooterRow.Cells(0).FindControl("LogoPicFooter"), Image)

        insertdata.contacts_misc_id = Guid.NewGuid
        ' Kept in view state for the UploadLineItemPic path, which calls this method and then
        ' names the uploaded file after this Guid.
        Me.ViewState("contacts_misc_id") = insertdata.contacts_misc_id
        insertdata.field_name = txt_Title.Text.Trim()
        insertdata.field_value = txt_Description.Text.Trim()
        insertdata.sort_order = 1
        insertdata.shuffle = 0
        ' Any image name already in the hidden field is stored with the new item.
        insertdata.image = hdn_imgpath.Value
        insertdata.ol_client_id = Session("gs_ol_client")
        insertdata.contact_id = Guid.Parse(Session("ContactId"))
        insertdata.notes_secure = txt_SecurityNotes.Text.Trim()
        insertdata.InsertMiscellaneousDetails()
        fp_GetContactMiscellaneousInfo()
        ' Inputs are cleared after the grid reloads so the next item starts empty.
        txt_Title.Text = ""
        txt_Description.Text = ""
        txt_SecurityNotes.Text = ""
        hdnBufferState.Value = "0"
    End Sub

    'function to get terms from value_list_values table for autocomplete
    Private Sub fp_GetDatForAjaxSearch()
        ' Each entry joins the description and the value id with " |. ", e.g. description D and id
        ' G give "D |. G", so the client can split the id back out; the table is stored under the
        ' session key that the autocomplete script names in PreRender.
        ls_SQL = "SELECT distinct description + ' |. ' +  CAST(vl_values_id AS VARCHAR(100))  as ID From value_lists_values WHERE vl_id= 6 ORDER BY id Asc;"
        Session("Contact_Terms") = gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), ls_SQL, 0, 4, Session("MaximumRecords"), True)
    End Sub

    'function to get value from data row 
    Private Function getPropertyValue(ByVal pname As Object) As Object
        Dim myDr As DataRow

        ' DBNull is mapped to Nothing so callers get one empty marker for a missing or null
        ' column.
        If (Not myDr(pname.ToString()) Is Nothing) Then
            If (myDr(pname.ToString()) Is DBNull.Value) Then
                Return Nothing
            Else
                Return myDr(pname.ToString())
            End If
        Else
            Return Nothing
        End If
    End Function

    'perform actions before page pre_render
    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' Typing in or focusing the terms box clears any text containing '[' and asks GetItems for
        ' matches from the Contact_Terms session list; browser autocomplete is turned off so it
        ' does not cover that list.
        txt_Terms.Attributes.Add("onkeyup", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Contact_Terms',false,'','')")
        txt_Terms.Attributes.Add("autocomplete", "off")
        txt_Terms.Attributes.Add("onfocus", "javascript:if(this.value.indexOf('[')>=0)this.value='';GetItems(this,event,'Contact_Terms',false);")
        ' Fetched again when absent, since the check below indexes into it.
        If Session("SecContact") Is Nothing Then
            Session("SecContact") = Security.gf_getSecurity(Security.SecModules.Contacts)
        End If
        'Hide security notes if permission denied.
        If (Session("SecContact")(4) = "0") Then
            ' When element 4 of the Contacts security array is "0", each row's security notes box
            ' is hidden, unless the first row is the placeholder.
            If (gridContactMiscellaneous.Rows.Count >= 0) Then
                For row As Integer = 0 To gridContactMiscellaneous.Rows.Count - 1
                    If (gridContactMiscellaneous.Rows(0).Cells(0).Text <> "No Miscellaneous details!") Then
                        CType(gridContactMiscellaneous.Rows(row).FindControl("txt_SecurityNotes"), TextBox).Visible = False
                    End If
                Next
            End If
        End If
        ' DataSource is only set when the grid was bound during this request; if that binding
        ' produced the placeholder row, the line items are queried and bound again before
        ' rendering.
        If gridContactMiscellaneous.DataSource IsNot Nothing Then
            If (gridContactMiscellaneous.Rows(0).Cells(0).Text.ToString() = "No Miscellaneous details!") Then
                If Not (Session("ContactId") Is Nothing) OrElse Session("ContactId") <> "" Then

                    ls_SQL = "select contacts_misc_id,field_name,field_value,contact_id,notes_secure,image FROM contact_misc where contact_id = '" & Session("ContactId").ToString().Replace("'", "''") & "' "
                End If

                gridContactMiscellaneous.DataSource = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), ls_SQL)
                gridContactMiscellaneous.DataBind()
                If Not (Session("ContactId") Is Nothing) OrElse Session("ContactId") <> "" Then
                    If (gridContactMiscellaneous.Rows.Count <= 0) Then
                        Dim nowork As New Contact()
                        nowork.ShowNoResultFound(DirectCast(gridContactMiscellaneous.DataSource, DataTable), gridContactMiscellaneous, "No Miscellaneous details!")
                    End If
                End If
            End If
        End If


    End Sub


    ' Function triger on delete button click on main image for contact

    Private Sub ImgDeleteMain_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImgDeleteMain.Click
        ' Deletes the contact's main picture file and clears misc_image; any failure is swallowed,
        ' and the image URL then stays as it was.
        hdnBufferState.Value = "0"
        Try
            Dim CurrentLogoContact2014 As New Contact(Guid.Parse(Session("ContactId")))
            Dim FileName As String = LogoPic.ImageUrl
            ' The image URL is mapped to a physical path; only an existing file inside the
            ' ContactMisc folder is deleted, and the record is updated only in that case.
            Dim fileInfo1 = New FileInfo(TimeLockRegLic.ff_LocalPath(Server.MapPath(FileName)))
            If fileInfo1.Exists AndAlso IsInContactMiscFolder(fileInfo1.FullName) Then
                fileInfo1.Delete()
                ' DBNull.Value.ToString returns an empty string, so the stored name becomes empty.
                CurrentLogoContact2014.misc_image = System.DBNull.Value.ToString
                CurrentLogoContact2014.Update()
            End If
            ' The picture is hidden even when no file was found.
            LogoPic.ImageUrl = ""
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Deletes a line item's picture file and empties its image column; the file path comes from
    ''' the row's current image URL and is checked against the ContactMisc folder. Exceptions are
    ''' rethrown so UploadImage's handler reports them.
    ''' </summary>
    Private Sub DeleteLineItemPicture(contact_misc_id As String, rowIndex As Int32)
        Try
            Dim updatedata As New ContactMiscellaneousDetails(Guid.Parse(contact_misc_id))
            Dim FileName As String = CType(gridContactMiscellaneous.Rows(rowIndex).FindControl("LogoPicLineItem"), Image).ImageUrl
            Dim fileInfo = New FileInfo(TimeLockRegLic.ff_LocalPath(Server.MapPath(FileName)))
            If fileInfo.Exists AndAlso IsInContactMiscFolder(fileInfo.FullName) Then
                fileInfo.Delete()
                updatedata.image = System.DBNull.Value.ToString
                updatedata.UpdateMiscellaneousDetails()
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Tests whether a path lies inside the ContactMisc folder after both paths are normalized. The
    ''' base gets exactly one trailing separator so a sibling folder with a longer name does not
    ''' match: with base C:\site\AOPhotos\ContactMisc\, C:\site\AOPhotos\ContactMisc\a.png passes,
    ''' while C:\site\AOPhotos\ContactMiscOld\a.png and C:\site\AOPhotos\ContactMisc\..\x.png fail,
    ''' since GetFullPath resolves the dots first. Case is ignored.
    ''' </summary>
    Private Function IsInContactMiscFolder(filePath As String) As Boolean
        Dim baseDir As String = System.IO.Path.GetFullPath(TimeLockRegLic.ff_LocalPath(Server.MapPath("~\AOPhotos\ContactMisc"))).TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        Return System.IO.Path.GetFullPath(filePath).StartsWith(baseDir, StringComparison.OrdinalIgnoreCase)
    End Function


    ''' <summary>
    ''' For each data row, wires the change and delete picture buttons to client functions with the
    ''' row's index, and sets the row picture from column 5 (image) of the bound table or from the
    ''' placeholder. Grid row N is read from table row N, so bound rows and grid rows must line up
    ''' one to one.
    ''' </summary>
    Private Sub gridContactMiscellaneous_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gridContactMiscellaneous.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            CType(e.Row.FindControl("btnNewUpdate"), ImageButton).Attributes.Add("onclick", "javascript:skipWarning=true;ChangePhoto(" & e.Row.RowIndex & ");return false;")
            CType(e.Row.FindControl("btnDelete"), ImageButton).Attributes.Add("onclick", "javascript:skipWarning=true;DeletePhoto(" & e.Row.RowIndex & ");return false;")
            If DirectCast(gridContactMiscellaneous.DataSource, DataTable).Rows(e.Row.RowIndex)(5).ToString() <> "" Then
                CType(e.Row.FindControl("LogoPicLineItem"), Image).ImageUrl = "~\AOPhotos\ContactMisc\" & DirectCast(gridContactMiscellaneous.DataSource, DataTable).Rows(e.Row.RowIndex)(5).ToString()
            Else
                CType(e.Row.FindControl("LogoPicLineItem"), Image).ImageUrl = "~\images\LogoError.png"
            End If
        End If
    End Sub

End Class
