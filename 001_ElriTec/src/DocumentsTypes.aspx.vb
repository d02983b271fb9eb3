Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BQTimeLock2014Net

''' <summary>
''' Page for maintaining document types (a name, PC and Mac extensions and a 32x32 icon per type,
''' shown in gridType) and the per-client project folder, project document and contact document
''' prefixes kept in the preferences table.
''' </summary>
Public Class DocumentsTypes
    Inherits System.Web.UI.Page

#Region "Page Events"
    ''' <summary>
    ''' On first load it prunes orphaned icon files, binds the grid and fills the prefix boxes. On
    ''' postback it dispatches on the event source posted by client script: "fp_AddNewType" adds a
    ''' type named by the event argument, "Attach_Document" uploads an icon and "RemoveMedia" clears
    ''' one.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        'Check the Session variable and see if the IDs are different
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' Registered on every request, postbacks included, so client script always finds the
        ' flavor and mode values.
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not IsPostBack Then
            fp_deleteUnncecessaryfiles()
            bindGrid()
            fp_FillControls()
        Else
            Dim pEventSourceID As String = Request.Form(postEventSourceID)
            If pEventSourceID.Equals("fp_AddNewType") Then
                Dim pArgument As String = Request.Form(postEventArgumentID)
                fp_AddNewType(pArgument)
            End If

            If pnlProj.Style("display") = "block" Then Beep()

            ' Each source ID is tested on its own, and a postback carries one event source, so at
            ' most one of these actions runs per request.
            If Request.Form(postEventSourceID).Trim() = "Attach_Document" Then
                fp_UploadImage()
            End If

            If Request.Form(postEventSourceID).Trim() = "RemoveMedia" Then
                fp_RemoveMedia()
            End If


        End If
        ' The page view is logged only on the first load, not on each postback.
        If Not IsPostBack Then
            gf_SaveUserPageView(Me, SecModules.Preferances, "Types:DocumentsTypes", "")
        End If

    End Sub

    ''' <summary>
    ''' Needs hdnPrefDocTypeId to hold the id of the row being edited. Any exception is swallowed,
    ''' so a failed upload simply leaves the grid as it was.
    ''' </summary>
    Private Sub fp_UploadImage()
        Try
            If hdnPrefDocTypeId.Value = "" Then
                Exit Sub
            End If

            If Not dlgFileUpload.FileName.Contains(".") Then
                Exit Sub
            End If
            'Allow only these types
            Dim pExtension As String
            ' Both spellings are listed because Contains is case-sensitive; "logo.JPG" yields
            ' ".JPG" and passes, while a mixed spelling such as ".Png" is not in the list and the
            ' upload is ignored.
            Dim arrExtensions() As String = {".png", ".jpg", ".jpeg", ".bmp", ".gif", ".tif", ".tiff", ".psd", ".PNG", ".JPG", ".JPEG", ".BMP", ".GIF", ".TIF", ".TIFF", ".PSD"}
            Dim fXtnsion As New System.IO.FileInfo(dlgFileUpload.FileName)
            pExtension = fXtnsion.Extension
            If Not arrExtensions.Contains(pExtension) Then Exit Sub


            gf_Create_Directory(Server.MapPath("~\AOPhotos\DocumentTypes"))
            ' The upload first lands under a random name, so the final file, whose name comes from
            ' the type id, can be deleted and rewritten while the upload is still open as the
            ' source image.
            Dim uid As Guid = Guid.NewGuid
            Dim newfilename As String = uid.ToString() & pExtension
            Dim pDocTypeId As Guid
            ' The hidden value must parse as a Guid; otherwise the method returns after creating
            ' the folder but before any file is written.
            If Not Guid.TryParse(hdnPrefDocTypeId.Value, pDocTypeId) Then Exit Sub
            ' For type id X and extension ".png" the final name is "X.png", so each type keeps one
            ' icon per extension and a new upload replaces the old one.
            Dim savedfilename As String = hdnPrefDocTypeId.Value & pExtension
            dlgFileUpload.SaveAs(Server.MapPath("..\AOPhotos\DocumentTypes\" & newfilename))
            dlgFileUpload.FileContent.Dispose()

            Dim ImageProperty As System.Drawing.Image
            ImageProperty = System.Drawing.Image.FromFile(Server.MapPath("..\AOPhotos\DocumentTypes\" & newfilename))

            ' The shrink helper is given a 32 by 32 target and the source's horizontal and
            ' vertical resolutions, converted to integers.
            ImageProperty = ff_ShrinkLogoImage(ImageProperty, 32, 32, CInt(ImageProperty.HorizontalResolution), CInt(ImageProperty.VerticalResolution))
            If System.IO.File.Exists(Server.MapPath("..\AOPhotos\DocumentTypes\" & savedfilename)) Then
                System.IO.File.Delete(Server.MapPath("..\AOPhotos\DocumentTypes\" & savedfilename))
            End If
            ImageProperty.Save(Server.MapPath("..\AOPhotos\DocumentTypes\" & savedfilename))
            Dim pref_document_typeObj As New pref_document_type
            ' The stored path uses the same relative form that fp_deleteUnncecessaryfiles queries
            ' for; if the two forms differed, the cleanup would delete icons that are still in
            ' use.
            pref_document_typeObj.clc_image_scaled = "..\AOPhotos\DocumentTypes\" & savedfilename
            pref_document_typeObj.Update_pref_document_type(Guid.Parse(hdnPrefDocTypeId.Value))
            gridType.DataSource = Nothing
            gridType.DataBind()
            bindGrid()
            ' Image.FromFile keeps the file locked until the image is disposed, so disposal must
            ' come before the temporary upload is deleted.
            ImageProperty.Dispose()
            If System.IO.File.Exists(Server.MapPath("..\AOPhotos\DocumentTypes\" & newfilename)) Then
                System.IO.File.Delete(Server.MapPath("..\AOPhotos\DocumentTypes\" & newfilename))
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' DBNull.Value.ToString is an empty string, so the row's path is blanked. The icon file stays
    ''' on disk until the next first load, when the cleanup finds no row pointing to it.
    ''' </summary>
    Private Sub fp_RemoveMedia()
        Try
            Dim pref_document_typeObj As New pref_document_type
            pref_document_typeObj.clc_image_scaled = System.DBNull.Value.ToString
            pref_document_typeObj.Update_pref_document_type(Guid.Parse(hdnPrefDocTypeId.Value))

            gridType.DataSource = Nothing
            gridType.DataBind()
            bindGrid()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs only on first load. For each file in the icon folder it counts rows whose
    ''' clc_image_scaled equals "..\AOPhotos\DocumentTypes\" plus the file name and deletes the file
    ''' when the count is 0. Quotes in the name are doubled for the SQL literal. Any error, such as
    ''' a missing folder, ends the loop silently.
    ''' </summary>
    Private Sub fp_deleteUnncecessaryfiles()
        Try
            For Each pFilePath As String In System.IO.Directory.GetFiles(Server.MapPath("..\AOPhotos\DocumentTypes"))
                Dim fiImageInfo As New System.IO.FileInfo(pFilePath)
                Dim pScalar As String
                If System.IO.File.Exists(pFilePath) Then
                    Dim ImageAddress As String = "..\AOPhotos\DocumentTypes\" & fiImageInfo.Name
                    pScalar = "SELECT count(pref_document_type_id) FROM pref_document_type WHERE clc_image_scaled='" & ImageAddress.Replace("'", "''") & "';"
                    pScalar = gf_ExecuteQueryScalar(pScalar, Web.HttpContext.Current.Session("cnGlobal"))

                    If CInt(pScalar) = 0 Then
                        System.IO.File.Delete(fiImageInfo.FullName)
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Cell 0 carries the type id. Only the type row is deleted here; the grid is rebound to drop
    ''' it.
    ''' </summary>
    Private Sub gridType_DeleteCommand(source As Object, e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridType.DeleteCommand
        Dim pref_document_typeObj As New pref_document_type
        pref_document_typeObj.Delete_pref_document_type(Guid.Parse(e.Item.Cells(0).Text))
        bindGrid()
    End Sub

    ''' <summary>
    ''' Header and footer rows are skipped. A blank data cell renders as "&amp;nbsp;", so both that
    ''' and an empty string leave the image URL unset.
    ''' </summary>
    Private Sub gridType_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridType.ItemDataBound
        If Not (e.Item.ItemType = ListItemType.Header Or e.Item.ItemType = ListItemType.Footer) Then
            If Not (e.Item.Cells(1).Text = "") And Not (e.Item.Cells(1).Text.Trim() = "&nbsp;") Then
                CType(e.Item.FindControl("imgext"), Image).ImageUrl = "~/UploadedImages/" & e.Item.Cells(1).Text
            End If
        End If
    End Sub


    ''' <summary>
    ''' Saves the edited name and extensions, then copies the new name onto every document whose
    ''' clc_file_type_id is this type's id, so existing documents show the renamed type.
    ''' </summary>
    Private Sub gridType_UpdateCommand(source As Object, e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridType.UpdateCommand
        Dim pref_document_typeObj As New pref_document_type
        pref_document_typeObj.ext_type = CType(e.Item.FindControl("txtType"), TextBox).Text
        pref_document_typeObj.ext_pc = CType(e.Item.FindControl("txtExtensionsPC"), TextBox).Text
        pref_document_typeObj.ext_mac = CType(e.Item.FindControl("txtExtensionsMAC"), TextBox).Text
        pref_document_typeObj.Update_pref_document_type(Guid.Parse(e.Item.Cells(0).Text))

        ' A blank name is stored on the type but not copied to documents.
        If pref_document_typeObj.ext_type.Trim() <> "" Then
            Dim pQuerystring As String
            pQuerystring = "UPDATE document SET clc_file_type='" & pref_document_typeObj.ext_type.Replace("'", "''") & "' WHERE clc_file_type_id='" & e.Item.Cells(0).Text & "';"
            gf_ExecuteQuery(Web.HttpContext.Current.Session("cnGlobal"), pQuerystring)
        End If

        bindGrid()

    End Sub

    Private Sub btnResettoDefaultFormat_Click(sender As Object, e As System.EventArgs) Handles btnResettoDefaultFormat.Click
        fp_Delete_Reset(True)
    End Sub

    Private Sub btnDeleteFormat_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles btnDeleteFormat.Click
        fp_Delete_Reset(False)
    End Sub

    ''' <summary>
    ''' The folder prefix is always saved, and txtHiddenFilePrefix picks which document prefix goes
    ''' with it: "1" means project, anything else means contact.
    ''' </summary>
    Protected Sub cmdSaveAs_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles cmdSaveAs.Click
        Dim dbPreferences As New preferences
        dbPreferences.project_folder_prefix = txtFolderPrefix.Text
        If txtHiddenFilePrefix.Text = "1" Then
            dbPreferences.project_document_prefix = txtProjectFilePrefix.Text
        Else
            dbPreferences.contact_document_prefix = txtContactFilePrefix.Text
        End If
        Dim pQuerystring As String = "SELECT pref_id FROM preferences WHERE ol_client_id = '" & Session("gs_ol_client") & "';"
        pQuerystring = gf_ExecuteQueryScalar(pQuerystring, Web.HttpContext.Current.Session("cnGlobal"))
        ' An empty scalar result is treated as no preferences row for this client, so a row is
        ' inserted with a new id; otherwise the found row is updated.
        If pQuerystring = "" Then
            dbPreferences.ol_client_id = Session("gs_ol_client")
            dbPreferences.pref_id = Guid.NewGuid
            dbPreferences.Insert_preferences()
        Else
            dbPreferences.Update_preferences(Guid.Parse(pQuerystring))
        End If

    End Sub

    ''' <summary>
    ''' cmdSaveAs_Click ignores its arguments, so passing Nothing is enough; the success message is
    ''' shown after the save returns.
    ''' </summary>
    Private Sub lnkSave_Click(sender As Object, e As System.EventArgs) Handles lnkSave.Click
        cmdSaveAs_Click(Nothing, Nothing)
        ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
    End Sub

    ''' <summary>
    ''' Fills the three prefix boxes from the first preferences row for the client; with no row the
    ''' boxes keep their markup values.
    ''' </summary>
    Sub fp_FillControls()
        Dim pQuerystring As String
        Dim pDataTable As DataTable
        pQuerystring = "Select project_folder_prefix, project_document_prefix, contact_document_prefix " &
                           "FROM [preferences] WHERE ol_client_id = " & Session("gs_ol_client") & " ;"
        pDataTable = gf_GetDataTable2(CType(Web.HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), pQuerystring)
        If Not Nothing Is pDataTable AndAlso pDataTable.Rows.Count > 0 Then
            txtFolderPrefix.Text = pDataTable.Rows(0)("project_folder_prefix").ToString()
            txtProjectFilePrefix.Text = pDataTable.Rows(0)("project_document_prefix").ToString()
            txtContactFilePrefix.Text = pDataTable.Rows(0)("contact_document_prefix").ToString()
        End If
    End Sub

    ''' <summary>
    ''' Loads every pref_document_type row, sorted by name, and is called after each change so the
    ''' grid shows what is stored.
    ''' </summary>
    Protected Sub bindGrid()
        Dim pQuerystring As String = "Select * FROM [pref_document_type] ORDER BY ext_type ASC;"
        gridType.DataSource = gf_GetDataTable2(CType(Web.HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), pQuerystring)
        gridType.DataBind()
    End Sub

#End Region

#Region "Functions"

    ''' <summary>
    ''' The new type gets a fresh id and the current client id; its extensions and icon are left for
    ''' later edits.
    ''' </summary>
    Sub fp_AddNewType(ByVal pType As String)
        Dim pref_document_typeObj As New pref_document_type
        pref_document_typeObj.ol_client_id = Session("gs_ol_client")
        pref_document_typeObj.pref_document_type_id = Guid.NewGuid
        pref_document_typeObj.ext_type = pType
        pref_document_typeObj.Insert_pref_document_type()
        bindGrid()

    End Sub

    ''' <summary>
    ''' pReset True writes the default token ("&lt;3&gt;" for project, "&lt;1&gt;" for contact) to
    ''' both the box and the database, while False clears it. txtHiddenFilePrefix chooses which
    ''' prefix is affected, using the same insert-or-update lookup as cmdSaveAs_Click.
    ''' </summary>
    Sub fp_Delete_Reset(Optional ByVal pReset As Boolean = False)
        Dim dbPreferences As New preferences
        If txtHiddenFilePrefix.Text = "1" Then
            If Not pReset Then
                txtProjectFilePrefix.Text = ""
                dbPreferences.project_document_prefix = ""
            Else
                txtProjectFilePrefix.Text = "<3>"
                dbPreferences.project_document_prefix = "<3>"
            End If

        Else
            If Not pReset Then
                txtContactFilePrefix.Text = ""
                dbPreferences.contact_document_prefix = ""
            Else
                txtContactFilePrefix.Text = "<1>"
                dbPreferences.contact_document_prefix = "<1>"
            End If

        End If

        Dim pQuerystring As String = "SELECT pref_id FROM preferences WHERE ol_client_id = '" & Session("gs_ol_client") & "';"
        pQuerystring = gf_ExecuteQueryScalar(pQuerystring, Web.HttpContext.Current.Session("cnGlobal"))
        If pQuerystring = "" Then
            dbPreferences.ol_client_id = Session("gs_ol_client")
            dbPreferences.pref_id = Guid.NewGuid
            dbPreferences.Insert_preferences()
        Else
            dbPreferences.Update_preferences(Guid.Parse(pQuerystring))
        End If
    End Sub

    ''' <summary>
    ''' Same insert as fp_AddNewType, but the name comes from hdnNewDocumentType instead of the
    ''' postback argument.
    ''' </summary>
    Protected Sub imageAddDocTypesRow_Click(sender As Object, e As System.EventArgs) Handles imageAddDocTypesRow.Click
        Dim pref_document_typeObj As New pref_document_type
        pref_document_typeObj.ol_client_id = Session("gs_ol_client")
        pref_document_typeObj.pref_document_type_id = Guid.NewGuid
        pref_document_typeObj.ext_type = hdnNewDocumentType.Value
        pref_document_typeObj.Insert_pref_document_type()
        bindGrid()
    End Sub
#End Region

    ''' <summary>
    ''' The readonly attribute is added on every render, postbacks included, so the prefix boxes
    ''' stay non-editable in the browser.
    ''' </summary>
    Private Sub Page_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        txtProjectFilePrefix.Attributes.Add("readonly", "readonly")
        txtContactFilePrefix.Attributes.Add("readonly", "readonly")
    End Sub
End Class
