Option Strict Off

Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Globalization
Imports BQTPR01
Imports System.Web
Imports Jayrock.Json
Imports System.Web.Security
Imports System.Web.UI

Partial Class EventDetails
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Loads, edits and saves one calendar event with its attendees and assigned documents for an
    ''' ASP.NET page. Page_Load checks the session and the calendar permission flags and fills the
    ''' project and type lists. On first load with pEventID it switches to Edit mode and loads the
    ''' event through fp_FillDetails and the three attendee grids through
    ''' Assign_DatasourcesToAssignGrids. ViewState keys Mode and sEventID carry state across
    ''' postbacks: lnkSave_Click inserts while Mode is New, updates otherwise, and stores the event
    ''' id that the attendee and document handlers need. Page_PreRender runs last, filling new-event
    ''' defaults and enabling or locking controls by mode and permission.
    ''' </summary>
    Private Shared toggle As Boolean
    ''' <summary>
    ''' Column name that fp_GetEventDetailsInGrid sorts its table by. The Shared toggle field above
    ''' chooses ASC when True and DESC otherwise. Because toggle is Shared, it is one value for the
    ''' whole application, not one per user or request.
    ''' </summary>
    Private sortfield As String = "Description"
    ''' <summary>
    ''' Class-level clsEvents reference. lnkSave_Click declares a local objEvents that shadows it
    ''' inside that method.
    ''' </summary>
    Dim objEvents As clsEvents
    Private duration As TimeSpan
    ''' <summary>
    ''' Creator id of the requested event. Instance fields are not kept across postbacks, so
    ''' Page_Load reloads it on every request. Page_PreRender then compares it with the session user
    ''' to decide whether to lock the form, and an empty value skips that lock entirely.
    ''' </summary>
    Private fsEventCreatedUserID As String = ""
    'setting tblEventDetails as global variable so that this can be assinged value in filldetails sub
    'and can be used in recurringEventDetails sub
    Private tblEventDetails As DataTable = Nothing

    'Constants for Grid Indexes on Assign Document Tab
    Private Const CONSTDOC_GRID_DOCTYPE_COLUMN_INDEX As Integer = 9
    'Constants for Grid Indexes on Assign others as attendee tab (for Team and Project Contacts)
    Private Const CONST_ATTENDEE_GRID_COLUMN_INDEX As Integer = 0

    ''' <summary>
    ''' Runs on every request before any control event handler. It ends the response early when the
    ''' session marker does not match, or when the calendar permission flags deny viewing the
    ''' requested event. Otherwise it prepares lists and state on first load. On postbacks it
    ''' refreshes documents when asked and redraws the status label, which exists only as client
    ''' script.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Session("ID") is expected to hold the current SessionID, and a mismatch is treated as an
        ' expired session. Response.End stops the request here, so nothing below runs and no
        ' handler fires.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        hdnAOMode.Value = CType(Session("Mode"), String)

        'Setting current flavour in a hidden field which will be accesed in JS files
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' Permission checks apply only when a non-blank pEventID is supplied. For a new event the
        ' creator id stays empty, which also disables the edit lock in Page_PreRender.
        If Not Request.Params("pEventID") Is Nothing AndAlso Request.Params("pEventID").ToString.Trim <> "" Then
            'Get user id for the event selected form grid
            fsEventCreatedUserID = gf_ExecuteQueryScalar("SELECT created_by_id FROM event WHERE event_id = " & ff_SqlNumber(Request.Params("pEventID")) & ";", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

            ' CalenderSec is read by position as a permission string; as the messages show,
            ' position 9 gates viewing other users' events and position 8 gates viewing one's own.
            ' A "0" in the matching position ends the response. Ownership is decided by comparing
            ' the session user id with created_by_id as strings, so both must use the same text
            ' form for the user to count as the owner.
            If Session("CalenderSec")(9) = "0" And Not CType(String.Concat(Session("gs_user_id").ToString(), ""), String) = fsEventCreatedUserID Then
                Page.ClientScript.RegisterStartupScript(Page.GetType, "Alert Message", "<script language=Javascript> ShowSecurityMessage('View Event Details (others)', 'Calendar') </script>")
                Response.Write("You do not have following security permission 'View Event Details (others)'. Please contact your System Administrator")
                Response.End()
            ElseIf Session("CalenderSec")(8) = "0" And CType(String.Concat(Session("gs_user_id").ToString(), ""), String) = fsEventCreatedUserID Then
                Response.Write("You do not have following security permission 'View Event Details (personal)'. Please contact your System Administrator")
                Response.End()
            End If
        Else
            fsEventCreatedUserID = ""
        End If

        ' gf_RemoveFormat on txtDate here is paired with gf_ApplyFormat in Page_PreRender, which
        ' runs only when pFinalCall is True.
        AOCulture.gf_AddDateFormatInfo(Me)
        AOCulture.gf_RemoveFormat(AOCulture.Format.Date, txtDate)
        ' Runs on every request, so hdnRepeating always reflects the stored event_recurrence_id.
        ' lnkSave_Click reads it to decide whether an update covers a whole series, and
        ' Page_PreRender passes it to the repeat popup.
        hdnRepeating.Value = gf_ExecuteQueryScalar("SELECT event_recurrence_id FROM event WHERE event_id = " & ff_SqlNumber(Request.Params("pEventID")) & ";", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

        ' First load: fill the lists, pick New or Edit mode and, for an existing event, load its
        ' values and attendee grids.
        If IsPostBack = False Then
            Dim SelectCommand As String
            ' Only for browsers reporting Mac OS X: the user's mac_events_client value from
            ' user_sync_options becomes the caption of chkOutlook.
            If InStr(HttpContext.Current.Request.ServerVariables("HTTP_USER_AGENT"), "Mac OS X") Then
                SelectCommand = "SELECT mac_events_client FROM [user_sync_options] WHERE user_id = '" & Session("gs_User_ID") & "';"
                SelectCommand = gf_ExecuteQueryScalar(SelectCommand, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
                chkOutlook.Text = SelectCommand
            End If
            ' Hidden flags consumed by client script. Position 0 of CalenderSec controls assigning
            ' users and position 3 controls deleting attendees; "0" means denied and yields
            ' "false".
            If Session("CalenderSec")(0) = "0" Then
                'if there are any security restriction then gp_Add_EventDetails_Others
                hdnChkassignuser.Value = "false"
            Else
                hdnChkassignuser.Value = "true"
            End If
            If Session("CalenderSec")(3) = "0" Then
                HiddenDeleteAttendee.Value = "false"
            Else
                HiddenDeleteAttendee.Value = "true"
            End If
            ' Both lists must be filled before fp_FillDetails, which selects the event's project
            ' in them and searches DDType.DataSource. DataSource is set only during this request,
            ' so the order matters.
            fp_FillDropDowns(DDProjectID)
            fp_FillDropDowns(DDType)
            ' An event type named in the query string is preselected by its text. The change
            ' handler is then called directly so the status label matches that type.
            If Request.QueryString("pEventType") IsNot Nothing AndAlso Not Request.QueryString("pEventType") = "" Then
                DDType.SelectedIndex = DDType.Items.IndexOf(DDType.Items.FindByText(Request.QueryString("pEventType")))
                DDType_SelectedIndexChanged(Nothing, Nothing)
            End If
            PopulateValueListWithTimes()
            AssignSampleDataToDocs()
            ' Documents are bound on first load whether or not an event id is present.
            ' fp_fillAssignedDocuments itself does nothing when pEventID is absent from the query
            ' string.
            fp_fillAssignedDocuments()
            fp_AttachJavascriptAttributes()
            ' Mode starts as New and becomes Edit only when pEventID is present. lnkSave_Click
            ' treats any value other than New as an update.
            ViewState("Mode") = "New"
            LnkRepeatEvent.Enabled = False
            If Not Request.Params("pEventID") Is Nothing AndAlso Request.Params("pEventID").ToString.Trim <> "" Then
                ViewState("Mode") = "Edit"
                fp_FillDetails(Request.Params("pEventID"))
                ViewState("sEventID") = Request.Params("pEventID").ToString
                LnkRepeatEvent.Enabled = True
                ' Attendee and project grids are bound only for existing events, since a new event
                ' has no id to attach attendees to.
                Assign_DatasourcesToAssignGrids()
            End If
        Else
            ' A postback raised from client script with the source id BindDocumentGrid refreshes
            ' only the document grid.
            If Request.Form(postEventSourceID).Trim() = "BindDocumentGrid" Then
                fp_fillAssignedDocuments()
            End If


#Region "logic for post back to check yellow flag"
            ' The status label is written by a startup script, and such scripts are emitted only
            ' for the request that registers them, so every postback must register the label
            ' again. Checked To Do shows Done and checked Milestone shows Achieved. A checked box
            ' on any other non-Appointment type leaves status as Nothing, which concatenates as
            ' empty label text.
            If chkstatus.Checked = True Then
                Dim status As String
                If DDType.SelectedItem.Text = "To Do" Then
                    status = "Done"
                End If
                If DDType.SelectedItem.Text = "Milestone" Then
                    status = "Achieved"
                End If
                ' Appointments carry no status, so the checkbox is hidden instead of a label being
                ' drawn.
                If DDType.SelectedItem.Text = "Appointment" Then
                    status = ""
                    chkstatus.Visible = False
                Else
                    restoreStatus(status)
                End If
            Else
                ' Unchecked: every type except Appointment shows Pending and keeps the checkbox
                ' visible.
                If DDType.SelectedItem.Text = "Appointment" Then
                    Dim status As String = ""
                    chkstatus.Visible = False
                Else
                    Dim status As String = "Pending"
                    chkstatus.Visible = True
                    restoreStatus(status)
                End If
            End If
#End Region

        End If
        ' Hours are read-only in the browser but still posted back; lnkSave_Click parses them as
        ' Double.
        txtHrs.Attributes.Add("readonly", "readonly")
        ' Without the assign-users permission the link is disabled here. For existing events
        ' Page_PreRender sets Enabled again, but because the click script was removed here, it
        ' attaches the security-message handler instead of the contact search.
        If Session("CalenderSec")(0) = "0" Then
            LnkAssignOthersC.Enabled = False
            LnkAssignOthersC.Attributes.Remove("OnClick")

        End If

        If Not IsPostBack Then
            ' Records the page view once per first load, keyed by the event id in ViewState, which
            ' is Nothing for a new event.
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Calendar, "EventDetails", CType(ViewState("sEventID"), String))
        End If

    End Sub

    ''' <summary>
    ''' Any exception from the download helper is swallowed, so a failed download produces no
    ''' server-side signal.
    ''' </summary>
    Private Sub downLoadFile(ByVal filename As String)
        Try
            Document.gf_DownloadFile(Me, filename, "")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Strings longer than truncteove are cut to their first truncteove-3 characters plus " ...".
    ''' Example: a 16-character text with truncteove 10 keeps 7 characters and appends 4, giving 11.
    ''' Shorter or equal text is returned unchanged. When the text is longer and truncteove is below
    ''' 3, Substring throws; Nothing text throws on Length.
    ''' </summary>
    Public Function TruncateString(ByVal strText As String, ByVal truncteove As Integer) As String
        If strText.Length > truncteove Then
            Return strText.Substring(0, truncteove - 3) & " ..."
        Else
            Return strText
        End If
    End Function

    ''' <summary>
    ''' Normalises a value to its integer text before it is spliced into SQL. Long.TryParse with
    ''' default styles accepts surrounding spaces and a sign, so " 42 " gives "42" and "-7" gives
    ''' "-7". Anything else, such as "4.2" or Nothing (which the concatenation turns into an empty
    ''' string), gives an empty string.
    ''' </summary>
    Private Function ff_SqlNumber(ByVal pValue As Object) As String
        Dim lngValue As Long
        If Long.TryParse(CStr(pValue & ""), lngValue) Then
            Return lngValue.ToString()
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Same idea for GUIDs. Any format Guid.TryParse accepts, braced or not, comes back hyphenated
    ''' without braces, which is why callers wrap the result in '{' and '}'. Unparsable input,
    ''' including a blank selection, gives an empty string.
    ''' </summary>
    Private Function ff_SqlGuid(ByVal pValue As Object) As String
        Dim guidValue As Guid
        If Guid.TryParse(CStr(pValue & ""), guidValue) Then
            Return guidValue.ToString()
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Rebinds three grids from the database: the event's current attendees, the selected project's
    ''' contacts and the project's team members, the last two marked with who already attends.
    ''' Callers invoke it after any change to attendees or project so that checkboxes and the
    ''' conflict icon match the stored rows. It ends by recomputing the slip link's click behaviour,
    ''' which depends on the freshly bound attendee grid.
    ''' </summary>
    Private Sub Assign_DatasourcesToAssignGrids()
        'Assign datasource to attendee grid
        Dim strSQL As String
        Dim tblExistingAttendees As DataTable
        ' Attendees with a user id report the linked contact's id and IDType UserID; other rows
        ' report their own contact_id and ContactType. The TBL join pairs each attendee with that
        ' user's other events, and GROUP BY with MAX folds the pairs back to one row per attendee,
        ' so clc_event_conflict is 1 if any other event overlaps. Overlap means this event's start
        ' or end lies inside the other event: against another event from 9 to 11, an event from 10
        ' to 12 is flagged and one from 8 to 12 is not.
        strSQL = "Select event_attendee_id, MAX(clc_user_name) AS clc_user_name, MAX(EA.description) AS description, " & _
                 "MAX(CONVERT(VARCHAR(50), CASE WHEN EA.user_id IS NOT NULL OR EA.user_id <> '00000000-0000-0000-0000-000000000000' THEN C.contact_id ELSE EA.contact_id END)) AS linkContact, " & _
                 "MAX(CONVERT(VARCHAR(50),EA.user_id)) AS user_id, " & _
                 "MAX(CASE WHEN EA.user_id IS NOT NULL OR EA.user_id <> '00000000-0000-0000-0000-000000000000' THEN 'UserID' ELSE 'ContactType' END) as IDType, " & _
                 "MAX(CASE WHEN (E.start_datetime >= TBL.start_datetime AND E.start_datetime <= TBL.end_datetime) OR (E.end_datetime >= TBL.start_datetime AND E.end_datetime <= TBL.end_datetime) THEN 1 ELSE 0 END) AS clc_event_conflict " & _
                 " FROM event_attendee EA LEFT JOIN event E ON E.event_id = EA.event_id" & _
                 " Left Join (SELECT USER_ID, start_datetime, end_datetime FROM event E LEFT JOIN event_attendee EA ON E.event_id = EA.event_id WHERE "
        ' With no saved event id, 1=2 makes both the derived table and the outer filter return no
        ' rows, so the grid binds empty. Otherwise the current event is excluded from the conflict
        ' candidates.
        If ViewState("sEventID") & "" = "" Then
            strSQL &= " 1=2"
        Else
            strSQL += " E.event_id <> " & ViewState("sEventID")
        End If

        strSQL &= ") TBL ON TBL.user_id = EA.user_id LEFT JOIN contact C ON EA.user_id = C.user_id " & _
                " WHERE "
        If ViewState("sEventID") & "" = "" Then
            strSQL &= " 1=2"
        Else
            strSQL += " EA.event_id = " & ViewState("sEventID")
        End If
        strSQL &= " GROUP BY event_attendee_id"

        tblExistingAttendees = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)
        gridEventAttendee.DataSource = tblExistingAttendees
        gridEventAttendee.DataBind()

        'Assign datasource to Project contacts grid

        Dim strSQL1 As String
        Dim tblprojectcontact As DataTable
        ' EAID is non-null when the contact already attends, either directly by contact_id or
        ' through the user account linked to the contact; the UNION merges both paths.
        ' gridProjectContacts_ItemDataBound ticks the row's checkbox from that column.
        strSQL1 = "SELECT c.contact_id as contact_id,c.contact_name as contact_name, c.clc_contact_name_display ,pc.contact_role as contact_role, EAID"
        strSQL1 &= " from contact c inner join project_contact pc on c.contact_id=pc.contact_id "
        strSQL1 &= " LEFT JOIN ("
        strSQL1 &= " SELECT [contact_id] AS EAID FROM [event_attendee]"
        strSQL1 += " WHERE [event_id]=" & If(ViewState("sEventID") & "" = "", -1, ViewState("sEventID"))
        strSQL1 &= " UNION "
        strSQL1 &= " SELECT contact.[contact_id] AS EAID FROM [event_attendee] INNER JOIN contact ON event_attendee.user_id = contact.user_id "
        strSQL1 += " WHERE [event_id]=" & If(ViewState("sEventID") & "" = "", -1, ViewState("sEventID"))
        strSQL1 &= " ) EA ON c.contact_id =  EA.EAID"

        strSQL1 += " where "
        ' The project GUID is normalised once and reused by the team query. Without a valid
        ' project selection, 1=2 leaves both project grids empty.
        Dim strProjectID As String = ff_SqlGuid(DDProjectID.SelectedValue)
        If strProjectID = "" Then
            strSQL1 &= " 1=2 "
        Else
            strSQL1 = strSQL1 + "project_id='{" + strProjectID + "}'"
        End If
        strSQL1 &= ";"

        tblprojectcontact = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL1)
        gridProjectContacts.DataSource = tblprojectcontact
        gridProjectContacts.DataBind()

        'Assign datasource to project team grid

        Dim strSQL2 As String

        ' Team members of the selected project. EAID is set when the user already attends, either
        ' directly by user_id or through a contact row linked to the user;
        ' gridteam_projects_ItemDataBound ticks rows from it. DISTINCT collapses identical rows
        ' produced by the joins.
        strSQL2 = "select distinct ut.user_id,ut.user_logon,ut.project_default,pm.member_role,pm.project_id as ID, contact.contact_id, EAID " & _
                " from  project_member pm "
        strSQL2 &= " inner join user_table ut on ut.user_id=pm.user_id LEFT JOIN contact on ut.user_id = contact.user_id "
        strSQL2 &= " LEFT JOIN ("
        strSQL2 &= " SELECT [user_id] AS EAID FROM [event_attendee]"
        strSQL2 += " WHERE [event_id]=" & If(ViewState("sEventID") & "" = "", -1, ViewState("sEventID"))
        strSQL2 &= " UNION "
        strSQL2 &= " SELECT contact.[user_id] AS EAID FROM [event_attendee] INNER JOIN contact ON event_attendee.contact_id = contact.contact_id "
        strSQL2 += " WHERE [event_id]=" & If(ViewState("sEventID") & "" = "", -1, ViewState("sEventID"))
        strSQL2 &= " ) EA ON ut.user_id =  EA.EAID"

        strSQL2 += " where "
        If strProjectID = "" Then
            strSQL2 &= " 1=2 "
        Else
            strSQL2 = strSQL2 + " pm.project_id='{" + strProjectID + "}'"
        End If
        strSQL2 &= ";"

        tblprojectcontact = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL2)
        gridteam_projects.DataSource = tblprojectcontact
        gridteam_projects.DataBind()

        ' Must follow the grid bind because it reads gridEventAttendee.Items.Count.
        fp_SetSlipAttribute()

    End Sub

    ''' <summary>
    ''' Marks rows in a caller-supplied DataTable, passed as Object, by setting clc_event_conflict
    ''' to "1" when a count query finds more than one matching event for that attendee. The date
    ''' bounds come from the events the session user attends. Every exception, including a failed
    ''' cast or a missing column, is swallowed, so the method simply stops.
    ''' </summary>
    Private Sub fp_checkConflict(ByVal tbl As Object)
        Try
            Dim tblConflict As DataTable = New DataTable()
            Dim tblConflictDateCheck As DataTable = New DataTable()
            tblConflict = CType(tbl, DataTable)
            Dim strQuery As String = String.Empty
            Dim colname As String = " ea.contact_id "
            ' Earliest start and latest end over all events the session user attends; the results
            ' feed edate and sdate below.
            Dim querystring As String = "select MIN(start_datetime) AS SDT, MAX(end_datetime) AS EDT FROM event e inner join event_attendee ea on ea.event_id=e.event_id where ea.user_id ='" + Session("gs_user_id").ToString + "'"

            tblConflictDateCheck = gf_GetDataTable2(clsEvents.Connection, querystring)
            If tblConflictDateCheck Is Nothing Then
                Exit Sub
            End If
            ' edate takes the minimum start (SDT) and sdate the maximum end (EDT). An empty
            ' aggregate, which happens when the user attends no events, falls back to Now for
            ' either bound.
            Dim edate As Date = CType(IIf(tblConflictDateCheck.Rows(0)("SDT").ToString() = "", Now, tblConflictDateCheck.Rows(0)("SDT").ToString()), Date)
            Dim sdate As Date = CType(IIf(tblConflictDateCheck.Rows(0)("EDT").ToString() = "", Now, tblConflictDateCheck.Rows(0)("EDT").ToString()), Date)
            Dim dateValue As DateTime
            Dim selectCommand1 As String = "SELECT  project_id, clc_project_number, clc_project_name, name, event_type_id, event_type, event_date, start_dateTime, end_datetime, created_by_id,"
            selectCommand1 = selectCommand1 + "start_time, end_time, all_day_event, (select COUNT(*) from user_sync_event usc where  usc.event_id=event.event_id and usc.user_id='" + Session("gs_user_id").ToString
            selectCommand1 += "' and usc.flag_for_search=1) as flag_sync, flag_all_day_event,flag_repeating_event,flag_progress_done,clc_flag_outlook,clc_eventstatus, duration, description, rfi_id, submittal_id "
            ' Reloads the current event row. If no row comes back, the method returns before
            ' touching the table.
            selectCommand1 = selectCommand1 + " FROM event WHERE event_id = " + ff_SqlNumber(Request.Params("pEventID"))
            tblConflictDateCheck = gf_GetDataTable2(clsEvents.Connection, selectCommand1)
            If tblConflictDateCheck.Rows.Count = 0 Then
                Exit Sub
            End If
            If Not tblConflictDateCheck Is Nothing Then
                DateTime.TryParse(tblConflictDateCheck(0)("event_date").ToString, dateValue)
                Dim dateStartDateTime As DateTime
                DateTime.TryParse(tblConflictDateCheck(0)("start_datetime").ToString, dateStartDateTime)
                Dim dateEndDateTime As DateTime
                DateTime.TryParse(tblConflictDateCheck(0)("end_datetime").ToString, dateEndDateTime)
                Dim row As Object
                ' Each row's IDType chooses the attendee column to match: UserID rows compare
                ' ea.user_id and all others ea.contact_id. Rows whose linkcontact is not a GUID
                ' are left unchanged.
                For Each row In tblConflict.Rows
                    strQuery = String.Empty
                    colname = " ea.contact_id "
                    If row("IDType").ToString() = "UserID" Then
                        colname = " ea.user_id "
                    End If
                    Dim conID As Guid
                    If Guid.TryParse(row("linkcontact").ToString(), conID) = True Then
                        ' Counts that attendee's events that start on or after edate or end on or
                        ' before sdate. A count above 1 marks the row: a count of 3 sets the flag,
                        ' while 0 or 1 leaves it.
                        selectCommand1 = "select count(*) from event e inner join event_attendee ea on ea.event_id=e.event_id where " & colname & "='" & conID.ToString() & "' and (e.start_datetime>='" & edate & "' or e.end_datetime<='" & sdate & "')"
                        strQuery = gf_ExecuteQueryScalar(selectCommand1, CType(Session("cnGlobal"), SqlConnection))
                        If IsNumeric(strQuery) AndAlso Integer.Parse(strQuery) > 1 Then
                            row("clc_event_conflict") = "1"
                        End If
                    End If
                Next

            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Decides what the Create Slip link does by attaching client click script. The checks run in
    ''' order and stop at the first hit: an empty attendee grid or an empty date gives an alert.
    ''' Otherwise the number of attendees who are members of the selected project chooses between
    ''' opening the slip popup directly and asking for confirmation first.
    ''' </summary>
    Private Sub fp_SetSlipAttribute()
        'Condition checks when the attendee grid is empty
        If gridEventAttendee.Items.Count = 0 Then
            LnkCreateSlip.Attributes.Add("OnClick", "javascript: alert('There are no project team members assigned to this event.');  return false;")
            Exit Sub
        End If

        If txtDate.Text.Trim = "" Then
            LnkCreateSlip.Attributes.Add("OnClick", "javascript: alert('Please save date first.');  return false;")
            Exit Sub
        End If

        'Condition checks when attendee grid has only logged In user only
        Dim SelectCommand As String = "SELECT count(event_attendee.user_id) FROM event_attendee, project_member"
        ' Counts attendees of this event who are project_member rows of the selected project. The
        ' text is built before the id check but is executed only when sEventID is non-empty.
        SelectCommand += " WHERE project_member.project_id = '" & ff_SqlGuid(DDProjectID.SelectedValue) & "' AND event_attendee.event_id = " & ViewState("sEventID") & " AND event_attendee.user_id = project_member.user_id;"

        If ViewState("sEventID") & "" <> "" Then
            SelectCommand = gf_ExecuteQueryScalar(SelectCommand, CType(Session("cnGlobal"), SqlConnection))
        Else
            SelectCommand = ""
        End If

        ' An empty result, "0" or "1" opens CalendarSlips.aspx straight away, with arguments of
        ' the form project-id+,event-id. Two or more members, e.g. "3", go through
        ' ShowConfirmationDialog instead.
        If SelectCommand = "" Or SelectCommand = "0" Or SelectCommand = "1" Then
            LnkCreateSlip.Attributes.Add("OnClick", "javascript: var Nwnd= window.open('../Cal/CalendarSlips.aspx?arguments=" & _
                                         DDProjectID.SelectedValue & "+," + ViewState("sEventID") + _
                                         "','calenderslipDailogue','status=0,top=120,left=70,toolbar=0,width=630,height=350,scrollbars=0,resizable=0');Nwnd.focus(); return false;")
        Else
            LnkCreateSlip.Attributes.Add("OnClick", "javascript: ShowConfirmationDialog(this);  return false;")
        End If
    End Sub

    ''' <summary>
    ''' Ticks the checkbox ChkBxName in pgridOtherThanAttendee for every row whose text box
    ''' firstcellID equals some attendee's txtclc_user_name. The outer loop runs over whichever grid
    ''' has more items, but both branches compare every pair, so the outcome is the same. Checkboxes
    ''' are only ever set, never cleared. A missing control raises an exception that the empty Catch
    ''' swallows, which stops the remaining comparisons.
    ''' </summary>
    Private Sub fp_CheckAssigned(ByVal pgridAttendee As DataGrid, ByVal pgridOtherThanAttendee As DataGrid, ByVal ChkBxName As String, ByVal firstcellID As String)
        Try
            Dim i As Integer
            Dim j As Integer
            If pgridAttendee.Items.Count > pgridOtherThanAttendee.Items.Count Then
                For i = 0 To pgridAttendee.Items.Count - 1
                    If pgridOtherThanAttendee.Items.Count > 0 Then
                        For j = 0 To pgridOtherThanAttendee.Items.Count - 1
                            If CType(pgridAttendee.Items(i).FindControl("txtclc_user_name"), TextBox).Text = CType(pgridOtherThanAttendee.Items(j).FindControl(firstcellID), TextBox).Text Then
                                CType(pgridOtherThanAttendee.Items(j).FindControl(ChkBxName), CheckBox).Checked = True
                            End If
                        Next
                    End If
                Next
            Else
                For i = 0 To pgridOtherThanAttendee.Items.Count - 1
                    If pgridAttendee.Items.Count > 0 Then
                        For j = 0 To pgridAttendee.Items.Count - 1
                            If CType(pgridAttendee.Items(j).FindControl("txtclc_user_name"), TextBox).Text = CType(pgridOtherThanAttendee.Items(i).FindControl(firstcellID), TextBox).Text Then
                                CType(pgridOtherThanAttendee.Items(i).FindControl(ChkBxName), CheckBox).Checked = True
                            End If
                        Next
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub fp_AttachJavascriptAttributes()
        'Added javascript function OnChangeProjectID('1') because javascript function was not getting called
        DDProjectID.Attributes.Add("onchange", "javascript:OnChangeProjectID('1');")
    End Sub

    ''' <summary>
    ''' Loads one event row and copies it into the form: project lists, type, title, date, times,
    ''' hours, all-day, Outlook sync, repeat flag, status and description, plus hidden ids for
    ''' client script. It relies on fp_FillDropDowns having bound DDType in the same request,
    ''' because it searches DDType.DataSource. An event id with no row returns before anything is
    ''' changed. It finishes by registering a client Save() call.
    ''' </summary>
    Private Sub fp_FillDetails(ByVal pEventID)
        Dim Sqlstatmnt As String

        Sqlstatmnt = "SELECT  project_id,"
        Sqlstatmnt &= "clc_project_number,"
        Sqlstatmnt &= "clc_project_name,"
        Sqlstatmnt &= "name,"
        Sqlstatmnt &= "event_type_id,"
        Sqlstatmnt &= "event_type,"
        Sqlstatmnt &= "event_date,"
        Sqlstatmnt &= "start_dateTime,"
        Sqlstatmnt &= "end_datetime,"
        Sqlstatmnt &= "created_by_id,"
        Sqlstatmnt &= "start_time,"
        Sqlstatmnt &= "end_time,"
        Sqlstatmnt &= "all_day_event,"
        ' flag_sync is a per-user count of this event's user_sync_event rows marked for search.
        ' Only exactly "1" ticks chkOutlook below.
        Sqlstatmnt &= " (select COUNT(*) from user_sync_event usc where  usc.event_id=event.event_id and usc.user_id='" + Session("gs_user_id").ToString + "' and usc.flag_for_search=1) as flag_sync, "
        Sqlstatmnt &= "flag_all_day_event,flag_repeating_event,flag_progress_done,clc_flag_outlook,clc_eventstatus,"
        Sqlstatmnt &= "duration,"
        Sqlstatmnt &= "description "
        Sqlstatmnt &= " ,rfi_id, submittal_id "
        Sqlstatmnt &= " FROM event "
        Sqlstatmnt += " WHERE event_id = " & ff_SqlNumber(pEventID) & ""

        Dim tblEventDetails1 As DataTable  'Table that hold details from the selected row of the grid
        tblEventDetails1 = gf_GetDataTable2(clsEvents.Connection, Sqlstatmnt)

        ' With no matching row, every control keeps what was filled so far.
        If tblEventDetails1.Rows.Count = 0 Then
            Exit Sub
        End If

        'set the projecid and project name dropdown
        DDProjectID.SelectedValue = tblEventDetails1.Rows(0)("project_id").ToString
        ' Both project lists use project_id as their value, so the number list and the name list
        ' select the same project. A null project_id becomes "", which matches the blank first
        ' item. After binding, setting a value that is not in the list throws.
        ddProjectName.SelectedValue = tblEventDetails1.Rows(0)("project_id").ToString
        'Assigning value of tbl to global variable tblEventDetails
        tblEventDetails = tblEventDetails1
        Dim drvEventDetails As DataRow()
        'first check in dropdown datasource whether event type exists or not
        drvEventDetails = CType(DDType.DataSource, DataTable).Select("event_type_id = '" + tblEventDetails1.Rows(0)("event_type_id").ToString + "'")
        'if the event type does not exists in the dropdown then add it
        If drvEventDetails Is Nothing OrElse drvEventDetails.Length = 0 Then
            ' fp_FillDropDowns leaves Submittal and RFI out of DDType, so events of those types,
            ' or of any type missing from the list, get their type added here from the full
            ' event_type table. If even that lookup fails, an item with empty text is added so
            ' that the value can still be selected below.
            Dim tblEventType As DataTable = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), "SELECT * FROM event_type;")
            drvEventDetails = tblEventType.Select("event_type_id = '" + tblEventDetails1.Rows(0)("event_type_id").ToString + "'")
            If Not drvEventDetails Is Nothing AndAlso drvEventDetails.Length > 0 Then
                'create a new list item for insertion
                Dim lstItem As New ListItem(drvEventDetails(0)("name").ToString(), drvEventDetails(0)("event_type_id").ToString())
                DDType.Items.Add(lstItem)
            Else
                Dim lstItem As New ListItem("", tblEventDetails1.Rows(0)("event_type_id").ToString())
                DDType.Items.Add(lstItem)
            End If
        End If
        ' An RFI link takes precedence; the submittal link is considered only when rfi_id is null
        ' or Guid.Empty. Either case shows lnkViewSubmittal and opens the matching detail page in
        ' a new window, passing the event id and the linked record's id.
        If tblEventDetails1.Rows(0)("rfi_id") IsNot DBNull.Value AndAlso CType(tblEventDetails1.Rows(0)("rfi_id"), Guid) <> Guid.Empty Then
            lnkViewSubmittal.Style.Add("display", "block")
            lnkViewSubmittal.Text = "View RFI"
            lnkViewSubmittal.ToolTip = "View the RFI for this event"
            lnkViewSubmittal.Attributes.Add("onclick", "window.open('../Project/ProjectRFIDetailview.aspx?LogPage=Calendar&requestFrom=../cal/CalendarDetailView.aspx&headerPage=SelectedTab=EventDetails&pEventID=" & Request.Params("pEventID").ToString() & "&EventID=" & Request.Params("pEventID").ToString() & "&RFI_ID=" & tblEventDetails1.Rows(0)("rfi_id").ToString() & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=705,width=1120,left=80,top=109.5');")
        Else
            If tblEventDetails1.Rows(0)("submittal_id") IsNot DBNull.Value AndAlso CType(tblEventDetails1.Rows(0)("submittal_id"), Guid) <> Guid.Empty Then
                lnkViewSubmittal.Style.Add("display", "block")
                lnkViewSubmittal.Text = "View Submittal"
                lnkViewSubmittal.ToolTip = "View the Submittal for this event"
                lnkViewSubmittal.Attributes.Add("onclick", "window.open('../Project/ProjectSubmittalDetailview.aspx?LogPage=Calendar&requestFrom=../cal/CalendarDetailView.aspx&headerPage=SelectedTab=EventDetails&pEventID=" & Request.Params("pEventID").ToString() & "&EventID=" & Request.Params("pEventID").ToString() & "&submittalID=" & tblEventDetails1.Rows(0)("submittal_id").ToString() & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=705,width=1120,left=80,top=109.5');")
            End If

        End If
        ' The current selection is cleared first, because a DropDownList throws at render when
        ' more than one item is marked Selected. FindByValue finds the type here, since it was
        ' either bound or added above.
        DDType.SelectedItem.Selected = False
        DDType.Items.FindByValue(tblEventDetails1.Rows(0)("event_type_id").ToString).Selected = True

        txtEventID.Text = tblEventDetails1.Rows(0)("name").ToString
        If Not tblEventDetails1.Rows(0)("event_date").ToString = "" Then
            ' "d" is the current culture's short date pattern, so the text follows the thread
            ' culture rather than a fixed layout.
            txtDate.Text = Format(CDate(tblEventDetails1.Rows(0)("event_date").ToString), "d")
        End If
        ' Times are rendered as 12-hour text with a leading zero, e.g. a stored 14:05 becomes
        ' "02:05 PM".
        If Not tblEventDetails1.Rows(0)("start_time").ToString = "" Then
            'Event Start time changes even after editing the end time
            txtStartTime.Text = Format(CDate(tblEventDetails1.Rows(0)("start_time").ToString), "hh:mm tt")
        End If
        If Not tblEventDetails1.Rows(0)("end_time").ToString = "" Then
            'Event Start time changes even after editing the end time
            txtEndTime.Text = Format(CDate(tblEventDetails1.Rows(0)("end_time").ToString), "hh:mm tt")
        End If
        ' duration is shown as stored; DBNull becomes an empty string through the concatenation.
        txtHrs.Text = tblEventDetails1.Rows(0)("duration") & ""
        ' All-day events lock the time boxes in the browser; otherwise any earlier readonly
        ' attribute is removed.
        If tblEventDetails1.Rows(0)("flag_all_day_event") & "" = "1" Then
            ChkAllDay.Checked = True
            txtStartTime.Attributes.Add("readonly", "true")
            txtEndTime.Attributes.Add("readonly", "true")
        Else
            ChkAllDay.Checked = False
            txtStartTime.Attributes.Remove("readonly")
            txtEndTime.Attributes.Remove("readonly")
        End If
        If tblEventDetails1.Rows(0)("flag_sync") & "" = "1" Then
            chkOutlook.Checked = True
        Else
            chkOutlook.Checked = False
        End If
        ' hdnchkflag carries "1&" or "0&" to client script, and the trailing ampersand is part of
        ' the value.
        If tblEventDetails1.Rows(0)("flag_repeating_event") & "" = "1" Then
            hdnchkflag.Value = "1&"
        Else
            hdnchkflag.Value = "0&"
        End If
        If tblEventDetails1.Rows(0)("flag_progress_done") & "" = "1" Then
            chkstatus.Checked = True
        Else
            chkstatus.Checked = False
        End If
        ' hdnSavedEvent_id and hdnEventId both receive the event id for client script;
        ' lnkSave_Click rewrites hdnSavedEvent_id after saving.
        hdnSavedEvent_id.Value = pEventID.ToString()
        ' Types other than the single hard-coded type id, Submittal and RFI show the status
        ' checkbox and the stored status. Submittal and RFI keep their stored status in ViewState
        ' so DDType_SelectedIndexChanged can redraw it: blank or Pending shows Pending, anything
        ' else an empty label. An event with the hard-coded id matches neither branch and leaves
        ' the checkbox and label as they were.
        If String.Concat(tblEventDetails1.Rows(0)("event_type_id").ToString(), "") <> "00000003-0000-0000-0000-000000000000" And DDType.SelectedItem.Text <> "Submittal" And DDType.SelectedItem.Text <> "RFI" Then
            chkstatus.Visible = True
            restoreStatus(tblEventDetails1.Rows(0)("clc_eventstatus").ToString())
        ElseIf DDType.SelectedItem.Text = "Submittal" Or DDType.SelectedItem.Text = "RFI" Then
            ViewState("SUBRFIclc_eventstatus") = tblEventDetails1.Rows(0)("clc_eventstatus").ToString()
            If ViewState("SUBRFIclc_eventstatus") & "" = "" Or ViewState("SUBRFIclc_eventstatus") = "Pending" Then
                restoreStatus("Pending")
            Else
                restoreStatus("")
            End If
            ' restoreStatus always makes the checkbox visible, so hiding it must come after that
            ' call.
            chkstatus.Visible = False
        End If
        txtDescription.Text = tblEventDetails1.Rows(0)("description") & ""
        hdnuserid.Value = tblEventDetails1.Rows(0)("created_by_id").ToString
        hdnEventId.Value = pEventID

        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "key", "Save();", True)
    End Sub

    ''' <summary>
    ''' Binds one of two lists, chosen by the control's ID; any other ID does nothing. The project
    ''' branch also binds ddProjectName from the same query, so both project lists hold the same
    ''' items in different orders.
    ''' </summary>
    Private Sub fp_FillDropDowns(ByVal pDropDown As DropDownList)

#Region "Declarations"
        Dim SelectCommand As String = String.Empty
        Dim DDTextField As String = String.Empty
        Dim DDValueField As String = String.Empty
#End Region

        Select Case pDropDown.ID
            Case "DDProjectID"
                SelectCommand = "SELECT project_id, project_number, project_name FROM Project "
                DDTextField = "project_number"
                DDValueField = "project_id"
                ddProjectName.DataTextField = "project_name"
                ddProjectName.DataValueField = "project_id"

                Dim tblPMSPhases As DataTable = gf_GetDataTable2(clsEvents.Connection, SelectCommand)
                Dim PMSPhasesview As DataView = New DataView(tblPMSPhases)
                pDropDown.DataTextField = DDTextField
                pDropDown.DataValueField = DDValueField
                ' DataBind copies the items at bind time, so re-sorting the shared view by
                ' project_name below does not reorder DDProjectID.
                PMSPhasesview.Sort = "project_number ASC"
                pDropDown.DataSource = PMSPhasesview
                pDropDown.DataBind()

                PMSPhasesview.Sort = "project_name ASC"
                ddProjectName.DataSource = PMSPhasesview
                ddProjectName.DataBind()

                ' A blank first item in both lists lets an event have no project. lnkSave_Click
                ' stores Guid.Empty when DDProjectID's value is blank on insert.
                pDropDown.Items.Insert(0, "")
                ddProjectName.Items.Insert(0, "")
            Case "DDType"
                'Submittal & RFI option should not be available in Event type dropdown.
                'check the SelectCommand
                SelectCommand = "SELECT event_type_id, name FROM event_type WHERE name not in ('Submittal', 'RFI') order by sort_order"
                DDTextField = "name"
                DDValueField = "event_type_id"
                ' Submittal and RFI types are excluded and the rest are ordered by sort_order.
                ' Selecting index 0 means a new event starts with the first type rather than a
                ' blank one.
                Dim tblEventType As DataTable = gf_GetDataTable2(clsEvents.Connection, SelectCommand)
                pDropDown.DataTextField = DDTextField
                pDropDown.DataValueField = DDValueField
                pDropDown.DataSource = tblEventType
                pDropDown.DataBind()
                pDropDown.SelectedIndex = 0
        End Select
    End Sub

    ''' <summary>
    ''' Binds grid_Documents to the event's active, non-folder documents. Nothing happens without
    ''' pEventID in the query string, and the grid is rebound only when the query returns at least
    ''' one row.
    ''' </summary>
    Private Sub fp_fillAssignedDocuments()
        Dim strSelectCmd As String = ""
        If Not Request.QueryString("pEventID") Is Nothing Then
            'show the Black Arrow DD only for Active Documents so add d.document_status 
            strSelectCmd = "SELECT ed.event_document_id,  d.document_id , isNull(d.clc_file_type_icon,'../AO_Images/Close.gif')as clc_file_type_icon , d.title as 'Title', d.description as 'Description',d.file_unc_path,d.clc_project_number, d.clc_project_name, "
            strSelectCmd &= "d.clc_file_type ,d.document_date as 'Date', d.created_by_id "
            strSelectCmd &= "FROM document d "
            strSelectCmd &= "LEFT JOIN document_project b ON  d.document_id = b.document_id "
            strSelectCmd &= "LEFT JOIN event_document ed  ON  d.document_id= ed.document_id "
            strSelectCmd &= "WHERE  ed.event_id = '" & Request.QueryString("pEventID").Replace("'", "''") & "' "
            strSelectCmd &= "and d.document_status = 'Active' and (d.is_folder is null or d.is_folder=0);"

            Dim tblEventAssigedDocs As New DataTable()
            tblEventAssigedDocs = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strSelectCmd)

            If tblEventAssigedDocs IsNot Nothing Then
                If tblEventAssigedDocs.Rows.Count > 0 Then
                    grid_Documents.DataSource = tblEventAssigedDocs
                    grid_Documents.DataBind()
                End If
            End If
        End If
    End Sub

    Private Sub PopulateValueListWithTimes()

    End Sub

    Private Sub AssignSampleDataToDocs()

    End Sub

    ''' <summary>
    ''' The image button shares the text link's save logic by calling it with no sender or
    ''' arguments.
    ''' </summary>
    Protected Sub ImageBtnSave_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageBtnSave.Click
        lnkSave_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Saves the form. In New mode it inserts the event, reads back its id, adds the current user
    ''' (and an optional ContactAttendee contact) as attendees, records the id in the session list
    ''' and sends the parent window to the new event's detail view. Otherwise it updates the stored
    ''' event, refreshes Outlook sync for the series and rebinds the grids. Both paths stop silently
    ''' when SaveRecord returns False, before any message is shown.
    ''' </summary>
    Protected Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click
#Region "lnkSave Code"

        ' Resets the hidden buffer flag to 0; the dropdown handlers set it to -1.
        hdnBufferState.Value = CType(0, String)
        Dim objEvents As New clsEvents
        Dim strMaxEventID As String
        ' Captured before Mode is changed to Update below, so the final message can still tell an
        ' insert from an update.
        Dim blnNewMode As Boolean = (ViewState("Mode") = "New")

        If ViewState("Mode") = "New" Then

            'Fire insert
            strMaxEventID = gf_ExecuteQueryScalar("Select MAX(event_id) FROM event", clsEvents.Connection())
            ' An empty event table gives an empty scalar, which is replaced by 1, so the first id
            ' becomes 2. Otherwise the id is MAX+1, e.g. 41 becomes 42.
            If strMaxEventID.Trim() = "" Then
                strMaxEventID = CType(1, String)
            End If
            objEvents.Event_id = CType(strMaxEventID, Integer) + 1

            If Not DDProjectID.SelectedValue = "" Then
                objEvents.ProjectID = Guid.Parse(DDProjectID.SelectedValue)
            Else
                objEvents.ProjectID = Guid.Empty
            End If
            objEvents.ol_client_id = CType(Session("gs_ol_client"), Integer)
            ' The session user is both owner and creator; Guid.Parse throws if gs_user_id is not a
            ' GUID string.
            objEvents.userid = Guid.Parse(CType(Session("gs_user_id"), String))
            objEvents.created_by_id = Guid.Parse(CType(Session("gs_user_id"), String))
            objEvents.Event_Title = txtEventID.Text
            ' Descriptions over 1000 characters are cut to their first 1000.
            objEvents.EventDescription = If(String.Concat(txtDescription.Text, "").Length <= 1000, txtDescription.Text, txtDescription.Text.Substring(0, 1000))
            objEvents.EventType = DDType.SelectedItem.Text
            objEvents.flag_progress_done = If(chkstatus.Checked = True, 1, 0)
            ' Status text: checked To Do becomes Done and checked Milestone becomes Achieved;
            ' unchecked is always Pending. A checked box on any other type sets no status here.
            If chkstatus.Checked = True Then
                If DDType.SelectedItem.Text = "To Do" Then
                    objEvents.clc_eventstatus = "Done"
                End If
                If DDType.SelectedItem.Text = "Milestone" Then
                    objEvents.clc_eventstatus = "Achieved"
                End If
            Else
                objEvents.clc_eventstatus = "Pending"
            End If
            ' Then by type: ordinary types redraw the label. Submittal and RFI turn a status of
            ' Done, Achieved or empty into Pending. The remaining case, Appointment, stores an
            ' empty status.
            If Not DDType.SelectedItem.Text = "Appointment" And DDType.SelectedItem.Text <> "Submittal" And DDType.SelectedItem.Text <> "RFI" Then
                chkstatus.Visible = True
                restoreStatus(objEvents.clc_eventstatus)
            ElseIf DDType.SelectedItem.Text = "Submittal" Or DDType.SelectedItem.Text = "RFI" Then
                If objEvents.clc_eventstatus = "Done" Or objEvents.clc_eventstatus = "Achieved" Or objEvents.clc_eventstatus = "" Then
                    objEvents.clc_eventstatus = "Pending"
                End If
            Else
                objEvents.clc_eventstatus = ""
            End If


#Region "Validation and Saving Event Date Code"
            objEvents.EventDate = Date.Now
            DateTime.TryParse(txtDate.Text, objEvents.EventDate)
            objEvents.EventStartTime = txtStartTime.Text
            objEvents.EventEndTime = txtEndTime.Text
            ' Hours are converted with CType to Double under the current culture. Empty text
            ' stores 0, and non-numeric text throws.
            If Not txtHrs.Text = "" Then
                objEvents.EventHrs = CType(txtHrs.Text, Double)
            Else
                objEvents.EventHrs = 0
            End If
            objEvents.EventAllDay = ChkAllDay.Checked
#End Region
            objEvents.ProjectName = ddProjectName.SelectedItem.Text
            objEvents.ProjectNumber = DDProjectID.SelectedItem.Text

            ' A newly inserted event never starts as repeating; a series is set up later through
            ' LnkRepeatEvent, which is enabled after this save.
            objEvents.IsEventRepeating = False

            ' A blank type value leaves Event_Type_ID unassigned, so Guid.Parse is never called on
            ' an empty string.
            If Not String.Concat(DDType.SelectedValue, "") = "" Then
                objEvents.Event_Type_ID = Guid.Parse(DDType.SelectedValue)
            End If


            objEvents.create_date = DateTime.Now
            objEvents.modify_date = DateTime.Now
            objEvents.clc_flag_outlook = If(chkOutlook.Checked = False, 0, 1)
            ' The new GUID is the only key known before the insert; right after SaveRecord it is
            ' used to read back the event_id the row actually received.
            objEvents.GUIDevent_id = Guid.NewGuid

            If objEvents.SaveRecord("", "") = False Then
                Exit Sub
            End If
            hdnSavedEvent_id.Value = CType(objEvents.Event_id, String)
            ' The id read back through GUIDevent_id, not the computed Event_id, becomes the page's
            ' event id for all later handlers.
            ViewState("sEventID") = gf_ExecuteQueryScalar("select event_id from event where GUIDevent_id = '" & objEvents.GUIDevent_id.ToString & "';", clsEvents.Connection())
            ' Any Mode other than New takes the update branch on the next save. Page_PreRender
            ' likewise treats the event as existing and enables the attendee links.
            ViewState("Mode") = "Update"
            hdnEventId.Value = ViewState("sEventID").ToString()
            LnkRepeatEvent.Enabled = True

            ' The creator becomes the first attendee, as a Team member, using the session user id
            ' and user name.
            Dim objEvent_Attendees As New clsEvent_Attendees
            With objEvent_Attendees
                .Event_id_Attendee = CType(ViewState("sEventID").ToString(), Integer)
                .user_id_Attendee = CType(HttpContext.Current.Session("gs_user_id"), String)
                .clc_user_name_Attendee = CType(HttpContext.Current.Session("UserName"), String)
            End With
            objEvent_Attendees.Insert_AssignProjectContactstoAsAttendee("Team")
            ' A contact passed in the query string is added as a second attendee, named from its
            ' Contact_Name; if no contact is found the name is empty.
            If Not Request.QueryString("ContactAttendee") Is Nothing AndAlso Not Request.QueryString("ContactAttendee") = "" Then
                Dim objEvent As New clsEvent_Attendees
                With objEvent
                    .Event_id_Attendee = CType(ViewState("sEventID").ToString(), Integer)
                    .contact_id_Attendee = Request.QueryString("ContactAttendee")
                    .clc_user_name_Attendee = gf_ExecuteQueryScalar("SELECT Contact_Name FROM Contact WHERE Contact_ID='" & Request.QueryString("ContactAttendee").Replace("'", "''") & "'", CType(Session("cnGlobal"), SqlConnection)) & ""
                End With
                objEvent.Insert_AssignProjectContactstoAsAttendee("")
            End If

            ' Session EventListIDs accumulates saved ids joined by "|.": the first save stores
            ' "12", the next makes it "12|.13".
            If Session("EventListIDs") & "" <> "" Then
                Session("EventListIDs") += "|." & ViewState("sEventID").ToString()
            Else
                Session("EventListIDs") = ViewState("sEventID").ToString()
            End If

            ' Sends the parent window to the new event's detail view, and that request loads the
            ' event in Edit mode.
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "refreshparent", "window.close; window.parent.location ='../Cal/CalendarDetailView.aspx?SelectedTab=EventDetails&pEventID=" & ViewState("sEventID").ToString & "&Page=Calendar';", True)
        Else
            ' Update path. The project is replaced only when a non-blank value is selected;
            ' otherwise ProjectID is not assigned.
            If Not DDProjectID.SelectedValue Is Nothing Then
                If Not DDProjectID.SelectedValue = "" Then
                    objEvents.ProjectID = Guid.Parse(DDProjectID.SelectedValue)
                End If
            End If
            objEvents.Event_Title = txtEventID.Text
            objEvents.EventDescription = If(String.Concat(txtDescription.Text, "").Length <= 1000, txtDescription.Text, txtDescription.Text.Substring(0, 1000))
            objEvents.EventType = DDType.SelectedItem.Text

#Region "Validation and Saving Event Date Code"
            objEvents.EventDate = Date.Now
            DateTime.TryParse(txtDate.Text, objEvents.EventDate)
            objEvents.EventStartTime = txtStartTime.Text
            objEvents.EventEndTime = txtEndTime.Text
            If Not txtHrs.Text = "" Then
                objEvents.EventHrs = CType(txtHrs.Text, Double)
            Else
                objEvents.EventHrs = 0
            End If
            objEvents.EventAllDay = ChkAllDay.Checked
#End Region
            If chkstatus.Checked = True Then
                If DDType.SelectedItem.Text = "To Do" Then
                    objEvents.clc_eventstatus = "Done"
                End If
                If DDType.SelectedItem.Text = "Milestone" Then
                    objEvents.clc_eventstatus = "Achieved"
                End If
            Else
                objEvents.clc_eventstatus = "Pending"
            End If
            ' Same status rules as the insert path, except that Submittal and RFI fall into the
            ' Else with Appointment and are saved with an empty status.
            If Not DDType.SelectedItem.Text = "Appointment" And DDType.SelectedItem.Text <> "Submittal" And DDType.SelectedItem.Text <> "RFI" Then
                chkstatus.Visible = True
                restoreStatus(objEvents.clc_eventstatus)
            Else
                objEvents.clc_eventstatus = ""
            End If

            ' flag_progress_done mirrors the checkbox even for types whose status was cleared
            ' above.
            objEvents.flag_progress_done = If(chkstatus.Checked = True, 1, 0)

            objEvents.ProjectName = ddProjectName.SelectedItem.Text
            objEvents.ProjectNumber = DDProjectID.SelectedItem.Text
            objEvents.modify_date = DateTime.Now

            ' A non-empty, non-zero recurrence id from Page_Load marks the event as part of a
            ' series, and the whole series is then updated.
            If IsNothing(hdnRepeating.Value) Or hdnRepeating.Value = "" Or hdnRepeating.Value = "0" Then
                objEvents.IsEventRepeating = False
            Else
                objEvents.IsEventRepeating = True
            End If

            If Not DDType.SelectedValue = "" Then
                objEvents.Event_Type_ID = Guid.Parse(DDType.SelectedValue)
            End If
            If objEvents.IsEventRepeating = True Then
                objEvents.IsUpdateWholeEventSeries = True
            Else
                objEvents.IsUpdateWholeEventSeries = False
            End If

            objEvents.clc_flag_outlook = If(chkOutlook.Checked = False, 0, 1)

            ' The update passes the event id and the pSelectedDate parameter. On False nothing
            ' after this runs, including the success message.
            If objEvents.SaveRecord(CType(ViewState("sEventID").ToString(), String), Request.Params("pSelectedDate")) = False Then
                Exit Sub
            End If
            hdnSavedEvent_id.Value = ViewState("sEventID").ToString()

            ' Called directly to write the user's sync option for this event and its series; its
            ' exceptions are swallowed inside that handler.
            chkOutlook_CheckedChanged(Nothing, Nothing)
            ' Copies the Outlook flag to every event that shares this event's recurrence id. An
            ' event whose recurrence id is NULL matches no rows, because IN never finds a NULL
            ' equal.
            gf_ExecuteQuery(CType(clsEvents.Connection(), SqlConnection), "UPDATE event SET clc_flag_outlook = " & objEvents.clc_flag_outlook & " WHERE event_recurrence_id in (select event_recurrence_id from event where event_id=" & ViewState("sEventID").ToString & ")")

            ' The slip behaviour and the grids are recomputed after the update because the project
            ' may have changed.
            fp_SetSlipAttribute()

            Assign_DatasourcesToAssignGrids()
            objEvents = Nothing
        End If
#End Region
        Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), "Alert Message", "<script language=Javascript> gf_DisplayUpdateAddMessage('" & If(Not blnNewMode, "Event Updated Successfully.", "Event Saved Successfully.") & "','MID'); </script>")
    End Sub

    ''' <summary>
    ''' Converts a value to Boolean for display. DBNull, Nothing and any value that cannot convert
    ''' give False; convertible values such as True, 1 or the string "True" give True.
    ''' </summary>
    Public Function ff_IsNull(ByVal objParam As Object) As Boolean
        Try

            If IsDBNull(objParam) Then
                Return False
            Else
                Return CType(objParam, Boolean)
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds an in-memory table of the events on dDate: single events from one query, then
    ''' repeating ones whose ids ff_getRecurringCalDetails returned. It applies the sortfield/toggle
    ''' sort to the table's default view. The table and data set are set to Nothing in Finally, and
    ''' any error after the column setup is swallowed.
    ''' </summary>
    Sub fp_GetEventDetailsInGrid(ByVal dDate As Date, Optional ByVal PageNumber As Integer = 0)
#Region "Declarations"
        Dim Rp() As Integer
        Dim Sqlstatmnt As String
        Dim MyCommand As SqlCommand
        Dim rowCalDetail As DataRow
        Dim result As Boolean
        Dim rEvents As SqlDataReader
        Dim DS As DataSet
        Dim PagerIndex As Integer = 0
        Dim dsCalendar As DataSet = New DataSet
#End Region

        Try
            ' A date equal to the value converted from the midnight literal is replaced by Today;
            ' a conversion failure is swallowed and dDate is kept.
            If Date.Compare(dDate, CType("#12:00:00 AM#", Date)) = 0 Then
                dDate = Today
            End If
            If PageNumber = 0 Then

            End If
        Catch ex As Exception
        End Try

        Dim tblCalDetail As New DataTable


        tblCalDetail.Columns.Add("Description", System.Type.GetType("System.String"))
        tblCalDetail.Columns.Add("StartTime", System.Type.GetType("System.String"))
        tblCalDetail.Columns.Add("EndTime", System.Type.GetType("System.String"))
        tblCalDetail.Columns.Add("Busy", System.Type.GetType("System.Boolean"))
        tblCalDetail.Columns.Add("Repeated", System.Type.GetType("System.Boolean"))
        tblCalDetail.Columns.Add("CalendarDetailID", System.Type.GetType("System.String"))
        tblCalDetail.Columns.Add("StartDate", System.Type.GetType("System.DateTime"))
        tblCalDetail.Columns.Add("EndDate", System.Type.GetType("System.DateTime"))


        Dim Count As Integer = 0
        Dim CountArrayCount As Integer = 0
        ' Called before the main query. Rp receives the ids of matching repeating events and
        ' result says whether there are any, so Rp is read only when result is True.
        result = ff_getRecurringCalDetails(dDate, "abc", Rp, 0)

        Try

            Sqlstatmnt = "SELECT Event.*,  Events_Recurrence.Events_Recurrence_id FROM Events "
            Sqlstatmnt &= "LEFT JOIN  Events_Recurrence ON Events.Recurrence_id=Events_Recurrence.Recurrence_id "
            ' Events on the date are matched by comparing start_datetime with dDate's OLE
            ' Automation serial minus 2; for example, a serial of 45000.5 is written as 44998.5.
            Sqlstatmnt &= "Where Events.start_datetime=" & CStr(CDbl(dDate.ToOADate) - 2) & ""
            MyCommand = New SqlCommand(Sqlstatmnt, clsEvents.Connection)
            rEvents = MyCommand.ExecuteReader()

            While rEvents.Read() = True
                ' Non-repeating rows are copied column by column; repeating ones come from the
                ' second query instead.
                If Not rEvents("isRepeated") Then
                    rowCalDetail = tblCalDetail.NewRow()
                    rowCalDetail.Item(0) = rEvents("Description")
                    rowCalDetail.Item(1) = Format(rEvents("StartTime"), "T")
                    rowCalDetail.Item(2) = Format(rEvents("EndTime"), "T")
                    rowCalDetail.Item(3) = rEvents("Busy")
                    rowCalDetail.Item(4) = rEvents("isRepeated")
                    rowCalDetail.Item(5) = rEvents("CalendarDetailID")
                    rowCalDetail.Item(6) = rEvents("StartDate")
                    rowCalDetail.Item(7) = rEvents("EndDate")
                    tblCalDetail.Rows.Add(rowCalDetail)
                End If
            End While

            rEvents.Close()
            MyCommand = Nothing

            If result = True Then
                Sqlstatmnt = "Select Events.*,Events_Recurrence.* From Events,Events_Recurrence Where Events.Event_id IN ("

                ' Builds a comma-separated IN list from Rp with no comma after the last element:
                ' ids 4, 9 and 12 give "4,9,12".
                For CountArrayCount = 0 To UBound(Rp)
                    Sqlstatmnt = Sqlstatmnt + CStr(Rp(CountArrayCount))
                    If Not CountArrayCount = UBound(Rp) Then
                        Sqlstatmnt = Sqlstatmnt + ","
                    End If
                Next

                Sqlstatmnt = Sqlstatmnt + ") And Events_Recurrence.Event_Recurrence_id=Events.Event_Recurrence_id"
                MyCommand = New SqlCommand(Sqlstatmnt, clsEvents.Connection)
                rEvents = MyCommand.ExecuteReader()

                While rEvents.Read() = True
                    rowCalDetail = tblCalDetail.NewRow()
                    rowCalDetail.Item(0) = rEvents("Description")
                    rowCalDetail.Item(1) = Format(rEvents("StartTime"), "T")
                    rowCalDetail.Item(2) = Format(rEvents("EndTime"), "T")
                    rowCalDetail.Item(3) = rEvents("Busy")
                    rowCalDetail.Item(4) = rEvents("isRepeated")
                    rowCalDetail.Item(5) = rEvents("Event_id")
                    rowCalDetail.Item(6) = rEvents("StartDate")
                    rowCalDetail.Item(7) = rEvents("EndDate")
                    tblCalDetail.Rows.Add(rowCalDetail)
                End While

            End If

            DS = New DataSet
            DS.Tables.Add(tblCalDetail)
            Dim sortedView As DataView = tblCalDetail.DefaultView

            ' The sort order comes from sortfield and the Shared toggle; an empty sortfield leaves
            ' the view unsorted.
            If Not sortfield = "" Then
                If toggle = True Then
                    sortedView.Sort = (sortfield & " ASC")
                Else
                    sortedView.Sort = (sortfield & " DESC")
                End If
            End If
        Catch ex As Exception
        Finally
            ' The references are cleared and the reader closed whether or not an exception
            ' occurred.
            tblCalDetail = Nothing
            DS = Nothing
            rowCalDetail = Nothing
            MyCommand = Nothing
            If rEvents IsNot Nothing Then rEvents.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Finds repeating events that occur on ldt_Date. The candidates are repeating events whose
    ''' start and end span the date. Each is tested against its pattern (Daily, Weekly, monthly, or
    ''' RepeatType 4), and every match's CalendarDetailID is appended to pl_calID. Returns True when
    ''' at least one matched; with no match pl_calID is left as it was passed in.
    ''' </summary>
    Public Function ff_getRecurringCalDetails(ByVal ldt_Date As Date, ByVal ls_CalendarID As String, ByRef pl_calID() As Integer, Optional ByVal pBusyOption As Short = 0) As Boolean
#Region "Comments"
        ' pBusyOption = 0 Only Business between Start and End Date should be included
        ' pBusyOption = 1 All CalendarDetails Irrespective of Business Flag
#End Region

#Region "Declaration"
        Dim lblnValid As Boolean = False
        Dim lblnReturnValue As Boolean = False

        Dim liFrequency, liDays_passed, liDay_of_week As Short
        Dim lstrDay_of_Weekly As String

        Dim llngCounter As Integer

        Dim ldt_calDetails As DataTable  'Table that holds repeatable values

        Dim liFoundCount As Short = 0 'Holds the number of matching events

        Dim Sqlstatmnt As String

        'For Monthly patters below variables are declared
        Dim pattern1 As Short
        Dim pattern2 As Short
        Dim pattern3 As Short

#End Region

        ' Dates are compared as OLE Automation serials, so the stored start and end are compared
        ' numerically with the date including its time of day.
        Sqlstatmnt = "Select Event.*,Event_Recurrence.* From Event,Event_Recurrence Where Event.Start_datetime <= " & CStr(CDbl(ldt_Date.ToOADate)) & " And Event.end_datetime >= " & CStr(CDbl(ldt_Date.ToOADate))
        Sqlstatmnt = Sqlstatmnt & " And Event.flag_repeating_event <> 0 And Event.Recurrence_id=Event_Recurrence.Recurrence_id "

        ldt_calDetails = gf_GetDataTable2(clsEvents.Connection, Sqlstatmnt)

        For llngCounter = 0 To ldt_calDetails.Rows.Count - 1

            ' Each candidate starts invalid, so a row whose pattern matches no branch is skipped.
            lblnValid = False

            'when the pattern is daily
            If ldt_calDetails.Rows(llngCounter)("pattern") = "Daily" Then

                ' Daily patternType 1 repeats every frequency days counted from start_datetime:
                ' with frequency 3, 6 days after the start matches (6 Mod 3 = 0) and 7 days does
                ' not. A frequency of 0 reaches the Mod and throws DivideByZeroException. Any
                ' other patternType means every weekday: Weekday returns 1 for Sunday and 7 for
                ' Saturday, and those two are rejected.
                If ldt_calDetails.Rows(llngCounter)("patternType") = 1 Then

                    liFrequency = Val(ldt_calDetails.Rows(llngCounter)("frequency"))

                    If liFrequency = 1 Then
                        lblnValid = True
                    Else
                        liDays_passed = DateDiff(DateInterval.Day, CDate(ldt_calDetails.Rows(llngCounter)("start_datetime")), ldt_Date)
                        If (liDays_passed Mod liFrequency) = 0 Then

                            lblnValid = True
                        Else
                            lblnValid = False
                        End If
                        'end of if liDays_passed
                    End If
                    'end of if liFrequency
                Else
                    ' setting weekday number convert into day of week
                    liDay_of_week = Weekday(ldt_Date)
                    'check whether day of week is saturday or sunday
                    If liDay_of_week <> vbSunday And liDay_of_week <> vbSaturday Then
                        lblnValid = True
                    Else
                        lblnValid = False
                    End If
                    'end of if DayOfWeek
                End If
                'end of if pattern type
            ElseIf (ldt_calDetails.Rows(llngCounter)("pattern") = "Weekly") Then
                ' Weekly repeats every frequency weeks. The cycle is frequency*7 days from
                ' start_datetime, and only its first 7 days are active. With frequency 2, day 16
                ' gives 16 Mod 14 = 2 and is active, while day 9 gives 9 and is not.
                liFrequency = Val(ldt_calDetails.Rows(llngCounter)("frequency"))
                liFrequency = liFrequency * 7

                liDays_passed = DateDiff(DateInterval.Day, CDate(ldt_calDetails.Rows(llngCounter)("start_datetime")), ldt_Date)
                If (liDays_passed Mod liFrequency) < 7 Then

                    liDay_of_week = Weekday(ldt_Date)

                    lstrDay_of_Weekly = ldt_calDetails.Rows(llngCounter)("days_of_week")
                    ' Within an active week, days_of_week is read by position using Weekday (1 =
                    ' Sunday). Any character at that position enables the day; only a position
                    ' beyond the string's length disables it, so a 5-character string enables
                    ' Sunday through Thursday.
                    If Not Mid(lstrDay_of_Weekly, liDay_of_week, 1) = "" Then
                        lblnValid = True
                    Else
                        lblnValid = False
                    End If
                Else
                    lblnValid = False
                End If

            ElseIf (ldt_calDetails.Rows(llngCounter)("pattern") = "monthly") Then

                ' Monthly patterntype 1: frequency holds the day of month and Value2 the month
                ' interval, counted by DateDiff from StartDate. With frequency 15 and Value2 3, it
                ' matches the 15th in months 0, 3, 6 and so on after StartDate's month.
                If (ldt_calDetails.Rows(llngCounter)("patterntype") = 1) Then   'Pattern1

                    liFrequency = ldt_calDetails.Rows(llngCounter)("frequency")
                    liDay_of_week = Day(ldt_Date)
                    If (liFrequency = liDay_of_week) Then

                        pattern3 = ldt_calDetails.Rows(llngCounter)("Value2")

                        liDays_passed = DateDiff(DateInterval.Month, CDate(ldt_calDetails.Rows(llngCounter)("StartDate")), ldt_Date)
                        If liDays_passed Mod pattern3 = 0 Then
                            lblnValid = True
                        Else
                            lblnValid = False
                        End If
                    Else
                        lblnValid = False
                    End If

                Else    'Pattern2

                    ' Otherwise Value1 and Value2 are added into one code for
                    ' ValidateMonthlyValue, and Value3 is the month interval from StartDate. For
                    ' example, Value1 20 with Value2 3 gives 23, checked only in months whose
                    ' distance from StartDate is a multiple of Value3.
                    pattern1 = Val(ldt_calDetails.Rows(llngCounter)("Value1"))
                    pattern2 = Val(ldt_calDetails.Rows(llngCounter)("Value2"))
                    pattern3 = Val(ldt_calDetails.Rows(llngCounter)("Value3"))

                    liDays_passed = DateDiff(DateInterval.Month, CDate(ldt_calDetails.Rows(llngCounter)("StartDate")), ldt_Date)

                    'pattern 3 = every 1st of the month(Month)
                    'pattern 2 = every 1st of the month(Day)
                    'pattern 1 = first(value)

                    If liDays_passed Mod pattern3 = 0 Then

                        pattern1 = pattern1 + pattern2
                        lblnValid = ValidateMonthlyValue(ldt_Date, pattern1)

                    Else

                        lblnValid = False
                    End If

                End If

            ElseIf (ldt_calDetails.Rows(llngCounter)("RepeatType") = 4) Then

                ' Reached only when the pattern is none of the above. With OptionSelected 1 it
                ' matches when the day equals Value2 and the month equals Value1. Otherwise the
                ' month must equal Value3, and Value1+Value2 is then checked by
                ' ValidateMonthlyValue as in the monthly branch.
                If ldt_calDetails.Rows(llngCounter)("OptionSelected") = 1 Then
                    pattern2 = ldt_calDetails.Rows(llngCounter)("Value2")  'Day
                    liDay_of_week = Day(ldt_Date)

                    If pattern2 = liDay_of_week Then
                        pattern1 = Month(ldt_Date)
                        pattern3 = Val(ldt_calDetails.Rows(llngCounter)("Value1"))  'Month
                        If pattern1 = pattern3 Then
                            lblnValid = True
                        Else
                            lblnValid = False
                        End If
                    Else
                        lblnValid = False
                    End If
                Else
                    pattern3 = Month(ldt_Date)

                    If pattern3 = Val(ldt_calDetails.Rows(llngCounter)("Value3")) Then

                        pattern1 = Val(ldt_calDetails.Rows(llngCounter)("Value1"))
                        pattern2 = Val(ldt_calDetails.Rows(llngCounter)("Value2"))

                        pattern1 = pattern1 + pattern2

                        lblnValid = ValidateMonthlyValue(ldt_Date, pattern1)
                    Else

                        lblnValid = False
                    End If
                End If

            End If

            If lblnValid = True Then
                liFoundCount = liFoundCount + 1

                ' The output array grows by one per match with ReDim Preserve, so after three
                ' matches it has indices 0 to 2 in candidate order.
                ReDim Preserve pl_calID(liFoundCount - 1)

                ' The id column name depends on the gs_DataProvider session value: SQL uses
                ' CalendarDetailID, any other provider the table-qualified name.
                If HttpContext.Current.Session("gs_DataProvider") = "SQL" Then
                    pl_calID(liFoundCount - 1) = CType(ldt_calDetails.Rows(llngCounter)("CalendarDetailID"), Integer)
                Else
                    pl_calID(liFoundCount - 1) = CType(ldt_calDetails.Rows(llngCounter)("CalendarDetails.CalendarDetailID"), Integer)
                End If
                lblnReturnValue = True
            End If

        Next llngCounter

        Return lblnReturnValue


    End Function

    ''' <summary>
    ''' Tests pDate against a two-digit code. Its tens digit is an occurrence rank within the month
    ''' (1-5) and its units digit is Weekday+3, so Sunday is 4 and Friday is 9. Example: Wednesday
    ''' the 6th, in a month starting on a Friday, gives rank 1 and units 7, so it matches 17. Codes
    ''' that do not match exactly fall through to the rules at the end for units 1, 2 and 3, and the
    ''' result is False when no branch assigns one.
    ''' </summary>
    Public Function ValidateMonthlyValue(ByVal pDate As Date, ByVal pValue As Short) As Boolean
#Region "Declaration"
        Dim WeekDifference As Short
        Dim FirstDate As Date

        Dim Day_Of_Week, Day_of_Month As Short
        Dim Current_Value, Highest_Value As Short
        Dim Started_Month As Short


        'Monthly Pattern Selection
        'Monthly Events Pattern 1

#End Region

        ' First day of the month; for the 17th, this subtracts 16 days.
        FirstDate = DateAdd(DateInterval.Day, 1 - Day(pDate), pDate)
        'Finding the First Date of that Month
        'This is done to get the correct WeekDifference

        WeekDifference = DateDiff(DateInterval.WeekOfYear, FirstDate, pDate)


        ' DateDiff by WeekOfYear counts the Sunday-started week boundaries crossed since the first
        ' of the month. When the month began later in the week than pDate's weekday, pDate's first
        ' occurrence falls after a boundary, so the rank is one lower: one boundary gives 10
        ' instead of 20, and so on. 0 and 5 boundaries map directly to 10 and 50.
        Select Case WeekDifference

            Case 5

                Highest_Value = 50

            Case 4

                If Weekday(FirstDate) > Weekday(pDate) Then
                    Highest_Value = 40
                Else
                    Highest_Value = 50
                End If

            Case 3

                If Weekday(FirstDate) > Weekday(pDate) Then
                    Highest_Value = 30
                Else
                    Highest_Value = 40
                End If

            Case 2

                If Weekday(FirstDate) > Weekday(pDate) Then
                    Highest_Value = 20
                Else
                    Highest_Value = 30
                End If

            Case 1
                If Weekday(FirstDate) > Weekday(pDate) Then
                    Highest_Value = 10
                Else
                    Highest_Value = 20
                End If

            Case 0

                Highest_Value = 10

        End Select

        ' Ranks 4 and 5 are also flagged as the month's last such weekday when the date one week
        ' later falls in another month.
        If Highest_Value = 40 Or Highest_Value = 50 Then
            If Month(pDate) <> Month(DateAdd(DateInterval.Day, 7, pDate)) Then
                Started_Month = -1
            End If
        End If

        'Find the Current Value by adding the Week Difference, Day of Week

        Day_Of_Week = Weekday(pDate) + 3

        ' The units are Weekday+3, from Sunday 4 up to Friday 9. Saturday gives 10 and carries
        ' into the tens, so a first Saturday yields 20.
        Current_Value = Highest_Value + Day_Of_Week

        If Current_Value = pValue Then

            ValidateMonthlyValue = True

        ElseIf Math.Abs(Current_Value - pValue) = 10 And pValue > 40 And Started_Month = -1 Then

            ' A last-occurrence date also matches a code one rank away above 40. A Monday that is
            ' both the fourth and the last gives 45, and a code of 55 is accepted because the
            ' difference is 10.
            ValidateMonthlyValue = True

        Else


            ' The remaining codes can match only within the same rank; their units digit then
            ' selects a rule instead of a weekday.
            If Current_Value \ 10 <> pValue \ 10 Then

                ValidateMonthlyValue = False
            Else

                Select Case pValue

                    ' Units 1 with ranks 1-4 require Day(pDate) to equal the tens digit of pValue,
                    ' so 21 requires the 2nd, on top of the equal tens checked above.
                    Case 11, 21, 31, 41
                        Day_of_Month = Day(pDate)

                        If Day_of_Month = pValue \ 10 Then
                            ValidateMonthlyValue = True
                        Else
                            ValidateMonthlyValue = False
                        End If
                    ' 51 accepts the last day of the month, detected because the next day falls in
                    ' another month.
                    Case 51
                        Day_of_Month = Month(pDate)

                        If Day_of_Month <> Month(DateAdd(DateInterval.Day, 1, pDate)) Then
                            ValidateMonthlyValue = True
                        Else
                            ValidateMonthlyValue = False
                        End If

                    ' Units 2 accept a computed units digit of 5-9, that is Monday to Friday.
                    Case 12, 22, 32, 42, 52
                        Day_of_Month = Current_Value Mod 10

                        If Day_of_Month > 4 And Day_of_Month < 10 Then
                            ValidateMonthlyValue = True
                        Else
                            ValidateMonthlyValue = False
                        End If
                    ' Units 3 accept a computed units digit of 4 or 0, that is Sunday, or
                    ' Saturday, whose 10 leaves 0.
                    Case 13, 23, 33, 43, 53

                        Day_of_Month = Current_Value Mod 10
                        If Day_of_Month = 4 Or Day_of_Month = 0 Then
                            ValidateMonthlyValue = True
                        Else
                            ValidateMonthlyValue = False
                        End If
                End Select
            End If

        End If
    End Function


    ''' <summary>
    ''' Deletes one attendee row; the id in cell 0 is wrapped in braces for the GUID comparison. The
    ''' server repeats the permission check that gridEventAttendee_ItemDataBound applies in the
    ''' browser, then rebinds all three grids.
    ''' </summary>
    Private Sub gridEventAttendee_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridEventAttendee.DeleteCommand
        If Session("CalenderSec")(3) = "0" Then
            Exit Sub
        End If
        Dim strSql As String = "delete from event_attendee where event_attendee_id='{" + CType(e.Item.Cells(CONST_ATTENDEE_GRID_COLUMN_INDEX).Text, String) + "}'"
        gf_ExecuteQuery(CType(Session("cnGlobal"), SqlConnection), strSql)
        Assign_DatasourcesToAssignGrids()
    End Sub

    Private Sub gridEventAttendee_UpdateCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridEventAttendee.UpdateCommand
        ' Only the description text is updated, with single quotes doubled; the grids are not
        ' rebound.
        Dim strSql As String = "update event_attendee set description='" + CType(e.Item.FindControl("txtdescription"), TextBox).Text.Replace("'", "''") + "' where event_attendee_id='{" + CType(e.Item.Cells(CONST_ATTENDEE_GRID_COLUMN_INDEX).Text, String) + "}'"
        gf_ExecuteQuery(CType(Session("cnGlobal"), SqlConnection), strSql)
    End Sub

    ''' <summary>
    ''' Synchronises team attendees with the checkboxes. Each checked row is inserted as a Team
    ''' attendee, and each unchecked row is deleted by the user id in cell 0. One attendee object is
    ''' reused, with its fields overwritten before each insert. A saved event id is required, since
    ''' converting an empty sEventID to Integer throws; Page_PreRender disables this link while Mode
    ''' is New.
    ''' </summary>
    Protected Sub LnkAssignTeam_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LnkAssignTeam.Click
        Dim i As Integer
        Dim objEvent_Attendees As New clsEvent_Attendees

        For i = 0 To CType(gridteam_projects.Items.Count - 1, Integer)
            If CType(gridteam_projects.Items(i).FindControl("chkAssignTeam"), CheckBox).Checked Then
                With objEvent_Attendees
                    .Event_id_Attendee = CType(ViewState("sEventID").ToString(), Integer)
                    .user_id_Attendee = gridteam_projects.Items(i).Cells(CONST_ATTENDEE_GRID_COLUMN_INDEX).Text
                    .clc_user_name_Attendee = CType(gridteam_projects.Items(i).FindControl("txtuser_logon"), TextBox).Text
                End With
                objEvent_Attendees.Insert_AssignProjectContactstoAsAttendee("Team")
            Else
                fp_DeleteAttendee(gridteam_projects.Items(i).Cells(CONST_ATTENDEE_GRID_COLUMN_INDEX).Text)
            End If
        Next
        Assign_DatasourcesToAssignGrids()

    End Sub

    ''' <summary>
    ''' Same synchronisation for project contacts. Checked rows are inserted with an empty
    ''' description and the name from cell 4; unchecked rows are deleted by their contact id.
    ''' </summary>
    Protected Sub LnkAssignProjectContact_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LnkAssignProjectContact.Click
        Dim i As Integer
        Dim objEvent_Attendees As New clsEvent_Attendees

        For i = 0 To CType(gridProjectContacts.Items.Count - 1, Integer)
            If CType(gridProjectContacts.Items(i).FindControl("chkProjContact"), CheckBox).Checked Then
                With objEvent_Attendees
                    .Event_id_Attendee = CType(ViewState("sEventID").ToString(), Integer)
                    .description_Attendee = ""
                    .contact_id_Attendee = gridProjectContacts.Items(i).Cells(CONST_ATTENDEE_GRID_COLUMN_INDEX).Text
                    .clc_user_name_Attendee = CType(gridProjectContacts.Items(i).Cells(4).Text, String)
                End With
                objEvent_Attendees.Insert_AssignProjectContactstoAsAttendee("")

            Else
                fp_DeleteAttendee(gridProjectContacts.Items(i).Cells(CONST_ATTENDEE_GRID_COLUMN_INDEX).Text)
            End If
        Next
        Assign_DatasourcesToAssignGrids()
    End Sub

    ''' <summary>
    ''' Removes this event's attendee rows whose contact_id or user_id equals the given id. That
    ''' lets one helper serve both the team grid, which passes user ids, and the contact grid, which
    ''' passes contact ids.
    ''' </summary>
    Public Sub fp_DeleteAttendee(ByVal pEAID As String)
        gf_ExecuteQuery(CType(Session("cnGlobal"), SqlConnection), "DELETE FROM event_attendee WHERE event_id = " & ViewState("sEventID").ToString & " AND (contact_id = '{" & pEAID & "}' OR user_id = '{" & pEAID & "}');")
    End Sub

    ''' <summary>
    ''' The call to this function is kept inside PreRender, so every time PostBack happens, event grid should get the appropriate datasource.
    ''' This is loaded in PreRender, because the Project grid datasource is assigned through PreRender, so that stage is prior to PreRender
    ''' When called from SaveButton/Add attendees - this procedure is called after the grid values are filled and committed.
    ''' The assignment here makes sure that the Project_Grid is called by postback - only when it changes.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <param name="pFinalCall"></param>
    ''' <remarks></remarks>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs, Optional ByVal pFinalCall As Boolean = True) Handles MyBase.PreRender
        ' blEnable ends True only for a saved event, and then enables the team, contact and slip
        ' links and the three grids below. For a new event, defaults are filled only when
        ' Request.Form has no postEventSourceID entry.
        Dim blEnable As Boolean = False
        If ViewState("Mode") = "New" Then
            If Request.Form(postEventSourceID) Is Nothing Then
                ' The date defaults to the date part of the session's client date.
                txtDate.Text = Session("ClientDate").Date
            End If
            ' New all-day events always show 12:00 AM to 12:00 AM and 24 hours.
            If ChkAllDay.Checked = True Then
                txtStartTime.Text = "12:00 AM"
                txtEndTime.Text = "12:00 AM"
                txtHrs.Text = "24"
            Else
                If Request.Form(postEventSourceID) Is Nothing Then
                    txtHrs.Text = "0.5"
                    If Not Session("ClientDate") Is Nothing Then
                        ' Other new events start at the top of the current hour and last 30
                        ' minutes, shown with 0.5 hours. A client time of 14:47 gives a start of
                        ' 14:00 and an end of 14:30, written in the culture's short time pattern.
                        ' Without ClientDate the server clock is used instead.
                        Dim StartTime As DateTime = New DateTime(Session("ClientDate").Year, Session("ClientDate").Month, Session("ClientDate").Day, _
                                                                 CInt(String.Format("{0:HH}", Session("ClientDate"))), _
                                                                 0, 0)
                        txtStartTime.Text = String.Format("{0:t}", StartTime)
                        txtEndTime.Text = String.Format("{0:t}", StartTime.AddMinutes(30))
                    Else
                        Dim StartTime As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, 0, 0)
                        txtStartTime.Text = String.Format("{0:t}", StartTime)
                        txtEndTime.Text = String.Format("{0:t}", StartTime.AddMinutes(30))
                    End If

                End If
            End If


            ' New events cannot take attendees or documents yet, so the assign links lose both
            ' their enabled state and their click script.
            blEnable = False
            LnkAssignOthersC.Enabled = False
            LnkAssignOthersC.Attributes.Remove("OnClick")
            lnkAssignDoc.Enabled = False
            lnkAssignDoc.Attributes.Remove("OnClick")

        Else
            blEnable = True
            LnkAssignOthersC.Enabled = True
            ' Click scripts are attached only when none is present, so a script set earlier in the
            ' request is kept. When position 0 of CalenderSec is not "0", the link opens the
            ' contact search for this event.
            If (LnkAssignOthersC.Attributes.Count = 0 OrElse LnkAssignOthersC.Attributes.Item("OnClick") Is Nothing) Then
                If Session("CalenderSec")(0) <> "0" Then
                    'if there are any security restriction then gp_Add_EventDetails_Others
                    LnkAssignOthersC.Attributes.Add("OnClick", "fpRedirect('../Search/ContactSearch.aspx?Page=Calendar&pEventID=" & ff_SqlNumber(Request.Params("pEventID")) & "&requestFrom=../cal/CalendarDetailView.aspx&headerPage=SelectedTab=EventDetails&pEventID=" & ff_SqlNumber(Request.Params("pEventID")) & "~Page=Calendar'); return false;")

                Else
                    LnkAssignOthersC.Attributes.Add("OnClick", "javascript: ShowSecurityMessage('" & "Assign Users to New Event', 'Calendar" & "');return false;")

                End If
            End If
            lnkAssignDoc.Enabled = True
            If (lnkAssignDoc.Attributes.Count = 0 OrElse lnkAssignDoc.Attributes.Item("OnClick") Is Nothing) Then
                ' Document assignment is wired for every product flavour except BASIC, compared in
                ' upper case; in BASIC the enabled link gets no click script.
                If Not TimeLockRegLic.gs_ProdFlavorFullName.ToUpper = "BASIC" Then
                    lnkAssignDoc.Attributes.Add("onclick", "fpRedirect('../Search/DocumentsSearch.aspx?Page=Calendar&LogPage=Events&AssignDocument=y&LogID=" & ff_SqlNumber(Request.Params("pEventID")) & "&PName=EventDetails.aspx&requestFrom=../cal/CalendarDetailView.aspx&headerPage=SelectedTab=EventDetails&pEventID=" & ff_SqlNumber(Request.Params("pEventID")) & "~Page=Calendar'); return false;")
                End If
            End If
        End If
        ' Only the real PreRender pass (pFinalCall True) reapplies the date format; the project
        ' dropdown handlers call this method with False.
        If pFinalCall = True Then
            AOCulture.gf_ApplyFormat(AOCulture.Format.Date, txtDate)
        End If
        LnkAssignTeam.Enabled = blEnable
        LnkAssignProjectContact.Enabled = blEnable
        LnkCreateSlip.Enabled = blEnable
        gridEventAttendee.Enabled = blEnable
        gridProjectContacts.Enabled = blEnable
        gridteam_projects.Enabled = blEnable
        ' Turns Nothing into an empty string so the ToString calls below cannot fail on a new
        ' event.
        ViewState("sEventID") = ViewState("sEventID") & ""
        ' The repeat popup receives the date, times, event id, recurrence id, the link's enabled
        ' state and the hours; the date text is passed twice, as the first and last arguments.
        LnkRepeatEvent.Attributes.Add("onclick", "javascript:OpenRepeatEventPopUpWindow('" & txtDate.Text & "','" & txtStartTime.Text & "','" & txtEndTime.Text & "','" & ViewState("sEventID").ToString() & "','" & hdnRepeating.Value.ToString & "','" & LnkRepeatEvent.Enabled & "','" & txtHrs.Text & "','" & txtDate.Text & "'); return false")
        ' A project_id in the query string is reapplied on every render, overriding any project
        ' chosen in the lists.
        If String.Concat(Request.QueryString("project_id"), "") <> "" Then

            DDProjectID.SelectedValue = Request.QueryString("project_id")
            ddProjectName.SelectedValue = Request.QueryString("project_id")

        End If
        ' The edit lock applies only to an existing event with a known creator. It locks when
        ' position 6 of CalenderSec is "0" for another user's event, or position 5 is "0" for
        ' one's own.
        If fsEventCreatedUserID & "" <> "" Then
            If Not Request.Params("pEventID") Is Nothing AndAlso Request.Params("pEventID").ToString.Trim <> "" Then

                ' Everything editable is then disabled or made read-only and its click scripts
                ' removed, so a locked user can view the event but not change it.
                If (Session("CalenderSec")(6) = "0" And Not CType(String.Concat(Session("gs_user_id").ToString(), ""), String) = fsEventCreatedUserID) Or (Session("CalenderSec")(5) = "0" And CType(String.Concat(Session("gs_user_id").ToString(), ""), String) = fsEventCreatedUserID) Then
                    lnkSave.Enabled = False

                    'Dropdown list
                    DDProjectID.Enabled = False
                    ddProjectName.Enabled = False
                    'Event Id, Event Type txtEventID *** DDType *** chkstatus
                    txtEventID.ReadOnly = True
                    txtDescription.ReadOnly = True
                    DDType.Enabled = False

                    'Date  Repeat
                    txtDate.ReadOnly = True
                    LnkRepeatEvent.Enabled = False
                    LnkRepeatEvent.Attributes.Remove("OnClick")
                    'Start Time, End Time, All Day
                    txtStartTime.ReadOnly = True
                    txtEndTime.ReadOnly = True
                    ChkAllDay.Enabled = False

                    gridEventAttendee.Enabled = False
                    gridteam_projects.Enabled = False
                    gridProjectContacts.Enabled = False

                    lnkAssignDoc.Enabled = False
                    lnkAssignDoc.Attributes.Remove("OnClick")

                    LnkAssignOthersC.Enabled = False
                    LnkAssignOthersC.Attributes.Remove("OnClick")

                    LnkAssignTeam.Enabled = False
                    LnkAssignTeam.Attributes.Remove("OnClick")

                    LnkCreateSlip.Enabled = False
                    LnkCreateSlip.Attributes.Remove("OnClick")

                    LnkAssignProjectContact.Enabled = False
                    LnkAssignProjectContact.Attributes.Remove("OnClick")

                    btnDeleteAttendeeContact.Enabled = False
                    btnDeleteAttendeeTeam.Enabled = False
                    grid_Documents.Columns(CONSTDOC_GRID_DOCTYPE_COLUMN_INDEX).Visible = False

                    ' DataSource is set only when the grids were bound in this request; the casts
                    ' assume a DataTable, as Assign_DatasourcesToAssignGrids supplies. Columns 3
                    ' and 4 of the attendee grid are also hidden.
                    If Not gridEventAttendee.DataSource Is Nothing AndAlso CType(gridEventAttendee.DataSource, DataTable).Rows.Count > 0 Then
                        gridEventAttendee.Items(0).Enabled = False
                        gridEventAttendee.Columns(3).Visible = False
                        gridEventAttendee.Columns(4).Visible = False
                    End If
                    If Not gridProjectContacts.DataSource Is Nothing AndAlso CType(gridProjectContacts.DataSource, DataTable).Rows.Count > 0 Then
                        gridProjectContacts.Items(0).Enabled = False
                    End If
                    If Not gridteam_projects.DataSource Is Nothing AndAlso CType(gridteam_projects.DataSource, DataTable).Rows.Count > 0 Then
                        gridteam_projects.Items(0).Enabled = False
                    End If

                End If
            End If
        End If


        ' The label shows the type text followed by a colon, or nothing when no type is selected.
        lblAppointment.Text = If(DDType.SelectedItem IsNot Nothing, DDType.SelectedItem.Text.Trim() + ":", "")
    End Sub

    ''' <summary>
    ''' Keeps the name list in step and rebinds the grids for the new project. It then re-runs the
    ''' PreRender logic without date formatting and redraws the status label, since startup scripts
    ''' do not survive the postback. hdnBufferState becomes -1 here, whereas lnkSave_Click sets it
    ''' to 0.
    ''' </summary>
    Protected Sub DDProjectID_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDProjectID.SelectedIndexChanged
        ddProjectName.SelectedValue = DDProjectID.SelectedValue
        Assign_DatasourcesToAssignGrids()
        Page_PreRender(Nothing, Nothing, False)
        Dim status As String
        ' status stays Nothing for a checked box on types other than To Do and Milestone, and
        ' restoreStatus renders that as empty text.
        If chkstatus.Checked = True Then
            If DDType.SelectedItem.Text = "To Do" Then
                status = "Done"
            End If
            If DDType.SelectedItem.Text = "Milestone" Then
                status = "Achieved"
            End If
        Else
            status = "Pending"
        End If
        If Not DDType.SelectedItem.Text = "Appointment" Then
            restoreStatus(status)
        Else
            status = ""
            chkstatus.Visible = False
        End If
        hdnBufferState.Value = -1
    End Sub

    ''' <summary>
    ''' Makes the status checkbox visible and registers a startup script that writes status into the
    ''' lnkStatus element and shows it. The key "status" is fixed and scripts with the same type and
    ''' key count as duplicates, so only the first call in a request takes effect.
    ''' </summary>
    Public Sub restoreStatus(ByVal status As String)
        chkstatus.Visible = True
        Dim textOnId As String
        textOnId = "document.getElementById('lnkStatus').innerHTML='" & status & "'; document.getElementById('lnkStatus').style.display='block';"

        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "status", textOnId, True)
    End Sub

    ''' <summary>
    ''' Acts on data rows only. When position 3 of CalenderSec is "0", the delete button shows a
    ''' security message; otherwise it asks for confirmation and sets skipWarning. Double-click
    ''' opens the contact in cell 6, and the conflict image is shown only when hndconflict holds
    ''' "1".
    ''' </summary>
    Protected Sub gridEventAttendee_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridEventAttendee.ItemDataBound
        If (e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.EditItem Or _
            e.Item.ItemType = ListItemType.SelectedItem Or e.Item.ItemType = ListItemType.AlternatingItem) Then
            If Session("CalenderSec")(3) = "0" Then
                CType(e.Item.FindControl("lnkDelete"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete Contacts','Calendar');return false;")
            Else
                CType(e.Item.FindControl("lnkDelete"), ImageButton).Attributes.Add("onclick", "javascript: skipWarning = true; return confirm('Are you sure you want to Delete the attendee?');")
            End If
            e.Item.Attributes.Add("ondblclick", "javascript:window.parent.location = '../Contact/ContactEdit.aspx?Page=Contact&ContactId=" & e.Item.Cells(6).Text & "'")
            If CType(e.Item.FindControl("hndconflict"), HiddenField).Value = "1" Then
                CType(e.Item.FindControl("imgconflictdate"), Image).Visible = True
            Else
                CType(e.Item.FindControl("imgconflictdate"), Image).Visible = False
            End If

        End If

    End Sub

    ''' <summary>
    ''' Mirror of DDProjectID_SelectedIndexChanged for the name list: it selects the same project id
    ''' in the number list, then performs the same refresh and status redraw.
    ''' </summary>
    Protected Sub ddProjectName_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddProjectName.SelectedIndexChanged
        DDProjectID.SelectedValue = ddProjectName.SelectedValue
        Assign_DatasourcesToAssignGrids()
        Page_PreRender(Nothing, Nothing, False)
        Dim status As String
        If chkstatus.Checked = True Then
            If DDType.SelectedItem.Text = "To Do" Then
                status = "Done"
            End If
            If DDType.SelectedItem.Text = "Milestone" Then
                status = "Achieved"
            End If
        Else
            status = "Pending"
        End If
        If Not DDType.SelectedItem.Text = "Appointment" Then
            restoreStatus(status)
        Else
            status = ""
            chkstatus.Visible = False
        End If
        hdnBufferState.Value = -1
    End Sub
    ''' <summary>
    ''' Redraws the status label for the newly selected type. Ordinary types show Done, Achieved or
    ''' Pending from the checkbox. Submittal and RFI show Pending only when the status that
    ''' fp_FillDetails saved in ViewState is blank or Pending, and otherwise register no label.
    ''' Appointment and blank types hide the checkbox.
    ''' </summary>
    Protected Sub DDType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDType.SelectedIndexChanged
        Dim status As String
        If chkstatus.Checked = True Then
            If DDType.SelectedItem.Text = "To Do" Then
                status = "Done"
            End If
            If DDType.SelectedItem.Text = "Milestone" Then
                status = "Achieved"
            End If
        Else
            status = "Pending"
        End If
        If Not DDType.SelectedItem.Text = "Appointment" And DDType.SelectedItem.Text <> "" And DDType.SelectedItem.Text <> "Submittal" And DDType.SelectedItem.Text <> "RFI" Then
            restoreStatus(status)

        ElseIf DDType.SelectedItem.Text = "Submittal" Or DDType.SelectedItem.Text = "RFI" Then
            If ViewState("SUBRFIclc_eventstatus") & "" = "" Or ViewState("SUBRFIclc_eventstatus") = "Pending" Then
                status = "Pending"
                restoreStatus(status)
            Else
                status = ""
            End If
            ' Hidden after restoreStatus, which would otherwise leave it visible.
            chkstatus.Visible = False
        Else
            status = ""
            chkstatus.Visible = False
        End If
        hdnBufferState.Value = -1
    End Sub

    ''' <summary>
    ''' Removes every attendee of this event that has no contact_id, which are the team rows;
    ''' returns without a saved event id.
    ''' </summary>
    Private Sub btnDeleteTeam_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnDeleteAttendeeTeam.Click
        If Me.ViewState("sEventID").ToString() = "" Then
            Exit Sub
        End If
        Dim strSql As String = "DELETE FROM event_attendee WHERE contact_id IS NULL AND event_id = " & CType(ViewState("sEventID").ToString(), Integer) & ";"
        gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strSql)
        Assign_DatasourcesToAssignGrids()
    End Sub

    ''' <summary>
    ''' Counterpart that removes every attendee of this event that has a contact_id.
    ''' </summary>
    Private Sub btnDeleteContact_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnDeleteAttendeeContact.Click
        If Me.ViewState("sEventID").ToString() = "" Then
            Exit Sub
        End If
        Dim strSql As String = "DELETE FROM event_attendee WHERE contact_id IS NOT NULL AND event_id = " & CType(ViewState("sEventID").ToString(), Integer) & ";"
        gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strSql)
        Assign_DatasourcesToAssignGrids()
    End Sub

    ''' <summary>
    ''' Cell 0 holds event_document_id. Only the event-document link is deleted, then the grid is
    ''' reloaded; Guid.Parse throws if the cell does not hold a GUID.
    ''' </summary>
    Protected Sub grid_Documents_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles grid_Documents.DeleteCommand
        Dim objevent_document As New event_document()
        objevent_document.Delete_event_document(Guid.Parse(e.Item.Cells(0).Text))
        fp_fillAssignedDocuments()
    End Sub


    Private Sub grid_Documents_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles grid_Documents.ItemCommand
        If (e.CommandName = "cmdOpenDoc") Then

        End If
    End Sub

    ''' <summary>
    ''' Wires every row that is neither header nor footer. Delete shows a security message when
    ''' position 4 of CalenderSec is "0" and asks for confirmation otherwise. The edit control opens
    ''' EmailInfo.aspx when the type in cell 7 is EMAIL in any case, and the document info page
    ''' otherwise, with cell 2's UNC path using forward slashes. Casting to Image also works for an
    ''' ImageButton, since ImageButton derives from Image.
    ''' </summary>
    Private Sub grid_Documents_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles grid_Documents.ItemDataBound

        If Not e.Item.ItemType = ListItemType.Header And Not e.Item.ItemType = ListItemType.Footer Then

            'Adding Onclick for removal of grid row
            If Session("CalenderSec")(4) = "0" Then
                CType(e.Item.FindControl("cmd_deleteDoc"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete Assigned Documents','Calendar'); return false; ")
            Else
                CType(e.Item.FindControl("cmd_deleteDoc"), ImageButton).Attributes.Add("onclick", "javascript: return confirm('Are you sure you want to delete this Document?');")
            End If

            Dim strDocumentID As String = e.Item.Cells(1).Text
            Dim docPath As String = e.Item.Cells(2).Text

            If String.Concat(e.Item.Cells(7).Text, "").ToUpper = "EMAIL" Then
                CType(e.Item.FindControl("lnkEditDoc"), Image).Attributes.Add("onclick", "window.open('../DocumentManagement/EmailInfo.aspx?Id=" & strDocumentID & "&Page=Calendar&requestFrom=../cal/CalendarDetailView.aspx&headerPage=SelectedTab=EventDetails&pEventID=" + Request.Params("pEventID").ToString() + "~Page=Calendar&EventID=" & Request.Params("pEventID").ToString() & "&cancel=EventDetails" & "','EmailInfo','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=640,width=920,left=80,top=109.5');")
            Else
                CType(e.Item.FindControl("lnkEditDoc"), ImageButton).Attributes.Add("onclick", "window.open('../project/ProjectDocumentInfoView.aspx?docId=" & strDocumentID & "&docPath=" & docPath.Replace("\", "/") & "&requestFrom=../cal/CalendarDetailView.aspx&headerPage=SelectedTab=EventDetails&pEventID=" + Request.Params("pEventID").ToString() + "~Page=Calendar&EventID=" & Request.Params("pEventID").ToString() & "&cancel=EventDetails" & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=600,width=1080,left=80,top=109.5');")
            End If

        End If
    End Sub

    ''' <summary>
    ''' Writes the session user's Outlook sync option for this event, then for every event that
    ''' shares its recurrence id, this event included again. If the series' range_type is 1, it
    ''' becomes 2 with number_of_occurrences set to the current count of events, so a series of 5
    ''' events gets 5. Every exception, including a non-GUID user id, is swallowed. lnkSave_Click
    ''' also calls it directly after an update.
    ''' </summary>
    Protected Sub chkOutlook_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkOutlook.CheckedChanged
        Try
            Dim strQuery As String
            Dim dtrecuring As DataTable
            Dim eventrecid As Object
            Dim userid As Guid = New Guid(Session("gs_user_id").ToString())

            pref_User_functions.gf_AddUpdateUserSyncOptions(userid, Me.ViewState("sEventID").ToString(), UserSync.[event], CByte(If(chkOutlook.Checked, 1, 0)))

            ' The inner query yields the event's recurrence id. Without one, no rows come back, so
            ' the loop and the range update are skipped.
            strQuery = "select event_id,event_recurrence_id from" + vbTab + "event where event_recurrence_id in (select event_recurrence_id from event e where e.event_id='" & Me.ViewState("sEventID").ToString() & "')"
            dtrecuring = TypeHelper.gf_GetDataTable(strQuery)
            For Each eventrecid In dtrecuring.Rows
                userid = New Guid(Session("gs_user_id").ToString())
                pref_User_functions.gf_AddUpdateUserSyncOptions(userid, eventrecid("event_id").ToString(), UserSync.[event], CByte(If(chkOutlook.Checked, 1, 0)))
            Next

            If Not dtrecuring Is Nothing Then
                If dtrecuring.Rows.Count > 0 Then
                    ' isnull turns a missing range_type into 0, which leaves the range untouched.
                    strQuery = "select isnull(range_type,0) from event_recurrence  where event_recurrence_id='" & dtrecuring.Rows(0)("event_recurrence_id").ToString() & "'"
                    strQuery = gf_ExecuteQueryScalar(strQuery, clsEvents.Connection())
                    If strQuery = "1" Then
                        strQuery = "update event_recurrence set range_type=2 ,number_of_occurrences=(select count(*) from event where event.event_recurrence_id='" & dtrecuring.Rows(0)("event_recurrence_id").ToString() & "') where event_recurrence_id='" & dtrecuring.Rows(0)("event_recurrence_id").ToString() & "'"
                        strQuery = gf_ExecuteQueryScalar(strQuery, clsEvents.Connection())
                    End If
                End If

            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Double-click opens the contact in cell 0. The checkbox is ticked when cell 5 (EAID) is
    ''' neither empty nor "&amp;nbsp;", which a DataGrid bound column renders for empty or null
    ''' values.
    ''' </summary>
    Private Sub gridProjectContacts_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridProjectContacts.ItemDataBound
        If (e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.EditItem Or _
              e.Item.ItemType = ListItemType.SelectedItem Or e.Item.ItemType = ListItemType.AlternatingItem) Then
            e.Item.Attributes.Add("ondblclick", "javascript:window.parent.location = '../Contact/ContactEdit.aspx?Page=Contact&ContactId=" & e.Item.Cells(CONST_ATTENDEE_GRID_COLUMN_INDEX).Text & "'")
            If (Not CType(e.Item.Cells(5).Text, String) = "") And (Not CType(e.Item.Cells(5).Text, String) = "&nbsp;") Then
                CType(e.Item.FindControl("chkProjContact"), CheckBox).Checked = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for team rows: cell 5 holds the contact id opened on double-click, and cell 6
    ''' holds the EAID marker that ticks chkAssignTeam.
    ''' </summary>
    Private Sub gridteam_projects_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridteam_projects.ItemDataBound
        If (e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.EditItem Or _
              e.Item.ItemType = ListItemType.SelectedItem Or e.Item.ItemType = ListItemType.AlternatingItem) Then
            e.Item.Attributes.Add("ondblclick", "javascript:window.parent.location = '../Contact/ContactEdit.aspx?Page=Contact&ContactId=" & e.Item.Cells(5).Text & "'")
            If (Not CType(e.Item.Cells(6).Text, String) = "") And (Not CType(e.Item.Cells(6).Text, String) = "&nbsp;") Then
                CType(e.Item.FindControl("chkAssignTeam"), CheckBox).Checked = True
            End If
        End If
    End Sub

End Class
