Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Jayrock.Json
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.IO
Imports System.Web.Script.Serialization
Imports System.Net.Mail
Imports System.Net.Mime

Partial Public Class AOAjax
    Implements System.Web.IHttpHandler, System.Web.SessionState.IRequiresSessionState
    ''' <summary>
    ''' Dispatches on the CustomCall query value: each Case reads its own query items, headers or
    ''' session entries and writes a plain, JSON or empty response. Any value that matches no
    ''' literal, including a missing CustomCall (Nothing compares equal to an empty string here),
    ''' falls to Case Else, the type-ahead filter. Session access works because the class implements
    ''' IRequiresSessionState.
    ''' </summary>
    Public Sub ProcessRequest(ByVal context As HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        ' A Short defaults to 0 and is not assigned in this method, so the taxPrefs branch passes
        ' 0.
        Dim taxPrefType As Short
        ' Holds the ID text of the current row while Case Else writes its JSON array.
        Dim m_ID_ As String
        ' Set to 1 once Case Else has written its array.
        Dim flgFoundIT As Integer

        'Handle calls based on CustomCall querystring item.
        Dim sendingMethod As String = context.Request.QueryString("CustomCall")
        ' Each Case literal is compared against the raw query value, so the client must send the
        ' exact spelling, for example "slipstatus" or "SAVEDASHBOARDSETTINGS".
        Select Case sendingMethod
            Case "KeepSessionAlive"
                ' Writing a fresh timestamp gives the client a cheap request that touches the
                ' session.
                HttpContext.Current.Session.Item("refreshSession") = DateTime.Now()
                context.Response.Write("Session refreshed successfully")
            Case "DashBoardWidgetsSort"
                ' Dashboard.sortGrid gets the whole context and produces its own response.
                Call Dashboard.sortGrid(context)
            Case "UpdateSessions"
                HttpContext.Current.Session.Item("HiddenLastView") = context.Request.QueryString("pView")
                ' Only the date goes through AOCulture.gf_ApplyDateFormat; the view string is
                ' stored as sent.
                HttpContext.Current.Session.Item("txtGotoDate") = AOCulture.gf_ApplyDateFormat(context.Request.QueryString("pDate"))
            Case "typeAhead"
                ' Stays Nothing when no source below fills it, and the check after the If block
                ' then ends the request with an empty body.
                Dim mtable As DataTable = Nothing
                ' Sources are tried in order: SQL built by lf_buildSQL when buildQuery is "true",
                ' then a non-empty sqlQuery item, then the tableName switch.
                If context.Request.QueryString("buildQuery") = "true" Then
                    mtable = TypeHelper.gf_GetDataTable(lf_buildSQL(context))
                ElseIf Not context.Request.QueryString("sqlQuery") Is Nothing AndAlso context.Request.QueryString("sqlQuery").Length > 0 Then
                    ' The query text is taken from the query string as sent.
                    mtable = TypeHelper.gf_GetDataTable(context.Request.QueryString("sqlQuery"))
                Else
                    ' tableName must be present on this path, because the Select below calls
                    ' ToUpper on it.
                    Dim tableName As String = context.Request.QueryString("tableName")
                    Dim idx1 As String = context.Request.QueryString("ID")
                    ' idx2 means a parent id was supplied, idx3 holds the parent Guid, and idx4
                    ' means the parent id carried the "_1" suffix.
                    Dim idx2 As Boolean = False
                    ' Assigning Nothing to a Guid gives Guid.Empty.
                    Dim idx3 As Guid = Nothing
                    Dim idx4 As Boolean = False
                    If Not context.Request.QueryString("Parent_ID") Is Nothing AndAlso context.Request.QueryString("Parent_ID").Length > 0 Then
                        ' With a suffix, for example "<guid>_1", the suffix is stripped and
                        ' parsed, and idx2 and idx4 are both set to True even if TryParse fails.
                        If context.Request.QueryString("Parent_ID").Contains("_1") Then
                            Guid.TryParse(context.Request.QueryString("Parent_ID").Replace("_1", ""), idx3)
                            idx4 = True
                            idx2 = True
                        Else
                            ' Without the suffix, idx2 becomes True only when the value parses,
                            ' and idx4 stays False.
                            If Guid.TryParse(context.Request.QueryString("Parent_ID"), idx3) Then
                                idx2 = True
                            End If
                        End If

                    End If
                    ' The key is upper-cased and trimmed, and each label is upper-cased too, so
                    ' "project_phase_ajax " matches the second Case.
                    Select Case tableName.ToUpper.Trim
                        Case "PROJECT_AJAX"
                            ' If the user's time preference has no project display format, the
                            ' list shows and orders by Project_name; otherwise the preference's
                            ' format and orderBy are used.
                            If String.IsNullOrEmpty(TimeAndExpense.gf_GetUserPrefSetting(Nothing, HttpContext.Current.Session.Item("UserTEPref"), False).time_project_vl_format) Then
                                ' idx1 must be a valid Guid; Guid.Parse throws otherwise, and
                                ' nothing in this branch catches it.
                                mtable = Project.gf_getUserProjects(Guid.Parse(idx1), "Project_name", "project_Name")
                            Else
                                mtable = Project.gf_getUserProjects(Guid.Parse(idx1), TimeAndExpense.gf_GetUserPrefSetting(Nothing, HttpContext.Current.Session.Item("UserTEPref"), False).time_project_vl_format, TimeAndExpense.gf_GetUserPrefSetting(Nothing, HttpContext.Current.Session.Item("UserTEPref"), False).time_project_vl_orderBy)
                            End If
                        Case "Project_Phase_ajax".ToUpper
                            ' Passes the parent flag and parent Guid worked out from Parent_ID.
                            mtable = project_phase.gf_getProjectPhase(Guid.Parse(idx1), idx2, idx3)
                        Case "ProjectJob_Code_ajax".ToUpper
                            mtable = project_job_code.gf_getProjectJobCode(Guid.Parse(idx1), idx2, idx3)
                        Case "Account_Code_ajax".ToUpper
                            mtable = pref_User_functions.gf_getAccountCodes
                        Case "ProjectJob_Task".ToUpper
                            ' The task list also receives idx4, the "_1" suffix flag.
                            mtable = project_task.gf_getProjectTaskForAjaxList(Guid.Parse(idx1), idx2, idx3, idx4)
                        Case "CSITBL".ToUpper
                            ' Returns the code as text and the id as value from value list 26.
                            mtable = TypeHelper.gf_GetDataTable("SELECT distinct code as text,vl_values_id as value From value_lists_values where vl_id='26';")
                    End Select
                End If

                ' An unknown tableName leaves mtable Nothing, so the response is empty and carries
                ' no JSON content type.
                If mtable Is Nothing Then
                    Exit Sub
                End If
                context.Response.ContentType = "application/json"
                Dim x5 As New JavaScriptSerializer
                ' JSONHelper.DataTableToJson turns the table into a dictionary, and each entry is
                ' serialized separately.
                Dim jdDict As Dictionary(Of String, Object) = JSONHelper.DataTableToJson(mtable)
                For Each kvp As KeyValuePair(Of String, Object) In jdDict
                    ' Each KeyValuePair is written as an object with Key and Value members, one
                    ' after another, so a dictionary with several entries produces concatenated
                    ' objects.
                    context.Response.Write(x5.Serialize(kvp))
                Next

            Case "true"
                ' A CustomCall value of "true" is routed to the rate and tax lookup.
                lf_getRateTax(context)
            Case "slipstatus"
                Dim idx1 As String = context.Request.QueryString("ID")
                ' Without an ID there is no response body at all, which differs from the "0"
                ' written when nothing is found.
                If String.IsNullOrEmpty(idx1) Then Exit Sub
                ' Quotes in the project id are doubled before the id is embedded. Only finalized
                ' invoices are returned, newest first.
                Dim sqlq As String = "SELECT invoice.invoice_id, invoice.invoice_date, invoice.invoice_number, invoice.invoice_amount, invoice.invoice_id  " & _
                                     "FROM Invoice WHERE invoice.project_id = '" & Replace(idx1, "'", "''") & "' AND invoice.flag_finalized = 1  " & _
                                     "ORDER BY invoice.invoice_date DESC"
                Dim dt As DataTable = TypeHelper.gf_GetDataTable(sqlq)
                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    ' The table is named before conversion, so the name is available to
                    ' JSONHelper.DataTableToJson.
                    dt.TableName = "FinilizedInvoices"
                    Dim x5 As New JavaScriptSerializer
                    Dim jdDict As Dictionary(Of String, Object) = JSONHelper.DataTableToJson(dt)
                    For Each kvp As KeyValuePair(Of String, Object) In jdDict
                        context.Response.Write(x5.Serialize(kvp))
                    Next
                Else
                    ' "0" tells the client that the query returned no table or no rows.
                    context.Response.Write("0")
                End If
            Case "taxPrefs"
                Dim TaxType As String = context.Request.QueryString("TaxType")
                ' Receives taxPrefType, which still holds 0 here.
                ff_GetTaxPref(context, taxPrefType)

            Case "delteProjectPhase"
                Try
                    ' A missing id (ToString on Nothing) or a bad Guid is caught, and the client
                    ' gets 0.
                    Dim PhaseID As Guid = Guid.Parse(context.Request.QueryString("project_Phase_id").ToString)
                    Dim placeholder As New project_phase
                    ' Writes whatever Delete_project_phase returns; the second argument is True.
                    context.Response.Write(placeholder.Delete_project_phase(PhaseID, True))
                Catch ex As Exception
                    context.Response.Write(0)
                End Try

            Case "deletejobcode"
                Try
                    Dim JobCodeID As Guid = Guid.Parse(context.Request.QueryString("project_job_code_id").ToString)
                    Dim placeholder As New project_job_code
                    ' Writes the result of Delete_project_job_code, called with an empty string as
                    ' the second argument.
                    context.Response.Write(placeholder.Delete_project_job_code(JobCodeID, ""))
                Catch ex As Exception
                    context.Response.Write(0)
                End Try

            Case "changeinvmethod"
                Dim SQLN As New SQLNative
                ' The project comes from the session item "pid", not from the query string, and
                ' this read sits outside the Try.
                Dim idx1 As String = HttpContext.Current.Session.Item("pid").ToString
                Dim SQL As String = "UPDATE project_bill SET invoice_method = 'Stipulated Sum' WHERE project_id = '" & Replace(idx1, "'", "''") & "'"

                Try
                    SQLN.ExecuteSql(SQL, False)
                    ' Response.Write of a Boolean writes "True" or "False".
                    context.Response.Write(True)
                Catch ex As Exception
                    context.Response.Write(False)
                End Try

            Case "changebudfeemethod"
                Dim SQLN As New SQLNative
                Dim idx1 As String = HttpContext.Current.Session.Item("pid").ToString
                Dim SQL As String = "UPDATE project SET flag_set_budget_by_percent = 1 WHERE project_id = '" & Replace(idx1, "'", "''") & "'"

                Try
                    SQLN.ExecuteSql(SQL, False)
                    ' This branch writes lowercase "true" on success but "False" on failure, so a
                    ' client should compare without regard to case.
                    context.Response.Write("true")
                Catch ex As Exception
                    context.Response.Write("False")
                End Try

            Case "addTaskType"
                Dim ppt As New project_task_type
                Dim serializer As New JavaScriptSerializer
                Try
                    ' A new id is created here, and that id is what the client receives on
                    ' success.
                    ppt.project_task_type_id = Guid.NewGuid
                    ppt.project_phase_id = Guid.Parse(context.Request.QueryString("phase_id").ToString)
                    ' The client id is fixed at 1, and the description is placeholder text for the
                    ' user to edit.
                    ppt.ol_client_id = 1
                    ppt.description = "Edit description"
                    ppt.Insert_project_task_type()
                    ' The Guid string is serialized as a JSON string; any failure writes an empty
                    ' body.
                    context.Response.Write(serializer.Serialize(ppt.project_task_type_id.ToString))
                Catch ex As Exception
                    context.Response.Write("")
                End Try

            Case "delTaskType"
                Dim ppt As New project_task_type
                ' A missing task_type_id throws on ToString; an empty one ends the request with no
                ' body.
                Dim task_type_id As String = context.Request.QueryString("task_type_id").ToString
                If task_type_id = "" Then Exit Sub
                ' The type is removed only when ff_TaskInUse reports it unused. Tasks of that type
                ' are deleted before the type row itself, and "false" means nothing was deleted.
                If ff_TaskInUse(task_type_id) = False Then
                    ff_DeleteTasksOfType(task_type_id)
                    ppt.Delete_project_task_type(Guid.Parse(task_type_id))
                    context.Response.Write("true")
                Else
                    context.Response.Write("false")
                End If

            Case "updateTaskType"
                Dim ett As New project_task_type
                ' A fresh object carries only the new description into the update by id, and
                ' nothing is written back.
                ett.description = context.Request.QueryString("desc").ToString
                ett.Update_project_task_type(Guid.Parse(context.Request.QueryString("task_type_id").ToString))

            Case "EmailCreation"
                Try

                    Dim contactid As String = context.Request.QueryString("contactid")
                    Dim projectid As String = context.Request.QueryString("Projectid")
                    Dim MailType As String = context.Request.QueryString("MailType")
                    Dim oldMailID As String = context.Request.QueryString("oldMailID")
                    Dim mailTo As String = context.Request.QueryString("mailTo")
                    Dim obj_email As New EmailBLL
                    Dim userId As Object = context.Session("gs_user_id")
                    obj_email.create_date = Now
                    ' A missing gs_user_id session value throws here, and the Catch turns that
                    ' into status 500.
                    obj_email.Email_From_id = New Guid(userId.ToString)
                    obj_email.email_id = System.Guid.NewGuid
                    ' "0" from the client means no recipient, so it is stored as an empty string.
                    obj_email.email_to = If(mailTo = "0", "", mailTo)
                    obj_email.modified_by_id = obj_email.Email_From_id
                    obj_email.ol_client_id = 1
                    obj_email.category = "ElriTec"
                    obj_email.email_date = DateTime.Now
                    obj_email.contact_id = Guid.Empty
                    ' Each id starts at Guid.Empty, and an absent or malformed query value leaves
                    ' it Empty.
                    Guid.TryParse(contactid, obj_email.contact_id)
                    obj_email.project_id = Guid.Empty
                    Guid.TryParse(projectid, obj_email.project_id)
                    obj_email.oldEmailId = Guid.Empty
                    Guid.TryParse(oldMailID, obj_email.oldEmailId)
                    ' MailType must be present because of ToUpper; an unknown value leaves type at
                    ' its default.
                    Select Case MailType.ToUpper
                        Case "NEW"
                            obj_email.type = EmailBLL.EmailType.New
                        Case "FORWARD"
                            obj_email.type = EmailBLL.EmailType.Forward
                        Case "REPLY"
                            obj_email.type = EmailBLL.EmailType.Reply
                        Case "REPLYALL"
                            obj_email.type = EmailBLL.EmailType.ReplyAll
                    End Select
                    ' The Outlook flag is set only when the user agent lacks "MACINTOSH" and
                    ' isOutlookMail is "1". For example, a Mac browser sending isOutlookMail=1
                    ' still gets False, and a missing user-agent header throws, which gives status
                    ' 500.
                    If (Not HttpContext.Current.Request.ServerVariables("HTTP_USER_AGENT").ToUpper().Contains("MACINTOSH") AndAlso (Not context.Request.QueryString("isOutlookMail") Is Nothing AndAlso context.Request.QueryString("isOutlookMail") = "1")) Then
                        obj_email.isOutlookMail = True
                    End If
                    obj_email.gf_save()
                    ' The client gets the new email id as a JSON string and uses it when uploading
                    ' attachments.
                    context.Response.Write(New JavaScriptSerializer().Serialize(obj_email.email_id))
                Catch ex As Exception
                    ' Every failure in this branch gives status 500 with no body.
                    context.Response.StatusCode = 500
                End Try

            Case "HandleUploadedEamilAttachment"
                ' Behind FastCGI (Mono) the header Email_ID arrives as Email-Id.
                Dim EmailID As String = If(context.Request.Headers.Item("Email_ID"), context.Request.Headers.Item("Email-ID"))
                Dim myStream As Stream = context.Request.InputStream()
                ' The raw request body is passed through unread, together with the email id.
                fp_SaveUploadedEmailAttachment(myStream, EmailID)

            Case "SAVEDASHBOARDSETTINGS"
                Dim widget_id As String = context.Request.QueryString("widget_id")
                ' The implicit conversion turns a missing value into 0, but a non-numeric value
                ' throws.
                Dim flag_checked As Integer = context.Request.QueryString("flag_checked")
                SaveDashboardSettings(widget_id, flag_checked)

            Case "GETFILTERSETTINGS"
                Dim chart_id As String = context.Request.QueryString("chart_id")
                Dim form_name As String = context.Request.QueryString("form_name")
                GetDashboardFilters(context, chart_id, form_name)

            Case "HandleUploadedFile"
                ' The server path for the file comes from a request header, not from the query
                ' string.
                Dim CurFileP As String = context.Request.Headers.Item("ServerFilePathName")
                Dim myStream As Stream = context.Request.InputStream()
                fp_SaveUploadedFile(myStream, CurFileP)

            Case "CheckMacSyncPreRequisites"
                Dim PreReqString As String = ""
                ' Returns the prerequisite check result as text for the Mac sync client.
                PreReqString = fp_CheckSyncRequirements()
                context.Response.Write(PreReqString)

            Case "writeDeletedItems"
                Dim DeletedItemsMERFileString As String = ""
                Dim ItemTypeS As String = context.Request.QueryString("Type")
                Dim ContactSyncIDS As String = context.Request.QueryString("ContactSyncID")
                Dim EventSyncIDS As String = context.Request.QueryString("EventSyncID")
                Dim EmailSyncIDS As String = context.Request.QueryString("EmailSyncID")
                Dim ContextSyncAppS As String = context.Request.QueryString("ContextSyncApp")

                ' Builds the text listing deleted items from the sync ids and type.
                DeletedItemsMERFileString = fp_PrepDeletedItemsMERFileString(ItemTypeS, ContactSyncIDS, EventSyncIDS, EmailSyncIDS, ContextSyncAppS)
                context.Response.Write(DeletedItemsMERFileString)
            Case "writeSyncINI"
                Dim AppleScriptControlFileString As String = ""
                Dim TypeS As String = context.Request.QueryString("Type")
                Dim ExportFolderS As String = context.Request.QueryString("ExportFolder")
                Dim EmailAttachmentsFolderS As String = context.Request.QueryString("EmailAttachmentsFolder")
                Dim LastSyncDateS As String = context.Request.QueryString("LastSyncDate")
                Dim ContactSyncAppS As String = context.Request.QueryString("ContactSyncApp")
                Dim EventSyncAppS As String = context.Request.QueryString("EventSyncApp")
                Dim EmailSyncAppS As String = context.Request.QueryString("EmailSyncApp")
                ' The implicit Double conversion treats a missing value as 0.
                Dim TimeDiffInSecondsS As Double = context.Request.QueryString("TimeDiffInSeconds")

                ' Builds the control file text for the AppleScript side from the sync settings.
                AppleScriptControlFileString = PrepAppleScriptControlFile(TypeS, LastSyncDateS, ExportFolderS, EmailAttachmentsFolderS, ContactSyncAppS, EventSyncAppS, EmailSyncAppS, TimeDiffInSecondsS)
                context.Response.Write(AppleScriptControlFileString)

            Case "FindItemsToSync"
                Dim MERstring As String = ""
                Dim TypeS As String = context.Request.QueryString("Type")
                Dim SyncAppS As String = context.Request.QueryString("SyncApp")
                Dim AttachmentsPathS As String = context.Request.QueryString("AttachmentsPath")
                Dim LastSyncDateS As String = context.Request.QueryString("LastSyncDate")
                ' Appending "" turns a missing ItemID into an empty string.
                Dim ItemIDS As String = context.Request.QueryString("ItemID") & ""
                Dim TimeDiffInSecondsS As Double = context.Request.QueryString("TimeDiffInSeconds")

                ' Only "Contacts", "Events" and "Emails" write output; any other Type gives an
                ' empty body.
                If TypeS = "Contacts" Then
                    MERstring = fp_FindContactsToSync(SyncAppS, AttachmentsPathS, LastSyncDateS, ItemIDS, TimeDiffInSecondsS)
                    context.Response.Write(MERstring)
                ElseIf TypeS = "Events" Then
                    MERstring = fp_FindEventsToSync(SyncAppS, AttachmentsPathS, LastSyncDateS, ItemIDS, TimeDiffInSecondsS)
                    context.Response.Write(MERstring)
                ElseIf TypeS = "Emails" Then
                    ' Emails take one more argument than the other two types, passed here as an
                    ' empty string.
                    MERstring = fp_FindEmailsToSync(SyncAppS, AttachmentsPathS, LastSyncDateS, ItemIDS, "", TimeDiffInSecondsS)
                    context.Response.Write(MERstring)
                End If

            Case "FinalizeAOSync"
                Try
                    Dim x As String = ""
                    Dim Type As String = context.Request.QueryString("Type")
                    Dim MERFileString As String = context.Request.QueryString("MERFileString")
                    Dim SyncApp As String = context.Request.QueryString("SyncApp")
                    Dim EmailMessageBodyAppleScriptString As String = ""

                    ' A missing or empty query item compares equal to "", so the value is read by
                    ' position from Request.Params, which merges query string, form, cookies and
                    ' server variables in that order.
                    If Type = "" Then Type = context.Request.Params(1)
                    If MERFileString = "" Then MERFileString = context.Request.Params(2)

                    ' The message body is read from Params(4) only when SyncApp also had to come
                    ' from Params.
                    If SyncApp = "" Then
                        SyncApp = context.Request.Params(3)
                        EmailMessageBodyAppleScriptString = context.Request.Params(4)
                        EmailMessageBodyAppleScriptString = EmailMessageBodyAppleScriptString.Replace("{{{", "<") 'ElriTec Sync doesn't send "<" and ">" characters through Arvixe web server
                        EmailMessageBodyAppleScriptString = EmailMessageBodyAppleScriptString.Replace("}}}", ">")
                    End If
                    ' "~~~" stands for "&" in the sync text. For example, "a~~~b{{{c}}}" becomes
                    ' "a&b<c>". The message body is not put through the "~~~" step.
                    MERFileString = MERFileString.Replace("~~~", "&")
                    MERFileString = MERFileString.Replace("{{{", "<") 'ElriTec Sync doesn't send "<" and ">" characters through Arvixe web server
                    MERFileString = MERFileString.Replace("}}}", ">")
                    x = fp_FinalizeSync(Type, MERFileString, SyncApp, EmailMessageBodyAppleScriptString)
                    context.Response.Write(x)
                Catch ex As Exception
                    ' Errors are logged under the branch name and nothing is written to the
                    ' client.
                    fp_LogSyncError(ex, "FinalizeAOSync", "", "", "")
                End Try
            Case "DeleteDeletedItems"
                Dim x As String = ""
                Dim Type As String = context.Request.QueryString("Type")
                Dim ContextSyncApp As String = context.Request.QueryString("ContextSyncApp")
                ' Returns the result text of deleting already-deleted items for the type and sync
                ' app.
                x = fp_Delete_DeletedItems(Type, ContextSyncApp)
                context.Response.Write(x)
            Case "UpdateLastSyncDate"
                Dim x As String = ""
                Dim Type As String = context.Request.QueryString("Type")
                ' Returns the result text of updating the last sync date for the type.
                x = fp_UpdateLastSyncDate(Type)
                context.Response.Write(x)
            Case "SetErrorSystem"
                fp_SetErrorSystem()
            Case "LogError"
                ' A blank exception lets fp_LogSyncError be reused; the real details arrive in
                ' Error and Message.
                Dim x As New Exception
                Dim Error_String As String = context.Request.QueryString("Error")
                Dim Message_String As String = context.Request.QueryString("Message")
                Dim pname As String = context.Request.QueryString("pname")
                Dim orginator As String = context.Request.QueryString("orginator")
                fp_LogSyncError(x, pname, orginator, Error_String, Message_String)
            Case "HasErrors"
                Dim x As String = ""
                ' If the session item was never set, an empty body is written.
                x = HttpContext.Current.Session.Item("HasErrors")
                context.Response.Write(x)
            Case "CalculateServerToClientTimeDiff"
                Dim x As String = ""
                Dim ClientCurrentTime_String As String = context.Request.QueryString("ClientCurrentTime")
                ' The client's current time is sent so the server can work out and keep the offset
                ' used by the sync calls.
                x = fp_SetDifferenceVariable(ClientCurrentTime_String)
                context.Response.Write(x)
            Case "DownloadAttachments"
                ' Returns the result text of preparing attachments for the client to download.
                Dim x As String = fp_DownloadAttachmentsToClient()
                context.Response.Write(x)
            Case "DeleteDownloadFolder"
                Try
                    ' The files are deleted first because Directory.Delete without the recursive
                    ' flag requires an empty folder. Any failure, such as a subfolder, is
                    ' swallowed silently.
                    If Directory.Exists(HttpContext.Current.Server.MapPath("../Sync/Landings")) Then
                        Dim Files As String() = Directory.GetFiles(HttpContext.Current.Server.MapPath("../Sync/Landings"))
                        For Each Filer In Files
                            File.Delete(Filer)
                        Next
                        Directory.Delete(HttpContext.Current.Server.MapPath("../Sync/Landings"))
                    End If
                Catch ex As Exception
                End Try
            Case "PatchUpdateNotification"
                ' Marks the patch notice as closed for this session only, with no response body.
                HttpContext.Current.Session.Item("PatchUpdateNotificationClosed") = True
                Exit Sub
            Case "SaveDashboardState"
                ' Passes the raw paramValue straight to SaveDashboardState.
                SaveDashboardState(context.Request.QueryString.Item("paramValue"))
            Case "GetNewProjectNumber"
                Dim ProjectNumber As String = context.Request.QueryString("ProjectNumber")
                Dim x As String = ""
                ' Returns the new project number worked out from the one the client sent.
                x = fp_GetNewProjectNumber(ProjectNumber)
                context.Response.Write(x)
            Case "ValidateNewProjectNumber"
                Dim ProjectNumber As String = context.Request.QueryString("ProjectNumber")
                Dim mCount As String = ""
                mCount = mdlData.gf_ExecuteQueryScalar("SELECT COUNT(*) FROM Project WHERE Project_Number='" & Replace(ProjectNumber, "'", "''") & "';", HttpContext.Current.Session.Item("cnGlobal"))
                ' The scalar is compared numerically. A count of 0 writes False (the number is
                ' free); any other count writes True (the number is taken).
                If mCount = 0 Then
                    context.Response.Write(False)
                Else
                    context.Response.Write(True)
                End If
            Case "SaveEstCheckState"
                Dim projid As String = context.Request.QueryString("ProjectID")
                ' isChecked must be present. "true" in any case gives 1 and every other value
                ' gives 0, and the value goes into the SQL quoted as '1' or '0'.
                Dim flag_use_estimated_progress As Integer = If(context.Request.QueryString("isChecked").ToUpper = "TRUE", 1, 0)
                Dim ign As String = ""
                ' The update runs through the scalar helper, and its result is discarded; no
                ' response is written.
                mdlData.gf_ExecuteQueryScalar("UPDATE project SET flag_use_estimated_progress = '" & flag_use_estimated_progress & "' WHERE project_id='" & Replace(projid, "'", "''") & "';", HttpContext.Current.Session.Item("cnGlobal"))
            Case "SaveUseTaskCheckState"
                Dim projid As String = context.Request.QueryString("ProjectID")
                Dim flag_use_tasks_for_time As Integer = If(context.Request.QueryString("isChecked").ToUpper = "TRUE", 1, 0)
                Dim ign As String = ""
                ' Same pattern as SaveEstCheckState, for the use-tasks-for-time flag.
                mdlData.gf_ExecuteQueryScalar("UPDATE project SET flag_use_tasks_for_time = '" & flag_use_tasks_for_time & "' WHERE project_id='" & Replace(projid, "'", "''") & "';", HttpContext.Current.Session.Item("cnGlobal"))
            Case "JobCodeChangeRequest"
                Dim jobCodeId As String = context.Request.QueryString("JobCodeId")
                ' "true" means the job code is in use.
                Dim jobCodeInUse As Boolean = project_job_code.gf_CheckInUse(jobCodeId)
                If jobCodeInUse Then
                    context.Response.Write("true")
                Else
                    context.Response.Write("false")
                End If
            Case "SetSessionsFromAJAX"
                Dim Sessions As String = context.Request.QueryString("Sessions")

                ' The expected format is "key=value^key=value", for example
                ' "HiddenLastView=month^txtGotoDate=x". A missing Sessions item throws on Split.
                Dim Session_Array() As String = Sessions.Split("^")
                If Session_Array.Length > 0 Then
                    For i1 = 0 To Session_Array.Length - 1
                        Dim SessionPair = Session_Array(i1)
                        Dim SessionPairArray() As String = SessionPair.Split("=")
                        ' Only the calendar's view and date, the values UpdateSessions also takes from the client; never the user, rights or connection.
                        If SessionPairArray.Length > 1 AndAlso (SessionPairArray(0) = "HiddenLastView" OrElse SessionPairArray(0) = "txtGotoDate") Then
                            ' Only the text after the first "=" is kept, and the date is stored
                            ' raw, without the gf_ApplyDateFormat step that UpdateSessions uses.
                            HttpContext.Current.Session(SessionPairArray(0)) = SessionPairArray(1)
                        End If
                    Next
                End If
            Case "changepassword"
                Dim userPwd As String = context.Request.QueryString("oldPwd").ToString()
                Dim userLogon As String = context.Request.QueryString("userName").ToString()
                ' Both the logon and the old password must be present (ToString) and are passed
                ' through gf_CleanString before use in SQL.
                userLogon = gf_CleanString(userLogon)
                userPwd = gf_CleanString(userPwd)
                ' Checks the old password against the session user, who must also be licensed; no
                ' match writes "false" and changes nothing.
                Dim pwdCheckStr As String = "SELECT COUNT(*) FROM user_table WHERE user_id = '" + HttpContext.Current.Session.Item("gs_user_id").ToString() + "' AND user_password = '" + userPwd + "' AND is_licensed = 1"
                If mdlData.gf_ExecuteQueryScalar(pwdCheckStr, HttpContext.Current.Session.Item("cnGlobal")) = 0 Then
                    context.Response.Write("false")
                Else
                    userPwd = context.Request.QueryString("newPwd")
                    userPwd = gf_CleanString(userPwd)
                    pwdCheckStr = "UPDATE user_table SET user_password = '" + userPwd + "' "
                    ' The logon is changed only when a non-blank one was sent; the password is
                    ' always replaced.
                    If userLogon.Trim() <> "" Then
                        pwdCheckStr = pwdCheckStr + ", user_logon = '" + userLogon + "' "
                    End If
                    pwdCheckStr = pwdCheckStr + "WHERE user_id = '" + HttpContext.Current.Session.Item("gs_user_id").ToString() + "'"
                    mdlData.gf_ExecuteQuery(HttpContext.Current.Session.Item("cnGlobal"), pwdCheckStr)
                    context.Response.Write("true")
                    ' The session logon takes the cleaned value, set after "true" has been
                    ' written.
                    HttpContext.Current.Session.Item("user_logon") = userLogon
                End If

            Case "InvNumUse"
                ' "true" means the invoice number is already in use.
                Dim useCheck As Boolean = Invoice.fp_checkInvoiceNumberInUse(context.Request.QueryString("invNum"))
                If useCheck Then
                    context.Response.Write("true")
                Else
                    context.Response.Write("false")
                End If
            Case "getInvNo"
                Dim jsonSerialiser As New JavaScriptSerializer
                ' Returns the next invoice number from invoiceNumber_increment as a JSON string.
                Dim newInvNo As String = Invoice.invoiceNumber_increment(True)
                context.Response.Write(jsonSerialiser.Serialize(newInvNo))
            Case "DecrementInvNum"
                Dim uinvNo As String = context.Request.QueryString("invNum")
                ' Hands the number back to invoiceNumber_decrement, with no response body.
                Invoice.invoiceNumber_decrement(uinvNo)

            Case "ContactCreditAvailabe"
                Try
                    Dim jsonSerialiser As New JavaScriptSerializer
                    If Not context.Request.QueryString("contact_id") Is Nothing Then
                        ' Available credit is the sum of credit transactions minus the credit
                        ' payments on the contact's invoices, negated and treated as 0 when there
                        ' are none. For example, credits of 500 and credit payments of -120 and
                        ' -80 give 500 - 200 = 300.
                        Dim st As String = "select " & _
                                     "SUM(t.amount)-isnull((select SUM(credit_payment*-1) from invoice where contact_id=t.contact_id),0) " & _
                                     "from(select amount,contact_id from transaction_table where  flag_credit=1 and contact_id='" + Replace(context.Request.QueryString("contact_id").Trim(), "'", "''") + "' ) as t group by t.contact_id"
                        st = mdlData.gf_ExecuteQueryScalar(st, HttpContext.Current.Session.Item("cnGlobal"))
                        ' No contact_id writes nothing, and errors are swallowed with an empty
                        ' body.
                        context.Response.Write(jsonSerialiser.Serialize(st))
                    End If
                Catch ex As Exception

                End Try

            Case "getIsRFP"
                Dim SQLN As New SQLNative
                Dim projectId As String = context.Request.QueryString("pid")

                Dim SQL As String = "SELECT project_type_display FROM project where project_id = '" & Replace(projectId, "'", "''") & "'"

                Try
                    ' A Nothing scalar, such as an unknown project, throws on ToString, and the
                    ' Catch writes "false". The comparison ignores case.
                    SQL = SQLN.ExecuteScalar(SQL).ToString
                    If SQL.ToUpper = "RFP" Then
                        context.Response.Write("true")
                    Else
                        context.Response.Write("false")
                    End If

                Catch ex As Exception
                    context.Response.Write("false")
                End Try

            Case Else
                ' Case Else is the type-ahead filter. ids is required, since Trim on Nothing
                ' throws, and the m_ values are class members shared by the steps below.
                m_InputDataString = context.Request.QueryString("ids")

                If m_InputDataString.Trim = String.Empty Then
                    Exit Sub
                End If

                ' Quotes are doubled for the RowFilter string literal. Brackets are removed
                ' because LIKE in a DataView uses them to escape wildcards.
                m_InputDataString = m_InputDataString.Replace("'", "''")

                '' IF PRESENT - strips out brackets
                m_InputDataString = m_InputDataString.Replace("[", "").Replace("]", "")

                ' Checked after stripping, so input such as "[]" produces no output.
                If (m_InputDataString.Length() > 0) Then 'Check if user input data exists
                    ' SnName is the session key under which the candidate table is cached.
                    SnName = context.Request.QueryString("SnName")
                    If context.Request.QueryString("flts") IsNot Nothing Then
                        ' CBool accepts "true"/"false" or numbers; other text throws.
                        m_FiltersON = CBool(context.Request.QueryString("flts"))

                    End If
                    If context.Request.QueryString("psts") IsNot Nothing Then
                        m_ProjectStatus = CBool(context.Request.QueryString("psts"))

                    End If
                    ' pc defaults to True when it is absent or empty.
                    If context.Request.QueryString("pc") IsNot Nothing AndAlso context.Request.QueryString("pc") <> "" Then
                        m_ProjectControl = CBool(context.Request.QueryString("pc"))
                    Else
                        m_ProjectControl = True
                    End If

                    If context.Request.QueryString("ceid") IsNot Nothing Then
                        m_CurrentEmployeeID = context.Request.QueryString("ceid")
                    End If
                    If context.Request.QueryString("culi") IsNot Nothing Then
                        m_currentUserLoggedIn = context.Request.QueryString("culi")
                    End If
                    If context.Request.QueryString("matchbyname") IsNot Nothing Then
                        ' matchbyname defaults to False.
                        m_MatchbyName = CBool(context.Request.QueryString("matchbyname"))
                    Else
                        m_MatchbyName = False
                    End If

                    m_cn = context.Session.Item("cnGlobal")

                    ' The first request for a key stores the current m_dt in the session, and
                    ' later requests read the cached table back instead of querying.
                    If context.Session.Item(SnName) Is Nothing Then
                        context.Session.Item(SnName) = m_dt
                    Else
                        m_dt = context.Session.Item(SnName)
                    End If

                    ' When FilterByID is present, the table is rebuilt for that id and re-cached.
                    ' An empty or blank value ends the request with no output.
                    If context.Request.QueryString("FilterByID") IsNot Nothing Then
                        Dim FilterByID As String = context.Request.QueryString("FilterByID")
                        If String.IsNullOrEmpty(FilterByID) Then Exit Sub
                        If String.IsNullOrWhiteSpace(FilterByID) Then Exit Sub
                        Select Case SnName.ToUpper
                            Case "PROJECT_AJAX"
                                m_dt = Project.gf_getUserProjects(Guid.Parse(FilterByID), "project_name", "project_Name")
                            Case "Project_Phase_ajax".ToUpper
                                ' Keeps the part before the " |. " separator, for example "<guid>
                                ' |. Phase A" gives "<guid>".
                                Dim phaseCode As String = Split(FilterByID, " |. ")(0)
                                m_dt = project_phase.gf_getProjectPhase(Guid.Parse(phaseCode), False, Nothing)
                            Case "Project_Job_Code_ajax".ToUpper
                                m_dt = project_job_code.gf_getProjectJobCode(Guid.Parse(FilterByID), False, Nothing)
                            Case "Account_Code_ajax".ToUpper
                                m_dt = pref_User_functions.gf_getAccountCodes
                        End Select
                        context.Session.Item(SnName) = m_dt
                    End If
                    m_DV = New DataView(m_dt)
                    ' IDs look like "code |. name". Matching by name looks for the input right
                    ' after the separator: "P100 |. Main St" matches input "Main". Otherwise the
                    ' match is on the prefix, so "P1" matches it.
                    If m_MatchbyName Then
                        m_DV.RowFilter = "ID Like '% |. " & m_InputDataString & "%'"
                    Else
                        m_DV.RowFilter = "ID Like '" & m_InputDataString & "%'"
                    End If
                    ' m_DV1 refers to the same view, so its count is the filtered row count.
                    m_DV1 = m_DV

                    ' Writes the JSON array straight to the response as objects of the form {"ID":
                    ' value}; no matches gives "[]".
                    Dim jWriter As New JsonTextWriter(context.Response.Output)

                    jWriter.WriteStartArray()
                    For i As Int16 = 0 To m_DV1.Count - 1
                        jWriter.WriteStartObject()
                        jWriter.WriteMember("ID")

                        ' A DBNull ID is written as an empty string.
                        If Not IsDBNull(m_DV(i)("ID")) Then
                            m_ID_ = m_DV(i)("ID")
                        Else
                            m_ID_ = String.Empty
                        End If
                        jWriter.WriteValue(m_ID_)
                        jWriter.WriteEndObject()
                        ' The limit is checked after each row is written. Without NoOfAjaxRecords,
                        ' rows 0 to 30 are written: at i=30 the row is written and then the loop
                        ' exits, giving 31 rows. With a limit of N, rows up to i=N+1 are written,
                        ' giving N+2 rows.
                        Try
                            If context.Session.Item("NoOfAjaxRecords") Is Nothing Then
                                If i <= 29 Then
                                    Continue For
                                Else
                                    Exit For
                                End If

                            End If

                            ' The session value is compared with late binding; if it cannot be
                            ' compared, the error is swallowed and writing goes on.
                            If i > context.Session.Item("NoOfAjaxRecords") Then
                                Exit For
                            End If
                        Catch ex5 As Exception

                        End Try
                    Next i
                    jWriter.WriteEndArray()

                    ' Marks that the array was written.
                    flgFoundIT = 1

                End If

        End Select
    End Sub


End Class
