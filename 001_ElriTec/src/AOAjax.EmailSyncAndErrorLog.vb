' Builds the text that syncs one stored email to a Mac mail client, and copies that email's
' attachment files into a Sync/Landings folder. fp_FindEmailsToSync records the email in
' user_sync_email, queries it with client-adjusted date and time columns, adds the attachment
' names and a folder path to the first row, and passes the table to fp_MakeMERFileString. For each
' attachment it calls fp_AddToDownloadFolder, which finds the source file under the project folder
' or the default contact's storage folder and copies it into Landings once fp_IsInsideFolder
' accepts both paths. Failures are appended to Sync/ErrorLog.txt by fp_LogSyncError, which sets
' Session("HasErrors"). fp_SetErrorSystem deletes that log and the Landings folder and clears the
' flag. All methods read the session values gs_user_id, gs_ol_client and cnGlobal.
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Net.Mail
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.SqlClient
Imports System.Web.Security

Imports System.Security.Cryptography
Imports System.Management



Partial Public Class AOAjax
    Implements System.Web.IHttpHandler, System.Web.SessionState.IRequiresSessionState

#Region "Sync"


    ''' <summary>
    ''' Returns the MER string for the email named by pEmailID. If any step throws, the error is
    ''' logged and the function returns the "" assigned on the next line.
    ''' </summary>
    Private Function fp_FindEmailsToSync(ByRef pMacEmail_Client As String, ByRef pAttachments_Path As String, ByRef pLastSyncDate As String, Optional ByRef pEmailID As String = "", Optional ByRef pAttachmentList As String = "", Optional ByRef pTimeDiffInSeconds As Double = 0) As String
        Try
            fp_FindEmailsToSync = ""
            Dim ls_sql As String = ""
            Dim lds_Emails As DataTable
            Dim ls_insertquery As String = ""

            ' Links the email to the session user and client with a new user_sync_email row. The
            ' main query inner-joins that table, so it can only find the email once this row
            ' exists. A gs_user_id that is not a GUID makes Guid.Parse throw, so nothing is
            ' returned.
            If pEmailID <> "" Then
                ls_insertquery = "INSERT INTO user_sync_email ([user_sync_email_id] ,[user_id]  ,[email_id] ,[ol_client_id] ,[sync_id_apple]  ) "
                ls_insertquery = ls_insertquery & "Values('" & Guid.NewGuid.ToString & "','" & Guid.Parse(CStr(HttpContext.Current.Session("gs_user_id"))).ToString & "','" & Replace(pEmailID, "'", "''") & "'," & CInt(HttpContext.Current.Session("gs_ol_client")) & ","
                ls_insertquery += "null );"
                mdlData.gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), ls_insertquery)
            End If


            ' INITIALIZE OUTPUT MER STRING WITH 0 ROWS
            ' IN CASE WE EXIT EARLY
            Dim ls_MerString As String = ""

            ' ********************************************************************************************
            ' ********************************* Fetch device email rows **************************
            ' *******************************************************************************************

            ls_sql = ""
            ' Query template. %SyncID%, %SyncIDName% and %APath% are replaced further down.
            ' Modify_Date and Modify_Time use modify_date and fall back to create_date, both
            ' shifted by pTimeDiffInSeconds. Style 101 gives mm/dd/yyyy. Style 9 is "mon dd yyyy
            ' hh:mi:ss:mmmAM", so characters 13-20 hold the space-padded time (LTRIM removes the
            ' padding) and characters 25-26 hold AM or PM. DISTINCT folds the duplicate rows
            ' caused by the attachment and project joins.
            ls_sql = "SELECT " & _
                 "DISTINCT E.email_id     AS ID, " & _
                 "%SyncID%                AS '%SyncIDName%', " &
                "CASE WHEN E.modify_date IS NULL THEN CONVERT(varchar," & fp_MakeClientSpecficDateTime("E.create_date", pTimeDiffInSeconds) & ",101) ELSE CONVERT(varchar," & fp_MakeClientSpecficDateTime("E.modify_date", pTimeDiffInSeconds) & ",101) " & "END AS Modify_Date," &
                "CASE WHEN E.modify_date IS NULL THEN LTRIM(substring(convert(varchar(20), " & fp_MakeClientSpecficDateTime("E.create_date", pTimeDiffInSeconds) & ", 9), 13, 8)) ELSE LTRIM(substring(convert(varchar(20), " & fp_MakeClientSpecficDateTime("E.modify_date", pTimeDiffInSeconds) & ", 9), 13, 8)) " &
                "END + ' ' + CASE WHEN E.modify_date IS NULL THEN substring(convert(varchar(30),  " & fp_MakeClientSpecficDateTime("E.create_date", pTimeDiffInSeconds) & ", 9), 25, 2) ELSE substring(convert(varchar(30),  " & fp_MakeClientSpecficDateTime("E.modify_date", pTimeDiffInSeconds) & ", 9), 25, 2) " &
                "END  AS Modify_Time," &
                "''	                AS PATH, " & _
                 "'%APath%'               AS Attachments_Path, " & _
                 "''	                AS Attachments_Original, " & _
                "NULL                    AS Attachments_Encoded, " & _
                "'IPM.Mail'       		AS Message_Class, " & _
                "NULL                    AS Attachments, " & _
                "E.email_bcc             AS Email_BCC, " & _
                "CONVERT(varchar(MAX),E.email_text_body)       AS Email_TextBody, " & _
                "E.category              AS Category, " & _
                "CONVERT(varchar(MAX),E.email_html_body)       AS Email_HTMLBody, " & _
                "E.email_from            AS Email_From, " & _
                "E.email_sent_on         AS Email_SentOn, " & _
                "E.email_subject         AS Email_Subject, " & _
                "E.email_to              AS Email_To, " & _
                "E.email_cc				AS Email_CC " & _
                "FROM " & _
                  "[email] E " & _
                "INNER JOIN [document] D " & _
                "ON E.document_id = D.document_id " & _
                "INNER JOIN [user_sync_email] US " & _
                "ON E.email_id = US.email_id " & _
                "LEFT JOIN document_project DP " & _
                "ON D.document_id = DP.document_id " & _
                "LEFT JOIN [project] P " & _
                "ON DP.project_id = P.project_id " & _
                "LEFT JOIN email_attachment EA " & _
                "ON E.email_id = EA.email_id " & _
                "LEFT JOIN [user_sync_options] USO " & _
                "ON US.user_id = USO.user_id " & _
                "WHERE 1=1 "

            ' With no email ID, 1=2 makes the query return no rows, so the caller gets the
            ' zero-row MER string from the early return below.
            If pEmailID Is Nothing OrElse pEmailID = "" Then
                ls_sql = ls_sql & " AND 1=2 "
            End If


            ' ********************************************************************************************
            ' ******************************* Select ONLY the email hasn't been scynced yet to mobile devices
            ' ********************************************************************************************
            If pEmailID <> "" Then
                ls_sql = ls_sql & " AND E.email_id = '" & Replace(pEmailID, "'", "''") & "' "
            Else
                ' pLastSyncDate only decides whether this filter is added. The comparison itself
                ' uses USO.last_sync_emails. Rows with no modify date or no recorded last sync
                ' always pass.
                If pLastSyncDate <> "" AndAlso IsDate(ConvertToUSDateFormat(pLastSyncDate)) Then
                    ls_sql += "AND ((E.modify_date > USO.last_sync_emails) OR (E.modify_date IS NULL OR USO.last_sync_emails IS NULL)) "
                End If


                ls_sql += " AND US.User_id='" & HttpContext.Current.Session("gs_user_id") & "' "

            End If


            ' Only the exact value "Entourage" selects the Entourage sync column. Any other client
            ' value uses the Apple column.
            If pMacEmail_Client = "Entourage" Then
                ls_sql = ls_sql.Replace("%SyncID%", "US.sync_id_entourage")
            Else
                ls_sql = ls_sql.Replace("%SyncID%", "US.sync_id_apple")
            End If

            ls_sql = ls_sql.Replace("%SyncIDName%", "SyncID")

            ' The attachment path sits inside a quoted SQL literal, so its apostrophes are
            ' doubled.
            ls_sql = ls_sql.Replace("%APath%", Replace(pAttachments_Path, "'", "''"))

            lds_Emails = TypeHelper.gf_GetDataTable(ls_sql)

            ' An empty or missing table is still passed to fp_MakeMERFileString, so callers always
            ' get its output rather than "".
            If lds_Emails Is Nothing OrElse lds_Emails.Rows.Count = 0 Then
                ls_MerString = fp_MakeMERFileString(lds_Emails)
                Return ls_MerString
            End If

            Dim counter As Integer

            ' ********************************************************************************************
            ' ******************************************************* Fetch email attachments file names
            ' ********************************************************************************************
            If pAttachmentList <> "" Then
                ' A list supplied by the caller skips the attachment query. Only row 0 is filled,
                ' which fits the single-email query above.
                lds_Emails(0)("Attachments_Original") = pAttachmentList
            Else

                ls_sql = ""
                ' Column 0 is filename_used, which the loop below reads by position. The
                ' document_contact join keeps only the default contact.
                ls_sql = ls_sql & _
                      "SELECT " & _
                      "DISTINCT(EA.filename_used), " & _
                      "DP.project_id, " & _
                      "D.doc_path, " & _
                      "DC.contact_id, " & _
                        "EA.email_id, " & _
                      "D.default_contact_id, D.document_id,EA.email_attachment_id,EA.filepath " & _
                      "FROM " & _
                        "[email] E " & _
                      "INNER JOIN [email_attachment] EA " & _
                      "ON E.email_id = EA.email_id " & _
                      "INNER JOIN [document] D " & _
                      "ON E.document_id = D.document_id " & _
                      "LEFT JOIN [document_project] DP " & _
                      "ON D.document_id = DP.document_id " & _
                      "LEFT JOIN [document_contact] DC " & _
                      "ON D.document_id = DC.document_id AND DC.is_default_contact = 1 "
                If pEmailID <> "" Then
                    ls_sql = ls_sql & "WHERE "
                    ls_sql = ls_sql & "E.email_id ='" & Replace(pEmailID, "'", "''") & "' "
                End If
                Dim lds_Attachments As DataTable = TypeHelper.gf_GetDataTable(ls_sql)
                If Not lds_Attachments Is Nothing AndAlso lds_Attachments.Rows.Count > 0 Then
                    ' ********************************************************************************************
                    ' *********************************** Prepare comma separated list of attachment file names
                    ' ********************************************************************************************
                    Dim ls_AttachmentList As String = ""

                    For counter = 0 To lds_Attachments.Rows.Count - 1 Step 1

                        ' & "" turns a DBNull file name into "". Each name is followed by ", ", so
                        ' the trailing separator is stripped after the loop.
                        ls_AttachmentList += lds_Attachments(counter)(0) & "" & ", "
                        If pEmailID <> "" Then
                            ' Copies each attachment file into Sync/Landings while its name is
                            ' being listed.
                            fp_AddToDownloadFolder(pEmailID, lds_Attachments(counter).Item("document_id").ToString(), lds_Attachments(counter)(0) & "", lds_Attachments(counter).Item("email_attachment_id").ToString(), lds_Attachments(counter)("filepath") & "", False)
                        End If

                    Next

                    ' ********************************************************************************************
                    ' *********************************** Remove the last comma from the list.
                    ' ********************************************************************************************
                    If ls_AttachmentList <> "" AndAlso ls_AttachmentList.IndexOf(", ") > -1 Then
                        ' Cutting at the last ", " removes only the trailing separator. For
                        ' example, "a.pdf, b.doc, " becomes "a.pdf, b.doc".
                        ls_AttachmentList = ls_AttachmentList.Remove(ls_AttachmentList.LastIndexOf(", "))
                        lds_Emails(0)("Attachments_Original") = ls_AttachmentList

                    End If

                End If ' If lds_attachments...

            End If
            If pEmailID <> "" Then
                ' ********************************************************************************************
                ' *********************************************** Set PATH column to correct folder structure
                ' ********************************************************************************************
                Dim ls_NewPath As String = ""

                ' Read by position below: 0 project_id, 1 project_number, 2 project_name, 3
                ' contact_id, 4-6 contact last name, first name and company, 7-9 address last
                ' name, first name and company.
                ls_sql = "SELECT " & _
                           "DP.project_id, " &
                           "P.project_number, " &
                           "P.project_name, " &
                           "DC.contact_id, " & _
                           "C.last_name, " & _
                           "C.first_name, " & _
                           "C.company_name, " & _
                           "A.last_name, " & _
                           "A.first_name, " & _
                           "A.company_name " & _
                        "FROM " & _
                          "[email] E " & _
                        "INNER JOIN [document] D " & _
                        "ON E.document_id = D.document_id " & _
                        "LEFT JOIN document_project DP " & _
                        "ON E.document_id = DP.document_id " & _
                        "LEFT JOIN [project] P " & _
                        "ON DP.project_id = P.project_id " & _
                        "LEFT JOIN document_contact DC " & _
                        "ON E.document_id = DC.document_id " & _
                        "LEFT JOIN [contact] C " & _
                        "ON DC.contact_id = C.contact_id " &
                        "LEFT JOIN address A " &
                        "ON C.contact_id = A.contact_id AND A.sync_flag = 1 "

                ' The DC.is_default_contact condition sits in WHERE, so an email with no default
                ' contact yields no rows and PATH becomes gs_ProductMode alone.
                If pEmailID <> "" Then
                    ls_sql = ls_sql & "WHERE "
                    ls_sql = ls_sql & "E.email_id = '" & Replace(pEmailID, "'", "''") & "' "
                    ls_sql = ls_sql & "AND DC.is_default_contact = 1 "
                End If
                Dim lds_FolderStructure As DataTable = TypeHelper.gf_GetDataTable(ls_sql)

                If Not lds_FolderStructure Is Nothing AndAlso lds_FolderStructure.Rows.Count > 0 Then

                    ' A project takes precedence. For example, project number 1042 with name
                    ' Harbor gives "\Project eMails\1042: Harbor".
                    If lds_FolderStructure(0)(0).ToString() & "" <> "" AndAlso lds_FolderStructure(0)(1) & "" <> "" Then
                        ' "\Project eMails\<projno>: <proj name>"
                        ls_NewPath = "\Project eMails\" & lds_FolderStructure(0)(1) & "" & ": " + lds_FolderStructure(0)(2) & ""
                    ElseIf lds_FolderStructure(0)(6) & "" <> "" OrElse lds_FolderStructure(0)(9) & "" <> "" Then
                        ' The contact's own company is preferred over the company on its synced
                        ' address.
                        If lds_FolderStructure(0)(6) & "" <> "" Then
                            ls_NewPath = "\Company eMails\" & lds_FolderStructure(0)(6) & ""
                        Else
                            ls_NewPath = "\Company eMails\" & lds_FolderStructure(0)(9) & ""
                        End If

                    Else
                        ' These empty branches only test whether either name pair is complete. If
                        ' neither is, control jumps to the no-contact fallback.
                        If lds_FolderStructure(0)(4) & "" <> "" AndAlso lds_FolderStructure(0)(5) & "" <> "" Then
                        ElseIf lds_FolderStructure(0)(7) & "" <> "" AndAlso lds_FolderStructure(0)(8) & "" <> "" Then
                        Else
                            GoTo HasNoProjectContact
                        End If
                        ' NO PROJECT
                        If lds_FolderStructure(0)(4) & "" <> "" AndAlso lds_FolderStructure(0)(5) & "" <> "" Then
                            ' Last and first names are joined with no separator, so "Last" and
                            ' "First" give "\Contact eMails\LastFirst".
                            ls_NewPath = "\Contact eMails\" & lds_FolderStructure(0)(4) & "" & lds_FolderStructure(0)(5) & ""
                        Else
                            ls_NewPath = "\Contact eMails\" & lds_FolderStructure(0)(7) & "" & lds_FolderStructure(0)(8) & ""
                        End If
                        ' Skips the fallback so that ls_NewPath keeps the name-based folder.
                        GoTo SetPath
' Uses the contact last name alone, which may be empty, giving "\Contact eMails\".
HasNoProjectContact:
                        ' NO PROJECT, BUT NO CONTACT EITHER
                        ls_NewPath = "\Contact eMails\" & lds_FolderStructure(0)(4) & ""

                    End If
SetPath:
                    ' Every path is prefixed with gs_ProductMode.
                    lds_Emails(0)("PATH") = "" & gs_ProductMode & "" & ls_NewPath
                Else
                    ' With no folder row, the email goes straight under the gs_ProductMode root.
                    lds_Emails(0)("PATH") = gs_ProductMode
                End If

            End If
            ls_MerString = fp_MakeMERFileString(lds_Emails)

            Return ls_MerString

        Catch ex As Exception
            ' Logged under this method's name. The function then returns "".
            fp_LogSyncError(ex, "fp_findEmailsToSync", "", "", "")
        End Try
    End Function


    ''' <summary>
    ''' Copies one attachment file into Sync/Landings and returns no value. pFilePath is ByRef, so
    ''' the caller's variable receives the added leading backslash.
    ''' </summary>
    Public Shared Function fp_AddToDownloadFolder(ByRef pEmailID As String, ByRef pDocID As String, ByRef pFileName As String, ByRef pAttachmentID As String, ByRef pFilePath As String, Optional isOutlookMail As Boolean = False)
        Try


            ' The leading backslash lets the path join as base & pFilePath & "\" & pFileName.
            If pFilePath.StartsWith("\") = False Then

                pFilePath = "\" & pFilePath
            End If

            Dim sqlString As String
            Dim path As String
            Dim ls_BaseFolder As String = ""
            Dim ldt_Data_ As New DataTable
            Dim ldt_Data_Project As New DataTable
            Dim strSql As String
            ' This query only decides which branch runs: a project link via the email's document
            ' chooses the project folder. The p.folder value it returns is not used.
            sqlString = "select p.folder from email_attachment ea inner join email e on e.email_id=ea.email_id inner join document_project dp on dp.document_id=e.document_id inner join project p on p.project_id =dp.project_id where ea.email_attachment_id ='" & Replace(pAttachmentID, "'", "''") & "'"
            ldt_Data_Project = TypeHelper.gf_GetDataTable(sqlString)
            If ldt_Data_Project Is Nothing OrElse ldt_Data_Project.Rows.Count = 0 Then
                ' If no default contact row exists, Select(...)(0) throws and the inner Catch
                ' leaves path unset. The Replace call below then throws, and the outer Catch logs
                ' that.
                sqlString = "select dp.contact_id ,contact_id,dp.is_default_contact from email_attachment ea inner join email e on e.email_id=ea.email_id inner join document_contact dp on dp.document_id=e.document_id where ea.email_attachment_id ='" & Replace(pAttachmentID, "'", "''") & "'"
                Try
                    ldt_Data_ = TypeHelper.gf_GetDataTable(sqlString)
                    path = mdlData.gf_ExecuteQueryScalar("SELECT doc_link_path_win FROM Preferences", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
                    Dim ls_ContactID As String = ldt_Data_.Select("is_default_contact=1")(0)(0).ToString()
                    ' For example, a doc_link_path_win of "D:\Docs" and contact 17 give
                    ' "D:\Docs\Storage\Contact Docs\C17". With "\Mail" and "a.pdf" the file is
                    ' "...\C17\Mail\a.pdf".
                    ls_BaseFolder = path + "\Storage\Contact Docs\C" & ls_ContactID
                    path = ls_BaseFolder & pFilePath & "\" & pFileName & ""
                Catch ex As Exception
                End Try
            Else
                ' The project folder comes from the document's clc_project_id, not from the
                ' project found by the query above.
                strSql = "SELECT clc_project_id from document WHERE document_id='" & Replace(pDocID, "'", "''") & "';"
                Dim lsProjectId As String = mdlData.gf_ExecuteQueryScalar(strSql, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
                path = ElriTec.Document.gf_GetProjectDocPath(lsProjectId)
                ls_BaseFolder = path
                path = path & pFilePath & "\" & pFileName & ""

            End If
            ' Attachment folders in the database have \ either at the beginning or end
            ' When joined with ProjectID it always puts a \ in the middle of these two values.
            path = TimeLockRegLic.ff_LocalPath(path.Replace("/", "\"))
            ' Skips the copy when the resolved source lies outside its base folder, for example
            ' when pFilePath contains "..". If() turns an unset base into "".
            If Not fp_IsInsideFolder(TimeLockRegLic.ff_LocalPath(If(ls_BaseFolder, "").Replace("/", "\")), path) Then
                Exit Function
            End If

            Dim l_Fileinfo As New FileInfo(path)
            ' Folder permissions on Sync are applied before Landings is created or written.
            mdlGlobalProcs.gp_ApplyFolderFilePermission(HttpContext.Current.Server.MapPath("../Sync"))
            If Not IO.Directory.Exists(HttpContext.Current.Server.MapPath("../Sync/Landings")) Then
                IO.Directory.CreateDirectory(HttpContext.Current.Server.MapPath("../Sync/Landings"))
            End If
            Dim ls_Landings As String = HttpContext.Current.Server.MapPath("../Sync/Landings")
            ' The target is named by the bare file name, so a name containing ".." is rejected by
            ' the check that follows.
            Dim ls_Target As String = TimeLockRegLic.ff_LocalPath(ls_Landings & "\" & pFileName)
            If Not fp_IsInsideFolder(ls_Landings, ls_Target) Then
                Exit Function
            End If
            ' CopyTo does not overwrite. A second attachment with the same file name in Landings
            ' throws, and the error is logged.
            l_Fileinfo.CopyTo(ls_Target)


        Catch ex As Exception
            ' Logged under the name fp_findEmailsToSync, not this method's own name.
            fp_LogSyncError(ex, "fp_findEmailsToSync", "", "", "")
        End Try

    End Function

    ''' <summary>
    ''' GetFullPath resolves ".." segments, and the base always gets exactly one trailing separator.
    ''' For example, base "C:\Base" becomes "C:\Base\", so "C:\BaseX\f.txt" fails while
    ''' "C:\Base\sub\f.txt" passes. The test ignores case, and the base folder itself does not count
    ''' as inside.
    ''' </summary>
    Private Shared Function fp_IsInsideFolder(ByVal pBase As String, ByVal pPath As String) As Boolean
        ' An empty or malformed pPath makes GetFullPath throw. Both callers' Catch blocks handle
        ' that.
        Dim ls_Base As String = IO.Path.GetFullPath(pBase & IO.Path.DirectorySeparatorChar).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Return IO.Path.GetFullPath(pPath).StartsWith(ls_Base, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Appends one entry to Sync/ErrorLog.txt. With no originator it records the server exception's
    ''' base error and stack trace. Otherwise it records the text passed in pErrorLog and pMessage,
    ''' and pEx is not read. Returns no value.
    ''' </summary>
    Private Shared Function fp_LogSyncError(ByRef pEx As Exception, ByRef pProcedureName As String, Optional ByRef pOrginator As String = "", Optional ByVal pErrorLog As String = "", Optional pMessage As String = "")
        Dim ls_sw As IO.StreamWriter
        Try

            Dim l_Fileinfo As New FileInfo(HttpContext.Current.Server.MapPath("../Sync/ErrorLog.txt"))
            If l_Fileinfo.Exists = False Then
                ls_sw = l_Fileinfo.CreateText()
            Else
                ls_sw = l_Fileinfo.AppendText()
            End If

            ' A WriteLine of vbCrLf yields two line breaks, which separate this entry from the
            ' previous one.
            ls_sw.WriteLine("" & vbCrLf)

            If pOrginator = "" Then
                ls_sw.WriteLine("Server side")
                ls_sw.WriteLine("----------------------------------------------")
                ls_sw.WriteLine("Procedure Name: " & pProcedureName)
                ls_sw.WriteLine("Base error: " & pEx.GetBaseException().ToString())
                ls_sw.WriteLine("Stack Trace: " & pEx.StackTrace)
                ls_sw.WriteLine("----------------------------------------------")
                ls_sw.WriteLine("" & vbCrLf)
            Else
                ls_sw.WriteLine(pOrginator)
                ls_sw.WriteLine("----------------------------------------------")
                ls_sw.WriteLine("Procedure Name: " & pProcedureName)
                ls_sw.WriteLine("Stack Trace: " & pErrorLog)
                ls_sw.WriteLine("Error Message: " & pMessage)
                ls_sw.WriteLine("----------------------------------------------")
                ls_sw.WriteLine("" & vbCrLf)

            End If


            ls_sw.Flush()
            ls_sw.Close()

            ' The flag is set only after the entry was written and the file closed.
            HttpContext.Current.Session("HasErrors") = True

        Catch ex As Exception
            ' ls_sw is Nothing if the file could not be opened. Otherwise it is closed so the log
            ' file is released. HasErrors stays unchanged on this path.
            If ls_sw IsNot Nothing Then
                ls_sw.Flush()
                ls_sw.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Resets sync error state: deletes the log, sets HasErrors to False and removes Landings with
    ''' its files. Any failure is swallowed, and the function returns no value.
    ''' </summary>
    Private Function fp_SetErrorSystem()
        Try
            Dim l_ErrorLogFile As New FileInfo(HttpContext.Current.Server.MapPath("../Sync/ErrorLog.txt"))
            If l_ErrorLogFile.Exists = True Then
                l_ErrorLogFile.Delete()
            End If
            HttpContext.Current.Session("HasErrors") = False
            If IO.Directory.Exists(HttpContext.Current.Server.MapPath("../Sync/Landings")) Then
                Dim l_s As String
                Dim l_Directory As String
                Dim l_FilesInOldDirectory() As String
                l_Directory = HttpContext.Current.Server.MapPath("../Sync/Landings")
                l_FilesInOldDirectory = IO.Directory.GetFiles(l_Directory)
                ' Files are removed first because Directory.Delete without the recursive flag
                ' fails on a non-empty folder. A subfolder would still make it throw, and the
                ' empty Catch hides that.
                For Each l_s In l_FilesInOldDirectory
                    IO.File.Delete(l_s)
                Next
                IO.Directory.Delete(HttpContext.Current.Server.MapPath("../Sync/Landings"))
            End If
        Catch ex As Exception

        End Try
    End Function

#End Region

End Class
