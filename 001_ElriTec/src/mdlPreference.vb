Imports System.Data
Imports System.Data.SqlClient
Imports System.IO.Directory
Imports System.IO.File
Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

''' <summary>
''' Handles uploaded pictures, logos and files for web pages, queues event deletions for sync, and
''' keeps a user grid's selection in step with the session, all through the current HTTP context's
''' Server.MapPath and session values such as the connection under "cnGlobal", the client id
''' "gs_ol_client" and the user id "gs_user_id". Picture and file helpers save uploads under a
''' folder and report a virtual path or a status. The logo pair writes or clears one image column on
''' the client's ol_client row: fp_AddLogo stages the upload in the temp folder, scales it through
''' ff_ShrinkLogoImage and stores the bytes through a command builder. gpAddIn_sync_deleted_items
''' inserts rows into sync_deleted_items, and gp_gridUserRefresh picks and stores the grid row to
''' select.
''' </summary>
Module mdlPreference
    ''' <summary>
    ''' Saves the upload as pID plus its own extension and returns that virtual path, e.g. pID "42"
    ''' with "photo.JPG" gives "~\AOPhotos\42.JPG"; a name with no dot, an extension outside the
    ''' list, or any exception returns the placeholder image path instead.
    ''' </summary>
    Public Function gp_AddPicture(ByRef pPicture As System.Web.UI.WebControls.FileUpload, ByVal pID As String, Optional ByVal pFolderPath As String = "~\AOPhotos\") As String

        Try
            ' The trailing backslash is needed because the file path is built by plain
            ' concatenation of folder, id and extension.
            If Not pFolderPath.EndsWith("\") Then pFolderPath = pFolderPath & "\"
            If Not System.IO.Directory.Exists(System.Web.HttpContext.Current.Server.MapPath(pFolderPath)) Then
                System.IO.Directory.CreateDirectory(System.Web.HttpContext.Current.Server.MapPath(pFolderPath))
            End If

            ' Default result, kept whenever nothing is saved below.
            gp_AddPicture = "~/images/empty.PNG"

            If pPicture.FileName.Contains(".") Then
                ' The Contains match is case-sensitive, so only all-lower and all-upper spellings
                ' pass; a mixed spelling such as ".Jpg" falls through to the placeholder path.
                Dim ls_FormatsAllowed() As String = {".png", ".jpg", ".jpeg", ".bmp", ".gif", ".tif", ".tiff", ".psd", ".PNG", ".JPG", ".JPEG", ".BMP", ".GIF", ".TIF", ".TIFF", ".PSD"}
                Dim _FileName As String = pPicture.FileName
                Dim ls_FileExt As String = New FileInfo(pPicture.FileName).Extension
                If ls_FormatsAllowed.Contains(ls_FileExt) Then
                    ' Only a file with the same id and the same extension is removed first; a file
                    ' for this id saved earlier with another extension stays in the folder.
                    Dim ls_DeletePath As String = System.Web.HttpContext.Current.Server.MapPath(pFolderPath & pID & ls_FileExt)

                    If System.IO.File.Exists(ls_DeletePath) Then
                        System.IO.File.Delete(ls_DeletePath)
                    End If

                    pPicture.SaveAs(System.Web.HttpContext.Current.Server.MapPath(pFolderPath & pID & ls_FileExt))
                    gp_AddPicture = pFolderPath & pID & ls_FileExt

                End If
            End If
        Catch ex As Exception
            ' Any failure, including directory creation or the save itself, yields the placeholder
            ' path so the caller still gets an image URL.
            gp_AddPicture = "~/images/empty.PNG"
        End Try

    End Function
    ''' <summary>
    ''' Maps the Image control's URL to a physical file, deletes it if present, then clears the URL;
    ''' every error is swallowed, and when one occurs before the last step the URL is left as it
    ''' was.
    ''' </summary>
    Public Sub gp_DeletePicture(ByRef pPicture As System.Web.UI.WebControls.Image)

        Try
            Dim myFileInfo As System.IO.FileInfo = New System.IO.FileInfo(System.Web.HttpContext.Current.Server.MapPath(pPicture.ImageUrl))
            If myFileInfo.Exists Then myFileInfo.Delete()
            pPicture.ImageUrl = ""

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Stores an uploaded logo in the ol_client column named by pField for the session's client and
    ''' points imgLogo at a display page for that field. It returns Nothing on success or when there
    ''' is nothing to store, and a user message when the name lacks an extension or the image cannot
    ''' be read. The field sets the bounding box, width by height: 310x280 for home_logo, 723x144
    ''' for report or invoice headers, 723x80 for footers.
    ''' </summary>
    Public Function fp_AddLogo(ByVal pField As String, ByRef myFile As HtmlInputFile, ByRef imgLogo As Image) As String
        Dim li_LogoMaxHeight As Integer
        Dim li_LogoMaxWidth As Integer


        ' Any other field name leaves both maxima at 0.
        If pField = "home_logo" Then
            li_LogoMaxHeight = 280
            li_LogoMaxWidth = 310
        ElseIf pField = "report_header" Or pField = "invoice_header" Then
            li_LogoMaxHeight = 144
            li_LogoMaxWidth = 723
        ElseIf pField = "report_footer" Or pField = "invoice_footer" Then
            li_LogoMaxHeight = 80
            li_LogoMaxWidth = 723
        End If

        Dim li_HomeLogoHeight As Integer
        Dim li_HomeLogoWidth As Integer
        Dim ls_LogoPath As String = ""
        Dim ls_LogoFileFormat As String = ""
        Dim gv_Adp_HomeLogo As SqlDataAdapter = Nothing
        Dim gv_dt_HomeLogo As DataTable = Nothing
        Dim gv_Bld_HomeLogo As SqlCommandBuilder = Nothing
        Dim gv_Row_HomeLogo As DataRow = Nothing
        Dim li_counter As Integer

        ' With no posted file ls_LogoPath stays empty, so the check further down ends the function
        ' returning Nothing.
        If myFile.PostedFile Is Nothing Then
            'Do Nothing
        Else
            Dim _PostedFile As HttpPostedFile = myFile.PostedFile

            ' An empty file name ends the function at once, returning Nothing.
            If Not _PostedFile.FileName = "" Then
                Dim ls_LogoFileFormat_page As String

                'This is to save uploaded file in the temp folder.
                Dim myCurrentUploadFolderPath As String = System.IO.Path.GetTempPath

                If Not myCurrentUploadFolderPath.EndsWith("\") Then myCurrentUploadFolderPath = myCurrentUploadFolderPath & "\"
                ' Path.GetFileName keeps only the name part of the posted name, dropping any
                ' directory portion before it is joined to the temp folder.
                Dim myFileName As String = System.IO.Path.GetFileName(_PostedFile.FileName)
                Dim myFilePath As String = myCurrentUploadFolderPath & myFileName
                ls_LogoFileFormat_page = System.IO.Path.GetExtension(myFileName)

                ' A name without an extension is refused before anything is written.
                If ls_LogoFileFormat_page = "" Then
                    Return "This file does not have a program associated with it and therefore cannot be attached."
                End If

                Dim cleanFileWithoutExtension As String = System.IO.Path.GetFileNameWithoutExtension(myFileName)
                ' Finds a free temp name by appending a rising counter to the original base name:
                ' if logo.png exists, logo1.png is tried, then logo2.png, and so on.
                While System.IO.File.Exists(myFilePath)
                    Dim updatedFileNameWithoutExtension As String = cleanFileWithoutExtension
                    ls_LogoFileFormat_page = System.IO.Path.GetExtension(myFileName)
                    li_counter += 1
                    updatedFileNameWithoutExtension &= li_counter
                    myFileName = updatedFileNameWithoutExtension + ls_LogoFileFormat_page
                    myFilePath = myCurrentUploadFolderPath + myFileName
                End While

                'After the validation save the selected file.
                Try
                    ' If the save fails ls_LogoPath stays empty, so the check below ends the
                    ' function returning Nothing with no message.
                    _PostedFile.SaveAs(myFilePath)
                    ls_LogoPath = myFilePath


                Catch ex As Exception
                End Try
            Else
                Exit Function
            End If
        End If

        If ls_LogoPath = "" Then
            Exit Function
        End If

        gv_Adp_HomeLogo = Nothing
        gv_dt_HomeLogo = Nothing
        gv_Bld_HomeLogo = Nothing
        gv_Row_HomeLogo = Nothing


        Try
            ' Mid is 1-based while LastIndexOf is 0-based, so +2 starts just after the last dot:
            ' "C:\tmp\logo.png" gives "png".
            ls_LogoFileFormat = Mid(ls_LogoPath, ls_LogoPath.LastIndexOf(".") + 2)
            ' Image.FromFile raises OutOfMemoryException for data it cannot read as an image,
            ' which the outer handler turns into the format message.
            Dim logoIMG As Drawing.Image = Drawing.Image.FromFile(ls_LogoPath)

            li_HomeLogoHeight = logoIMG.Height
            li_HomeLogoWidth = logoIMG.Width


            Dim sc As Double
            Dim _height As Integer
            Dim _width As Integer
            Dim updailogo As Boolean = False

            _width = 0
            _height = 0
            updailogo = False
            _width = logoIMG.Width
            _height = logoIMG.Height
            ''This one will take the best fit for img with respect to Maxwidth and maxheight.
            If _width > li_LogoMaxWidth Then
                ' sc is a percentage; assigning the product back to an Integer rounds it to a
                ' whole pixel.
                sc = (li_LogoMaxWidth / _width) * 100
                _height = _height * (sc / 100)
                _height = _height
                _width = li_LogoMaxWidth
                updailogo = True
            End If
            If _height > li_LogoMaxHeight Then
                sc = (li_LogoMaxHeight / _height) * 100
                _width = (_width * (sc / 100))
                _width = _width
                _height = li_LogoMaxHeight
                updailogo = True
            End If

            ' Only an image that exceeded a bound is redrawn; smaller ones keep their original
            ' size.
            If updailogo Then
                logoIMG = ff_ShrinkLogoImage(logoIMG, _width, _height, 96, 96)
            End If


            Dim myBits As New MemoryStream()

            'Save File and Resize and put in database..
            imgLogo.ImageUrl = "~/Preference/frmDisplayImage.aspx?pField=" & pField

            ' The staged image is written next to the upload under the field's name, e.g.
            ' report_header.bmp in the temp folder, replacing any earlier file of that name.
            ls_LogoPath = ls_LogoPath.Replace(Path.GetFileName(ls_LogoPath), pField & ".bmp")

            Try
                ' Errors from the delete or save are ignored; ReadAllBytes below then reads
                ' whatever is at that path, and a missing file sends control to the outer handler.
                If IO.File.Exists(ls_LogoPath) Then
                    File.Delete(ls_LogoPath)
                End If
                logoIMG.Save(ls_LogoPath)
                ''When user uploads any file it wil be saved into .bmp file as temp in the temp folder

            Catch ex As Exception

            End Try


            ' These bytes are the value written into the database column.
            Dim bFile As Byte() = File.ReadAllBytes(ls_LogoPath)

            ''Taking frim and Database
            Try
                ' pField is placed straight into the column list, so it must name a column of
                ' ol_client; id is selected with it because the command builder needs a key column
                ' among the selected ones to build its UPDATE.
                Dim cmd_HomeLogo As New SqlCommand("SELECT id, " & pField & " FROM ol_client WHERE ol_client_id = @ol_client_id;", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
                cmd_HomeLogo.Parameters.AddWithValue("@ol_client_id", System.Web.HttpContext.Current.Session("gs_ol_client"))
                gv_Adp_HomeLogo = New SqlDataAdapter(cmd_HomeLogo)
                gv_dt_HomeLogo = New DataTable
                gv_Bld_HomeLogo = New SqlCommandBuilder(gv_Adp_HomeLogo)
                gv_Adp_HomeLogo.Fill(gv_dt_HomeLogo)
                ' Rows.Item(0) throws when the client has no row; that error, like any database
                ' error here, is swallowed by the inner handler, so the function still returns
                ' Nothing.
                gv_Row_HomeLogo = gv_dt_HomeLogo.Rows.Item(0)

                With gv_Row_HomeLogo
                    .BeginEdit()
                    gv_Row_HomeLogo.Item(pField) = bFile
                    .EndEdit()
                End With

                ' Update sends the edited row through the builder's UPDATE on the session's shared
                ' connection.
                gv_Adp_HomeLogo.Update(gv_dt_HomeLogo)
            Catch exData As Exception
            End Try

        Catch ex As Exception

            ' Only these two exception types mean the file was not a readable image; anything
            ' else, such as a missing staged file, gets the permissions message.
            If ex.GetType Is New BadImageFormatException().GetType OrElse ex.GetType Is New OutOfMemoryException().GetType Then
                Return "Please select a correct picture format."
            Else
                Return "Selected file does not have proper permissions or file has been removed."
            End If

        Finally
            If Not gv_Adp_HomeLogo Is Nothing Then gv_Adp_HomeLogo.Dispose()
            gv_Adp_HomeLogo = Nothing
            gv_dt_HomeLogo = Nothing
            If Not gv_Bld_HomeLogo Is Nothing Then gv_Bld_HomeLogo.Dispose()
            gv_Bld_HomeLogo = Nothing
            gv_Row_HomeLogo = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Draws the whole source image stretched into a new 24-bit bitmap of the requested size and
    ''' resolution on a white background and returns it; the source is left undisposed. The format
    ''' has no alpha channel, so transparent areas come out white.
    ''' </summary>
    Public Function ff_ShrinkLogoImage(ByVal pImgSource As Drawing.Image, ByVal pImgWidth As Integer, ByVal pImgHeight As Integer, ByVal pHRes As Integer, ByVal pVRes As Integer) As Drawing.Image
        Dim myDestImage As New System.Drawing.Bitmap(pImgWidth, pImgHeight, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
        Dim myDestGrahic As System.Drawing.Graphics
        Dim myImgSourceWidth As Integer
        Dim myImgSourceHeight As Integer
        'Fixed value.  Do not change.
        myImgSourceHeight = pImgSource.Height
        myImgSourceWidth = pImgSource.Width

        Dim myDestX As Integer = 0
        Dim myDestY As Integer = 0
        Dim mySourceX As Integer = 0
        Dim mySourceY As Integer = 0
        Dim myDestWidth As Integer
        Dim myDestHeight As Integer
        myDestWidth = pImgWidth
        myDestHeight = pImgHeight
        myDestImage.SetResolution(pHRes, pVRes)
        myDestGrahic = Drawing.Graphics.FromImage(myDestImage)
        myDestGrahic.Clear(Drawing.Color.White)
        myDestGrahic.InterpolationMode = Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
        ' The first rectangle is the destination at the requested size and the second covers the
        ' full source, both from 0,0, so the entire image is scaled into the new bitmap.
        myDestGrahic.DrawImage(pImgSource, New Drawing.Rectangle(mySourceX, mySourceY, myDestWidth, myDestHeight), New Drawing.Rectangle(myDestX, myDestY, myImgSourceWidth, myImgSourceHeight), Drawing.GraphicsUnit.Pixel)
        myDestGrahic.Dispose()


        Return myDestImage

    End Function
    ''' <summary>
    ''' Sets the pField column of the session client's ol_client row to NULL and blanks imgLogo's
    ''' URL, which happens whether or not the update succeeds.
    ''' </summary>
    Public Sub fp_RemoveLogo(ByVal pField As String, ByRef imgLogo As Image)
        Dim cmd_HomeLogo As New SqlCommand("SELECT id," & pField & " FROM ol_client WHERE ol_client_id = @ol_client_id;", CType(Web.HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        cmd_HomeLogo.Parameters.AddWithValue("@ol_client_id", System.Web.HttpContext.Current.Session("gs_ol_client"))
        Dim gv_Adp_HomeLogo As SqlDataAdapter = New SqlDataAdapter(cmd_HomeLogo)
        Dim gv_dt_HomeLogo As DataTable = New DataTable
        Dim gv_Bld_HomeLogo As SqlCommandBuilder = New SqlCommandBuilder(gv_Adp_HomeLogo)
        Dim gv_Row_HomeLogo As DataRow = Nothing
        gv_Adp_HomeLogo.Fill(gv_dt_HomeLogo)

        ' With no row, a detached new row is edited; it is not added to the table, so Update sends
        ' nothing for it.
        If gv_dt_HomeLogo.Rows.Count < 1 Then
            gv_Row_HomeLogo = gv_dt_HomeLogo.NewRow
        Else
            gv_Row_HomeLogo = gv_dt_HomeLogo.Rows.Item(0)
        End If
        Try
            With gv_Row_HomeLogo
                .BeginEdit()
                gv_Row_HomeLogo.Item(pField) = DBNull.Value
                .EndEdit()
            End With

            gv_Adp_HomeLogo.Update(gv_dt_HomeLogo)
            imgLogo.ImageUrl = ""
        Catch ex As Exception
        Finally
            imgLogo.ImageUrl = ""
            If Not gv_Adp_HomeLogo Is Nothing Then gv_Adp_HomeLogo.Dispose()
            gv_Adp_HomeLogo = Nothing
            gv_dt_HomeLogo = Nothing
            If Not gv_Bld_HomeLogo Is Nothing Then gv_Bld_HomeLogo.Dispose()
            gv_Bld_HomeLogo = Nothing
            gv_Row_HomeLogo = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one sync_deleted_items row for each chosen event that has a user_sync_event entry
    ''' for the session user, copying that entry's three sync ids. pID is a single event id, or with
    ''' pIsRecurrence an event_recurrence_id whose events are all taken, optionally leaving out
    ''' pExcludeEID. isoutlookItem keeps only entries whose sync_id_outlook is not null.
    ''' </summary>
    Public Sub gpAddIn_sync_deleted_items(ByVal pID As String, Optional ByVal pIsRecurrence As Boolean = False, Optional ByVal pExcludeEID As String = "", Optional ByVal isoutlookItem As Boolean = False, Optional ByVal ismasterRecord As Boolean = False)

        Dim ls_sql As String
        Dim gv_Adp_TableSave As SqlDataAdapter
        Dim gv_dt_TableSave As DataTable
        Dim gv_Bld_TableSave As SqlCommandBuilder
        Dim gv_RowData As DataRow
        'Table Sync Data
        Dim ls_sql_Sync As String
        Dim gv_dt_USync As DataTable
        Dim gv_Row_USync() As DataRow
        ' Both the sync-entry lookup and the event query are built only in this branch.
        If ismasterRecord = False Then
            ls_sql_Sync = "SELECT event_id, [sync_id_outlook], [sync_id_apple] ,[sync_id_entourage] FROM [user_sync_event] WHERE [user_id] = '" & System.Web.HttpContext.Current.Session("gs_user_id").ToString.Replace("'", "''") & "' "
            If pIsRecurrence = False Then
                ' pID goes in unquoted here, so for a single event it must be a numeric event id;
                ' the recurrence form below quotes it instead.
                ls_sql_Sync = ls_sql_Sync & " AND event_id = " & pID & ""
            End If

            If isoutlookItem = True Then
                ls_sql_Sync = ls_sql_Sync & " And sync_id_outlook is not null "
            End If

            gv_dt_USync = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), ls_sql_Sync)

            ls_sql = "SELECT event_id from event where"
            If pIsRecurrence = False Then
                ls_sql = ls_sql & " event_id = " & pID & ";"
            Else
                If pExcludeEID <> "" Then
                    ls_sql = ls_sql & " event_id <> " & pExcludeEID & " AND "
                End If
                ' Example: pID "R1" with pExcludeEID "7" gives "SELECT event_id from event where
                ' event_id <> 7 AND event_recurrence_id = 'R1';".
                ls_sql = ls_sql & " event_recurrence_id = '" & pID.Replace("'", "''") & "';"
            End If
        End If

        Dim dt As DataTable = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), ls_sql)

        ' WHERE 1 = 2 returns no rows but gives the table the schema of sync_deleted_items, so new
        ' rows can be built here and inserted through the command builder.
        ls_sql = "SELECT * FROM sync_deleted_items WHERE 1 = 2;"
        gv_Adp_TableSave = New SqlDataAdapter(ls_sql, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        gv_dt_TableSave = New DataTable
        gv_Adp_TableSave.Fill(gv_dt_TableSave)
        gv_Bld_TableSave = New SqlCommandBuilder(gv_Adp_TableSave)

        If Not dt Is Nothing Then
            If dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    ' Searches the in-memory sync entries for this event; events without one are
                    ' skipped, and only the first match's ids are copied.
                    gv_Row_USync = gv_dt_USync.Select("event_id =" & dr("event_id"))

                    If Not gv_Row_USync Is Nothing Then
                        If gv_Row_USync.Length > 0 Then

                            gv_RowData = gv_dt_TableSave.NewRow
                            ' Each queued row gets a fresh Guid as its id.
                            gv_RowData.Item("sync_deleted_item_id") = Guid.NewGuid
                            gv_RowData.Item("ol_client_id") = System.Web.HttpContext.Current.Session("gs_ol_client")
                            gv_RowData.Item("item_type") = "Event"
                            gv_RowData.Item("path") = ""
                            gv_RowData.Item("sync_id_outlook") = gv_Row_USync(0)("sync_id_outlook")
                            gv_RowData.Item("sync_id_entourage") = gv_Row_USync(0)("sync_id_entourage")
                            gv_RowData.Item("sync_id_apple") = gv_Row_USync(0)("sync_id_apple")
                            gv_RowData.Item("event_id") = dr("event_id")
                            ' Date and time are stored apart: the date with no time part, and the
                            ' time as a short string in the server's current culture.
                            gv_RowData.Item("delete_date") = Now.Date
                            gv_RowData.Item("delete_time") = Now.ToShortTimeString
                            gv_RowData.Item("user_id") = System.Web.HttpContext.Current.Session("gs_user_id").ToString
                            gv_dt_TableSave.Rows.Add(gv_RowData)

                        End If
                    End If
                Next
            End If
        End If
        ' One Update inserts every queued row; with none queued it sends nothing.
        gv_Adp_TableSave.Update(gv_dt_TableSave)
    End Sub
    ''' <summary>
    ''' Restores the grid's selection: the stored index is kept when that row still shows the stored
    ''' user id in its first cell; otherwise the stored user's row is used, then the row of the
    ''' session's gs_user_id, then row 0. The chosen index and that row's id are written back to the
    ''' session.
    ''' </summary>
    Public Sub gp_gridUserRefresh(ByRef gridUser As DataGrid)
        Dim li_CurosrIndex As Integer = -1

        ' AndAlso short-circuits, so the stored index is range-checked before it is used to read a
        ' row.
        If System.Web.HttpContext.Current.Session("gridUser_SelectedIndex") > -1 AndAlso
            gridUser.Items.Count > System.Web.HttpContext.Current.Session("gridUser_SelectedIndex") AndAlso
            System.Web.HttpContext.Current.Session("gridUser_SelectedUserID").ToString = gridUser.Items(System.Web.HttpContext.Current.Session("gridUser_SelectedIndex")).Cells(0).Text Then
            li_CurosrIndex = System.Web.HttpContext.Current.Session("gridUser_SelectedIndex")
        Else '' this section is to get such index when user is deleted from grid and to keep cursor on correct index in grid.

            Dim li_SelectedIndex_ActualUser As Integer = -1
            Dim GridIndex As Integer = -1
            Dim CurrUserIndex As Integer = -1
            ' One pass over the rows: a match on the stored user id ends the loop, while a match
            ' on the session user is only remembered as a fallback.
            For GridIndex = 0 To gridUser.Items.Count - 1

                If gridUser.Items(GridIndex).Cells(0).Text = System.Web.HttpContext.Current.Session("gridUser_SelectedUserID").ToString Then
                    CurrUserIndex = gridUser.Items(GridIndex).ItemIndex
                    Exit For
                ElseIf gridUser.Items(GridIndex).Cells(0).Text = System.Web.HttpContext.Current.Session("gs_user_id").ToString Then
                    li_SelectedIndex_ActualUser = gridUser.Items(GridIndex).ItemIndex
                    If CurrUserIndex > -1 Then
                        Exit For
                    End If
                End If
            Next
            If CurrUserIndex > -1 Then
                li_CurosrIndex = CurrUserIndex
            ElseIf li_SelectedIndex_ActualUser > -1 Then
                li_CurosrIndex = li_SelectedIndex_ActualUser
            End If
        End If

        ' Falls back to the first row; the grid must have at least one item, since
        ' Items(li_CurosrIndex) is read below.
        If li_CurosrIndex = -1 Then
            li_CurosrIndex = 0
        End If
        gridUser.SelectedIndex = li_CurosrIndex
        System.Web.HttpContext.Current.Session("gridUser_SelectedIndex") = gridUser.Items(li_CurosrIndex).ItemIndex
        System.Web.HttpContext.Current.Session("gridUser_SelectedUserID") = gridUser.Items(li_CurosrIndex).Cells(0).Text
    End Sub

    '@	<summary>
    '@		Take care of upload and path creation of file.
    '@  </summary>
    '@  <param name="pFile">File that needs to be uploaded. [Output]</param>
    '@  <param name="pExt">Specifies file extension to restate file type.</param>
    '@  <param name="pFolderPath">Path of folder where file is to be uploaded. Default path is "~\Reports\Custom".</param>
    '@  <param name="pReturnMsg">Tells user the error message or confirmation that file is uploaded. [Output]</param>
    Public Function gp_AddFile(ByRef pFile As System.Web.UI.WebControls.FileUpload, Optional ByVal pExt As String = "", Optional ByVal pFolderPath As String = "~\Reports\Custom", Optional ByRef pReturnMsg As String = "") As Boolean
        ' Returns True only after saving the upload under its own name; every refusal or exception
        ' returns False with the reason left in pReturnMsg.
        Try
            If Not pFolderPath.EndsWith("\") Then pFolderPath = pFolderPath & "\"
            ' A virtual path (not host mode) is mapped with "/", which the web server takes on every platform.
            If System.Web.HttpContext.Current.Session("Mode") <> "HOST" Then pFolderPath = pFolderPath.Replace("\", "/")

            ' This Sub Routine is Defined as Function - Developer Please Take Care
            ' Check if folder path exists.
            Dim ls_CrystalReportPath As String


            ' In HOST mode pFolderPath is used as a physical path; otherwise it is a virtual path
            ' mapped through Server.MapPath. The same split decides the target path for the
            ' existence check and the save below.
            If System.Web.HttpContext.Current.Session("Mode") = "HOST" Then
                ' When running in HOSTmode folder path will be absolute so just check directory
                ' exists and create it if it does not.
                If System.IO.Directory.Exists(pFolderPath) = False Then Directory.CreateDirectory(pFolderPath)
            Else
                ' When not in HOSTmode the folder path root is relative.
                'Transform to absolute by mapping so the rest works regardless.
                If Not System.IO.Directory.Exists(System.Web.HttpContext.Current.Server.MapPath(pFolderPath)) Then System.IO.Directory.CreateDirectory(System.Web.HttpContext.Current.Server.MapPath(pFolderPath))
                ' The absolute path here will work regardless of the original path being absolute or not.
            End If

            If pFile.FileName.Contains(".") Then

                Dim _FileExt As New System.IO.FileInfo(pFile.FileName)
                Dim ls_extFile As String = _FileExt.Extension
                ' pExt only has to end with the upload's extension, compared case-sensitively:
                ' ".rpc" accepts "a.rpc" but refuses "a.RPC". An empty pExt accepts any extension.
                If Not pExt = "" AndAlso Not pExt.EndsWith(ls_extFile) Then
                    pReturnMsg = "Please select a file of type " & pExt & ""
                    Return False
                Else

                    If pExt = ".rpc" Then
                        ' Drops the last four characters, the ".rpc" extension, so e.g. "Invoice
                        ' Type A.rpc" is compared case-insensitively against the reserved names.
                        Dim filename As String = pFile.FileName.Substring(0, pFile.FileName.Length - 4)
                        If filename.ToLower = "invoice type a" Or filename.ToLower = "invoice type b" Then
                            pReturnMsg = filename & " is a reserved name, please choose some other name."
                            Return False
                        End If
                    End If

                    If System.Web.HttpContext.Current.Session("Mode") = "HOST" Then
                        ls_CrystalReportPath = pFolderPath & pFile.FileName
                    Else
                        ls_CrystalReportPath = System.Web.HttpContext.Current.Server.MapPath(pFolderPath & pFile.FileName)
                    End If

                    ' An existing file is never overwritten; the user has to pick another name.
                    If System.IO.File.Exists(ls_CrystalReportPath) Then
                        pReturnMsg = "File with such name already exists in folder."
                        Return False
                    End If

                    If System.Web.HttpContext.Current.Session("Mode") = "HOST" Then
                        pFile.SaveAs(pFolderPath & pFile.FileName)

                    Else
                        pFile.SaveAs(System.Web.HttpContext.Current.Server.MapPath(pFolderPath & pFile.FileName))
                    End If


                    pReturnMsg = "File saved in Custom folder."
                    Return True
                End If
            Else
                ' A name with no dot gets the same wording as a wrong type; with an empty pExt the
                ' message ends at "of type ".
                pReturnMsg = "Please select a file of type " & pExt & ""
                Return False
            End If
        Catch ex As Exception
            ' The exception text is passed straight back to the caller as the message.
            pReturnMsg = ex.Message
            Return False
        End Try

    End Function
    '@<summary>
    '@Delete File if permission is present
    '@</summary>
    '@<param name="pPath">path of file</param>

    Public Sub gp_DeleteFile(ByVal pPath As String)

        ' gp_ApplyFolderFilePermission runs on the path before the delete; any error from either
        ' step is swallowed, so the caller gets no sign of failure.
        Try
            Dim myFileInfo As System.IO.FileInfo = New System.IO.FileInfo(pPath)

            gp_ApplyFolderFilePermission(pPath)

            If myFileInfo.Exists Then myFileInfo.Delete()


        Catch ex As Exception

        End Try

    End Sub


    '@<summary>
    '@Populate Template dropdown
    '@</summary>
    '@<param name="pDDTemplate">Template dropdown.</param>
    Public Sub gp_FillTemplateDD(ByRef pDDTemplate As Object)
        ' pDDTemplate is typed Object and used late bound, so any control with DataSource,
        ' DataValueField, DataTextField and DataBind works; it shows file_title and carries
        ' pref_document_template_id as the value.
        Dim ls_sql As String
        Dim gv_dt_Template As DataTable

        ' Takes the client's templates with is_invoice 1 or 2, leaving out rows whose
        ' is_system_folder is 1; a NULL there counts as 0, so such rows stay in.
        ls_sql = "SELECT file_title, [file_name], pref_document_template_id FROM pref_document_template WHERE ol_client_id = " & HttpContext.Current.Session("gs_ol_client") & " AND (is_invoice = 1 OR is_invoice = 2) AND ISNULL([is_system_folder],0) <> 1"
        gv_dt_Template = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), ls_sql)

        pDDTemplate.DataSource = gv_dt_Template
        pDDTemplate.DataValueField = "pref_document_template_id"
        pDDTemplate.DataTextField = "file_title"
        pDDTemplate.DataBind()
    End Sub
End Module
