Imports System.Web
Imports System.Web.UI

Partial Public Class ProjectGeneral
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles Me.Load

        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        hdnAOMode.Value = Session("Mode")

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        Try
            If Me.Page.IsPostBack = False Then
                'Funding/Accrual Radio buttons

                If (Session("radioAccured") Is Nothing) Then
                    Session("radioAccured") = 1
                End If
                If (Page.Request.QueryString("PanelToShow") IsNot Nothing) Then

                    hdnPanelToShow.Value = Page.Request.QueryString("PanelToShow")
                    Session("radioAccured") = 0
                    Me.radioAccured.Checked = False
                    Me.radioCash.Checked = Not Me.radioAccured.Checked

                Else
                    Session("radioAccured") = 1
                    Me.radioAccured.Checked = True
                    Me.radioCash.Checked = Not Me.radioAccured.Checked
                End If

                fp_fillDropDown()
                fp_fillDropDownPrefMilestones()
                fb_bindGridContact()
                fp_FillMiscControls()
                fp_FillCustomFieldGrid()
                fb_bindGridMilestone()

                fp_bindGridTeam()
                fp_bindPublications()
                fp_bindAwards()
                fp_bindGridFunctionCode()
                fp_bindGridProfileCode()
                fp_FillQuickViewData()
                fp_BindBasicQVGrid()
                fp_BindAddlQVGrid()
                If Session("Mode") = "HOST" Then
                    fp_FillProjectPhotoGrid(String.Empty)
                End If
                refresh()
                fillAjaxSessions()
                fp_project_docs()

                If Session("ProjectSec")(5) = "0" Then
                    hdnGeneralQV.Value = "false"
                End If

                If Session("ProjectSec")(27) = "0" Then
                    hdnGeneralCharts.Value = "false"
                End If

                If Session("ProjectSec")(28) = "0" Then
                    Panel1.Visible = False
                End If

                AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Projects, "ProjectGeneral", Session("pid"))
            End If
            If Me.Page.IsPostBack = True Then
                If IsNothing(Request.Form(postEventSourceID)) = False Then
                    If (Request.Form(postEventSourceID).Trim() = "Link") Or (Request.Form(postEventSourceID).Trim() = "Both") Then
                        fp_DeleteDocumentFromGrid(Request.Form(postEventSourceID).Trim())
                    ElseIf Request.Form(postEventSourceID) = "DocDeleted" Then
                        If Session("Mode") = "HOST" Then
                            fp_FillProjectPhotoGrid(String.Empty)
                        End If
                    ElseIf Request.Form(postEventSourceID).Trim() = "downloadphoto" Then
                        Dim strDownloadPath As String = Server.UrlDecode(Request.Form(postEventArgumentID).Trim())
                        If fp_IsInDocumentFolder(strDownloadPath) Then
                            Document.gf_DownloadFile(Response, strDownloadPath)
                        End If
                    ElseIf Request.Form(postEventSourceID).Trim() = "ProjectPhoto" Then
                        If uploadPhoto.HasFile Then
                            Try
                                Dim strSubFolder, FileName, FileExten As String
                                Dim ifound As Integer
                                Dim bFolderExists As Boolean
                                Dim strMsg As String
                                strSubFolder = Document.DocumentPath(Session("pid"), 0)
                                strSubFolder = strSubFolder + ("/Project_Photos\" + Session("pid"))
                                bFolderExists = System.IO.Directory.Exists(TimeLockRegLic.ff_LocalPath(strSubFolder))
                                If Not bFolderExists Then
                                    System.IO.Directory.CreateDirectory(TimeLockRegLic.ff_LocalPath(strSubFolder))
                                End If
                                FileName = uploadPhoto.FileName
                                FileExten = FileName.Substring(FileName.LastIndexOf(".") + 1)
                                strSubFolder = strSubFolder.Replace("/", "\")
                                ifound = 1
                                strMsg = String.Empty

                                While System.IO.File.Exists(TimeLockRegLic.ff_LocalPath(strSubFolder & "/" & FileName))
                                    FileName = System.IO.Path.GetFileNameWithoutExtension(uploadPhoto.FileName) & ifound.ToString() & "." & FileExten
                                    strMsg = "project photo with the same name already exists for this Project \n The photo has been renamed to:[" & HttpUtility.JavaScriptStringEncode(FileName) & "]"
                                    ifound = ifound + 1
                                End While
                                Document.gf_SaveDocument(Me, FileName, strSubFolder.Trim & "\" & FileName, strSubFolder, "File")
                                uploadPhoto.SaveAs(TimeLockRegLic.ff_LocalPath(strSubFolder & "/" & FileName))
                                fp_FillProjectPhotoGrid(String.Empty)
                                If Not String.IsNullOrEmpty(strMsg) Then
                                    ScriptManager.RegisterStartupScript(Me, Me.GetType(), "msg", "PhotoExists('" & strMsg & "');", True)
                                End If
                            Catch ex As Exception
                                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "photoError", "alert('The photo could not be saved.');", True)
                            End Try
                        End If
                    End If
                End If
            End If
            'Reset values of date textbox on page population and manipulated by user
            AOCulture.gf_RemoveFormat(AOCulture.Format.DATE, txtComplete, txtDateStarted)

        Catch ex As Exception
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "loadError", "alert('An error occurred while loading the page.');", True)
        Finally
            If Session("pid") IsNot Nothing Then
                hdnproject_id.Value = Session("pid").ToString
            End If

            AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)
            _showHidePanels()

        End Try

    End Sub

    Private Sub fp_DeleteDocumentFromGrid(ByVal DocType As String)
        Dim strDocId As String
        Dim StrFilePath As String
        Try
            Dim objDocument As New Document
            Dim document_project As New document_project
            Dim document_contact As New document_contact
            strDocId = Server.UrlDecode(hdnDocumentId.Value).Split("^"c)(0)
            StrFilePath = Server.UrlDecode(hdnDocumentId.Value).Split("^"c)(1)
            objDocument.Delete_document(Guid.Parse(strDocId))
            document_project.Delete_document_project(Guid.Parse(strDocId), strDocId)
            document_contact.Delete_document_contact(Guid.Parse(strDocId), strDocId)
            If DocType = "Both" Then
                If fp_IsInDocumentFolder(StrFilePath) AndAlso System.IO.File.Exists(TimeLockRegLic.ff_LocalPath(StrFilePath)) Then
                    System.IO.File.Delete(TimeLockRegLic.ff_LocalPath(StrFilePath))
                End If
            End If

            If Session("Mode") = "HOST" Then
                fp_FillProjectPhotoGrid(String.Empty)
            Else
                fp_FillProjectPhotoGrid(Me.ViewState("ProectPhotoId"))
            End If

        Catch ex As Exception
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "deleteError", "alert('The document could not be deleted.');", True)
        End Try
    End Sub

    Private Function fp_IsInDocumentFolder(ByVal strPath As String) As Boolean
        Try
            If String.IsNullOrEmpty(strPath) Then
                Return False
            End If
            Dim strBase As String = Convert.ToString(Document.DocumentPath(Session("pid"), 0)).Replace("/", "\").TrimEnd("\"c) & "\"
            strBase = System.IO.Path.GetFullPath(strBase)
            Dim strFull As String = System.IO.Path.GetFullPath(strPath.Replace("/", "\"))
            Return strFull.StartsWith(strBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
