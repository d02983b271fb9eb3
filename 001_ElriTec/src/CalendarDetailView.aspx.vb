Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI.Page

Imports System.Web.Mail
Imports System.Web.UI
Public Class CalendarDetailView
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'see if we have timed out. The page does not time out in the traditional manner (redirect to login page),
        'but rather we will force to a special page
        If Session("ID") <> Session.SessionID Then

            ' Scroll restoration is turned off so the expiry message is not wrapped in the script
            ' that keeps the scroll position.
            Me.MaintainScrollPositionOnPostBack = False 'override .net handling of scrolling of window
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        'CSS file
        AOCulture.gf_SetUserPageView(Me, Security.SecModules.Calendar)
        'set the behavior for the client side windows used on the page
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        ' A SelectedTab query value means the page was opened on a specific event, so its id and
        ' type are copied into hidden fields for the client script. A missing pEventID or
        ' pEventType becomes an empty string.
        Dim SelectedTab As String = CType(Request.QueryString("SelectedTab"), String)
        If SelectedTab IsNot Nothing Then
            hdnSelectedTab.Value = SelectedTab
            If Request.QueryString("pEventID") IsNot Nothing Then
                hdnEventId.Value = Request.QueryString("pEventID").ToString()
            Else
                hdnEventId.Value = ""
            End If
            If Request.QueryString("pEventType") IsNot Nothing Then
                hdnEventType.Value = Request.QueryString("pEventType").ToString()
            Else
                hdnEventType.Value = ""
            End If
            ' The recurrence id is kept in hdnRepeating so a later whole-series delete knows which
            ' series to remove. An empty or non-numeric event id becomes NULL in the query and
            ' matches no row.
            hdnRepeating.Value = gf_ExecuteQueryScalar("SELECT event_recurrence_id FROM event WHERE event_id = " & fp_SqlId(hdnEventId.Value) & ";", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
            ' Both branches register under the same key, so selectTab runs exactly once on the
            ' client.
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "key", "selectTab();", True)
        Else
            hdnSelectedTab.Value = "Calendar"
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "key", "selectTab();", True)
        End If
        ' Session("EventListIDs") holds the ids the user can step through, separated by "|.", for
        ' example "5|.7|.9".
        hdncurrentID.Value = hdnEventId.Value
        If Session("EventListIDs") IsNot Nothing Then
            hdnIDcollection.Value = CType(Session("EventListIDs"), String)
        Else
            ' When no list exists yet, it is seeded with the current event alone. This gives
            ' delete and navigation a list to work against.
            hdnIDcollection.Value = hdnEventId.Value
            Session("EventListIDs") = hdnEventId.Value
        End If
        ' Permission flags are computed only on the first load. On postbacks the hidden fields
        ' keep their posted values.
        If Not Page.IsPostBack Then
            hdnuserid.Value = gf_ExecuteQueryScalar("select created_by_id from event WHERE event_id = " & fp_SqlId(hdnEventId.Value) & ";", clsEvents.Connection())
            'Security User Profiles
            If Session("CalenderSec") Is Nothing Then
                Session("CalenderSec") = Security.gf_getSecurity(Security.SecModules.Calendar)
            End If
            ' A "0" at position 1 clears the delete flag only when the current user created the
            ' event. Position 2 does the same for events created by others, and positions 5 and 6
            ' do the same for editing. Any other value leaves the flag "true".
            If (Session("CalenderSec")(1) = "0") And (hdnuserid.Value = Session("gs_user_id").ToString()) Then
                hdndeleteEvent.Value = "false"
            Else
                hdndeleteEvent.Value = "true"
            End If
            If (Session("CalenderSec")(2) = "0") And (hdnuserid.Value <> Session("gs_user_id").ToString()) Then
                hdndeleteEventothers.Value = "false"
            Else
                hdndeleteEventothers.Value = "true"
            End If
            If (Session("CalenderSec")(5) = "0") And (hdnuserid.Value = Session("gs_user_id").ToString()) Then
                hdnEditEvent.Value = "false"
            Else
                hdnEditEvent.Value = "true"
            End If
            If (Session("CalenderSec")(6) = "0") And (hdnuserid.Value <> Session("gs_user_id").ToString()) Then
                hdnEditEventOthers.Value = "false"
            Else
                hdnEditEventOthers.Value = "true"
            End If

        End If
    End Sub

    ''' <summary>
    ''' The creator is read again at click time rather than taken from the field set at load,
    ''' because the shown event may have changed since.
    ''' </summary>
    Protected Sub cmdPnlDeleteCurrentEvent_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdPnlDeleteCurrentEvent.Click
        'Security User Profiles: the creator of the event decides which delete right it needs
        hdnuserid.Value = gf_ExecuteQueryScalar("select created_by_id from event WHERE event_id = " & fp_SqlId(hdnEventId.Value) & ";", clsEvents.Connection())
        ' The delete is refused when the user lacks the right that applies to them. Position 1
        ' applies to their own event and position 2 to someone else's. A refusal shows a message
        ' and returns before any row or list entry is touched.
        If (Session("CalenderSec")(1) = "0" And hdnuserid.Value = Session("gs_user_id").ToString()) Or (Session("CalenderSec")(2) = "0" And hdnuserid.Value <> Session("gs_user_id").ToString()) Then
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Security", "ShowSecurityMessage('Delete Calendar Event', 'Calendar');", True)
            Exit Sub
        End If
        ' Called with the single event id while the event rows still exist, before any delete
        ' runs.
        mdlPreference.gpAddIn_sync_deleted_items(hdnEventId.Value, False, "", False, False)
        ' The list and id are wrapped in separators so that id 7 cannot match inside 17. For
        ' "5|.7|.9" with 7 deleted, "|.5|.7|.9" becomes "|.5|.#9", and Substring(2) leaves
        ' "5|.#9". The "#" marks where the deleted id was.
        If ("|." & Session("EventListIDs").ToString()).Contains("|." & hdnEventId.Value & "|.") Then
            Session("EventListIDs") = ("|." & Session("EventListIDs").ToString()).Replace("|." & hdnEventId.Value & "|.", "|.#").Substring(2)
        ElseIf Session("EventListIDs").ToString().EndsWith("|." & hdnEventId.Value) Then
            ' The last id has no trailing separator, so it is cut off and "#" is appended.
            ' Deleting 9 from "5|.7|.9" gives "5|.7#".
            Session("EventListIDs") = Session("EventListIDs").ToString().Substring(0, Session("EventListIDs").ToString().Length - hdnEventId.Value.Length - 2) & "#"
        End If

        ' Strips a trailing separator so that no empty entry is left at the end of the list.
        If Session("EventListIDs").ToString().EndsWith("|.") Then
            Session("EventListIDs") = Session("EventListIDs").ToString().Substring(0, Session("EventListIDs").ToString().Length - 2)
        End If
        hdnIDcollection.Value = CType(Session("EventListIDs"), String)
        gf_ExecuteQuery(clsEvents.Connection(), "delete from event where event_id=" & fp_SqlId(hdnEventId.Value) & "")
        gf_ExecuteQuery(clsEvents.Connection(), "delete from event_attendee where event_id=" & fp_SqlId(hdnEventId.Value) & "")
        gf_ExecuteQuery(clsEvents.Connection(), "delete from [event_document] where [event_id]=" & fp_SqlId(hdnEventId.Value) & "")
        gf_ExecuteQuery(clsEvents.Connection(), "DELETE FROM user_sync_event WHERE Event_id=" & fp_SqlId(hdnEventId.Value) & "")
        ' The next id must be computed after the "#" marker is placed, because fp_GetNextEID reads
        ' the marker and then removes it.
        Dim Eid As String = fp_GetNextEID()
        hdnEventId.Value = ""
        hdnRepeating.Value = ""
        If Eid = "" Then
            ' With no next event, the page reloads without pEventID, so the hidden event id ends
            ' up empty.
            Response.Redirect("~/cal/CalendarDetailView.aspx?Page=Calendar&SelectedTab=EventDetails")
        Else
            Response.Redirect("~/cal/CalendarDetailView.aspx?Page=Calendar&pEventID=" & Eid & "&SelectedTab=EventDetails")
        End If
    End Sub

    ''' <summary>
    ''' Reads the "#" marker left by a delete and returns the id that now sits at that position,
    ''' removing the marker from both the session list and hdnIDcollection. "5|.#9" returns "9" and
    ''' leaves "5|.9". A trailing marker, as in "5|.7#", returns the last remaining id "7". A lone
    ''' "#" clears the list and returns "". With no marker the result is "". Any exception is
    ''' swallowed, and the value assigned so far is returned, which starts as "".
    ''' </summary>
    Public Function fp_GetNextEID() As String
        fp_GetNextEID = ""
        Try
            ' Appending "" lets a missing session value be tested without a null error.
            If (Session("EventListIDs") & "").Contains("#") = True Then
                Dim s1 As String = Session("EventListIDs").ToString()
                If Session("EventListIDs").ToString() = "#" Then
                    fp_GetNextEID = ""
                    Session("EventListIDs") = ""
                    hdnIDcollection.Value = ""
                ElseIf Session("EventListIDs").ToString().EndsWith("#") Then
                    Session("EventListIDs") = Session("EventListIDs").ToString.Replace("#", "")
                    hdnIDcollection.Value = hdnIDcollection.Value.ToString.Replace("#", "")
                    If Session("EventListIDs").ToString.Contains("|.") Then
                        ' "|." is first reduced to "|" so the list can be split on a single
                        ' character.
                        Dim lsstring() As String = Session("EventListIDs").ToString().Replace("|.", "|").Split(New [Char]() {"|"c})
                        fp_GetNextEID = lsstring(lsstring.Length - 1)
                    Else
                        fp_GetNextEID = Session("EventListIDs")
                    End If
                Else
                    s1 = Session("EventListIDs").ToString().Substring(Session("EventListIDs").ToString.IndexOf("#") + "#".Length)
                    If s1.Contains("|.") Then
                        fp_GetNextEID = s1.Substring(0, s1.IndexOf("|."))
                    Else
                        fp_GetNextEID = s1
                    End If
                    Session("EventListIDs") = Session("EventListIDs").ToString.Replace("#", "")
                    hdnIDcollection.Value = hdnIDcollection.Value.ToString.Replace("#", "")
                End If
            End If
            Return fp_GetNextEID
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Returns the value as a plain integer string, or the literal NULL when it does not parse as a
    ''' Long. For example, "42" gives "42", while "" or "abc" gives "NULL".
    ''' </summary>
    Private Function fp_SqlId(ByVal value As String) As String
        Dim id As Long
        If Long.TryParse(value, id) Then
            Return id.ToString()
        End If
        Return "NULL"
    End Function

    ''' <summary>
    ''' Same flow as the single-event delete, but every step is keyed by hdnRepeating, the
    ''' recurrence id loaded in Page_Load.
    ''' </summary>
    Protected Sub cmdPnlDeletewholeSeries_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdPnlDeletewholeSeries.Click
        Dim Eid As String
        'Security User Profiles: the creator of the series decides which delete right it needs
        Dim lo_SqlNative As New SQLNative
        lo_SqlNative.AddParameter("@event_recurrence_id", SqlDbType.NVarChar, hdnRepeating.Value)
        ' Concatenating "" turns a missing scalar result into an empty string before it is
        ' compared with the user id.
        hdnuserid.Value = lo_SqlNative.ExecuteScalar("SELECT created_by_id FROM event WHERE event_recurrence_id = @event_recurrence_id") & ""
        If (Session("CalenderSec")(1) = "0" And hdnuserid.Value = Session("gs_user_id").ToString()) Or (Session("CalenderSec")(2) = "0" And hdnuserid.Value <> Session("gs_user_id").ToString()) Then
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Security", "ShowSecurityMessage('Delete Calendar Event', 'Calendar');", True)
            Exit Sub
        End If
        mdlPreference.gpAddIn_sync_deleted_items(hdnRepeating.Value, True, "", False, False)
        ' Builds every event id in the series as one "|."-joined string, for example "7|.8", in
        ' the same format as the session list.
        Dim strSQL As String = "DECLARE @AOVar2 VARCHAR(8000) SELECT @AOVar2 = COALESCE(COALESCE(@AOVar2 + '|.', '') + convert(varchar, event_id), @AOVar2) FROM event WHERE event_recurrence_id='" & Replace(hdnRepeating.Value, "'", "''") & "' SELECT @AOVar2;"
        strSQL = gf_ExecuteQueryScalar(strSQL, clsEvents.Connection())
        If strSQL <> "" Then
            ' The marker is placed only when the series ids appear in the session list as one
            ' contiguous run, in the order the query returned them. For example, "5|.7|.8|.9"
            ' becomes "5|.#9". Otherwise the list is left unchanged and no marker is set.
            If ("|." & Session("EventListIDs").ToString()).Contains("|." & strSQL & "|.") Then
                Session("EventListIDs") = ("|." & Session("EventListIDs").ToString()).Replace("|." & strSQL & "|.", "|.#").Substring(2)
            ElseIf Session("EventListIDs").ToString().EndsWith("|." & strSQL) Then
                Session("EventListIDs") = Session("EventListIDs").ToString().Substring(0, Session("EventListIDs").ToString().Length - strSQL.Length - 2) & "#"
            End If
            If Session("EventListIDs").ToString().EndsWith("|.") Then
                Session("EventListIDs") = Session("EventListIDs").ToString().Substring(0, Session("EventListIDs").ToString().Length - 2)
            End If
            hdnIDcollection.Value = CType(Session("EventListIDs"), String)
        End If
        ' Child rows are found through a subquery on event, so the event rows themselves must be
        ' deleted last, in the final statement.
        gf_ExecuteQuery(clsEvents.Connection(), "DELETE FROM user_sync_event where event_id in (select event_id from event where event_recurrence_id='" & Replace(hdnRepeating.Value, "'", "''") & "')")
        gf_ExecuteQuery(clsEvents.Connection(), "delete from event_attendee where event_id IN (select event_id from event where event_recurrence_id='" & Replace(hdnRepeating.Value, "'", "''") & "')")
        gf_ExecuteQuery(clsEvents.Connection(), "delete from event_recurrence where event_recurrence_id = '" & Replace(hdnRepeating.Value, "'", "''") & "'")
        gf_ExecuteQuery(clsEvents.Connection(), "delete from [event_document] where event_id IN (select event_id from event where event_recurrence_id='" & Replace(hdnRepeating.Value, "'", "''") & "')")
        gf_ExecuteQuery(clsEvents.Connection(), "delete from event where event_recurrence_id = '" & Replace(hdnRepeating.Value, "'", "''") & "'")
        Eid = (fp_GetNextEID())
        hdnEventId.Value = ""
        hdnRepeating.Value = ""
        If Eid = "" Then
            Response.Redirect("~/cal/CalendarDetailView.aspx?Page=Calendar&SelectedTab=EventDetails")
        Else
            Response.Redirect("~/cal/CalendarDetailView.aspx?Page=Calendar&pEventID=" & Eid & "&SelectedTab=EventDetails")
        End If
    End Sub


    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

        ' Returning false cancels the link's own postback. The confirmation dialog is shown
        ' instead, and the actual delete runs through the cmdPnl button handlers.
        lnkDelete.Attributes.Add("onclick", "javascript:ShowConfirmationDialog(); return false;")

    End Sub


End Class
