Option Strict Off
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.Page
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web.UI.HtmlControls
Imports ElriTec.AOCulture
Imports ElriTec.Security

Public Class EventList
    Inherits Page

    ''' <summary>
    ''' Shared base query that every list fill copies and extends; it ends without a WHERE clause,
    ''' so callers append " WHERE ..." and an optional ORDER BY. For each event, clc_assigned_user
    ''' is '[None]' when no attendee has a user_id, the single user's clc_user_name when exactly one
    ''' does, and '[Multiple]' otherwise (two user attendees give '[Multiple]').
    ''' clc_assigned_contact applies the same count to attendee rows that have a contact_id but no
    ''' user_id. The outer CASE maps events with no UC row to '[None]', and DISTINCT collapses the
    ''' repeats that the trailing join to event_attendee adds per attendee.
    ''' </summary>
    Public Shared gs_SQL As String = " SELECT DISTINCT start_dateTime, clc_eventstatus," & _
                   " clc_project_number,  clc_project_name, duration, E.event_id, event_recurrence_id, E.created_by_id," & _
                   " End_dateTime, event_type, name,  CASE WHEN UC.contactname IS NULL THEN '[None]' ELSE UC.contactname END AS clc_assigned_contact," & _
                   " CASE WHEN UC.username IS NULL THEN '[None]' ELSE UC.username END AS clc_assigned_user" & _
                   " FROM  (SELECT start_dateTime, clc_eventstatus, project.project_number AS clc_project_number, project.project_name AS clc_project_name," & _
                   " duration, event_id,  event_recurrence_id, event.created_by_id, End_dateTime, event_type, name," & _
                   " event.ol_client_id, event.event_type_id, event.project_id FROM event LEFT JOIN project ON event.[project_id] = project.[project_id] )  E" & _
                    " LEFT JOIN ( SELECT a.event_id,a.username,b.contactname FROM ( (SELECT a.event_id,  CASE COUNT(a.user_id) WHEN 0 THEN '[None]' WHEN 1" & _
                   "  THEN MAX(clcun) ELSE '[Multiple]' END AS username FROM event_attendee a LEFT JOIN (SELECT event_id, MAX(clc_user_name) as clcun FROM event_attendee WHERE user_id IS NOT " & _
                   " NULL GROUP BY event_id) b ON a.event_id = b.event_id GROUP BY a.event_id) a INNER JOIN  (SELECT a.event_id, CASE COUNT(a.contact_id) WHEN 0 THEN '[None]' WHEN 1 " & _
                   " THEN MAX(clcun) ELSE '[Multiple]' END AS contactname FROM (SELECT a.event_id,b.contact_id,b.clc_user_name as clcun FROM event_attendee a " & _
                   " LEFT JOIN (SELECT * FROM event_attendee WHERE contact_id is not null and user_id is null) b ON a.event_attendee_id=b.event_attendee_id) a GROUP BY a.event_id) b ON a.event_id = b.event_id) )" & _
                   " UC ON E.event_id=UC.event_id" & _
                   " LEFT JOIN event_attendee EA ON E.event_id = EA.event_id "

    ''' <summary>
    ''' Runs on every request: it checks the session, registers hidden fields, then either fills the
    ''' grid for the first time or reacts to a postback whose event target names one of the list
    ''' links or the duplicate action.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        ' A Session("ID") that differs from the current SessionID gets the timeout message, and
        ' Response.End stops the request, so nothing below runs for it.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            Call mdlGlobalProcs.gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()

        End If
        ' These hidden fields are registered on postbacks too, so they stay in the page on every
        ' round trip.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        If Not IsPostBack Then

            ' Cached in session because later code reads single characters of this string:
            ' positions 1 and 2 gate deleting own and others' events, 7 limits the list to own
            ' events, and 8 and 9 gate viewing own and others' details.
            Session("CalenderSec") = gf_getSecurity(Security.SecModules.Calendar)
            ' Loads the saved sort before the first fill so ViewState("OrderBy") is already set
            ' when the query is built.
            fp_getGridSortOrder()
            ' pMyList is True when a "List" query parameter is present; pFind is True when
            ' "requestFromSearch" is absent.
            fp_FillListGrid(Not Page.Request.QueryString("List") Is Nothing, Page.Request.QueryString("requestFromSearch") Is Nothing) 'fill grid for the first time

            'else use these to preserve the page after dbGrid next page click
        ElseIf Request.Form(postEventSourceID) = "lnkMyList" Then
            ' Postbacks raised from client script carry the control name in the event target
            ' field; these branches rebuild the grid because it is not restored from state by
            ' itself.
            fp_FillListGrid(Not Page.Request.QueryString("List") Is Nothing)
        ElseIf Request.Form(postEventSourceID) = "lnkList" Then
            fp_FillListGrid()
        ElseIf Request.Form(postEventSourceID) = "fpDuplicateRecord" Then
            ' The event argument holds the event_id of the row to copy; this call ends by
            ' redirecting, so nothing after it reaches the browser.
            Call fpDuplicateRecord(Request.Params.Get(postEventArgumentID))
        End If


        ' The page view is saved on the initial load only, so paging, sorting and deleting do not
        ' record extra views.
        If Not IsPostBack Then  'SAVE  A VIEW FOR EVENT LIST ONLY IF THE PAGE LOADS
            gf_SaveUserPageView(Me, Security.SecModules.Calendar, "MyList", "")
        End If

    End Sub

    ''' <summary>
    ''' Builds the list query from gs_SQL, binds gridEventList along one of three paths (plain list,
    ''' session status filter or quick search), then stores the listed ids in session for printing
    ''' and sorts the bound table again in memory. pFromDelete drops the row whose id is in
    ''' hiddenEventID from the result. Any error in the outer Try is swallowed, and Finally always
    ''' clears ViewState("action") and closes the connection.
    ''' </summary>
    Private Sub fp_FillListGrid(Optional ByVal pMyList As Boolean = False, Optional ByVal pFind As Boolean = False, Optional pFromDelete As Boolean = False)

        Dim str_select As String


        Dim dt As DataTable
        Dim ColumnHeaderArray() As String
        Try

            str_select = gs_SQL
            ' Every query is limited to the current session's client id.
            str_select += " WHERE E.ol_client_id = '" & _
                    Session("gs_ol_client").ToString & "'"

            ' A "0" at position 7 of the calendar security string, or a My List request, limits
            ' the rows to events created by the current user.
            If Session("CalenderSec")(7) = "0" Or pMyList = True Then

                str_select = str_select & " AND E.created_by_id='" & Session("gs_user_id").ToString & "'"

            End If


            If Request.QueryString("eType") IsNot Nothing Then
                If Request.QueryString("eType") = "ToDo" Then
                    str_select &= " AND  E.event_type_id = '00000002-0000-0000-0000-000000000000'"
                Else
                    str_select &= " AND (E.event_type_id = '00000003-0000-0000-0000-000000000000' OR E.event_type_id = '00000001-0000-0000-0000-000000000000')"
                End If
            End If

            ' This copy is taken before ORDER BY is added, so the quick search receives the
            ' filtered query without a sort clause.
            Dim gs_SQL_nosortorder As String = str_select

            ' OrderBy holds text such as "name DESC", which comes from the sort handler or from
            ' the saved user setting.
            If (Me.ViewState("OrderBy")) IsNot Nothing Then
                str_select += " ORDER BY  " & Me.ViewState("OrderBy") & ""
            End If

            'User has used the quick search near the top of the list which "appends" any WHERE clauses for the datagrid display.
            Try
                ' Plain binding is used only when the page was not opened from a search and pFind
                ' is False; every other case goes to the session filter or the quick search.
                If Page.Request.QueryString("requestFromSearch") Is Nothing And Not pFind Then
                    Search.gf_BindGrid(Me, gridEventList, "event", True, str_select, 18)
                Else
                    If Session("CalFilterBY") IsNot Nothing AndAlso Not String.IsNullOrEmpty(Session("CalFilterBY").ToString.Trim) Then
                        Dim calendarStatusFilter = CStr(Session("CalFilterBY"))
                        If Not String.IsNullOrEmpty(calendarStatusFilter) AndAlso Not String.IsNullOrWhiteSpace(calendarStatusFilter) Then
                            ' Every "WHERE" in the stored filter is removed, and the rest is
                            ' placed just before " ORDER BY", so it must read as a continuation of
                            ' the existing conditions. When no OrderBy is set, str_select has no
                            ' "ORDER BY" and the filter is not applied.
                            calendarStatusFilter = calendarStatusFilter.Replace("WHERE", "").Trim
                            str_select = str_select.Replace("ORDER BY", calendarStatusFilter + " ORDER BY")
                        End If
                        Search.gf_BindGrid(Me, gridEventList, "event", True, str_select, 18)
                    Else
                        If pFind Then
                            ' Only these columns are matched against the text in txtFind.
                            ColumnHeaderArray = {"clc_eventstatus", "clc_project_number", "clc_project_name", "event_type", "name", "clc_assigned_contact", "clc_assigned_user"} '<==dbGrid Sort field names here

                            gridEventList.DataSource = gf_QuickSearchTable(gs_SQL_nosortorder, " event", _
                              ColumnHeaderArray, txtFind.Text.Trim)
                            gridEventList.DataBind()
                        Else
                            ' Rebinds the query saved by the previous search and ignores the
                            ' str_select built above.
                            Search.gf_BindGrid(Me, gridEventList, "event", False, Session("PreviousSearchQuery"), 18)
                        End If

                    End If
                End If
            Catch ex As Exception
                ' When the current page index is past the end (for example, the list was on page
                ' index 2 and now has only two pages), the grid jumps to the last page, index 1,
                ' and binds again.
                If ex.Message.StartsWith("Invalid CurrentPageIndex value") Then
                    If gridEventList.PageCount > 0 Then
                        gridEventList.CurrentPageIndex = gridEventList.PageCount - 1
                        gridEventList.DataBind()
                    End If
                End If
            End Try

            ' The bound source is expected to be a DataTable here; with Option Strict Off the
            ' assignment converts it at run time.
            dt = gridEventList.DataSource
            If pFromDelete Then
                ' After a delete, the row whose event_id matches hiddenEventID is removed from the
                ' in-memory table, so the list and the print ids no longer include it.
                Dim drCurrentRow As DataRow() = IIf(Not dt.Select("event_id = " + Me.hiddenEventID.Value.ToString()) Is Nothing _
                                       , dt.Select("event_id = " + Me.hiddenEventID.Value.ToString()), Nothing)
                If Not drCurrentRow Is Nothing AndAlso drCurrentRow.Count > 0 Then
                    dt.Rows.Remove(drCurrentRow(0))
                End If
            End If
            If (Not dt Is Nothing AndAlso dt.Rows.Count > 0) Then
                ' Ids are joined with "|.", so events 12 and 15 give "12|.15"; the print handler
                ' turns this into "12,15". When no rows come back, the session value keeps its
                ' earlier contents.
                Dim combinedIDs As String = String.Join("|.", dt.AsEnumerable().[Select](Function(row) Convert.ToString(row.Field(Of Int32)("event_id"))).ToArray())

                Session("EventListIDs") = combinedIDs

            End If

            ' Appending "" turns a missing OrderBy into an empty string, so only a real sort
            ' reaches DataView.Sort. The grid is then rebound to the sorted copy of the table.
            If Me.ViewState("OrderBy") & "" <> "" Then
                If Not dt Is Nothing Then
                    Dim view As New DataView(dt)
                    view.Sort = Me.ViewState("OrderBy")
                    Me.gridEventList.DataSource = view.ToTable
                    Me.gridEventList.DataBind()
                End If
            End If

            ' The count is taken from whatever table is bound at this point, and it stays 0 when
            ' nothing is bound.
            Dim rowCount As Single
            If gridEventList.DataSource IsNot Nothing Then

                Dim dtEventList As New DataTable
                dtEventList = gridEventList.DataSource
                rowCount = dtEventList.Rows.Count
            End If

            'set the total number of rowCount in query string.
            ScriptManager.RegisterStartupScript(Me, Me.GetType, "Tot", "gf_SetGridTotalRecords('gridEventList', " & rowCount & ", 25);", True)


        Catch ex As Exception

        Finally
            ' Runs even after an error, so a Select or Delete action recorded during this request
            ' does not carry over to the next postback.
            Me.ViewState("action") = ""
            clsEvents.CloseConnection(Nothing)
        End Try


    End Sub

    ''' <summary>
    ''' Records which row button was clicked in ViewState("action"); any other command argument
    ''' leaves the value unchanged.
    ''' </summary>
    Private Sub gridEventList_ItemCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles gridEventList.ItemCommand


        Dim strAction As String = e.CommandArgument.ToString

        If strAction = "SelectRow" Then
            Me.ViewState("action") = "Select"
        ElseIf strAction = "DeleteRow" Then
            Me.ViewState("action") = "Delete"
        End If

    End Sub

    ''' <summary>
    ''' Deletes one event and its attendee, document and sync rows, then refills the grid. It first
    ''' applies the same creator-based rule the grid uses: a "0" at position 1 blocks deleting your
    ''' own events, and a "0" at position 2 blocks deleting others' events.
    ''' </summary>
    Protected Sub cmdPnlDeleteCurrentEvent_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdPnlDeleteCurrentEvent.Click
        'Security User Profiles: the creator of the event decides which delete right it needs, as in the grid
        Dim lo_SqlNative As New SQLNative
        lo_SqlNative.AddParameter("@event_id", SqlDbType.NVarChar, hiddenEventID.Value)
        ' Appending "" turns a missing creator into an empty string, which then counts as an event
        ' created by someone else.
        Dim ls_CreatedById As String = lo_SqlNative.ExecuteScalar("SELECT created_by_id FROM event WHERE event_id = @event_id") & ""
        If (Session("CalenderSec")(1) = "0" And ls_CreatedById = Session("gs_user_id").ToString) Or (Session("CalenderSec")(2) = "0" And Not ls_CreatedById = Session("gs_user_id").ToString) Then
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Security", "ShowSecurityMessage('Delete Calendar Event','Calendar');", True)
            Exit Sub
        End If
        ' Called while the event rows still exist, before anything below deletes them.
        Call gpAddIn_sync_deleted_items(hiddenEventID.Value, False, "", False, False)
        Dim eventId As Integer
        ' A non-numeric hidden value leaves eventId at 0, and that value is used in every delete
        ' below.
        Integer.TryParse(hiddenEventID.Value, eventId)
        gf_ExecuteQuery(clsEvents.Connection, "delete from event where event_id=" & eventId & "")
        gf_ExecuteQuery(clsEvents.Connection, "delete from event_attendee where event_id=" & eventId & "")
        gf_ExecuteQuery(clsEvents.Connection, "delete from [event_document] where [event_id]=" & eventId & "")
        gf_ExecuteQuery(clsEvents.Connection, "DELETE FROM user_sync_event WHERE Event_id=" & eventId & "") ' don't send back to Addin
        ' Passing pFromDelete as True also removes the deleted row from the freshly bound table.
        fp_FillListGrid(Not Page.Request.QueryString("List") Is Nothing, , True)



        Me.ViewState("action") = ""

    End Sub

    ''' <summary>
    ''' Deletes every event in a recurrence series together with its attendees, documents, sync rows
    ''' and the recurrence row. The creator check reads created_by_id from whichever series row the
    ''' scalar query returns first.
    ''' </summary>
    Protected Sub cmdPnlDeletewholeSeries_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdPnlDeletewholeSeries.Click

        'Security User Profiles: the creator of the series decides which delete right it needs, as in the grid
        Dim lo_SqlNative As New SQLNative
        lo_SqlNative.AddParameter("@event_recurrence_id", SqlDbType.NVarChar, hiddenEventRecurrenceID.Value)
        Dim ls_CreatedById As String = lo_SqlNative.ExecuteScalar("SELECT created_by_id FROM event WHERE event_recurrence_id = @event_recurrence_id") & ""
        If (Session("CalenderSec")(1) = "0" And ls_CreatedById = Session("gs_user_id").ToString) Or (Session("CalenderSec")(2) = "0" And Not ls_CreatedById = Session("gs_user_id").ToString) Then
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Security", "ShowSecurityMessage('Delete Calendar Event','Calendar');", True)
            Exit Sub
        End If
        Call gpAddIn_sync_deleted_items(hiddenEventRecurrenceID.Value, True, "", False, False)
        ' Single quotes are doubled because the id is placed inside SQL string literals below.
        Dim recurrenceId As String = hiddenEventRecurrenceID.Value.Replace("'", "''")
        ' The child rows are removed through subqueries on event, so the event rows themselves
        ' must be deleted last; deleting them earlier would leave these subqueries with nothing to
        ' match.
        gf_ExecuteQuery(clsEvents.Connection, "DELETE FROM user_sync_event where event_id in (select event_id from event where event_recurrence_id='" & recurrenceId & "')")


        gf_ExecuteQuery(clsEvents.Connection, "delete from event_attendee where event_id in (select event_id from event where event_recurrence_id='" & recurrenceId & "')")

        gf_ExecuteQuery(clsEvents.Connection, "delete from event_recurrence where event_recurrence_id = '" & recurrenceId & "'")

        gf_ExecuteQuery(clsEvents.Connection, "delete from [event_document] where event_id in (select event_id from event where event_recurrence_id='" & recurrenceId & "')")
        gf_ExecuteQuery(clsEvents.Connection, "delete from event where event_recurrence_id = '" & recurrenceId & "'")
        ' No pFromDelete flag is passed here, so the bound table is used exactly as the query
        ' returns it.
        fp_FillListGrid(Not Page.Request.QueryString("List") Is Nothing)


        Me.ViewState("action") = ""

    End Sub

    ''' <summary>
    ''' Sets header tooltips and, for each data row, writes client onclick handlers that either show
    ''' a security message or carry out the action. The rows' hidden fields supply the event id and
    ''' the creator id.
    ''' </summary>
    Protected Sub gridEventList_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridEventList.ItemDataBound

        If e.Item.ItemType = ListItemType.Header Then
            ' Assumes header cells line up one-to-one with gridEventList.Columns.
            For i As Integer = 0 To gridEventList.Columns.Count - 1
                e.Item.Cells(i).ToolTip = "Sort by " & gridEventList.Columns(i).HeaderText
            Next
        End If


        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim eventId As String = ""
            eventId = (CType(e.Item.FindControl("hdnEventId"), HiddenField)).Value

            Dim eventRecurrenceId As String = ""
            eventRecurrenceId = (CType(e.Item.FindControl("hdnFlagRptId"), HiddenField)).Value

            ' This is the same delete rule the server enforces in cmdPnlDeleteCurrentEvent_Click:
            ' position 1 applies to your own events and position 2 to others' events.
            If (Session("CalenderSec")(1) = "0" And (CType(e.Item.FindControl("hdncreatedbyid"), HiddenField)).Value = Session("gs_user_id").ToString) _
                Or (Session("CalenderSec")(2) = "0" And Not ((CType(e.Item.FindControl("hdncreatedbyid"), HiddenField)).Value = Session("gs_user_id").ToString)) Then
                CType(e.Item.FindControl("imgDeleteButton"), Image).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete Calendar Event','Calendar');return false;")
            Else
                CType(e.Item.FindControl("imgDeleteButton"), Image).Attributes.Add("onclick", "javascript: ShowConfirmationDialog(this);")
            End If

            ' Viewing details is blocked by a "0" at position 9 for others' events and at position
            ' 8 for your own events; otherwise the button navigates to the detail view of the
            ' row's event.
            If Session("CalenderSec")(9) = "0" And Not ((CType(e.Item.FindControl("hdncreatedbyid"), HiddenField)).Value = Session("gs_user_id").ToString) Then
                CType(e.Item.FindControl("cmd_copyitem"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View Event Details (others)','Calendar'); return false;")
            Else
                If Session("CalenderSec")(8) = "0" And CType(e.Item.FindControl("hdncreatedbyid"), HiddenField).Value = Session("gs_user_id").ToString Then
                    CType(e.Item.FindControl("cmd_copyitem"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View Event Details (personal)','Calendar'); return false;")
                Else
                    CType(e.Item.FindControl("cmd_copyitem"), ImageButton).Attributes.Add("onclick", "window.location='../Cal/CalendarDetailView.aspx?SelectedTab=EventDetails&pEventID=" & (CType(e.Item.FindControl("hdnEventId"), HiddenField)).Value & "&Page=Calendar';")
                End If

            End If

            ' The row's event_id is passed, unquoted, to the client-side ShowDuplicateMessage
            ' function.
            CType(e.Item.FindControl("imgDuplicateButton"), Image).Attributes.Add("onclick", "javascript: ShowDuplicateMessage(" & (CType(e.Item.FindControl("hdnEventId"), HiddenField)).Value & "); return false;")

        End If


    End Sub

    ''' <summary>
    ''' Copies an event, then its attendees, then its documents under the new event, and redirects
    ''' to the copy's detail view. The copy gets a null recurrence id, the current user as creator,
    ''' the current time and a new GUIDevent_id.
    ''' </summary>
    Public Sub fpDuplicateRecord(ByVal pEID As String)
        'simply redirects to the next page with the new ID!

        'project_id,project_number and project_name to be copied from the original task
        'event_recurrence_id to be set to null...new generated event_id is a parent event

        Dim strSQL As String = "SELECT * FROM event WHERE event_id = @pEID"
        ' Uses the SqlConnection stored in session. The SqlCommandBuilder created below gives the
        ' adapter an insert command based on the SELECT *, so da.Update inserts the added rows.
        Dim da As New SqlDataAdapter(strSQL, CType(Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        da.SelectCommand.Parameters.AddWithValue("@pEID", pEID)
        Dim dt As New DataTable
        da.Fill(dt)
        Dim sqlCb As New SqlCommandBuilder(da)

        Dim dr As DataRow = dt.NewRow()
        ' Fails with an exception when no event has this id, because Rows(0) does not exist.
        dr.ItemArray = dt.Rows(0).ItemArray
        dr("event_recurrence_id") = DBNull.Value
        dr("created_by_id") = Session("gs_user_id")
        dr("create_date") = Date.Now
        dr("GUIDevent_id") = Guid.NewGuid
        dt.Rows.Add(dr)
        ' Only rows in the Added state are inserted; the filled original row is Unchanged and is
        ' left alone.
        da.Update(dt)
        ' The copy is found again by its new GUIDevent_id to read the event_id that was stored for
        ' it.
        Dim newEventID As String = gf_ExecuteQueryScalar("select event_id from event where GUIDevent_id = '" & dr("GUIDevent_id").ToString & "';", Web.HttpContext.Current.Session("cnGlobal"))
        da = Nothing
        sqlCb = Nothing
        dt = Nothing
        dr = Nothing


        '--Attendetds
        strSQL = "SELECT * FROM event_attendee WHERE event_id = @pEID"
        da = New SqlDataAdapter(strSQL, CType(Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        da.SelectCommand.Parameters.AddWithValue("@pEID", pEID)
        dt = New DataTable
        da.Fill(dt)
        sqlCb = New SqlCommandBuilder(da)

        Dim oldrow As DataRow
        Dim newRow As DataRow
        Dim dtNewTableTemp As New DataTable
        ' The loop runs over a copy of the table because rows are added to dt inside it, and
        ' changing a collection while enumerating it throws.
        dtNewTableTemp = dt.Copy
        For Each oldrow In dtNewTableTemp.Rows

            newRow = dt.NewRow
            newRow.ItemArray = oldrow.ItemArray
            ' Each copied attendee gets a new GUID key and points at the new event; all other
            ' columns keep the original values.
            newRow("event_attendee_id") = Guid.NewGuid
            newRow("event_id") = newEventID
            dt.Rows.Add(newRow)

        Next
        da.Update(dt)
        da = Nothing
        sqlCb = Nothing
        dt = Nothing
        dr = Nothing

        '--Documents
        strSQL = "SELECT * FROM event_document WHERE event_id = @pEID"
        da = New SqlDataAdapter(strSQL, CType(Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        da.SelectCommand.Parameters.AddWithValue("@pEID", pEID)
        dt = New DataTable
        da.Fill(dt)
        sqlCb = New SqlCommandBuilder(da)
        dtNewTableTemp = New DataTable
        dtNewTableTemp = dt.Copy
        For Each oldrow In dtNewTableTemp.Rows
            newRow = dt.NewRow
            newRow.ItemArray = oldrow.ItemArray
            ' Document rows are copied the same way, with new keys and the new event_id.
            newRow("event_document_id") = Guid.NewGuid
            newRow("event_id") = newEventID
            dt.Rows.Add(newRow)
        Next
        da.Update(dt)


        ' Response.Redirect ends the response here, so the page is not rendered.
        Response.Redirect("../Cal/CalendarDetailView.aspx?SelectedTab=EventDetails&pEventID=" & newEventID & "&Page=Calendar")

    End Sub
    ''' <summary>
    ''' Stores the new page index before refilling, because fp_FillListGrid binds using the grid's
    ''' CurrentPageIndex.
    ''' </summary>
    Private Sub gridEventList_PageIndexChanged(ByVal source As Object, ByVal e As DataGridPageChangedEventArgs) Handles gridEventList.PageIndexChanged

        'Handles dataGrid sort,nextpage, last page etc click etc and populates the grid with the appropriate contents
        gridEventList.CurrentPageIndex = e.NewPageIndex
        fp_FillListGrid(Not Page.Request.QueryString("List") Is Nothing)


    End Sub

    ''' <summary>
    ''' Works out the new ORDER BY text from the clicked column, updates the header CSS classes,
    ''' saves both as a user setting and refills the grid.
    ''' </summary>
    Private Sub gridEventList_SortCommand(ByVal source As Object, ByVal e As DataGridSortCommandEventArgs) Handles gridEventList.SortCommand


        Dim gs_gridDefaultSortOrder As String  'contains  default sortorder/ grid sortorder clicked

        'If the last field sorted on has the same SortExpression as the one clicked then Toggle it
        If Me.ViewState("fs_LastSortField") = e.SortExpression.ToString Then
            If Me.ViewState("fs_LastSortOrder") = "ASC" Then
                Me.ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
                Me.ViewState("fs_LastSortOrder") = "DESC"
            Else
                Me.ViewState("OrderBy") = e.SortExpression.ToString & " ASC"
                Me.ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            'To start a Column sort, default to an ascending sort
            Me.ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
            Me.ViewState("fs_LastSortField") = e.SortExpression.ToString
            Me.ViewState("fs_LastSortOrder") = "DESC"
        End If

        'Column sort is DESC0, display a Down pointing arrow in the Header, only one colmn at a time
        '...Else  first click in a column so  Sortorder is ASC because ADO sets the arrow as column default sort order
        For i As Integer = 1 To Me.gridEventList.Columns.Count - 1
            'Ignore the ColumHeaders without  a  SortExpression
            If Me.gridEventList.Columns(i).SortExpression <> "" Then
                If e.SortExpression = Me.gridEventList.Columns(i).SortExpression Then
                    If Me.gridEventList.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                        Me.gridEventList.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"

                        gs_gridDefaultSortOrder = i & "|gridHeaderSortDESC"
                        Me.ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
                    ElseIf Me.gridEventList.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                        Me.gridEventList.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"

                        gs_gridDefaultSortOrder = i & "|gridHeaderSortDESC"
                        Me.ViewState("OrderBy") = e.SortExpression.ToString & " DESC"

                    ElseIf Me.gridEventList.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                        Me.gridEventList.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC"

                        gs_gridDefaultSortOrder = i & "|gridHeaderSortASC"
                        Me.ViewState("OrderBy") = e.SortExpression.ToString & " ASC"
                    Else
                        Me.gridEventList.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                    End If
                Else
                    Me.gridEventList.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            End If
        Next

        'save sort info to user_setting table
        Dim gs_settingName As String = "ListEventListSortOrder|" & Session("gs_user_Id").ToString
        ' Saved as "column|cssClass|OrderBy", for example "3|gridHeaderSortASC|name ASC". When no
        ' column matched, the first part is empty.
        Dim gs_settingvalue As String = gs_gridDefaultSortOrder & "|" & Me.ViewState("OrderBy")
        gf_WriteSettings("", gs_settingName, gs_settingvalue)
        'Refill Grid with Contents "SORTED"
        fp_FillListGrid(Not Page.Request.QueryString("List") Is Nothing)

    End Sub
    ''' <summary>
    ''' Reads the saved sort setting and restores ViewState("OrderBy") and the header class of the
    ''' sorted column. With no setting it sorts by start_dateTime, and a malformed value is ignored.
    ''' </summary>
    Private Sub fp_getGridSortOrder()

        Dim li_column As Integer
        Try


            'save sort info to user_setting table

            Dim gs_settingDefault As String = ""
            Dim gs_settingName As String = "ListEventListSortOrder|" + Session("gs_user_Id")
            Dim gs_sortOrder As String = gf_GetSettings(gs_settingDefault, gs_settingName, "", "String")
            If gs_sortOrder = "" Then
                Me.ViewState("OrderBy") = "start_dateTime"
            Else
                ' Splits the value written by gridEventList_SortCommand: part 2 is the ORDER BY
                ' text, part 0 is the column index and part 1 is that column's CSS class.
                Me.ViewState("OrderBy") = gs_sortOrder.Split("|")(2)
                li_column = gs_sortOrder.Split("|")(0)
                Me.gridEventList.Columns(li_column).HeaderStyle.CssClass = gs_sortOrder.Split("|")(1)
            End If

        Catch ex As Exception

        End Try

    End Sub
    Private Sub cmdFind_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdFind.Click


        ' pFind as True sends the fill down the search branch, but a non-empty
        ' Session("CalFilterBY") takes priority over the quick search there.
        fp_FillListGrid(, True)

    End Sub

    ''' <summary>
    ''' Prints the event list through the report engine, limited to the ids stored by the last grid
    ''' fill, and opens the viewer in a new window.
    ''' </summary>
    Private Sub lnkPrintEventlist_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintEventlist.Click


        Dim str_ReportNo As String = "Event List"
        Dim str_id As String
        Dim strSelectionFormula As String
        Dim break_id As String

        Try
            str_id = Session("EventListIDs")
            ' Turns "12|.15" into "12,15", which makes the formula "EVENTID IN (12,15)". If no ids
            ' were ever stored, Replace fails and the catch below shows the alert.
            str_id = str_id.Replace("|.", ",")
            strSelectionFormula = "EVENTID" + " IN (" + str_id & ")"

            Dim Sessionname As String = "ReportDocument_" & str_ReportNo

            ' The viewer opens only when PrintReport returns an empty string and the report
            ' document is found in session under "ReportDocument_Event List".
            If report.PrintReport(str_ReportNo, 0, break_id, Nothing, Nothing, Nothing, False, strSelectionFormula, "") = String.Empty AndAlso Not Session(Sessionname) Is Nothing Then
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", "<script language=Javascript>window.open('../ReportCenter/ReportView.aspx?SessionName=" + Server.UrlEncode(Sessionname) + "','_Blank','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
            End If
        Catch ex As Exception
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "PrintErr", "alert('The event list could not be printed.');", True)
        End Try

    End Sub

End Class
