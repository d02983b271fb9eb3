Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class ProjectAwardDetailView
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The session is valid only while Session("ID") matches the current SessionID. Otherwise
        ' the timeout message is written and Response.End stops the page.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        ' make commonly used hidden fields available to javascript functions
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        Try
            Session("_currwindowGeneral") = "pnlData"

            ' On first load, a pass_id other than "undefined" (compared case-insensitively) opens
            ' that award for editing. Without one, fp_CreateNewAward inserts a new row straight
            ' away.
            If Not IsPostBack Then

                If Request.QueryString("pass_id") IsNot Nothing AndAlso "undefined".ToUpper() <> Request.QueryString("pass_id").ToUpper() Then
                    Me.ViewState("ProjectAwardID") = Request.QueryString("pass_id")
                    ' The save, delete and upload paths read the award id from this hidden field,
                    ' not from ViewState.
                    hdn_ProjectAwardId.Value = Request.QueryString("pass_id")
                    fp_FillProjectAwardData()
                    fp_FillGridProjectAward()
                Else
                    fp_CreateNewAward()
                End If

            End If

            If Page.IsPostBack = True Then
                ' When the posted event source is "UploadImage", the upload runs during Load,
                ' ahead of the control event handlers.
                If Not IsNothing(Request.Form(postEventSourceID)) Then
                    If Request.Form(postEventSourceID).Trim() = "UploadImage" Then
                        UploadImage()
                    End If
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

#Region "Create new Project Award Data"
    ''' <summary>
    ''' A row is inserted immediately with a new Guid, flag_use 0, sort_order 1 and the session
    ''' project. Every later save is then an update against that id.
    ''' </summary>
    Private Sub fp_CreateNewAward()
        Try

            clear_ctrls()

            Dim AwardInfo As New project_award

            Dim ProjectId = Session("pid").ToString()

            With AwardInfo
                .project_award_id = Guid.NewGuid 'This field cannot be null()
                ' Guid.Parse throws if pid is missing or is not a GUID. The empty Catch then
                ' leaves the controls cleared and no row inserted.
                .project_id = Guid.Parse(Session("pid"))
                .flag_use = 0
                .sort_order = 1

                .Insert_project_award()
                Me.ViewState("ProjectAwardID") = .project_award_id
                hdn_ProjectAwardId.Value = .project_award_id.ToString
            End With
            fp_FillGridProjectAward()

        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Fill data of this project_id to fields"
    ''' <summary>
    ''' Loads the award held in ViewState("ProjectAwardID"), limited to the session project. If
    ''' nothing matches, Rows(0) throws and the Catch leaves the controls unchanged.
    ''' </summary>
    Private Sub fp_FillProjectAwardData()
        Try

            Dim ProjectId = Session("pid").ToString()
            Dim dt As DataTable
            Dim strSQL As String = "SELECT " & _
                                   "project_award_id," & _
                                   "description ," & _
                                   "name," & _
                                   "award_year," & _
                                   "sort_order," & _
                                   "flag_use," & _
                                   "award_image" & _
                                   " FROM project_award WHERE project_id='" & ProjectId & _
                                   "' AND project_award_id='" & Me.ViewState("ProjectAwardID").ToString.Replace("'", "''") & "' ORDER BY name;"

            dt = New DataTable
            dt = gf_GetDataTable2(Web.HttpContext.Current.Session.Item("cnGlobal"), strSQL)

            With dt
                ' A flag_use of 1 checks the box. Any other value leaves it unchecked.
                If .Rows(0).Item("flag_use") = 1 Then
                    chkUse.Checked = True
                Else
                    chkUse.Checked = False
                End If

                Me.txt_Award_Name.Text = .Rows(0).Item("name").ToString
                Me.txt_Des.Text = .Rows(0).Item("description").ToString
                Me.txt_Year.Text = .Rows(0).Item("award_year").ToString

                ' A NULL award_image leaves the previous ImageUrl in place. Otherwise the stored
                ' file name is appended to the awards photo folder.
                If Not .Rows(0).Item("award_image") Is DBNull.Value Then
                    ImgAward.ImageUrl = "..\AOPhotos\ProjectAwards\" & .Rows(0).Item("award_image").ToString()
                End If


            End With

        Catch ex As Exception

        End Try

    End Sub
#End Region

#Region "Fill Project Award data in DataGrid"

    ''' <summary>
    ''' Binds every award of the session project, sorted by name. DataSource stays assigned
    ''' afterwards, which the delete handler relies on.
    ''' </summary>
    Private Sub fp_FillGridProjectAward()
        Try

            Dim ProjectId = Session("pid").ToString()

            Dim ds As New DataSet
            Dim strSQL As String = "SELECT " & _
                                   "project_award_id," & _
                                   "description ," & _
                                   "name," & _
                                   "award_year," & _
                                   "sort_order," & _
                                   "flag_use," & _
                                   "award_image" & _
                                   " FROM project_award WHERE project_id='" & ProjectId & "' ORDER BY name;"

            Dim dt As New DataTable
            dt = gf_GetDataTable2(Web.HttpContext.Current.Session.Item("cnGlobal"), strSQL)

            gridAward.DataSource = dt
            gridAward.DataBind()

        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Delete award from Grid"
    Private Sub gridAward_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridAward.DeleteCommand

        Try

            ' The first cell of the grid row holds the award id as text.
            Dim AwardId As Guid = Guid.Parse(e.Item.Cells(0).Text)

            Dim Del_AwardInfo As New project_award()

            Del_AwardInfo.Delete_project_award(AwardId)

            fp_FillGridProjectAward()

            Dim dt = New DataTable()
            ' Reads back the table that fp_FillGridProjectAward just bound. If rows remain, the
            ' first by name becomes the selected award. If none remain, the form is cleared.
            dt = gridAward.DataSource

            If dt.Rows.Count > 0 Then
                Me.ViewState("ProjectAwardID") = dt.Rows(0).Item("project_award_id").ToString
                hdn_ProjectAwardId.Value = Me.ViewState("ProjectAwardID")
                fp_FillProjectAwardData()
            Else
                clear_ctrls()

            End If

        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region "ItemCommand of datagrid"

    Private Sub gridAward_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridAward.ItemCommand

        Try
            ' Only the "Update" command is handled. It takes its values from the template controls
            ' in the edited grid row.
            If e.CommandName = "Update" Then

                Dim AwardInfo As New project_award


                With AwardInfo
                    .project_award_id = Guid.Parse(e.Item.Cells(0).Text)
                    .name = CType(CType((e.Item.FindControl("txtAwardName")), TextBox).Text, String)
                    ' A year text that cannot be converted to Short throws, the Catch swallows it,
                    ' and no update happens.
                    .award_year = CType(CType((e.Item.FindControl("txtAwardYear")), TextBox).Text, Short)
                    ' Inline grid updates write sort_order 0, while form saves through fp_SaveData
                    ' write 1.
                    .sort_order = 0

                    If CType(CType((e.Item.FindControl("chkFlagUse")), CheckBox).Checked, Boolean) = True Then
                        .flag_use = 1
                    Else
                        .flag_use = 0
                    End If

                    .Update_project_award(Guid.Parse(e.Item.Cells(0).Text))

                End With

                fp_FillGridProjectAward()
                ' This reloads the form for the award in ViewState, which is not necessarily the
                ' row just edited.
                fp_FillProjectAwardData()

            End If
        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region "clear control data"
    Private Sub clear_ctrls()
        chkUse.Checked = False
        Me.txt_Award_Name.Text = ""
        Me.txt_Des.Text = ""
        Me.txt_Year.Text = ""
    End Sub

#End Region

#Region "Handles new click"
    Protected Sub lnknew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnknew.Click
        fp_CreateNewAward()
    End Sub

#End Region

#Region "Save click event"
    Protected Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        Try
            fp_SaveData()
            ' On success the popup closes itself and calls refreshPage('Award') on the opener. On
            ' any exception it stays open and shows an alert instead.
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "closeme", "window.close();window.opener.window.refreshPage('Award');", True)
        Catch ex As Exception
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "savefailed", "alert('The award could not be saved.');", True)
        End Try
    End Sub

#End Region

#Region "Save award data"
    ''' <summary>
    ''' Builds a new project_award from the form. An empty text box leaves its property unassigned.
    ''' Exceptions are rethrown so that lnkSave_Click can show its alert.
    ''' </summary>
    Private Sub fp_SaveData()
        Try
            Dim UpdateAward As New project_award
            Dim ProjectId = Session("pid").ToString()

            With UpdateAward
                If chkUse.Checked = True Then
                    .flag_use = 1
                Else
                    .flag_use = 0
                End If

                If Me.txt_Award_Name.Text <> "" Then
                    .name = Me.txt_Award_Name.Text
                End If

                If Me.txt_Des.Text <> "" Then
                    .description = Me.txt_Des.Text
                End If
                If Me.txt_Year.Text <> "" Then
                    .award_year = Me.txt_Year.Text
                End If


                ' UploadImage fills hdn_imgpath with the saved file name. When it is empty,
                ' award_image is not assigned.
                If hdn_imgpath.Value <> "" Then
                    .award_image = hdn_imgpath.Value
                End If

                .sort_order = 1

                ' Nothing is written when the hidden award id is empty.
                If hdn_ProjectAwardId.Value <> "" Then
                    .Update_project_award(Guid.Parse(hdn_ProjectAwardId.Value))
                    Session("_currwindowGeneral") = "pnlData"
                End If
            End With

        Catch ex As Exception
            Throw
        End Try

    End Sub

#End Region

#Region "Delete an award"
    Protected Sub lnkDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkDelete.Click

        Try

            ' An empty or malformed hidden id makes Guid.Parse throw. The Catch ignores it, and
            ' nothing is deleted or cleared.
            Dim AwardId As Guid = Guid.Parse(hdn_ProjectAwardId.Value)

            Dim Del_AwardInfo As New project_award()

            Del_AwardInfo.Delete_project_award(AwardId)
            clear_ctrls()
            fp_FillGridProjectAward()

        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region "Upload Image"

    ''' <summary>
    ''' Stores the uploaded image under the award's id in ~/AOPhotos/ProjectAwards, then saves the
    ''' whole form so award_image records the file name.
    ''' </summary>
    Private Sub UploadImage()

        Try
            ' File names without a dot are ignored.
            If fileUploaddocument.FileName.Contains(".") = False Then
                Exit Sub
            End If


            Dim collAllowedExtensions As String() = New String(15) {".png", ".jpg", ".jpeg", ".bmp", ".gif", ".tif", ".tiff", _
                                 ".psd", ".PNG", ".JPG", ".JPEG", ".BMP", _
                                ".GIF", ".TIF", ".TIFF", ".PSD"}

            Dim FileName As String
            Dim fileInfo As System.IO.FileInfo = New System.IO.FileInfo(fileUploaddocument.FileName)
            Dim strExt As String = fileInfo.Extension
            FileName = fileUploaddocument.FileName

            ' The extension is lowercased before the lookup, so only the lowercase entries can
            ' match; "Photo.JPG" is looked up as ".jpg".
            If collAllowedExtensions.Contains(strExt.ToLower()) = False Then
                Exit Sub
            End If

            Dim AwardId As Guid
            ' If the hidden field holds no valid Guid, the upload stops before anything is
            ' written.
            If Guid.TryParse(hdn_ProjectAwardId.Value, AwardId) = False Then
                Exit Sub
            End If
            Dim strAwardId As String = AwardId.ToString()

            Document.gf_Create_Directory(Server.MapPath("~\AOPhotos\ProjectAwards"))
            ' The file is named from the award id plus the original-case extension, so "Photo.JPG"
            ' is stored as "<id>.JPG". Any earlier file at that exact path is deleted first.
            Dim destPath As String = TimeLockRegLic.ff_LocalPath(Server.MapPath("~\AOPhotos\ProjectAwards\" & strAwardId & strExt))
            If File.Exists(destPath) = True Then File.Delete(destPath)
            fileUploaddocument.SaveAs(destPath)

            ImgAward.ImageUrl = Nothing
            ImgAward.ImageUrl = "..\AOPhotos\ProjectAwards\" & strAwardId & strExt
            hdn_imgpath.Value = strAwardId & strExt
            ' fp_SaveData writes every current form value along with the new image name.
            fp_SaveData()
            fp_FillGridProjectAward()

        Catch ex As Exception
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "uploadfailed", "alert('The image could not be uploaded.');", True)
        End Try

    End Sub

#End Region

#Region "Delete the image"
    Protected Sub lnkbtnClearImage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkbtnClearImage.Click
        Try
            Dim AwardInfo As New project_award
            Dim strImageFileName As String = ImgAward.ImageUrl

            ' The current ImageUrl is mapped back to a physical path. The file is deleted, and the
            ' record updated, only when that file exists.
            Dim fi As New System.IO.FileInfo(TimeLockRegLic.ff_LocalPath(Server.MapPath(strImageFileName)))

            ' Check if file exists
            If fi.Exists Then
                ' If exists, delete existing file
                fi.Delete()

                ' DBNull.Value.ToString returns an empty string, so award_image is stored as empty
                ' text.
                AwardInfo.award_image = System.DBNull.Value.ToString
                AwardInfo.Update_project_award(Guid.Parse(hdn_ProjectAwardId.Value))
            End If

            ' The image and hidden path are reset whether or not a file was found.
            ImgAward.ImageUrl = ""
            hdn_imgpath.Value = ""

            fp_FillGridProjectAward()

        Catch ex As Exception

        End Try

    End Sub
#End Region

End Class
