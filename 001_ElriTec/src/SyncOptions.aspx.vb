Imports System.IO
Imports System.Web.UI

Public Class SyncOptions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Action, ActionID and context keep their empty-string defaults unless the matching
    ''' query-string key is present; both setup methods copy them into hidden fields for the client.
    ''' </summary>
    Private Action As String = ""
    Private context As String = ""
    Private ActionID As String = ""
    ''' <summary>
    ''' Set True only when the trimmed twoWaysync query value is exactly "1"; any other value, or no
    ''' key at all, leaves it False.
    ''' </summary>
    Private twoWaysync As Boolean

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' A mismatch between the stored session ID and the live session, including a missing
        ' entry, writes the timeout message and ends the response, so nothing below runs for that
        ' request.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        ' Flavor and mode are registered before the BASIC check, so even BASIC pages receive them
        ' while skipping all sync setup and the server time field.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        Dim UseSync As String = ""
        If (TimeLockRegLic.gs_ProdFlavorFullName.ToUpper = "BASIC") Then
            Exit Sub
        End If

        Try
            ' Browsers whose user agent contains MACINTOSH get the richer Mac setup; all others
            ' get the plain one. A request with no user-agent header throws here, and the empty
            ' Catch leaves the page without sync values or server time.
            If Not System.Web.HttpContext.Current.Request.ServerVariables("HTTP_USER_AGENT").ToUpper.Contains("MACINTOSH") Then
                Me.SetSyncOption()
            Else
                Me.fp_SetOptionsMAC()
            End If
            ' Server time is captured only on the first request, not on postbacks.
            If Not Page.IsPostBack Then
                Me.hndServerTimeInfo.Value = gf_GetServerTimeZoneInfo()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads the navigation parameters, publishes them with the full connection string and user ID
    ''' into hidden fields, then reads the user's sync row and shows either the option checkboxes or
    ''' the disabled message.
    ''' </summary>
    Private Sub SetSyncOption()
        Try
            If Not (Page.Request.QueryString("Action") Is Nothing) Then
                Action = Page.Request.QueryString("Action")
            End If
            If Not (Page.Request.QueryString("ActionID") Is Nothing) Then
                ActionID = Page.Request.QueryString("ActionID")
            End If
            If Not (Page.Request.QueryString("context") Is Nothing) Then
                context = Page.Request.QueryString("context")
            End If
            If Not (Page.Request.QueryString("twoWaysync") Is Nothing) Then
                twoWaysync = IIf(Page.Request.QueryString("twoWaysync").Trim = "1", True, False)
            End If
            hdnhdnElriTecConnection.Value = (New SQLNative).ConnectionString
            hdnUserId.Value = Session("gs_user_id").ToString.Trim
            hdnaction.Value = Action
            hdnactionID.Value = ActionID
            hdncontext.Value = context
            ' Converts the flag to 1 or 0, so the client sees "1" for two-way sync and "0"
            ' otherwise.
            hdnistwoway.Value = If(twoWaysync, 1, 0)

            Dim strSql As String = "SELECT [user_sync_options_id], [use_sync_flag], [sync_contacts_flag], [sync_emails_flag], [sync_events_flag]"
            strSql &= " , [last_sync_contacts] , [last_sync_emails] , [last_sync_events]"
            strSql &= " , [mac_email_client], [mac_contacts_client], [mac_events_client], [pc_client]"
            strSql &= " , [outlook_folder], [email_signature_type], [email_signature]"
            ' Doubling single quotes keeps a user ID containing an apostrophe inside the string
            ' literal, e.g. O'Neil becomes O''Neil.
            strSql &= " FROM [user_sync_options]" & " WHERE user_id = '" & Session("gs_user_id").ToString.Trim.Replace("'", "''") & "';"
            Dim oDsSync As DataTable = TypeHelper.gf_GetDataTable(strSql)
            ' Only the first returned row is read; no row is treated the same as sync being turned
            ' off.
            If Not oDsSync Is Nothing AndAlso oDsSync.Rows.Count > 0 Then
                If (oDsSync(0)("use_sync_flag").ToString = "1") Then
                    ' Checkboxes are only ever set to True here, never cleared, so an unchecked
                    ' flag leaves each box in whatever state the markup or postback gave it.
                    If oDsSync(0)("sync_contacts_flag").ToString = "1" Then
                        chkcontacts.Checked = True
                    End If
                    If oDsSync(0)("sync_emails_flag").ToString = "1" Then
                        chkemails.Checked = True
                    End If
                    If oDsSync(0)("sync_events_flag").ToString = "1" Then
                        chkevents.Checked = True
                    End If
                    pnlsyncchkoptions.Visible = True
                    pnlsyncmsg.Visible = False
                    Me.hdnissyncenable.Value = 1
                Else
                    pnlsyncchkoptions.Visible = False
                    pnlsyncmsg.Visible = True
                    Me.hdnissyncenable.Value = 0
                End If
            Else
                pnlsyncchkoptions.Visible = False
                pnlsyncmsg.Visible = True
                Me.hdnissyncenable.Value = 0
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as SetSyncOption, but it also derives the AppleScript folder layout, export file
    ''' names, client-specific sync ID keys and formatted last-sync times that the Mac client needs.
    ''' </summary>
    Private Sub fp_SetOptionsMAC()
        Try
            If Not (Page.Request.QueryString("Action") Is Nothing) Then
                Action = Page.Request.QueryString("Action")
            End If
            If Not (Page.Request.QueryString("ActionID") Is Nothing) Then
                ActionID = Page.Request.QueryString("ActionID")
            End If
            If Not (Page.Request.QueryString("context") Is Nothing) Then
                context = Page.Request.QueryString("context")
            End If
            If Not (Page.Request.QueryString("twoWaysync") Is Nothing) Then
                twoWaysync = IIf(Page.Request.QueryString("twoWaysync").Trim = "1", True, False)
            End If
            ' The connection string is parsed so the Password key can be removed before it is
            ' written to the hidden field; the plain path writes it unchanged.
            Dim oConnection As New SqlClient.SqlConnectionStringBuilder((New SQLNative).ConnectionString)
            oConnection.Remove("Password")
            hdnhdnElriTecConnection.Value = oConnection.ConnectionString
            hdnUserId.Value = Session("gs_user_id").ToString.Trim
            hdnaction.Value = Action
            hdnactionID.Value = ActionID
            hdncontext.Value = context
            hdnistwoway.Value = If(twoWaysync, 1, 0)

            Dim strSql As String = "SELECT user_sync_options.*,"
            ' Builds a display string per timestamp: style 101 gives month/day/year, characters 13
            ' to 20 of style 9 give hh:mi:ss, and characters 25 to 26 give the AM/PM marker.
            strSql &= "CONVERT(varchar,last_sync_contacts,101) + ' ' + LTRIM(substring(convert(varchar(20), last_sync_contacts, 9), 13, 8)) + ' ' + substring(convert(varchar(30),  last_sync_contacts, 9), 25, 2)  AS LastSyncContacts, "
            strSql &= "CONVERT(varchar,last_sync_events,101) + ' ' + LTRIM(substring(convert(varchar(20), last_sync_events, 9), 13, 8)) + ' ' + substring(convert(varchar(30),  last_sync_events, 9), 25, 2)  AS LastSyncEvents,"
            strSql &= "CONVERT(varchar,last_sync_emails,101) + ' ' + LTRIM(substring(convert(varchar(20), last_sync_emails, 9), 13, 8)) + ' ' + substring(convert(varchar(30),  last_sync_emails, 9), 25, 2)  AS LastSyncEmails "
            strSql &= "FROM [user_sync_options]" & " WHERE user_id = '" & Session("gs_user_id").ToString.Trim.Replace("'", "''") & "';"
            Dim oDsSync As DataTable = TypeHelper.gf_GetDataTable(strSql)
            If Not oDsSync Is Nothing AndAlso oDsSync.Rows.Count > 0 Then
                ' Flags are compared as numbers here rather than as strings; any exception from
                ' this comparison lands in the outer Catch with only part of the page filled in.
                If oDsSync(0)("use_sync_flag") = 1 Then
                    If oDsSync(0)("sync_contacts_flag") = 1 Then
                        chkcontacts.Checked = True
                    End If
                    If oDsSync(0)("sync_emails_flag") = 1 Then
                        chkemails.Checked = True
                    End If
                    If oDsSync(0)("sync_events_flag") = 1 Then
                        chkevents.Checked = True
                    End If
                    pnlsyncchkoptions.Visible = True
                    pnlsyncmsg.Visible = False
                    Me.hdnissyncenable.Value = 1

                    ' Every derived path hangs off sync_folder; for a folder S, exports go to
                    ' S/Applescript/Exports/ and the application sits at
                    ' S/Applescript/Application/.
                    Me.hdnexports.Value = oDsSync(0)("sync_folder") & "" & "/Applescript/Exports/"
                    Me.hdnattachments_contact.Value = oDsSync(0)("sync_folder") & "" & "/Applescript/Attachments_Contact/"
                    Me.hdnattachments_event.Value = oDsSync(0)("sync_folder") & "" & "/Applescript/Attachments_Event/"
                    Me.hdnattachments_email.Value = oDsSync(0)("sync_folder") & "" & "/Applescript/Attachments_Email/"
                    Me.hdnappPath.Value = oDsSync(0)("sync_folder") & "" & "/Applescript/Application/"
                    ' Only an exact, case-sensitive "Entourage" selects the Entourage ID column;
                    ' any other client name, including empty, falls back to sync_id_apple.
                    If (oDsSync(0)("mac_contacts_client") & "") = "Entourage" Then
                        Me.hdncontactSyncID.Value = "sync_id_entourage"
                    Else
                        Me.hdncontactSyncID.Value = "sync_id_apple"
                    End If
                    If (oDsSync(0)("mac_events_client") & "") = "Entourage" Then
                        Me.hdneventSyncID.Value = "sync_id_entourage"
                    Else
                        Me.hdneventSyncID.Value = "sync_id_apple"
                    End If
                    If (oDsSync(0)("mac_email_client") & "") = "Entourage" Then
                        Me.hdnmailSyncID.Value = "sync_id_entourage"
                    Else
                        Me.hdnmailSyncID.Value = "sync_id_apple"
                    End If
                    Me.hdnapp.Value = oDsSync(0)("sync_folder") & "" & "/Applescript/Application/Sync Manager.app"

                    ' Export file paths reuse hdnexports, so these lines must stay after it is
                    ' set; e.g. S/Applescript/Exports/AO_Contact.mer.
                    Me.hdncontact.Value = Me.hdnexports.Value & "AO_Contact.mer"
                    Me.hdnevent.Value = Me.hdnexports.Value & "AO_Event.mer"
                    Me.hdnemail.Value = Me.hdnexports.Value & "AO_EMail.mer"
                    Me.hdntask.Value = Me.hdnexports.Value & "AO_Task.mer"
                    Me.hdnpost.Value = Me.hdnexports.Value & "AO_Post.mer"
                    Me.hdnnote.Value = Me.hdnexports.Value & "AO_Note.mer"
                    Me.hdndeleted.Value = Me.hdnexports.Value & "AO_Deleted_Items.mer"

                    ' These read the computed aliases from the query above, not the raw datetime
                    ' columns.
                    Me.hdnLastSyncContacts.Value = oDsSync(0)("lastsynccontacts") & ""
                    Me.hdnLastSyncEvents.Value = oDsSync(0)("lastsyncevents") & ""
                    Me.hdnLastSyncEmails.Value = oDsSync(0)("lastsyncemails") & ""

                    Me.hdnContactSyncApp.Value = oDsSync(0)("mac_contacts_client") & ""
                    Me.hdnEventSyncApp.Value = oDsSync(0)("mac_events_client") & ""
                    Me.hdnEmailSyncApp.Value = oDsSync(0)("mac_email_client") & ""

                    Me.hdnSyncFolder.Value = oDsSync(0)("sync_folder") & ""
                    Me.hdnFlagUploadAttachments.Value = oDsSync(0)("flag_upload_attachment_on_server") & ""
                    Try
                        ' Reports the last write time of the downloadable sync package; only a
                        ' thrown exception yields "NA".
                        Me.hdnSyncUtilityMDT.Value = File.GetLastWriteTime(Server.MapPath("../Sync/BRINOMEX_SyncApplication.zip")).ToString("MM/dd/yyyy hh:mm:ss")
                    Catch ex As Exception
                        Me.hdnSyncUtilityMDT.Value = "NA"
                    End Try

                    Me.hdnAutoArchiveMails.Value = oDsSync(0)("flag_auto_sync_emails") & ""
                Else
                    pnlsyncchkoptions.Visible = False
                    pnlsyncmsg.Visible = True
                    Me.hdnissyncenable.Value = 0
                End If
            Else
                pnlsyncchkoptions.Visible = False
                pnlsyncmsg.Visible = True
                Me.hdnissyncenable.Value = 0
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Packs the server's standard time-zone name and the current local date and time into one
    ''' string of KEY:value pairs, each ended by "|.".
    ''' </summary>
    Public Shared Function gf_GetServerTimeZoneInfo() As String
        Dim dtTimeInfo As String
        Dim currentTimeZone As TimeZone = TimeZone.CurrentTimeZone
        ' Spaces become "#", so a zone named Pacific Standard Time yields
        ' "ZONEID:Pacific#Standard#Time|."; the daylight name is never used, even during daylight
        ' time.
        dtTimeInfo = "ZONEID:" & currentTimeZone.StandardName.Replace(" ", "#") & "|."
        Dim dtNow As DateTime = DateTime.Now
        ' Numbers are appended without padding, so hour 9 appears as "HOUR:9|." and milliseconds
        ' range from 0 to 999.
        dtTimeInfo &= "YEAR:" & dtNow.Year & "|."
        dtTimeInfo &= "MONTH:" & dtNow.Month & "|."
        dtTimeInfo &= "DAY:" & dtNow.Day & "|."
        dtTimeInfo &= "HOUR:" & dtNow.Hour & "|."
        dtTimeInfo &= "MINUTE:" & dtNow.Minute & "|."
        dtTimeInfo &= "SECOND:" & dtNow.Second & "|."
        dtTimeInfo &= "MILLISECOND:" & dtNow.Millisecond & "|."
        Return dtTimeInfo
    End Function
End Class
