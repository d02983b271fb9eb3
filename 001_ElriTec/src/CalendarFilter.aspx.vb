' Serves a filterable, sortable, paged grid of calendar events for the client held in session,
' with filters for event type, assigned user, assigned contact, status, project, date range and
' event name. Page_Load checks the session and then, on first load, reads the saved sort setting,
' fills the filter lists and binds the grid. After that, every filter or paging change calls
' fpFillGrid again. fpFillGrid builds the SQL text from the controls and saves each filter value
' in a session key, which the first-load path and fp_FillFilters read back to restore the filters
' on a later visit. Sorting flips the direction in view state and saves it as a per-user setting,
' which fp_getGridSortOrder reads on the next first load.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BQTimeLock2014Net.TimeLockRegLic

''' <summary>
''' Sort state lives in the view state keys OrderBy, fs_LastSortField and fs_LastSortOrder. Filter
''' values live in session keys that start with CalendarFilter_.
''' </summary>
Public Class CalendarFilter
    Inherits System.Web.UI.Page

#Region " Page Load "
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' If the session does not hold this session's own ID under "ID", the request gets the
        ' time-out message and Response.End stops it here, so nothing below runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            'End the page cycle
            Response.End()
        End If

        ' These hidden fields are registered on every request, postbacks included.
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' On first load the order matters. The saved sort goes into ViewState before the grid
        ' query is built, and the lists are bound before fpFillGrid reads their SelectedValue.
        If (Not Page.IsPostBack) Then

            ' Restores the controls from the values fpFillGrid saved in session. If one value
            ' throws, the empty Catch skips the rest of this block, but fp_FillFilters reselects
            ' the lists again after binding.
            Try
                If Session("CalendarFilter_txtevent") & "" <> "" Then
                    txtevent.Text = Session("CalendarFilter_txtevent")
                End If
                If Session("CalendarFilter_txtFromDate") <> "" Then
                    txtFromDate.Text = Session("CalendarFilter_txtFromDate")
                End If
                If Session("CalendarFilter_txtdateto") <> "" Then
                    txtdateto.Text = Session("CalendarFilter_txtdateto")
                End If
                If Session("CalendarFilter_ddlAssignedContact") <> "" Then
                    ddlAssignedContact.SelectedValue = Session("CalendarFilter_ddlAssignedContact")
                End If
                If Session("CalendarFilter_ddlStatus") <> "" Then
                    ddlStatus.SelectedValue = Session("CalendarFilter_ddlStatus")
                End If
                If Session("CalendarFilter_ddlAssignedUser") <> "" Then
                    ddlAssignedUser.SelectedValue = Session("CalendarFilter_ddlAssignedUser")
                End If
                If Session("CalendarFilter_ddlType") <> "" Then
                    ddlType.SelectedValue = Session("CalendarFilter_ddlType")
                End If
                If Session("CalendarFilter_ddlProjectNo") <> "" Then
                    ddlProjectNo.SelectedValue = Session("CalendarFilter_ddlProjectNo")
                End If
            Catch ex As Exception

            End Try

            'Get the ASC/DESC sort order from database.
            ' Requirement SortOrder will be stored as "3|GridViewHeaderSortASC", This indicates the column no - 3 is being sorted ascending order.
            fp_getGridSortOrder()
            ' isLoad is True only on this call, which runs after fp_FillFilters binds the lists.
            ' It keeps an empty project selection from clearing the stored project, which 559
            ' reapplies after binding.
            fp_FillFilters()
            fpFillGrid(True)
        End If

        'associate the culture-specific settings with the page
        AOCulture.gf_AddDateFormatInfo(Me)

        ' Only the initial request records a page view; postbacks do not.
        If Not IsPostBack Then
            'Save the page view
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Calendar, "CalendarFilter", "")
        End If

    End Sub
#End Region

#Region " Procedures & Custom Functions "

    ''' <summary>
    ''' Builds one SQL string from the filter controls and binds its result to grdCalendar. For each
    ''' filter it either stores the current value in its CalendarFilter_ session key or clears that
    ''' key. Any exception from parsing, the query or binding is swallowed, so the grid keeps what
    ''' it showed before.
    ''' </summary>
    Private Sub fpFillGrid(Optional ByVal isLoad As Boolean = False)
        Try
            ' Page size is read from the rows-per-page list on every refill. CInt throws on a
            ' non-numeric value, and that exception lands in the empty Catch.
            grdCalendar.PageSize = CInt(ddlrowsno.SelectedValue)

            Dim fsSelect As String = ""
            ' Collects the same conditions as fsSelect, without the joins or the client condition,
            ' for Session("CalFilterBY"). The project branch assigns instead of appending, so it
            ' replaces the leading WHERE with its own condition.
            Dim fsWhere_Normal As String = " WHERE "
            Dim mDataSet As DataTable = New DataTable()

            ' DISTINCT is needed because the EA join below yields one row per attendee. Only E, P
            ' and UC columns are selected, so those duplicate rows collapse back to one row per
            ' event.
            fsSelect = " SELECT DISTINCT E.event_id, E.start_datetime, "
            fsSelect &= " E.duration, E.name, P.project_number,  P.project_name, CASE WHEN UC.contactname IS NULL THEN '[None]' ELSE UC.contactname END AS clc_assigned_contact,"
            fsSelect &= " CASE WHEN UC.username IS NULL THEN '[None]' ELSE UC.username END AS clc_assigned_user, E.event_type_id, E.event_type, E.clc_eventstatus  "
            ' UC gives each event a single username and contactname. Events with no attendee rows
            ' get NULLs from this LEFT JOIN, and the outer CASE turns those into [None].
            fsSelect &= " FROM [event] E LEFT JOIN ("
            fsSelect &= " SELECT a.event_id,a.username,b.contactname FROM ("
            fsSelect &= " (SELECT a.event_id, "
            ' Counts attendee rows that have a user_id. Zero gives [None], one gives the largest
            ' clc_user_name among rows with a user_id, and more than one gives [Multiple].
            fsSelect &= " CASE COUNT(a.user_id) WHEN 0 THEN '[None]' WHEN 1  THEN MAX(clcun) ELSE '[Multiple]' END AS username"
            fsSelect &= " FROM event_attendee a LEFT JOIN (SELECT event_id, MAX(clc_user_name) as clcun FROM event_attendee WHERE user_id IS NOT "
            fsSelect &= " NULL GROUP BY event_id) b"
            fsSelect &= " ON a.event_id = b.event_id"
            fsSelect &= " GROUP BY a.event_id) a"
            ' Both sides are grouped by event_id from the same event_attendee table, so this INNER
            ' JOIN pairs the same set of events.
            fsSelect &= " INNER JOIN "
            fsSelect &= " (SELECT a.event_id,"
            ' Only rows with a contact_id and no user_id count here. For an event with two user
            ' attendees and one contact-only attendee, username is [Multiple] and contactname is
            ' that contact row's clc_user_name.
            fsSelect &= " CASE COUNT(a.contact_id) WHEN 0 THEN '[None]' WHEN 1  THEN MAX(clcun) ELSE '[Multiple]' END AS contactname"
            fsSelect &= " FROM (SELECT a.event_id,b.contact_id,b.clc_user_name as clcun FROM event_attendee a "
            fsSelect &= " LEFT JOIN (SELECT * FROM event_attendee WHERE contact_id is not null and user_id is null) b"
            fsSelect &= " ON a.event_attendee_id=b.event_attendee_id) a"
            fsSelect &= " GROUP BY a.event_id) b"
            fsSelect &= " ON a.event_id = b.event_id)"
            fsSelect &= " ) UC ON E.event_id=UC.event_id"

            ' Here EA.user_id is each attendee row's own user_id, as text. The user filter at 346
            ' compares against that value.
            fsSelect &= " LEFT JOIN ( SELECT event_attendee_id, event_id, CONVERT(VARCHAR(50), user_id) as user_id,  "
            ' EA is joined only to filter on each attendee's user_id or contact_id; none of its
            ' columns is selected.
            fsSelect &= " contact_id,  description,  clc_user_name, ol_client_id, clc_event_conflict FROM event_attendee EA1) EA ON E.event_id = EA.event_id "
            fsSelect &= " LEFT JOIN project P ON E.project_id = P.project_id "
            ' Every query on this page is limited to the client id held in session.
            fsSelect &= " WHERE E.ol_client_id = '" & Session("gs_ol_client").ToString() & "'"

            ' An empty value or the Guid.Empty placeholder that fp_FillFilters puts first in each
            ' list means no filter. Any other value must parse as a GUID, or Guid.Parse throws.
            If ddlProjectNo.SelectedValue <> "" AndAlso Guid.Parse(ddlProjectNo.SelectedValue) <> Guid.Empty Then
                fsSelect &= " AND E.project_id ='" & ddlProjectNo.SelectedValue.ToString() & "' "
                Session("CalendarFilter_ddlProjectNo") = ddlProjectNo.SelectedValue.ToString()
                fsWhere_Normal = "AND E.project_id ='" & ddlProjectNo.SelectedValue.ToString() & "' "
            ElseIf Not (isLoad) Then
                Session("CalendarFilter_ddlProjectNo") = ""
            End If

            If ddlType.SelectedValue <> "" AndAlso Guid.Parse(ddlType.SelectedValue) <> Guid.Empty Then
                fsSelect &= " AND	E.event_type_id = '" & ddlType.SelectedValue.ToString() & "'"
                Session("CalendarFilter_ddlType") = ddlType.SelectedValue.ToString()
                fsWhere_Normal &= " AND	E.event_type_id = '" & ddlType.SelectedValue.ToString() & "'"
            Else
                Session("CalendarFilter_ddlType") = ""
            End If

            If ddlAssignedUser.SelectedValue <> "" AndAlso Guid.Parse(ddlAssignedUser.SelectedValue) <> Guid.Empty Then
                fsSelect &= " AND	EA.user_id = '" & ddlAssignedUser.SelectedValue.ToString() & "'"
                Session("CalendarFilter_ddlAssignedUser") = ddlAssignedUser.SelectedValue.ToString()
                fsWhere_Normal &= " AND	EA.user_id = '" & ddlAssignedUser.SelectedValue.ToString() & "'"
            Else
                Session("CalendarFilter_ddlAssignedUser") = ""
            End If

            ' Status values are plain text, not GUIDs, so the blank first row is the only
            ' no-filter case. Single quotes are doubled before the value is embedded.
            If ddlStatus.SelectedValue <> "" AndAlso ddlStatus.SelectedValue <> "" Then
                fsSelect &= " AND	E.clc_eventstatus = '" & ddlStatus.SelectedValue.ToString().Replace("'", "''") & "'"
                Session("CalendarFilter_ddlStatus") = ddlStatus.SelectedValue.ToString()
                fsWhere_Normal &= " AND	E.clc_eventstatus = '" & ddlStatus.SelectedValue.ToString().Replace("'", "''") & "'"
            Else
                Session("CalendarFilter_ddlStatus") = ""
            End If

            If ddlAssignedContact.SelectedValue <> "" AndAlso Guid.Parse(ddlAssignedContact.SelectedValue) <> Guid.Empty Then
                fsSelect &= " AND	EA.contact_id = '" & ddlAssignedContact.SelectedValue.ToString() & "'"
                Session("CalendarFilter_ddlAssignedContact") = ddlAssignedContact.SelectedValue.ToString()
                fsWhere_Normal &= " AND	EA.contact_id = '" & ddlAssignedContact.SelectedValue.ToString() & "'"
            Else
                Session("CalendarFilter_ddlAssignedContact") = ""
            End If

            ' The display format is removed from the date boxes before IsDate and the conversions
            ' read them. Page_PreRender puts it back.
            Call AOCulture.gf_RemoveFormat(AOCulture.Format.SortableDate, txtFromDate, txtdateto)
            ' The range applies only when both dates are present and valid. If either fails,
            ' neither is used and both session keys are cleared, so a half-filled range is not
            ' remembered.
            If txtFromDate.Text <> "" AndAlso IsDate(txtFromDate.Text) AndAlso txtdateto.Text <> "" AndAlso IsDate(txtdateto.Text) Then
                Session("CalendarFilter_txtFromDate") = txtFromDate.Text
                Session("CalendarFilter_txtdateto") = txtdateto.Text
                Dim gf_SortDateIsStartDate As String = CType(AOCulture.gf_ConvertToSystemDate(txtFromDate.Text), String)
                gf_SortDateIsStartDate = mdlGlobalFunctions.gf_GetMeDate(gf_SortDateIsStartDate)
                Dim gf_SortDateIsEndDate As String = CType(AOCulture.gf_ConvertToSystemDate(txtdateto.Text), String)
                gf_SortDateIsEndDate = mdlGlobalFunctions.gf_GetMeDate(gf_SortDateIsEndDate)
                ' DATEADD(D, 0, DATEDIFF(D, 0, ...)) truncates start_datetime to midnight, so
                ' BETWEEN covers the whole end day. An event at 14:30 on the end date compares as
                ' 00:00 of that date and is included.
                fsSelect &= " AND DATEADD(D, 0, DATEDIFF(D, 0, E.start_datetime)) BETWEEN '" & gf_SortDateIsStartDate & "' AND '" & gf_SortDateIsEndDate & "'"
                fsWhere_Normal &= " AND DATEADD(D, 0, DATEDIFF(D, 0, E.start_datetime)) BETWEEN '" & gf_SortDateIsStartDate & "' AND '" & gf_SortDateIsEndDate & "'"
            Else
                Session("CalendarFilter_txtFromDate") = ""
                Session("CalendarFilter_txtdateto") = ""
            End If

            ' The emptiness test trims the text, but the pattern uses it untrimmed and wrapped in
            ' %, so it matches anywhere in the name. Typing review gives E.name LIKE '%review%'.
            If txtevent.Text.Trim <> "" Then
                fsSelect &= " AND	E.name LIKE '%" & txtevent.Text.ToString().Replace("'", "''") & "%'"
                Session("CalendarFilter_txtevent") = txtevent.Text
                fsWhere_Normal &= " AND	E.name LIKE '%" & txtevent.Text.ToString().Replace("'", "''") & "%'"
            Else
                Session("CalendarFilter_txtevent") = ""
            End If

            ' When the CalenderSec session value holds "0" at index 7, the grid is narrowed to
            ' events whose created_by_id is the current user.
            If Session("CalenderSec")(7) = "0" Then
                fsSelect &= " AND E.created_by_id='" & Session("gs_user_id").ToString() & "'"
                fsWhere_Normal &= " AND E.created_by_id='" & Session("gs_user_id").ToString() & "'"
            End If

            ' With no condition added, the string is only the WHERE keyword, which is blanked
            ' here. The next line strips a trailing "And", and that comparison is case-sensitive.
            fsWhere_Normal = If(fsWhere_Normal.Trim.EndsWith("WHERE"), fsWhere_Normal.Replace(" WHERE ", " "), fsWhere_Normal)
            fsWhere_Normal = If(fsWhere_Normal.Trim.EndsWith("And"), fsWhere_Normal.Trim.Substring(0, fsWhere_Normal.Trim.Length - 3), fsWhere_Normal)

            ' Set Session("CalFilterBY") = Where Condition to Sort Grid dropdowns by
            Session("CalFilterBY") = fsWhere_Normal

            ' The stored sort reaches ORDER BY only if fp_IsKnownOrderBy matches it to name or to
            ' a grid column's sort expression.
            If ViewState("OrderBy") IsNot Nothing AndAlso fp_IsKnownOrderBy(ViewState("OrderBy").ToString()) Then

                fsSelect += (" ORDER BY  " & ViewState("OrderBy") & "")
            End If

            mDataSet = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), fsSelect)
            ' When both sortBy and sSortDir are in view state, the table is re-sorted in memory
            ' through a DataView, and that order replaces the SQL order for binding. A Nothing
            ' table leaves the grid unbound.
            If ViewState("sortBy") & "" <> "" AndAlso ViewState("sSortDir") & "" <> "" Then
                If Not mDataSet Is Nothing Then
                    Dim ls_DataView As New DataView(mDataSet)
                    ls_DataView.Sort = ViewState("sortBy") & " " & ViewState("sSortDir").ToString
                    grdCalendar.DataSource = ls_DataView.ToTable
                    grdCalendar.DataBind()
                End If
            Else
                grdCalendar.DataSource = mDataSet
                grdCalendar.DataBind()
            End If

        Catch exp As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Compares the trimmed value, ignoring case, with name and with each non-empty column
    ''' SortExpression, either alone or followed by one space and ASC or DESC. If a column sorts on
    ''' start_datetime, "start_datetime desc" passes, while "start_datetime DESC, name" fails and
    ''' gets no ORDER BY.
    ''' </summary>
    Private Function fp_IsKnownOrderBy(ByVal orderBy As String) As Boolean
        Dim candidate As String = orderBy.Trim()
        Dim expressions As New List(Of String)
        expressions.Add("name")
        For Each col As DataControlField In grdCalendar.Columns
            If col.SortExpression <> "" Then
                expressions.Add(col.SortExpression)
            End If
        Next
        For Each expr As String In expressions
            If String.Equals(candidate, expr, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(candidate, expr & " ASC", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(candidate, expr & " DESC", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Setting PageIndex and then rebuilding the query keeps the current filters and sort in force
    ''' on the new page.
    ''' </summary>
    Private Sub grdCalendar_PageIndexChanging(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles grdCalendar.PageIndexChanging
        grdCalendar.PageIndex = e.NewPageIndex
        fpFillGrid()
    End Sub

    Private Sub grdCalendar_RowDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grdCalendar.RowDataBound
        Dim intLoop As Integer
        Dim clc_eventstatus As String
        ' Each header cell gets a "Sort by" tooltip built from its column's HeaderText.
        If e.Row.RowType = DataControlRowType.Header Then
            For intLoop = 0 To grdCalendar.Columns.Count - 1
                e.Row.Cells(intLoop).ToolTip = "Sort by " & grdCalendar.Columns(intLoop).HeaderText
            Next
        End If

        ' Applies to rows other than header, footer, pager and empty-data rows. Cell 3 is cut to
        ' 30 characters and cell 8 to 20, each plus "...", so a 45-character value shows its first
        ' 30 characters.
        If Not (e.Row.RowType = DataControlRowType.Header OrElse e.Row.RowType = DataControlRowType.Footer Or e.Row.RowType = DataControlRowType.Pager Or e.Row.RowType = DataControlRowType.EmptyDataRow) Then
            If e.Row.Cells(3).Text.Length > 30 Then
                e.Row.Cells(3).Text = (e.Row.Cells(3).Text).Substring(0, 30) & "..."
            End If

            If e.Row.Cells(8).Text.Length > 20 Then
                e.Row.Cells(8).Text = (e.Row.Cells(8).Text).Substring(0, 20) & "..."
            End If
            clc_eventstatus = String.Empty
            ' Cell 1's text becomes the pEventID value in the detail-view link on cmd_copyitem.
            ' The script sends the parent window there and returns false so the button does not
            ' post back.
            clc_eventstatus = e.Row.Cells(1).Text
            DirectCast(e.Row.FindControl("cmd_copyitem"), ImageButton).Attributes.Add("onclick", "javascript: parent.window.location = '../Cal/CalendarDetailView.aspx?SelectedTab=EventDetails&pEventID=" & clc_eventstatus & "&Page=Calendar'; return false;")
        End If
    End Sub

    '----------------------------------------------------------------------------------
    ' Purpose:  Fill filters
    '----------------------------------------------------------------------------------
    Private Sub fp_FillFilters()
        ' Every list follows one pattern: query, insert a blank first row, clear the selection,
        ' bind, then reselect the session value. The session value is reselected only when
        ' FindByValue finds it, because setting a SelectedValue that is not in the list throws.
        Dim mDataSet As DataTable
        Dim lsSQLstring As String = ""
        Dim drNewRow As DataRow


        '------------- Event Type ------------------------------------------------
        lsSQLstring = " SELECT DISTINCT ET.name, ET.event_type_id"
        lsSQLstring &= " FROM event_type ET"
        lsSQLstring &= " ORDER BY ET.name ASC"
        mDataSet = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), lsSQLstring)

        drNewRow = mDataSet.NewRow()
        drNewRow(0) = ""
        drNewRow(1) = Guid.Empty
        mDataSet.Rows.InsertAt(drNewRow, 0)
        ddlType.DataSource = mDataSet
        ddlType.DataTextField = "name"
        ddlType.DataValueField = "event_type_id"
        ' Clearing the selection first stops a value from the control's earlier state being
        ' applied to the new items.
        ddlType.SelectedValue = Nothing
        ddlType.DataBind()
        If Not ddlType.Items.FindByValue(Session("CalendarFilter_ddlType")) Is Nothing Then
            ddlType.SelectedValue = Session("CalendarFilter_ddlType")
        End If
        ' DataBind has already copied the rows into list items, so the table is no longer needed.
        mDataSet.Dispose()

        '------------- Assigned User/ Contact ------------------------------------------------

        lsSQLstring = " SELECT DISTINCT C.contact_name,EA.user_id"
        ' Lists each distinct user attendee of this client's events, shown by the name of the
        ' contact linked to the user record. Its value is the user_id that fpFillGrid compares
        ' with EA.user_id.
        lsSQLstring &= " FROM event_attendee EA"
        lsSQLstring &= " INNER JOIN user_table U ON EA.user_id = U.user_id "
        lsSQLstring &= " INNER JOIN contact C  ON U.contact_id = C.contact_id"
        lsSQLstring &= " INNER JOIN [event] E ON EA.event_id = E.event_id"
        lsSQLstring &= " WHERE  E.ol_client_id = '" & Session("gs_ol_client").ToString() & "'"
        lsSQLstring &= " AND EA.user_id IS NOT NULL"
        lsSQLstring &= " ORDER BY C.contact_name ASC"

        mDataSet = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), lsSQLstring)

        drNewRow = mDataSet.NewRow()
        drNewRow(0) = ""
        drNewRow(1) = Guid.Empty
        mDataSet.Rows.InsertAt(drNewRow, 0)
        ddlAssignedUser.DataSource = mDataSet
        ddlAssignedUser.DataTextField = "contact_name"
        ddlAssignedUser.DataValueField = "user_id"
        ddlAssignedUser.SelectedValue = Nothing
        ddlAssignedUser.DataBind()
        If Not ddlAssignedUser.Items.FindByValue(Session("CalendarFilter_ddlAssignedUser")) Is Nothing Then
            ddlAssignedUser.SelectedValue = Session("CalendarFilter_ddlAssignedUser")
        End If
        mDataSet.Dispose()

        lsSQLstring = " SELECT DISTINCT C.contact_name, EA.contact_id"
        ' Lists contacts attending this client's events. Its value is the contact_id that
        ' fpFillGrid compares with EA.contact_id.
        lsSQLstring &= " FROM event_attendee EA"
        lsSQLstring &= " INNER JOIN contact C ON EA.contact_id = C.contact_id"
        lsSQLstring &= " INNER JOIN [event] E ON  EA.event_id = E.event_id"
        lsSQLstring &= " WHERE E.ol_client_id = '" & Session("gs_ol_client").ToString() & "'"
        lsSQLstring &= " AND EA.contact_id IS NOT NULL"
        lsSQLstring &= " ORDER BY C.contact_name ASC"

        mDataSet = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), lsSQLstring)

        drNewRow = mDataSet.NewRow()
        drNewRow(0) = ""
        drNewRow(1) = Guid.Empty
        mDataSet.Rows.InsertAt(drNewRow, 0)
        ddlAssignedContact.DataSource = mDataSet
        ddlAssignedContact.DataTextField = "contact_name"
        ddlAssignedContact.DataValueField = "contact_id"
        ddlAssignedContact.SelectedValue = Nothing
        ddlAssignedContact.DataBind()
        If Not ddlAssignedContact.Items.FindByValue(Session("CalendarFilter_ddlAssignedContact")) Is Nothing Then
            ddlAssignedContact.SelectedValue = Session("CalendarFilter_ddlAssignedContact")
        End If
        mDataSet.Dispose()

        '------------- Project No------------------------------------------------

        lsSQLstring = " SELECT DISTINCT P.project_number, P.project_name,  E.project_id"
        lsSQLstring &= " FROM [event] E INNER JOIN project P ON E.project_id = P.project_id "
        lsSQLstring &= " WHERE E.ol_client_id = '" & Session("gs_ol_client").ToString() & "'"
        lsSQLstring &= " ORDER BY P.project_name ASC"
        mDataSet = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), lsSQLstring)
        ' This table has three columns, so the blank row fills number and name with empty text and
        ' project_id with Guid.Empty.
        drNewRow = mDataSet.NewRow()
        drNewRow(0) = ""
        drNewRow(1) = ""
        drNewRow(2) = Guid.Empty
        mDataSet.Rows.InsertAt(drNewRow, 0)
        ddlProjectNo.DataSource = mDataSet
        ddlProjectNo.DataTextField = "project_number"
        ddlProjectNo.DataValueField = "project_id"
        ddlProjectNo.SelectedValue = Nothing
        ddlProjectNo.DataBind()

        If Not ddlProjectNo.Items.FindByValue(Session("CalendarFilter_ddlProjectNo")) Is Nothing Then
            ddlProjectNo.SelectedValue = Session("CalendarFilter_ddlProjectNo")
        End If

        ' The name list binds to the same table and project_id values, which lets
        ' ddlProjectNo_SelectedIndexChanged copy a selection between the two lists. This list is
        ' not reselected from session.
        ddlProjectName.DataSource = mDataSet
        ddlProjectName.DataTextField = "project_name"
        ddlProjectName.DataValueField = "project_id"
        ddlProjectName.DataBind()
        mDataSet.Dispose()

        'Event Status
        lsSQLstring = " SELECT DISTINCT E.clc_eventstatus FROM [event] E WHERE E.ol_client_id = '" & Session("gs_ol_client").ToString() & "' " & " AND E.clc_eventstatus IS NOT NULL ORDER BY E.clc_eventstatus ASC"


        ' The status query returns a single column, so the blank row sets only that column, and
        ' its empty value is the no-filter choice.
        mDataSet = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), lsSQLstring)
        drNewRow = mDataSet.NewRow()
        drNewRow(0) = ""
        mDataSet.Rows.InsertAt(drNewRow, 0)
        ddlStatus.DataSource = mDataSet
        ddlStatus.DataTextField = "clc_eventstatus"
        ddlStatus.DataValueField = "clc_eventstatus"
        ddlStatus.SelectedValue = Nothing
        ddlStatus.DataBind()
        If Not ddlStatus.Items.FindByValue(Session("CalendarFilter_ddlStatus")) Is Nothing Then
            ddlStatus.SelectedValue = Session("CalendarFilter_ddlStatus")
        End If
        mDataSet.Dispose()

    End Sub

    ''' <summary>
    ''' Handles both project lists. The sender's ClientID decides which list copies its value into
    ''' the other, and then the grid is refilled. The ClientId call is late-bound on Object.
    ''' </summary>
    Protected Sub ddlProjectNo_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlProjectNo.SelectedIndexChanged, ddlProjectName.SelectedIndexChanged
        If sender.ClientId = "ddlProjectNo" Then
            ddlProjectName.SelectedValue = ddlProjectNo.SelectedValue
        ElseIf sender.ClientId = "ddlProjectName" Then
            ddlProjectNo.SelectedValue = ddlProjectName.SelectedValue
        End If
        fpFillGrid()

    End Sub

    ''' <summary>
    ''' Shared handler for the date boxes, the name box and the other filter lists. Each change
    ''' rebuilds the query from all controls at once, which also rewrites every CalendarFilter_
    ''' session key.
    ''' </summary>
    Protected Sub txtFromDate_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFromDate.TextChanged, txtdateto.TextChanged, ddlAssignedContact.SelectedIndexChanged, txtevent.TextChanged, ddlAssignedUser.SelectedIndexChanged, ddlType.SelectedIndexChanged, ddlStatus.SelectedIndexChanged
        fpFillGrid()
    End Sub
#End Region

#Region " Sorting "
    ''' <summary>
    ''' This event triggers when user sorts a column.
    ''' Here we are playing with the gridHeaderSortASC, gridHeaderSortDESC, gridHeaderNoSort Style classes to convey a user sort order.
    ''' Finally we are doing a insert/update in sorting table which is represented by the definition below.
    ''' <ObjectType = 2, ObjectId = user_id, ParentObjectType = page_name, ParentObjectID = contact.default, SettingName = 'SortOrder', SettingValue = '4|ASC'>
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub grdCalendar_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles grdCalendar.Sorting
        ' The first block flips the direction when the same expression is clicked again and starts
        ' a new expression at DESC. The column loop below then sets OrderBy again from the header
        ' CssClass, so for a matching column the CSS state decides the final direction.
        Dim index As String
        Dim sortfieldId As String
        Dim colIndex As Integer
        If ViewState("fs_LastSortField") = CType(e.SortExpression.ToString(), String) Then
            If (ViewState("fs_LastSortOrder") = "ASC") Then
                ViewState("OrderBy") = CType(e.SortExpression.ToString(), String) + " DESC"
                ViewState("fs_LastSortOrder") = "DESC"
            Else
                ViewState("OrderBy") = CType(e.SortExpression.ToString(), String) + " ASC"
                ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            ViewState("OrderBy") = CType(e.SortExpression.ToString(), String) + " DESC"
            ViewState("fs_LastSortField") = e.SortExpression.ToString()
            ViewState("fs_LastSortOrder") = "DESC"
        End If

        ' Reset the CSS Classes in all columns
        For colIndex = 1 To grdCalendar.Columns.Count - 1
            ' The loop starts at column 1, so column 0 is never matched or restyled. Columns with
            ' no sort expression are skipped.
            If grdCalendar.Columns(colIndex).SortExpression = "" Then
                Continue For
            End If
            ' For the clicked column, NoSort and ASC both move to DESC, and DESC moves to ASC. For
            ' example, clicking column 4 while it shows gridHeaderSortDESC gives class
            ' gridHeaderSortASC, sortfieldId 4|gridHeaderSortASC and OrderBy "expr ASC".
            If e.SortExpression = grdCalendar.Columns(colIndex).SortExpression Then
                If grdCalendar.Columns(colIndex).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                    grdCalendar.Columns(colIndex).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    sortfieldId = CType(colIndex, String) + "|gridHeaderSortDESC"
                    ViewState("OrderBy") = CType(e.SortExpression.ToString(), String) + " DESC"
                ElseIf grdCalendar.Columns(colIndex).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                    grdCalendar.Columns(colIndex).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    sortfieldId = CType(colIndex, String) + "|gridHeaderSortDESC"
                    ViewState("OrderBy") = CType(e.SortExpression.ToString(), String) + " DESC"
                ElseIf grdCalendar.Columns(colIndex).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                    grdCalendar.Columns(colIndex).HeaderStyle.CssClass = "gridHeaderSortASC"
                    sortfieldId = CType(colIndex, String) + "|gridHeaderSortASC"
                    ViewState("OrderBy") = CType(e.SortExpression.ToString(), String) + " ASC"
                Else
                    grdCalendar.Columns(colIndex).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            Else
                grdCalendar.Columns(colIndex).HeaderStyle.CssClass = "gridHeaderNoSort"
            End If
        Next

        ' The saved value has the form column|class|orderby, for example 4|gridHeaderSortASC|name
        ' ASC, keyed by CalFilterSortOrder and the user id. If no branch set sortfieldId, it
        ' concatenates as empty and the value starts with |.
        index = "CalFilterSortOrder|" & Session("gs_user_Id").ToString
        ' Here is the definitation for the Calendar Filter - Sort Order
        ' <ObjectType = 2, ObjectId = user_id, ParentObjectType = page_name, ParentObjectID = "Calendar.Default", SettingName = "CalFilterSortOrder", SettingValue = '4|ASC'>
        ' SettingValue = '4|ASC' represents the column number and the Sorting Order that is associated with it.
        Call mdlGlobalFunctions.gf_WriteSettings("", index, sortfieldId + "|" & ViewState("OrderBy"))

        ' Rebinds with the new OrderBy only if nothing earlier in this request has set a
        ' DataSource.
        If (grdCalendar.DataSource Is Nothing) Then
            fpFillGrid()
        End If

    End Sub

    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' Puts back the display format that fpFillGrid removed from the date boxes, so they render
        ' formatted after every request.
        Call AOCulture.gf_ApplyFormat(AOCulture.Format.SortableDate, txtFromDate, txtdateto)
    End Sub
#End Region

    ''' <summary>
    ''' fpFillGrid reads the page size from this list, so a rebind is all that is needed.
    ''' </summary>
    Protected Sub ddlrowsno_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlrowsno.SelectedIndexChanged
        fpFillGrid()
    End Sub

    ''' <summary>
    ''' Reads the per-user setting that grdCalendar_Sorting writes. With no setting, OrderBy
    ''' defaults to name. For 3|gridHeaderSortASC|name ASC, OrderBy becomes "name ASC" and column 3
    ''' gets gridHeaderSortASC.
    ''' </summary>
    Private Sub fp_getGridSortOrder()
        'The procedure writes the current sort Orderby and ASC/DESC order in the ViewState["OrderBy"]

        Dim index As String
        Dim sSettings As String
        Dim colIndex As Integer

        Try
            ' Format ---- <ObjectType = 2, ObjectId = user_id, ParentObjectType = page_name, ParentObjectID = contact.default, SettingName = 'SortOrder', SettingValue = '3|ASC'>
            index = "CalFilterSortOrder|" + Session("gs_user_Id")
            sSettings = CType(mdlGlobalFunctions.gf_GetSettings("", index, "", "String"), String)
            ' Determine If Setting Is Found For The Current User
            ' If No Record Found, Defaults Will Be Set
            ' Determine If Record Found
            If sSettings = "" Then
                ' There is no broken condition for Calendar...hence no ASC also as no sort order exists
                ViewState("OrderBy") = "name"
            Else
                ' OrderBy is taken before the column part is read. If the index is non-numeric or
                ' out of range, the empty Catch leaves OrderBy set and the header unstyled.
                ViewState("OrderBy") = sSettings.Split("|")(2)  '<--Extract the orderBy into viewstate 
                colIndex = sSettings.Split("|")(0)   '<-- Extract the ColumnNumber
                grdCalendar.Columns(colIndex).HeaderStyle.CssClass = sSettings.Split("|")(1)   '<-- Extract the ASC/DESC

            End If

        Catch ex As Exception
        End Try

    End Sub

   
End Class
