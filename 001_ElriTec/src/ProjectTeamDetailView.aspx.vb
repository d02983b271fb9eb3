' Shows one project team member, picked by the pass_id query value, with name, bio, photo and a
' proposal checkbox, above a grid of every member of the session's project. On the first request
' Page_Load stores the member id in ViewState and hdn_MemberId, looks up the member's user id into
' hdn_UserId, then fills the detail fields and the grid. Later postbacks share state only through
' the hidden fields hdn_MemberId, hdn_UserId and hdn_imgpath. Upload, reload-from-HR and clear
' change the photo path in hdn_imgpath, and fp_SaveData writes the checkbox, bio and path back
' through Project_member. Done saves, closes the window and asks the opener to refresh.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports System.IO
Imports System.Data
Imports System.Drawing
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Partial Public Class ProjectTeamDetailView
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' When the session's stored ID differs from the live session id, the expiry message is
        ' written and Response.End stops the request, so none of the loading below runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        Try
            Session("_currwindowGeneral") = "pnlData"
            If Not IsPostBack Then
                ' Data is loaded only on the first GET that carries pass_id; otherwise the hidden
                ' ids stay blank, and the save path checks hdn_MemberId before updating.
                If Request.QueryString("pass_id") <> Nothing Then
                    ViewState("ProjectMemberID") = Request.QueryString("pass_id")
                    hdn_MemberId.Value = Request.QueryString("pass_id")
                    ' This must run first, because fp_SaveData and fp_GetReloadMasterPath both
                    ' parse hdn_UserId.
                    fp_getUserId()
                    fp_FillProjectTeamData()
                    fp_FillGridProjectTeam()
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub fp_getUserId()
        Dim memberGuid As Guid
        ' Only a well-formed GUID reaches the query text, and it is written back in canonical
        ' form; any other pass_id leaves hdn_UserId blank.
        If Not Guid.TryParse(Request.QueryString("pass_id"), memberGuid) Then
            Exit Sub
        End If
        Dim UserId As String = "SELECT user_id FROM project_member where project_member_id='" + memberGuid.ToString() + "'"
        UserId = gf_ExecuteQueryScalar(UserId, HttpContext.Current.Session("cnGlobal"))
        ' An empty scalar result (no matching member) leaves the hidden field as it was.
        If UserId <> "" Then
            hdn_UserId.Value = UserId
        End If
    End Sub
    Private Sub fp_FillProjectTeamData()

        Try
            Dim strProject_id As String = Session("pid").ToString()
            Dim sqlCommand As String
            sqlCommand = "select PM.project_member_id,PM.project_team_id,PM.user_id,UT.clc_user_name,PM.member_role,isnull(PM.flag_use_for_proposal,0)as flag_use_for_proposal,"
            sqlCommand += "PM.user_bio,PM.user_photo FROM project_member PM "
            sqlCommand += "inner join user_table UT "
            sqlCommand += "on PM.[user_id]=UT.user_id"
            sqlCommand += " where PM.project_id= "
            ' Guid.Parse throws for a non-GUID ViewState value, and the catch below then leaves
            ' every field unfilled.
            sqlCommand += "'" & strProject_id & "'" & " AND PM.project_member_id=" & "'" & Guid.Parse(CStr(Me.ViewState("ProjectMemberID"))).ToString() & "'" & " ORDER BY  sort_order ;"

            Dim mdt As New DataTable

            mdt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sqlCommand)
            ' Only the first row is read; with no matching member Rows(0) throws and the fields
            ' keep their prior values. The isnull in the query turns an unset flag into 0, so this
            ' comparison never meets DBNull.
            If mdt.Rows(0).Item("flag_use_for_proposal") = 1 Then
                chkUse.Checked = True
            Else
                chkUse.Checked = False
            End If
            txtName.Text = mdt.Rows(0).Item("clc_user_name").ToString
            txtBio.Text = mdt.Rows(0).Item("user_bio").ToString
            ' A NULL photo keeps whatever ImageUrl the control already holds.
            If mdt.Rows(0).Item("user_photo") IsNot DBNull.Value Then
                ImgMember.ImageUrl = mdt.Rows(0).Item("user_photo").ToString
            End If


        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Runs the same query as fp_FillProjectTeamData without the member filter, so the grid lists
    ''' every member of the session project by sort_order; it is re-run after each change so the
    ''' grid shows saved data.
    ''' </summary>
    Private Sub fp_FillGridProjectTeam()

        Try
            Dim strProject_id As String = Session("pid").ToString()
            Dim sqlCommand As String
            sqlCommand = "select PM.project_member_id,PM.project_team_id,PM.user_id,UT.clc_user_name,PM.member_role,isnull(PM.flag_use_for_proposal,0)as flag_use_for_proposal,"
            sqlCommand += "PM.user_bio,PM.user_photo FROM project_member PM "
            sqlCommand += "inner join user_table UT "
            sqlCommand += "on PM.[user_id]=UT.user_id"
            sqlCommand += " where PM.project_id= "
            sqlCommand += "'" & strProject_id & "' ORDER BY  sort_order ;"

            Dim mdt As New DataTable

            mdt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sqlCommand)

            gridTeam.DataSource = mdt
            gridTeam.DataBind()

        Catch ex As Exception

        End Try

    End Sub
    Protected Sub donBtn_Click(sender As Object, e As EventArgs) Handles donBtn.Click
        Try

            ' fp_SaveData rethrows, so any save failure lands in the catch below and shows the
            ' alert instead of closing.
            fp_SaveData()
            ' This runs only when the save succeeded, because fp_SaveData passes its errors on. The
            ' opener call sits in try/catch because the opener may be closed or may have no
            ' refreshPage.
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "closeme", "window.close();try{window.opener.window.refreshPage('Team');}catch(e){}", True)
        Catch ex As Exception
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "savefailed", "alert('The changes could not be saved.');", True)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a fresh Project_member holding only the flag, user id, bio, optional photo path and
    ''' sort order, then updates the row named by hdn_MemberId. Done, upload and reload-from-HR all
    ''' call it.
    ''' </summary>
    Private Sub fp_SaveData()
        Try
            Dim mContainedData As String = String.Empty
            loadImages()
            Dim Project_member = New Project_member
            Dim strProject_id As String = Session("pid").ToString()
            With Project_member
                If chkUse.Checked Then
                    .flag_use_for_proposal = 1
                Else
                    .flag_use_for_proposal = 0
                End If
                ' A blank or non-GUID hdn_UserId makes Guid.Parse throw, and the Throw below
                ' passes that on to the caller.
                .user_id = System.Guid.Parse(hdn_UserId.Value)
                .user_bio = txtBio.Text
                ' A blank path leaves user_photo unset. The "~" is replaced so an app-relative
                ' path is stored in the same "..\" form that upload writes, e.g.
                ' "~\AOPhotos\ProjectTeam\a.png" becomes "..\AOPhotos\ProjectTeam\a.png".
                If hdn_imgpath.Value <> "" Then
                    .user_photo = hdn_imgpath.Value.Replace("~", "..")
                End If

                ' Every save writes sort order 1, whatever the member's current position.
                .sort_order = 1

                ' With no member id nothing is written, and no error is raised.
                If hdn_MemberId.Value <> "" Then
                    .Update_project_member(System.Guid.Parse(hdn_MemberId.Value))
                End If
            End With
            Session("_currwindowGeneral") = "pnlData"
        Catch ex As Exception
            Throw
        End Try

    End Sub
    ''' <summary>
    ''' Saves the posted file as &lt;member id&gt;&lt;extension&gt; under ~\AOPhotos\ProjectTeam,
    ''' points hdn_imgpath and the image at it, then saves the member and rebinds the grid.
    ''' </summary>
    Private Sub UploadImage()

        Try


            Dim newFileName As String
            Dim ext As String
            ' A name without a dot, including the empty name when no file was chosen, ends the
            ' upload here.
            If fileUploaddocument.FileName.Contains(".") = False Then
                Exit Sub
            End If
            Dim memberGuid As Guid
            ' The member id becomes the file name, so requiring a GUID limits that name to GUID
            ' characters.
            If Not Guid.TryParse(hdn_MemberId.Value, memberGuid) Then
                Exit Sub
            End If
            ' Contains is case-sensitive, so both cases are listed; a mixed-case extension such as
            ' ".Png" matches neither and the upload silently does nothing.
            Dim fileExtensions As String() = {".png", ".jpg", ".jpeg", ".bmp", ".gif", ".tif", ".tiff", ".psd", ".PNG", ".JPG", ".JPEG", ".BMP", ".GIF", ".TIF", ".TIFF", ".PSD"}
            Dim fn As String = fileUploaddocument.FileName
            Dim Fi1 As New System.IO.FileInfo(fileUploaddocument.FileName)
            ' Extension keeps the leading dot and starts at the last dot, e.g. "team.final.JPG"
            ' gives ".JPG".
            ext = Fi1.Extension
            If fileExtensions.Contains(ext) Then
                'Upload the image to Folder
                Document.gf_Create_Directory(Server.MapPath("~\AOPhotos\ProjectTeam"))
                newFileName = TimeLockRegLic.ff_LocalPath(Server.MapPath("~\AOPhotos\ProjectTeam\" + hdn_MemberId.Value + ext))
                ' An earlier file with the same member id and extension is removed before the new
                ' one is written.
                If (System.IO.File.Exists(newFileName)) Then
                    System.IO.File.Delete(newFileName)
                End If
                fileUploaddocument.SaveAs(TimeLockRegLic.ff_LocalPath(Server.MapPath("~\AOPhotos\ProjectTeam\" + hdn_MemberId.Value + ext)))
                ' The ".." form passes through fp_SaveData unchanged, since only "~" is replaced
                ' there.
                hdn_imgpath.Value = ("..\AOPhotos\ProjectTeam\" + hdn_MemberId.Value + ext)
                ImgMember.ImageUrl = hdn_imgpath.Value

                fp_SaveData()
                fp_FillGridProjectTeam()
            End If
        Catch ex As Exception

        End Try

    End Sub
    Private Sub loadImages()
    End Sub
    Private Function CopyDirectory(ByVal SourcePath As String, ByVal DestinationPath As String, ByVal overwriteexisting As Boolean) As Boolean
        Try

            If IO.Directory.Exists(SourcePath) Then
                If IO.Directory.Exists(DestinationPath) = False Then
                    IO.Directory.CreateDirectory(DestinationPath)
                End If

                Dim fls As IO.FileInfo
                fls = New IO.FileInfo(SourcePath)
                fls.CopyTo(DestinationPath & "\" & fls.Name, overwriteexisting)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Handles two cases. When the current path equals the member's HR picture, the shared HR file
    ''' stays on disk and only the member's photo reference is cleared. Otherwise the page's own
    ''' uploaded file is deleted, but only if it lies inside the photo folder.
    ''' </summary>
    Protected Sub lnkbtnClearImage_Click(sender As Object, e As EventArgs) Handles lnkbtnClearImage.Click
        Try
            Dim tempfilepth As String = ""
            Dim delfile As System.IO.FileInfo


            Dim Project_member = New Project_member
            ' This call only reads the HR picture path; it does not change the page.
            Dim reloadpath As String = fp_GetReloadMasterPath(True)
            If reloadpath = hdn_imgpath.Value Then

                ImgMember.ImageUrl = ""

                ' DBNull.Value.ToString yields an empty string, so user_photo is set to "".
                Project_member.user_photo = System.DBNull.Value.ToString

                Project_member.Update_project_member(System.Guid.Parse(hdn_MemberId.Value))
                fp_FillGridProjectTeam()

                Exit Sub
            End If

            tempfilepth = hdn_imgpath.Value
            ' Server.MapPath resolves the "..\" form relative to this page's folder.
            delfile = New System.IO.FileInfo(TimeLockRegLic.ff_LocalPath(Server.MapPath(tempfilepth)))
            ' If the file is missing or lies outside the photo folder, the stored path stays
            ' unchanged, though the image is still blanked below.
            If delfile.Exists AndAlso fp_IsInPhotoFolder(delfile.FullName) Then
                delfile.Delete()

                Project_member.user_photo = System.DBNull.Value.ToString
                Project_member.Update_project_member(System.Guid.Parse(hdn_MemberId.Value))

            End If

            ImgMember.ImageUrl = ""
            fp_FillGridProjectTeam()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' GetFullPath collapses ".." segments before the prefix test. Two roots are tried because
    ''' stored paths come in both "~\" and "..\" form. The root gets a trailing separator so a
    ''' sibling folder such as "ProjectTeamOld" does not match. Example: root
    ''' "C:\site\AOPhotos\ProjectTeam\" and target "C:\site\AOPhotos\ProjectTeam\..\x.png" normalise
    ''' to "C:\site\AOPhotos\x.png", which returns False.
    ''' </summary>
    Private Function fp_IsInPhotoFolder(ByVal fullPath As String) As Boolean
        Dim target As String = System.IO.Path.GetFullPath(fullPath)
        For Each baseFolder As String In New String() {TimeLockRegLic.ff_LocalPath(Server.MapPath("~\AOPhotos\ProjectTeam")), TimeLockRegLic.ff_LocalPath(Server.MapPath("..\AOPhotos\ProjectTeam"))}
            Dim root As String = System.IO.Path.GetFullPath(baseFolder).TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
            If target.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

    Protected Sub btnUploadDoc_Click(sender As Object, e As EventArgs) Handles btnUploadDoc.Click
        UploadImage()
    End Sub

    Protected Sub lnkReloadMaster_Click(sender As Object, e As EventArgs) Handles lnkReloadMaster.Click
        Try
            Dim tempFilePth As String = ""
            ' The returned path is not used; fp_GetReloadMasterPath already updates the image,
            ' hidden field, database and grid itself.
            tempFilePth = fp_GetReloadMasterPath()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Reads the HR picture path for hdn_UserId. In read-only mode it only returns that path, which
    ''' is how the clear handler uses it. Otherwise it makes the path the member's photo, saves, and
    ''' reloads the grid and detail. It returns Nothing when there is no HR picture or when anything
    ''' throws.
    ''' </summary>
    Private Function fp_GetReloadMasterPath(Optional ByVal pReadOnly As Boolean = False) As String
        Try

            Dim imagepath As String = ""
            ' A blank hdn_UserId makes Guid.Parse throw, which returns Nothing through the catch.
            imagepath = "SELECT picture_image FROM user_hr WHERE user_id='" + Guid.Parse(hdn_UserId.Value).ToString() + "'"
            imagepath = gf_ExecuteQueryScalar(imagepath, HttpContext.Current.Session("cnGlobal"))
            If imagepath <> "" Then

                If pReadOnly Then Return imagepath
                ImgMember.ImageUrl = ""
                ImgMember.ImageUrl = imagepath
                Dim mimagepath As String
                Dim delfile As System.IO.FileInfo
                Dim fexists As Boolean = False
                mimagepath = fp_GetImagePth()
                delfile = New System.IO.FileInfo(TimeLockRegLic.ff_LocalPath(Server.MapPath(mimagepath)))
                If delfile.Exists Then
                    fexists = True
                End If
                ' Setting hdn_imgpath before fp_SaveData makes the member's photo point at the HR
                ' file itself, and the clear handler later spots that equality and leaves the file
                ' in place.
                hdn_imgpath.Value = imagepath
                fp_SaveData()
                fp_FillGridProjectTeam()
                ' The detail fields are reloaded from the database, so the image now shows the
                ' saved form of the HR path.
                fp_FillProjectTeamData()
                Return imagepath
            End If

        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the member's stored user_photo. A non-GUID member id gives "", while no photo or a
    ''' failed query gives Nothing.
    ''' </summary>
    Private Function fp_GetImagePth() As String

        Try
            Dim memberGuid As Guid
            If Not Guid.TryParse(hdn_MemberId.Value, memberGuid) Then
                Return ""
            End If
            Dim imagepath As String = ""
            imagepath = "SELECT user_photo FROM project_member WHERE project_member_id='" + memberGuid.ToString() + "'"
            imagepath = gf_ExecuteQueryScalar(imagepath, HttpContext.Current.Session("cnGlobal"))
            If imagepath <> "" Then
                Return imagepath
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function
End Class
