' Handles part of an AJAX HTTP handler that keeps session state: saving an uploaded e-mail
' attachment into the document storage tree, checking and deleting tasks of a task type, and two
' plain data shapes for tax preferences and bill rates. The attachment save reads the whole stream
' into memory first. It then resolves a destination folder from the database (a project folder, or
' else a contact folder) under the root path held in the preferences table, creates any missing
' directories and writes the file. The task members build SQL strings, run them on the session
' connection "cnGlobal" and report the outcome as a Boolean instead of throwing.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.Common
Imports System.Web
Imports System.Web.SessionState
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class AOAjax
    Implements System.Web.IHttpHandler, IRequiresSessionState

#Region "ATTACHMENTS"

    ''' <summary>
    ''' Expects pFileNamePath as "EmailID_&lt;email id&gt;^&lt;attachment file name&gt;". The prefix
    ''' is stripped case-insensitively and the two parts are split on "^". Returns True when the
    ''' stream is empty (nothing is written) or when the file is saved, and False when no project or
    ''' contact is linked or the name is unusable. On an exception the error is logged and the
    ''' function ends without a Return, so it yields False.
    ''' </summary>
    Private Function fp_SaveUploadedEmailAttachment(ByRef pInputStr As IO.Stream, pFileNamePath As String) As Boolean
        Dim nTempFile As FileStream
        Dim nFileLength As Long
        Dim nProjectFolder As String
        Dim nDestinationStorageStructure As String
        Dim arrByteBuffer() As Byte
        Dim nTaskFolder As String
        Dim strSQL As String
        Dim nFolderResult As String

        Try
            ' Length needs a seekable stream; the buffer is sized to the full length in one step.
            nFileLength = pInputStr.Length
            If nFileLength > 0 Then
                ReDim arrByteBuffer(nFileLength - 1)

                ' READ .....
                Dim nBytesRead As Integer = 0
                ' Stream.Read may return fewer bytes than requested, so reading loops until the
                ' buffer is full or the stream reports no more data.
                Do While nBytesRead < nFileLength
                    Dim nChunk As Integer = pInputStr.Read(arrByteBuffer, nBytesRead, CInt(nFileLength - nBytesRead))
                    If nChunk <= 0 Then Exit Do
                    nBytesRead += nChunk
                Loop
                pInputStr.Close()
                Dim strTempPath As String = pFileNamePath
                ' The whole value is upper-cased so the lookups can compare it against
                ' UPPER(FILENAME_ORIGINAL), while strTempPath keeps the original casing for the
                ' name written to disk. For example, "EmailID_42^Report.pdf" becomes
                ' "42^REPORT.PDF", which matches e-mail 42 and name REPORT.PDF, and the file is
                ' saved as Report.pdf.
                pFileNamePath = pFileNamePath.ToUpper.Replace("EmailID_".ToUpper, "").Trim()

                Dim dtCheckProject As DataTable

                Dim strServerPath As String = ""
                nProjectFolder = "Project Docs"
                Dim dt As DataTable
                Dim drCheckFound As DataRow

                strSQL = "SELECT P.FOLDER FROM EMAIL_ATTACHMENT EA INNER JOIN EMAIL E ON E.EMAIL_ID=EA.EMAIL_ID INNER JOIN DOCUMENT_PROJECT DP ON DP.DOCUMENT_ID=E.DOCUMENT_ID INNER JOIN PROJECT P ON P.PROJECT_ID =DP.PROJECT_ID  WHERE UPPER(EA.FILENAME_ORIGINAL)  ='" & pFileNamePath.Split("^")(1).ToUpper().Replace("'", "''") & "' AND E.EMAIL_ID  ='" & pFileNamePath.Split("^")(0).ToUpper().Replace("'", "''") & "'"

                nFolderResult = gf_ExecuteQueryScalar(strSQL, New SqlConnection((New SQLNative).ConnectionString))
                Dim nFolder As String = String.Empty
                Dim isContact As Boolean = False
                Dim dtContact As DataTable = Nothing

                ' A non-empty project folder means the e-mail's document belongs to a project.
                ' Otherwise the document must be linked to at least one contact, or nothing is
                ' saved.
                If (Not nFolderResult Is DBNull.Value) AndAlso (Not nFolderResult Is Nothing) AndAlso (Not String.IsNullOrEmpty(nFolderResult)) Then

                    nFolder = nFolderResult

                    nProjectFolder = "Project Docs"

                Else

                    ' Default contacts sort first, so the first row is the default contact when
                    ' one exists.
                    strSQL = "SELECT DP.CONTACT_ID,DP.IS_DEFAULT_CONTACT FROM EMAIL_ATTACHMENT EA INNER JOIN EMAIL E ON E.EMAIL_ID=EA.EMAIL_ID INNER JOIN DOCUMENT_CONTACT DP ON DP.DOCUMENT_ID=E.DOCUMENT_ID  WHERE UPPER(EA.FILENAME_ORIGINAL)  ='" & pFileNamePath.Split("^")(1).ToUpper().Replace("'", "''") & "' AND E.EMAIL_ID  ='" & pFileNamePath.Split("^")(0).Replace("'", "''") & "' order by DP.IS_DEFAULT_CONTACT desc "
                    dtContact = TypeHelper.gf_GetDataTable(strSQL)
                    If dtContact Is Nothing OrElse dtContact.Rows.Count = 0 Then
                        Return False
                    End If
                    isContact = True
                    nProjectFolder = "Contact Docs"
                End If

                ' Only doc_link_path_win from the first preferences row is used. It becomes the
                ' storage root, with forward slashes and no trailing separator. If no row exists,
                ' the root stays empty.
                strSQL = "SELECT doc_link_path_win, doc_storage_path_mac, doc_link_path_win, doc_link_path_mac,project_folder_prefix FROM [preferences] ;"
                dt = TypeHelper.gf_GetDataTable(strSQL)
                If Not dt Is Nothing Then
                    If dt.Rows.Count > 0 Then
                        strServerPath = dt.Rows(0)("doc_link_path_win").ToString.Replace("\", "/")
                        strServerPath = If(strServerPath.EndsWith("/"), strServerPath.Substring(0, strServerPath.Length - 1), strServerPath)
                        strServerPath = If(strServerPath.EndsWith("\"), strServerPath.Substring(0, strServerPath.Length - 1), strServerPath)
                    End If
                End If

                If isContact Then
                    ' Contact paths keep the [DocTypeNO] placeholder until a contact id is known;
                    ' it is later replaced by "C" followed by that id, e.g. C17.
                    nDestinationStorageStructure = strServerPath + "/Storage/" + nProjectFolder + "/[DocTypeNO]"
                Else
                    nDestinationStorageStructure = strServerPath + "/Storage/" + nProjectFolder + "/" + nFolder
                End If

                ' The attachment row supplies its filepath column, which is used as a subfolder
                ' below the project or contact folder.
                strSQL = "SELECT * FROM EMAIL_ATTACHMENT EA INNER JOIN EMAIL E ON E.EMAIL_ID=EA.EMAIL_ID  WHERE UPPER(EA.FILENAME_ORIGINAL)  ='" & pFileNamePath.Split("^")(1).ToUpper().Replace("'", "''") & "' AND E.EMAIL_ID  ='" & pFileNamePath.Split("^")(0).Replace("'", "''") & "'"
                dtCheckProject = TypeHelper.gf_GetDataTable(strSQL)
                drCheckFound = Nothing
                If dtCheckProject IsNot Nothing AndAlso dtCheckProject.Rows.Count > 0 Then
                    drCheckFound = dtCheckProject.AsEnumerable().ElementAtOrDefault(0)
                End If
                Dim strTaskFileName As String = String.Empty
                ' From here the destination uses backslashes (the platform's separator on disk) and always
                ' ends with one, so the subfolder can be appended directly.
                nDestinationStorageStructure = TimeLockRegLic.ff_LocalPath(nDestinationStorageStructure.Replace("/", "\") + "\")

                If drCheckFound IsNot Nothing Then
                    strTaskFileName = drCheckFound("filepath").ToString()
                    If Not String.IsNullOrEmpty(strTaskFileName) Then

                        ' Normalised to backslashes with a trailing one, so it can be joined
                        ' between the destination and the file name.
                        strTaskFileName = strTaskFileName.Replace("/", "\")
                        If Not strTaskFileName.Trim.EndsWith("\") Then
                            strTaskFileName += "\"
                        End If
                        strTaskFileName = TimeLockRegLic.ff_LocalPath(strTaskFileName)

                        If isContact Then
                            ' The first iteration replaces the placeholder, so every later row
                            ' sees the path already filled with the first row's contact id. The
                            ' loop stops after creating the folder for a default contact.
                            For Each dr As Object In dtContact.Rows
                                nDestinationStorageStructure = nDestinationStorageStructure.Replace("[DocTypeNO]", "C" & (dr("contact_id").ToString()))
                                If (dr("IS_DEFAULT_CONTACT").ToString() = "1") Then

                                    If Not Directory.Exists(nDestinationStorageStructure & strTaskFileName) Then
                                        Directory.CreateDirectory(nDestinationStorageStructure & strTaskFileName)
                                    End If
                                    Exit For
                                Else
                                    If Not Directory.Exists(nDestinationStorageStructure & strTaskFileName) Then
                                        Directory.CreateDirectory(nDestinationStorageStructure & strTaskFileName)
                                    End If

                                End If
                            Next
                        Else
                            If Not Directory.Exists(nDestinationStorageStructure & strTaskFileName) Then
                                Directory.CreateDirectory(nDestinationStorageStructure & strTaskFileName)
                            End If
                        End If
                    End If
                End If

                If isContact Then
                    ' Fills the placeholder with the first contact's id when the loop above did
                    ' not run, for example when the attachment row or its filepath is missing.
                    nDestinationStorageStructure = nDestinationStorageStructure.Replace("[DocTypeNO]", "C" & dtContact.Rows(0)("contact_id").ToString())
                End If

                nTaskFolder = nDestinationStorageStructure
                ' Creates the final folder whether or not a filepath subfolder was found.
                If Not Directory.Exists(nTaskFolder & strTaskFileName) Then
                    Directory.CreateDirectory(nTaskFolder & strTaskFileName)
                End If
                ' The name comes from the original-case string, and Path.GetFileName drops any
                ' directory parts in it, so the file lands in the resolved folder. Names made only
                ' of spaces and dots are rejected.
                Dim strAttachmentName As String = Path.GetFileName(strTempPath.Split("^")(1).Replace("/", "\"))
                If String.IsNullOrEmpty(strAttachmentName) OrElse strAttachmentName.Trim(" "c, "."c).Length = 0 Then
                    Return False
                End If
                ' FileMode.Create overwrites an existing file of the same name.
                nTempFile = New FileStream(TimeLockRegLic.ff_LocalPath(nTaskFolder & strTaskFileName & "\" & strAttachmentName), FileMode.Create)
                Try
                    nTempFile.Write(arrByteBuffer, 0, arrByteBuffer.Length)
                Finally
                    nTempFile.Close()
                End Try


            End If
            Return True

        Catch ex As Exception

            fp_LogSyncError(ex, "fp_SaveUploadedEmailAttachment", "", "", "")
        End Try
    End Function

#End Region

#Region "REGION: TASK"

    ''' <summary>
    ''' Reports whether any time/expense entry refers to a task of the given type; a Nothing type id
    ''' is treated as an empty string. A count of "" or "0" means the type is not in use. Any other
    ''' result, and any exception, is reported as in use.
    ''' </summary>
    Private Function ff_TaskInUse(ByVal pTaskTypeId As String) As Boolean
        Try
            Dim strSQL As String = "SELECT COUNT(project_task_id) FROM project_task PT INNER JOIN time_expense TE ON PT.project_task_id = TE.task_id "
            strSQL &= "WHERE PT.project_task_type_id = '" & If(pTaskTypeId, "").Replace("'", "''") & "'"
            Dim strResult As String = gf_ExecuteQueryScalar(strSQL, HttpContext.Current.Session("cnGlobal")).ToString
            If strResult = "" Or strResult = "0" Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return True
        End Try

    End Function   'end ff_TaskInUse

    'EXAMPLE:
    'myAOAjax.ff_DeleteTasksOfType("T0")

    Public Function ff_DeleteTasksOfType(ByVal pTaskTypeId As String) As Boolean

        ' Deletes every task of the given type together with its contact and user links. It does
        ' not consult ff_TaskInUse itself.
        Dim dt As New Data.DataTable
        Dim dr As DataRow
        Dim nTask As New project_task
        Dim nTaskContact As New project_task_contact
        Dim nTaskUser As New project_task_user

        'Get the IDs of tasks to delete
        Dim strSQL As String = "SELECT project_task_id FROM project_task WHERE project_task_type_id = '" & If(pTaskTypeId, "").Replace("'", "''") & "'"

        Try
            dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), strSQL)

            ' Finding no matching tasks counts as success.
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return True

            'Delete task-contact links and task-user links
            For Each dr In dt.Rows
                ' Links are removed before the task row they refer to. No transaction is opened,
                ' so an exception midway leaves the earlier tasks already deleted and returns
                ' False.
                nTaskContact.DeletePTCUsingTask(dr("project_task_id").ToString)
                nTaskUser.DeletePTUUsingTask(dr("project_task_id").ToString)

                'Delete task
                nTask.Delete_project_task(dr("project_task_id"))
            Next

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function   'end ff_DeleteTasksOfType
#End Region

    ''' <summary>
    ''' Tax preference values passed as one unit; the two rates are held as strings, not numbers.
    ''' </summary>
    Public Structure stPrefTax
        Public Property taxLabel1 As String
        Public Property taxLabel2 As String
        Public Property chkPSTChecked As Boolean
        Public Property chkGSTChecked As Boolean
        Public Property taxRate1 As String
        Public Property taxRate2 As String
        Public Property isSlipSpecific As Boolean
    End Structure

    ''' <summary>
    ''' One bill-rate entry. Values such as the rates and the quantity are carried as strings, and
    ''' only mark_up and emp_reinb are Boolean flags.
    ''' </summary>
    Public Class billrate
        Public Property billRate As String
        Public Property costrate As String
        Public Property role As String
        Public Property roleid As String
        Public Property ratetype As String
        Public Property quantity As String
        Public Property mark_up As Boolean
        Public Property emp_reinb As Boolean
    End Class

End Class
