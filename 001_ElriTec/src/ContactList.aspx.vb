Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient

''' <summary>
''' Lists contacts in a DataGrid as either the current user's own list or all contacts, with search,
''' sorting, paging, delete and printing. When the query string asks for it, the same grid is also
''' used to pick a contact and attach it to an event, a user, a project log or a project. State that
''' must survive postbacks (list type, sort order, SQL text, search results) is kept in ViewState.
''' </summary>
Public Class ContactList
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents pnlBottom As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents txtFinder As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdFind As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents lnkPrint As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnknew As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkcmd_mylist As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkfind As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkrefind As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkfindall As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrintContactlist As Global.System.Web.UI.WebControls.LinkButton
    ''' <summary>
    ''' The code reads the grid by column position: cell 3 holds the contact id, cells 4 to 7 are
    ''' shortened for display, and column 9 is the Add/Assign column. Reordering the columns in the
    ''' markup means updating every one of these indexes.
    ''' </summary>
    Protected WithEvents gridContacts As Global.System.Web.UI.WebControls.DataGrid
    ''' <summary>
    ''' Overwritten for each bound row in gridContacts_ItemDataBound, so after a bind it holds the
    ''' id of the last row. Each row's checkbox script copies the value at the time that row is
    ''' bound.
    ''' </summary>
    Protected WithEvents hiddenContactId As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents HiddenchkStatus As Global.System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' Set to "Add" or "Assign" from the query string on every load, so client script can tell
    ''' which selection mode the grid is in.
    ''' </summary>
    Protected WithEvents HiddenAssign As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents LO As Global.System.Web.UI.WebControls.HiddenField

    ''' <summary>
    ''' Working SQL text for cmdFind_Click: first its count query, then its search query.
    ''' </summary>
    Dim ls_SQL As String = ""
    ''' <summary>
    ''' Filled by cmdFind_Click from gf_GetDataTable2; the other methods use their own local tables.
    ''' </summary>
    Dim dt As DataTable = Nothing
    ''' <summary>
    ''' Shared select list that cmdFind_Click puts in front of its search joins. It ends in " FROM
    ''' ", so the caller must append the table source. primary_com is the first communication
    ''' (sort_order 1) on the contact's tab-1 address, with " x " and the extension added when the
    ''' trimmed extension is not blank. For example, description "D" with extension "12" gives "D x
    ''' 12"; with a blank extension it gives "D".
    ''' </summary>
    Public Shared gs_SQL As String = "SELECT DISTINCT contact.contact_id, contact.clc_flag_active, contact.clc_contact_name_display as contact_name," & _
     "contact.created_by_id,contact.company_name, contact.job_title, contact.contact_type, contact.clc_flag_billing, " & _
     "(SELECT TOP 1  co.description + ISNULL((CASE WHEN LTRIM(RTRIM(co.extension)) >'' THEN ' x ' + co.extension ELSE NULL END), '') " & vbTab & _
     "FROM contact c2 INNER JOIN address a ON c2.contact_id = a.contact_id AND a.tab_number = 1  " & _
     "INNER JOIN communications co ON a.address_id = co.address_id AND co.sort_order = 1 " & _
     "LEFT OUTER JOIN pref_communication_types p ON co.communication_type_id = p.communication_type_id  " & _
     "WHERE c2.contact_id = Convert (varchar(100), contact.contact_id )) primary_com " & _
     " FROM "
    ''' <summary>
    ''' The session guard compares Session("ID") with the live SessionID. On a mismatch it writes
    ''' the timeout message and ends the response, so nothing below runs. The guard is repeated
    ''' inside the Try before the grid is bound.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        AOCulture.gf_SetUserPageView(Me, Security.SecModules.Contacts)

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)


        Try
            ' Column 9 is shown only when the page was opened to pick a contact, meaning
            ' AddContact or AssignContact is present. If both are present, the "Add" label wins
            ' because it is tested first.
            If Request.QueryString("AssignContact") <> Nothing Or Request.QueryString("AddContact") <> Nothing Then
                gridContacts.Columns(9).Visible = True
            Else
                gridContacts.Columns(9).Visible = False
            End If

            If Request.QueryString("AddContact") <> Nothing Then
                gridContacts.Columns(9).HeaderText = "Add"
                HiddenAssign.Value = "Add"
            ElseIf Request.QueryString("AssignContact") <> Nothing Then
                gridContacts.Columns(9).HeaderText = "Assign"
                HiddenAssign.Value = "Assign"
            End If

            If Session("ID") <> Session.SessionID Then
                MaintainScrollPositionOnPostBack = False
                gp_DisplaySessionTimeOutMessage()
                Response.Write(gs_SessionExpireMessageRoot)
                Response.End()
            End If

            ' Only the first request loads the security flags, restores the saved sort and chooses
            ' the list. Session("SecContact") must be set before binding, because
            ' gridContacts_ItemDataBound reads its entries 2 and 3 for each row.
            ' fp_getGridSortOrder runs first so that ViewState("OrderBy") is already in place when
            ' the SQL is built.
            If Me.Page.IsPostBack = False Then
                'added for security
                'Contacts 
                Session("SecContact") = Security.gf_getSecurity(Security.SecModules.Contacts)

                Call fp_getGridSortOrder()

                ' A List value other than "MyList" or "FindAll" binds nothing and leaves ListType
                ' unset.
                If Request.QueryString("List") IsNot Nothing Then
                    If Request.QueryString("List") = "MyList" Then
                        Me.ViewState("ListType") = "MyList"
                        fp_BindContactGrid(False, "MyList")
                    ElseIf Request.QueryString("List") = "FindAll" Then
                        Me.ViewState("ListType") = "All"
                        fp_BindContactGrid(False, "All")
                    End If
                Else
                    ' With no List parameter, the user's own list is tried first and all contacts
                    ' are shown only when that list is empty. The row count is read through a
                    ' late-bound ToTable call on whatever DataSource Search.gf_BindGrid left on
                    ' the grid.
                    fp_BindContactGrid(False, "MyList")
                    Me.ViewState("ListType") = "MyList"
                    If gridContacts.DataSource.ToTable.Rows.Count = 0 Then
                        fp_BindContactGrid(False, "All")
                        Me.ViewState("ListType") = "All"
                    End If
                End If

                Call AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Contacts, "List", "")

            End If
        Catch ex As Exception
            ' Any failure while loading, including the security or binding calls, is reduced to
            ' this one alert.
            Alert.Show("The contact list could not be loaded.")
        End Try


    End Sub
    ''' <summary>
    ''' Binds the grid in one of two ways. When a search table is passed, it is sorted in memory by
    ''' ViewState("OrderBy") and bound directly, with no query. Otherwise SQL is built for the list
    ''' type, optionally ordered, stored in ViewState and handed to Search.gf_BindGrid. Either way,
    ''' the total record count is then pushed to client script. Paging and sorting pass
    ''' ViewState("SearchedDatatable") so search results stay on screen.
    ''' </summary>
    Private Sub fp_BindContactGrid(Optional ByVal bForceBind As Boolean = False, Optional ByVal pListType As String = "", Optional ByVal pSearchDatatable As DataTable = Nothing)

        If pSearchDatatable IsNot Nothing Then
            Dim dtCont = pSearchDatatable
            If dtCont IsNot Nothing Then
                Dim DvCont As New DataView(dtCont)
                If Me.ViewState("OrderBy") IsNot Nothing Then
                    DvCont.Sort = CStr(Me.ViewState("OrderBy"))
                End If
                gridContacts.DataSource = DvCont
                gridContacts.DataBind()
            End If
        Else

            Dim sSQL As String = ""
            Dim dt As New DataTable

            Select Case pListType

                ' "All" joins every contact to the current user's user_contact row with a LEFT
                ' JOIN. clc_flag_active is 1 when the user has the contact in their list and 0
                ' otherwise.
                Case "All"
                    sSQL = "SELECT DISTINCT contact.contact_id," & _
                    "(CASE WHEN UC.user_id ='" & System.Web.HttpContext.Current.Session("gs_user_id") & "' THEN 1  " & _
                   "ELSE 0 END) as clc_flag_active, " & _
                   "contact.clc_contact_name_display as contact_name," & _
                   "contact.created_by_id,contact.company_name, contact.job_title, " & _
                   "contact.contact_type, contact.clc_flag_billing ," & _
                   " (SELECT TOP 1  co.description + " & _
                   "ISNULL((CASE WHEN LTRIM(RTRIM(co.extension)) >'' THEN ' x ' + co.extension ELSE NULL END), '') " & _
                   vbTab & "FROM contact c2 INNER JOIN address a ON c2.contact_id = a.contact_id AND a.tab_number = 1 " & _
                   " INNER JOIN communications co ON a.address_id = co.address_id " & _
                   "AND co.sort_order = 1 LEFT OUTER JOIN pref_communication_types p ON co.communication_type_id = p.communication_type_id " & _
                   " WHERE c2.contact_id = Convert (varchar(100), contact.contact_id )) primary_com " & _
                   " FROM "
                    sSQL = sSQL & "contact  LEFT JOIN  user_contact UC  ON contact.contact_id = UC.contact_id  AND uC.user_id='" & HttpContext.Current.Session("gs_user_id") & "'"

                ' "MyList" (also the default for an empty type) keeps only the user's own
                ' user_contact rows with ol_client_id = 1. The INNER JOIN on the same user id
                ' means clc_flag_active is 1 for every row returned. Any other list type leaves
                ' sSQL empty, so only the ORDER BY text, if any, would be passed on.
                Case "MyList", ""
                    sSQL = "SELECT DISTINCT contact.contact_id," & _
                    "(CASE WHEN UC.user_id ='" & HttpContext.Current.Session("gs_user_id") & "' THEN 1  " & _
                   "ELSE 0 END) as clc_flag_active, " & _
                   "contact.clc_contact_name_display as contact_name," & _
                   "contact.created_by_id,contact.company_name, contact.job_title, " & _
                   "contact.contact_type, contact.clc_flag_billing ," & _
                   " (SELECT TOP 1  co.description + " & _
                   "ISNULL((CASE WHEN LTRIM(RTRIM(co.extension)) >'' THEN ' x ' + co.extension ELSE NULL END), '') " & _
                   vbTab & "FROM contact c2 INNER JOIN address a ON c2.contact_id = a.contact_id AND a.tab_number = 1 " & _
                   " INNER JOIN communications co ON a.address_id = co.address_id " & _
                   "AND co.sort_order = 1 LEFT OUTER JOIN pref_communication_types p ON co.communication_type_id = p.communication_type_id " & _
                   " WHERE c2.contact_id = Convert (varchar(100), contact.contact_id )) primary_com " & _
                   " FROM "
                    sSQL = sSQL & "user_contact UC INNER JOIN contact   ON contact.contact_id = UC.contact_id WHERE UC.user_id = '" & Session("gs_user_id") & "' AND UC.ol_client_id =1"

            End Select
            ' ViewState("OrderBy") already carries the direction, for example "contact_name DESC"
            ' after a sort click or plain "contact_name" by default. strSQL is what
            ' gridContacts_PageIndexChanged later queries.
            If Me.ViewState("OrderBy") IsNot Nothing Then sSQL = sSQL & "  Order By " & Me.ViewState("OrderBy")
            Me.ViewState("strSQL") = sSQL

            Dim sWhere As String = String.Empty


            ' Without requestFromSearch the list SQL is always run. When the page came from a
            ' search, only a forced rebind (a list link or a delete) runs it. Otherwise False and
            ' no SQL are passed, and Search.gf_BindGrid decides what to show.
            If Me.Page.Request.QueryString("requestFromSearch") Is Nothing Then
                Search.gf_BindGrid(Me, gridContacts, "contact", True, sSQL, 26)
            Else
                If bForceBind = True Then
                    Search.gf_BindGrid(Me, gridContacts, "contact", True, sSQL, 26)
                Else
                    Search.gf_BindGrid(Me, gridContacts, "contact", False, String.Empty, 26)
                End If
            End If

            Me.ViewState("sSQL") = sSQL

            'added to make sort conditions work after first time
            If Me.ViewState("OrderBy") IsNot Nothing Then
                ' This in-memory re-sort happens only when the bound source is a DataTable. The
                ' sort string is ViewState("sortBy"), a space, then OrderBy. When sortBy is unset,
                ' this is just OrderBy with a leading space, for example " contact_name DESC".
                Dim dt1 As DataTable = TryCast(gridContacts.DataSource, DataTable)
                If dt1 IsNot Nothing Then

                    Dim dv As New DataView(dt1)
                    dv.Sort = Me.ViewState("sortBy") & " " & Me.ViewState("OrderBy").ToString
                    gridContacts.DataSource = dv
                    gridContacts.DataBind()
                End If

            End If

            ' Clearing the saved search table makes later paging and sorting follow the list SQL
            ' again instead of stale search results.
            Me.ViewState("SearchedDatatable") = Nothing
        End If

        If gridContacts.DataSource IsNot Nothing Then
            Dim iTotRecs As Single

            ' The source's ToString is compared with "DataTable" to choose between a table row
            ' count and a view count. The total is sent to gf_SetGridTotalRecords with 25 as its
            ' third argument, and only when the grid rendered at least one item.
            If (gridContacts.DataSource.ToString = "DataTable") Then
                iTotRecs = TryCast(gridContacts.DataSource, DataTable).Rows.Count
            Else
                iTotRecs = TryCast(gridContacts.DataSource, DataView).Count
            End If

            If gridContacts.Items.Count > 0 Then
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Tot", "gf_SetGridTotalRecords('gridContacts', " & iTotRecs & ", 25)", True)
            End If

        End If

    End Sub

    ''' <summary>
    ''' On every bind, the contact ids of the data source are stored comma-separated in
    ''' Session("ContactListIDs"). lnkPrintContactlist_Click builds its report filter from this, so
    ''' the print reflects whatever list was bound last.
    ''' </summary>
    Private Sub gridContacts_DataBinding(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridContacts.DataBinding
        Call TypeHelper.gf_SetSessionListID(gridContacts.DataSource, "contact_id", "ContactListIDs", ",")
    End Sub

    ''' <summary>
    ''' Contact.Delete returns an empty string on success or a message to show. Guid.Parse throws if
    ''' cell 3 does not hold a GUID, and nothing here catches it.
    ''' </summary>
    Private Sub gridContacts_DeleteCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles gridContacts.DeleteCommand

        'Grab Contact ID
        Dim lsContactId As String = e.Item.Cells(3).Text

        'Try to delete record
        Dim lsMessage As String = Contact.Delete(Guid.Parse(lsContactId))

        If lsMessage = "" Then

            'Delete address records for this contact
            Dim lsSQL As String = "DELETE FROM address WHERE contact_id = '" & lsContactId & "'"

            ' The address and communication rows are removed only after Contact.Delete succeeded.
            ' The grid is then rebound with bForceBind True, so the query runs again even for
            ' pages opened from a search.
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)

            'Delete communication records for this contact
            lsSQL = "DELETE FROM communications WHERE contact_id = '" & lsContactId & "'"

            ' The message is JavaScript-encoded before it is placed inside the alert call, so
            ' quotes in it cannot break the script.
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), lsSQL)

            'Rebind grid
            fp_BindContactGrid(True, Me.ViewState("ListType"))

            'Apply current page index
            gridContacts.CurrentPageIndex = gridContacts.CurrentPageIndex

        Else
            ClientScript.RegisterClientScriptBlock(Me.GetType, "alert", "<script language='javascript'>" & "alert('" & HttpUtility.JavaScriptStringEncode(lsMessage) & "');" & "</script>")

        End If

    End Sub

    ''' <summary>
    ''' The cmdAssign routing works in this order: an event id adds an attendee, a UserDetails tab
    ''' links the contact to a user, a LogID attaches it to a log record, and otherwise it is added
    ''' to the project held in the session. Response.Redirect ends the request, so the UserDetails
    ''' branch never reaches the later checks.
    ''' </summary>
    Private Sub gridContacts_ItemCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles gridContacts.ItemCommand
        'Grab values from selected record, remembering, if new button
        'was pressed, all cells will be empty

        Select Case e.CommandName
            Case "cmdAssign"

                If Me.Page.Request.QueryString("pEventID") IsNot Nothing Then

                    Dim objAttendees As New clsEvent_Attendees

                    With objAttendees
                        ' CInt throws for a non-numeric pEventID, and that exception is not caught
                        ' here.
                        .Event_id_Attendee = CInt(Request.QueryString("pEventID"))
                        .description_Attendee = ""
                        .contact_id_Attendee = e.Item.Cells(3).Text
                        .clc_user_name_Attendee = DirectCast(e.Item.FindControl("lblName"), Label).ToolTip
                    End With

                    ' A False result is read as the contact already being an attendee. The alert
                    ' is shown and the user stays on this page instead of being redirected.
                    If objAttendees.Insert_AssignProjectContactstoAsAttendee("") = False Then
                        Alert.Show("This contact has already been added to this event.")
                        Exit Sub
                    End If

                    Response.Redirect("../Cal/CalendarDetailView.aspx?SelectedTab=EventDetails&pEventID=" & Request.QueryString("pEventID") & "&Page=Calendar")
                Else
                    If Request.QueryString("_setTab") = "UserDetails" Then
                        AssignContactToUser("../Preference/Preference.aspx?Page=Preference", Request.QueryString("UserId"), e.Item.Cells(3).Text)
                    End If

                    If Request.QueryString("LogID") <> Nothing Then
                        AssignContactToLogs(e.Item.Cells(3).Text, Request.QueryString("LogID"), Request.QueryString("PName"))
                    Else
                        ' Falls back to Session("pidOnDemand") when no project id is in the
                        ' session. Guid.Parse below fails if neither value holds a GUID.
                        If Session("pid") Is Nothing Then
                            Session("pid") = Session("pidOnDemand")
                        End If

                        Add_Project_Contacts(Guid.Parse(Session("pid")), Guid.Parse(e.Item.Cells(3).Text), DirectCast(e.Item.FindControl("lblName"), Label).Text)
                    End If

                End If


                'PName helped in assigning contact to Project Logs.
                'PName is the name of page on which log is being set.


        End Select

    End Sub
    ''' <summary>
    ''' For the page named in PName, a count query checks whether the contact is already linked to
    ''' the record given by LogID. A new link row is inserted only when the count is 0, so repeated
    ''' assigns do not duplicate links. The matching detail page is then opened through the client
    ''' function _openAssignedWindows at 1120 by 702. An unrecognised PName leaves url empty, and
    ''' that empty url is still sent to the script. Any error, including a null PName, shows the
    ''' generic alert.
    ''' </summary>
    Private Sub AssignContactToLogs(ByVal ContactId As String, ByVal LogID As String, ByVal PName As String)
        Try
            Dim url As String = ""
            Dim sSQL As String = ""
            If PName.Trim = "ProjectNotesDetailView.aspx" Then
                ' Quotes in the ids are doubled before they go into the literals. CInt on the
                ' scalar expects a numeric string back from gf_ExecuteQueryScalar.
                sSQL = "SELECT " & vbTab & "COUNT(n.note_id) FROM  note_contact n WHERE n.ol_client_id = 1 AND n.note_id = '" & Replace(LogID, "'", "''") & "' AND n.contact_id = '" & Replace(ContactId, "'", "''") & "'"
                Dim s As String = ""
                s = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
                If CInt(s) = 0 Then
                    Dim objNoteContact As New note_contact
                    objNoteContact.note_contact_id = Guid.NewGuid
                    objNoteContact.contact_id = Guid.Parse(ContactId)
                    objNoteContact.ol_client_id = 1
                    objNoteContact.note_id = Guid.Parse(LogID)
                    objNoteContact.Insert_note_contact()
                End If

                url = " ../Project/ProjectNotesDetailView.aspx?noteID=" & LogID & ""
            ElseIf PName.Trim = "ProjectSubmittalDetailView.aspx" Then

                sSQL = "SELECT " & vbTab & "COUNT(S.submittal_id) FROM  submittal_contact S WHERE S.ol_client_id = 1 AND s.submittal_id = '" & Replace(LogID, "'", "''") & "' AND S.contact_id = '" & Replace(ContactId, "'", "''") & "'"
                Dim s As String = ""
                s = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
                If CInt(s) = 0 Then
                    Dim objSubmittalContact As New submittal_contact
                    objSubmittalContact.submittal_contact_id = Guid.NewGuid
                    objSubmittalContact.contact_id = Guid.Parse(ContactId)
                    objSubmittalContact.ol_client_id = 1
                    objSubmittalContact.submittal_id = Guid.Parse(LogID)
                    objSubmittalContact.Insert_submittal_contact()
                End If

                url = " ../Project/ProjectSubmittalDetailView.aspx?submittalID=" & LogID & ""

            ElseIf PName.Trim = "ProjectDrawingDetailView.aspx" Then
                sSQL = "SELECT " & vbTab & "COUNT(d.drawing_id) FROM  drawing_contact d WHERE d.ol_client_id = 1 AND d.drawing_id = '" & Replace(LogID, "'", "''") & "' AND d.contact_id = '" & Replace(ContactId, "'", "''") & "'"
                Dim s As String = ""
                s = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
                If CInt(s) = 0 Then
                    Dim objDrawingcontact As New drawing_contact
                    objDrawingcontact.drawing_contact_id = Guid.NewGuid
                    objDrawingcontact.contact_id = Guid.Parse(ContactId)
                    objDrawingcontact.ol_client_id = 1
                    objDrawingcontact.drawing_id = Guid.Parse(LogID)
                    objDrawingcontact.Insert_drawing_contact()
                End If

                url = " ../Project/ProjectDrawingDetailView.aspx?drawingID=" & LogID & ""
            ElseIf PName.Trim = "ProjectRFIDetailView.aspx" Then

                sSQL = "SELECT " & vbTab & "COUNT(r.rfi_id) FROM  rfi_contact r WHERE r.ol_client_id = 1 AND r.rfi_id = '" & Replace(LogID, "'", "''") & "' AND r.contact_id = '" & Replace(ContactId, "'", "''") & "'"
                Dim s As String = ""
                s = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
                If CInt(s) = 0 Then
                    Dim objRFIContact As New rfi_contact
                    objRFIContact.rfi_contact_id = Guid.NewGuid
                    objRFIContact.contact_id = Guid.Parse(ContactId)
                    objRFIContact.ol_client_id = 1
                    objRFIContact.rfi_id = Guid.Parse(LogID)
                    objRFIContact.Insert_rfi_contact()
                End If

                url = " ../Project/ProjectRFIDetailView.aspx?RFI_ID=" & LogID & ""

            ElseIf PName.Trim = "Document.aspx" Or PName.Trim = "ProjectDocumentInfoView.aspx" Then
                ' For Document.aspx no link row is written. The contact id travels in
                ' Session("ContactId"), and the Documents page is opened with the LogPage value
                ' and an empty docId.
                If PName.Trim = "Document.aspx" Then

                    Session("ContactId") = ContactId
                    url = " ../DocumentManagement/Documents.aspx?Page=" & Request.QueryString("LogPage") & "&docId="
                Else
                    sSQL = "SELECT COUNT(dc.document_id) FROM document_contact dc WHERE dc.ol_client_id = 1 AND dc.document_id = '" & Replace(LogID, "'", "''") & "' AND dc.contact_id = '" & Replace(ContactId, "'", "''") & "'"
                    Dim s As String = ""
                    s = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
                    If CInt(s) = 0 Then
                        Dim objDocumentcontact As New document_contact
                        objDocumentcontact.document_contact_id = Guid.NewGuid
                        objDocumentcontact.contact_id = Guid.Parse(ContactId)
                        objDocumentcontact.ol_client_id = 1
                        objDocumentcontact.document_id = Guid.Parse(LogID)
                        objDocumentcontact.Insert_document_contact()
                    End If

                    url = " ../Project/ProjectDocumentInfoView.aspx?docId=" & LogID & ""
                End If

            ElseIf PName.Trim = "EmailInfo.aspx" Then

                ' EmailInfo keeps the contact id in the session and also links it through
                ' document_contact, treating LogID as the document id.
                Session("ContactId") = ContactId

                sSQL = "SELECT COUNT(dc.document_id) FROM document_contact dc WHERE dc.ol_client_id = 1 AND dc.document_id = '" & Replace(LogID, "'", "''") & "' AND dc.contact_id = '" & Replace(ContactId, "'", "''") & "'"
                Dim s As String = ""
                s = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
                If CInt(s) = 0 Then
                    Dim objDocumentcontact As New document_contact
                    objDocumentcontact.document_contact_id = Guid.NewGuid
                    objDocumentcontact.contact_id = Guid.Parse(ContactId)
                    objDocumentcontact.ol_client_id = 1
                    objDocumentcontact.document_id = Guid.Parse(LogID)
                    objDocumentcontact.Insert_document_contact()
                End If



                url = " ../DocumentManagement/EmailInfo.aspx?id=" & LogID & ""
            End If

            ' Backslashes are turned into forward slashes and the url is JavaScript-encoded before
            ' it is embedded in the call.
            ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, "_go", "_openAssignedWindows('" & HttpUtility.JavaScriptStringEncode(url.Replace("\", "/")) & "',1120,702)", True)

        Catch ex As Exception
            Alert.Show("The contact could not be assigned.")
        End Try
    End Sub
    ''' <summary>
    ''' Links one contact to one user in three steps. First every contact pointing at this user is
    ''' cleared, then the user row is pointed at the new contact, then the new contact is pointed
    ''' back at the user. Clearing first is what stops a previously linked contact from keeping the
    ''' user id. The statements run separately, with no transaction shown, and the redirect ends the
    ''' request.
    ''' </summary>
    Private Sub AssignContactToUser(ByVal url As String, ByVal UserId As String, ByVal contactid As String)

        Dim sSQL As String = "Update contact set user_id = NULL where user_id='" & Replace(UserId, "'", "''") & "'"

        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQL)

        sSQL = "Update user_table set contact_id='" & Replace(contactid, "'", "''") & "' where user_id='" & Replace(UserId, "'", "''") & "'"
        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQL)

        sSQL = "UPDATE contact SET user_id='" & Replace(UserId, "'", "''") & "' WHERE contact_id ='" & Replace(contactid, "'", "''") & "'"

        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQL)

        Response.Redirect(url)
    End Sub


    ''' <summary>
    ''' Header cells get a "Sort by ..." tooltip for each column with a non-blank header. Data cells
    ''' get their full text as a tooltip before the long columns are cut, so truncated text can
    ''' still be read on hover.
    ''' </summary>
    Private Sub gridContacts_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles gridContacts.ItemDataBound

        Dim i As Integer
        Dim iCols As Integer

        If e.Item.ItemType = ListItemType.Header Then
            For i = 0 To gridContacts.Columns.Count - 1
                If gridContacts.Columns(i).HeaderText IsNot Nothing Then 'all columns should display header text
                    If gridContacts.Columns(i).HeaderText.Trim <> "" Then
                        Dim sTip As String = "Sort by " & gridContacts.Columns(i).HeaderText

                        Dim tcHeader As TableCell = e.Item.Cells(i)
                        tcHeader.ToolTip = sTip
                    End If
                End If
            Next
        ElseIf e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            ' The tooltip loop runs before the truncation below, so each tooltip keeps the
            ' untruncated value. Cells that are blank or hold only "&nbsp;" get no tooltip.
            For iCols = 0 To gridContacts.Columns.Count - 1
                'Add mouseover text to cell so in case captions get cut off,
                'the entire caption will be visible
                If e.Item.Cells(iCols).Text IsNot Nothing Then
                    If e.Item.Cells(iCols).Text.Trim <> "" AndAlso e.Item.Cells(iCols).Text <> "&nbsp;" Then
                        e.Item.Cells(iCols).ToolTip = e.Item.Cells(iCols).Text

                    End If
                End If
            Next

            ' The cut-off points differ by column. A 30-character cell 4 becomes 23 characters
            ' plus "..", so 25 in all. A 30-character cell 5 keeps 25 characters and becomes 27. A
            ' 22-character cell 6 or 7 keeps 19 characters and becomes 21.
            If e.Item.Cells(4).Text.Length > 25 Then e.Item.Cells(4).Text = e.Item.Cells(4).Text.Substring(0, 23) & ".."
            If e.Item.Cells(5).Text.Length > 25 Then e.Item.Cells(5).Text = e.Item.Cells(5).Text.Substring(0, 25) & ".."
            If e.Item.Cells(6).Text.Length > 20 Then e.Item.Cells(6).Text = e.Item.Cells(6).Text.Substring(0, 19) & ".."
            If e.Item.Cells(7).Text.Length > 20 Then e.Item.Cells(7).Text = e.Item.Cells(7).Text.Substring(0, 19) & ".."

        End If

        ' This applies to every item type except the header and footer. The edit image navigates
        ' on the client side, passing the row's contact id and the current checked state of
        ' chkStatus.
        If Not (e.Item.ItemType = ListItemType.Footer Or e.Item.ItemType = ListItemType.Header) Then
            CType(e.Item.FindControl("cmd_editContact"), ImageButton).Attributes.Add("onclick", "window.location='../Contact/ContactEdit.aspx?Page=Contact&ContactId=" & e.Item.Cells(3).Text & "&ContactStatus=" & CType(e.Item.FindControl("chkStatus"), CheckBox).Checked & "';")

            'Disable delete button if security not set for this button
            If (Session("SecContact")(2).ToString = "1" And (Session("gs_user_id") = (CType(e.Item.FindControl("hdnContactuserid"), HiddenField)).Value)) Or _
            (Session("SecContact")(3).ToString = "1" And Not (Session("gs_user_id") = (CType(e.Item.FindControl("hdnContactuserid"), HiddenField)).Value)) Then

                ' The delete prompt is attached only when a flag permits it. SecContact entry 2
                ' equal to "1" permits deleting contacts whose hdnContactuserid matches the
                ' current user. Entry 3 equal to "1" permits deleting everyone else's. Otherwise
                ' the button shows the security message and returns false, so no postback happens.
                CType(e.Item.FindControl("cmd_deleteContact"), ImageButton).Attributes.Add("onclick", "javascript: return confirm('Are you sure you want to delete the current Contact record?');")
            Else
                CType(e.Item.FindControl("cmd_deleteContact"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete', 'Contact');return false;")
            End If

            If (e.Item.FindControl("chkStatus") IsNot Nothing) Then
                ' The id is written into the shared hidden field and immediately copied into this
                ' row's onclick string. Each checkbox therefore carries its own contact id, even
                ' though the field ends up holding the last one.
                hiddenContactId.Value = e.Item.Cells(3).Text
                Dim GridChKStatus As CheckBox
                GridChKStatus = CType(e.Item.FindControl("chkStatus"), CheckBox)

                GridChKStatus.Attributes.Add("onclick", "javascript: ContactActiveInactive('" & CType(e.Item.FindControl("chkStatus"), CheckBox).ClientID & "','" & hiddenContactId.Value & "');")
            End If

        End If


    End Sub

    Private Sub gridContacts_PageIndexChanged(ByVal source As Object, ByVal e As DataGridPageChangedEventArgs) Handles gridContacts.PageIndexChanged
        ' A page of strSQL is loaded with the new index first, but fp_BindContactGrid then
        ' replaces the DataSource. The search table is used when one is saved; otherwise the list
        ' SQL is run again.
        gridContacts.DataSource = gf_GetDataTable(CType(Session("cnGlobal"), SqlConnection), Me.ViewState("strSQL"), e.NewPageIndex, 4, Session("MaximumRecords"), True)
        gridContacts.CurrentPageIndex = e.NewPageIndex
        If Me.ViewState("SearchedDatatable") IsNot Nothing Then
            fp_BindContactGrid(False, , Me.ViewState("SearchedDatatable"))
        Else
            fp_BindContactGrid(False, Me.ViewState("ListType"))
        End If

    End Sub

    ''' <summary>
    ''' Opening the edit page without a ContactId starts a new contact.
    ''' </summary>
    Private Sub lnknew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnknew.Click
        Response.Redirect("ContactEdit.aspx?Page=Contact")
    End Sub
#Region "Button Click Event Handlers"

    ''' <summary>
    ''' The sort for the search comes from ViewState("sortBy") when it is set, otherwise
    ''' contact_name. It is stored both as a field name and as a ready "ORDER BY ..." clause that is
    ''' appended to the search SQL.
    ''' </summary>
    Private Sub cmdFind_Click(ByVal sender As Object, ByVal e As ImageClickEventArgs) Handles cmdFind.Click
        If Me.ViewState("sortBy") Is Nothing Then
            Me.ViewState("ContactSortField") = "contact_name"
            Me.ViewState("ContactOrderBY") = "ORDER BY contact_name"
        Else
            Me.ViewState("ContactSortField") = Me.ViewState("sortBy")
            Me.ViewState("ContactOrderBY") = "ORDER BY " & Me.ViewState("sortBy")
        End If

        ' Quotes are doubled so the text can sit inside the N'...' literals below. The original
        ' text is restored at the end of both the success and the error path.
        txtFinder.Text = txtFinder.Text.Replace("'", "''")
        If txtFinder.Text.Trim = "[" Or txtFinder.Text.Trim = "'" Then
            txtFinder.Text = ""
        End If
        If txtFinder.Text <> "" Then
            ' The filter matches the text anywhere in the contact's name, company, job title or
            ' type, in any address field, or in a communication description. The first assignment
            ' ends with "OR " and the next line continues it. Any query that appends this clause
            ' must define the aliases c, a and co.
            Me.ViewState("fs_ContactWhere") = " WHERE contact_name Like N'%" & txtFinder.Text.Trim & "%' OR c.Company_name Like N'%" & txtFinder.Text.Trim & "%' OR job_title  Like N'%" & txtFinder.Text.Trim & "%' OR contact_type  Like N'%" & txtFinder.Text.Trim & "%' OR "
            Me.ViewState("fs_ContactWhere") += " a.Company_name  Like N'%" & txtFinder.Text.Trim & "%' OR address1  Like N'%" & txtFinder.Text.Trim & "%' OR address2  Like N'%" & txtFinder.Text.Trim & "%' OR state  Like N'%" & txtFinder.Text.Trim & "%' OR city  Like N'%" & txtFinder.Text.Trim & "%' OR country  Like N'%" & txtFinder.Text.Trim & "%' OR zip   Like N'%" & txtFinder.Text.Trim & "%' OR Co.Description Like N'%" & txtFinder.Text.Trim & "%' "
        Else
            Me.ViewState("fs_ContactWhere") = ""
        End If

        If txtFinder.Text <> "" Then
            ' Grouping by contact_id counts each matching contact once, even when several
            ' addresses or communications match. An empty box produces the WHERE 1=2 query, which
            ' counts 0, so it goes through the zero-result branch below.
            ls_SQL = "SELECT Count(*) FROM (SELECT c.contact_id FROM contact c " & _
                     "LEFT JOIN  address a ON a.contact_id=c.contact_id " & _
                     "LEFT JOIN Communications co ON a.address_id=co.address_id " & Me.ViewState("fs_ContactWhere") & " Group By c.Contact_id) cCount"
        Else
            ls_SQL = "SELECT Count(contact_id) FROM contact  WHERE 1=2;"
        End If

        Dim cm As New SqlCommand(ls_SQL, CType(Session("cnGlobal"), SqlConnection))
        Try
            ' Appending "" turns a null scalar into an empty string, and Val of that is 0.
            Dim liVal As Integer = CInt(Val(cm.ExecuteScalar & ""))

            ' With no matches, the alert is queued and the previous list SQL plus the ORDER BY is
            ' loaded into dt. The page index and selection are reset and the box is cleared. The
            ' grid's DataSource is not reassigned in this branch.
            If liVal = 0 Then 'No data returned, rebind data for last list viewed
                cm.Dispose()

                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ContactList), "Alert Message", "<script language=Javascript>" & " alert('" & _
                            "Your search did not return any data. " & _
                            "Please enter correct search value. " & _
                            "To display data without any search criterion, leave the search box blank and click on Find." & _
                        "'); " & _
                        "</script>")

                Me.ViewState("fs_ContactsSQL") = Me.ViewState("strSQL") & Me.ViewState("ContactOrderBY") & ";"

                gridContacts.CurrentPageIndex = 0
                dt = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), Me.ViewState("fs_ContactsSQL"))

                gridContacts.SelectedIndex = -1

                txtFinder.Text = ""

                Exit Sub
            Else
                ' The match count becomes the grid's virtual item count.
                gridContacts.VirtualItemCount = liVal

            End If

            ' The search SQL joins the shared select list to a derived table (cfilter) of the
            ' distinct matching contact ids. The communications join inside it is limited to
            ' sort_order 1 rows. Filtering through cfilter keeps one grid row per contact,
            ' whatever the number of matching addresses.
            ls_SQL = gs_SQL & " Contact INNER JOIN (SELECT DISTINCT c.contact_id FROM Contact c LEFT JOIN address a " & _
                     "on c.Contact_id=a.Contact_id LEFT JOIN  "
            ls_SQL += " (Select *  FROM Communications WHERE Sort_order=1) co ON co.address_id=a.address_id " & Me.ViewState("fs_ContactWhere") & ") cfilter ON  cfilter.Contact_id=Contact.Contact_id "

            'Save current SQL statement for grid binding when using paging
            Me.ViewState("fs_ContactsSQL") = ls_SQL & Me.ViewState("ContactOrderBY") & ";"

            'bind the data grid to the SQL command
            gridContacts.CurrentPageIndex = 0
            dt = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), Me.ViewState("fs_ContactsSQL"))

            ' The result table is also kept in ViewState, so later paging and sorting re-sort
            ' these rows in memory through fp_BindContactGrid instead of running the search again.
            gridContacts.DataSource = dt
            Me.ViewState("SearchedDatatable") = dt
            gridContacts.DataBind()

            Me.ViewState("sSQL") = ls_SQL

            ' A second empty check covers a search SQL that returns no rows even though the count
            ' query found matches.
            Dim liRows As Int16 = dt.Rows.Count


            If liRows = 0 Then 'No data returned, rebind data for last list viewed
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ContactList), "Alert Message", "<script language=Javascript>" & " alert('" & _
                            "Your search did not return any data. " & _
                            "Please enter correct search value. " & _
                            "To display data without any search criterion, leave the search box blank and click on Find." & _
                        "'); " & _
                        "</script>")

            End If

            gridContacts.SelectedIndex = -1

            cm.Dispose()
            cm = Nothing
            txtFinder.Text = txtFinder.Text.Replace("''", "'")
        Catch ex As Exception
            ' On failure the command is disposed and the box text is restored before the generic
            ' alert.
            If cm IsNot Nothing Then cm.Dispose()
            txtFinder.Text = txtFinder.Text.Replace("''", "'")
            Alert.Show("The search could not be completed.")
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Forces a rebind of the current user's list, even on pages opened from a search.
    ''' </summary>
    Protected Sub lnkcmd_mylist_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkcmd_mylist.Click
        Me.ViewState("vs_flagactive") = 1
        Me.ViewState("ListType") = "MyList"
        fp_BindContactGrid(True, Me.ViewState("ListType"))
    End Sub
    ''' <summary>
    ''' Forces a rebind of all contacts.
    ''' </summary>
    Protected Sub lnkfindall_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkfindall.Click
        Me.ViewState("vs_flagactive") = 0
        Me.ViewState("ListType") = "All"
        fp_BindContactGrid(True, Me.ViewState("ListType"))
    End Sub
    ''' <summary>
    ''' Runs the same invoice count query for every grid item, using ViewState("ContactId") each
    ''' time. It sets the whole grid's ItemStyle back colour to red when the scalar comes back
    ''' non-empty. The Return statement returns the function's own implicit value.
    ''' </summary>
    Private Function setgridrowscolors()
        Dim i As Integer = 0
        For i = 0 To gridContacts.Items.Count - 1

            Dim strValue As String = ""

            strValue = "SELECT COUNT(I.contact_id) FROM invoice I LEFT JOIN transaction_table T ON I.contact_id=T.contact_id WHERE I.contact_id='" & Me.ViewState("ContactId") & "'"

            strValue = gf_ExecuteQueryScalar(strValue, HttpContext.Current.Session("cnGlobal"))

            If strValue & "" <> "" Then
                gridContacts.ItemStyle.BackColor = Drawing.Color.Red
            End If


        Next
        Return setgridrowscolors
    End Function
    ''' <summary>
    ''' Puts a contact on the project prjid. Unless AddContact is "y", the contact must have at
    ''' least one address with billing_flag = 1. AddContact inserts a project_contact row when none
    ''' exists yet. AssignContact makes the contact the project's contact and copies it onto the
    ''' project's invoices and transactions. Both paths end by redirecting to the project page with
    ''' its number and name.
    ''' </summary>
    Private Sub Add_Project_Contacts(ByVal prjid As Guid, ByVal contactid As Guid, ByVal contactname As String)

        Try
            Dim sSQL As String

            Dim flag As Boolean = False
            Dim sprjNUm As String
            Dim sprjName As String
            Dim oProjects As New Project
            If Request.QueryString("AddContact") <> "y" Then
                sSQL = "select count(billing_flag)as billing_flag  from address where contact_id='" & contactid.ToString & "' and billing_flag=1;"
                sSQL = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
                ' An empty scalar is treated as 0, so a contact without billing addresses is
                ' refused and the method exits before any write.
                If sSQL = "" Then sSQL = "0"
                If CInt(sSQL) < 1 Then
                    Alert.Show("Non billing contact cannot be assigned to a project")
                    Exit Sub
                End If

            End If

            sSQL = "SELECT project_number,project_name FROM project WHERE project_id='" & prjid.ToString & "';"

            Dim dtname As New DataTable
            dtname = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sSQL)

            Dim sprj As String = prjid.ToString
            ' Rows(0) throws when the project id matches nothing; the outer Catch turns that into
            ' the alert.
            sprjName = CStr(dtname.Rows(0)("project_name"))
            sprjNUm = CStr(dtname.Rows(0)("project_number"))

            Dim setab As String
            setab = Request.QueryString("_setTab")

            Dim objProjectContact As New project_contact
            objProjectContact.project_contact_id = Guid.NewGuid
            objProjectContact.contact_id = contactid
            objProjectContact.is_active = 1

            If Request.QueryString("AddContact") <> Nothing Then
                sSQL = ""
                sSQL = "SELECT COUNT(contact_id) FROM project_contact WHERE contact_id='" & contactid.ToString & "' AND project_id='" & prjid.ToString & "'"
                sSQL = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
                ' An existing link for this contact and project skips the insert entirely. Adding
                ' the same contact twice leaves one row.
                If CInt(sSQL) > 0 Then
                    flag = True
                End If
                If flag = False Then
                    objProjectContact.ol_client_id = 1
                    objProjectContact.project_id = prjid

                    sSQL = "SELECT COUNT(contact_id) FROM project_contact WHERE project_id='" & prjid.ToString & "'"
                    sSQL = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
                    If sSQL = "" Then sSQL = "0"
                    ' The first contact added to a project that has no contacts becomes its
                    ' default (is_default 1). Every later one is not.
                    If CInt(sSQL) = 0 Then
                        objProjectContact.is_default = 1
                    Else
                        objProjectContact.is_default = 0
                    End If

                    Dim strSQL As String
                    strSQL = "SELECT max(sort_order) FROM project_contact WHERE ol_client_id = 1 AND project_id='" & prjid.ToString & "';"

                    Dim tmp As String = gf_ExecuteQueryScalar(strSQL, HttpContext.Current.Session("cnGlobal"))

                    ' An empty max means the project has no contacts yet, so the sort order starts
                    ' at 1. Otherwise it follows the highest existing value; for example, a
                    ' current max of 3 gives 4.
                    If tmp = "" Then
                        'This is a contact being assigned to a project that has no contacts.
                        'Make this new contact the default
                        objProjectContact.sort_order = 1
                    Else
                        'Increment the last sort order by one
                        objProjectContact.sort_order = CInt(tmp) + 1
                    End If

                    objProjectContact.Insert_project_contact()
                End If
            End If

            ' The project, its invoices, transaction_items and transaction_table rows are all
            ' pointed at the new contact. Only the name written to transaction_table has its
            ' quotes doubled.
            If Request.QueryString("AssignContact") <> Nothing Then
                oProjects.contact_id = contactid
                oProjects.clc_contact_name = contactname
                oProjects.Update_project(prjid, False)


                'Update any invoice, transaction_table or transaction_items records connected to this project with 
                'the newly assigned contact

                sSQL = "UPDATE invoice SET contact_id='" & contactid.ToString & "' WHERE project_id='" & prjid.ToString & "'"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQL)

                sSQL = "UPDATE transaction_items SET contact_id='" & contactid.ToString & "' WHERE project_id='" & prjid.ToString & "'"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQL)

                sSQL = "UPDATE transaction_table SET contact_id='" & contactid.ToString & "',clc_contact_name='" & Replace(contactname, "'", "''") & "' WHERE project_id='" & prjid.ToString & "'"
                gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQL)

                sSQL = ""
                sSQL = "SELECT COUNT(contact_id) FROM project_contact WHERE contact_id='" & contactid.ToString & "' AND project_id='" & prjid.ToString & "'"
                sSQL = gf_ExecuteQueryScalar(sSQL, HttpContext.Current.Session("cnGlobal"))
                ' If the assigned contact is not yet in the project's list, it is added as a
                ' non-default contact with sort_order 1. Existing sort orders are not adjusted.
                If CInt(sSQL) <= 0 Then

                    objProjectContact.is_default = 0
                    objProjectContact.ol_client_id = 1
                    objProjectContact.project_id = prjid
                    objProjectContact.sort_order = 1

                    objProjectContact.Insert_project_contact()
                End If

            End If
            Response.Redirect("../Project/ProjectDetailView.aspx?pid=" & sprj & "&pnum= " & HttpUtility.UrlEncode(sprjNUm) & "&pname=" & HttpUtility.UrlEncode(sprjName) & "&_setTab=" & setab & "&Page=Project")

        Catch ex As System.Threading.ThreadAbortException
            ' Response.Redirect ends the request by raising ThreadAbortException. Rethrowing it
            ' here keeps a completed redirect from being reported as a failed assignment.
            Throw
        Catch ex As Exception
            Alert.Show("The contact could not be assigned to the project.")
        End Try
    End Sub

    ''' <summary>
    ''' The sort field and direction are worked out in two passes. The first pass toggles against
    ''' the last sort field (same field flips ASC/DESC, a new field starts DESC). The header loop
    ''' then overrides the direction from the clicked column's CSS state: NoSort and ASC go to DESC,
    ''' and DESC goes to ASC. The result is saved per user as "index|cssclass|OrderBy" and the grid
    ''' is rebound.
    ''' </summary>
    Private Sub gridContacts_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridContacts.SortCommand
        Dim i As Integer
        Dim strCellHdr As String
        Dim strListCode As String
        Dim strCellHdrIndex As String

        If Me.ViewState("fs_LastSortField") = e.SortExpression.ToString() Then
            If Me.ViewState("fs_LastSortOrder") = "ASC" Then
                Me.ViewState("OrderBy") = e.SortExpression.ToString() + " DESC"
                Me.ViewState("fs_LastSortOrder") = "DESC"
            Else
                Me.ViewState("OrderBy") = e.SortExpression.ToString() + " ASC"
                Me.ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            Me.ViewState("OrderBy") = e.SortExpression.ToString() + " DESC"
            Me.ViewState("fs_LastSortField") = e.SortExpression.ToString()
            Me.ViewState("fs_LastSortOrder") = "DESC"
        End If

        ' The loop starts at column 1, so column 0's header style is never changed. Columns
        ' without a sort expression are skipped.
        For i = 1 To gridContacts.Columns.Count - 1
            If gridContacts.Columns(i).SortExpression = "" Then Continue For

            If e.SortExpression = gridContacts.Columns(i).SortExpression Then

                If gridContacts.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                    gridContacts.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    strCellHdr = CStr(i) & "|" & "gridHeaderSortDESC"
                    Me.ViewState("OrderBy") = e.SortExpression.ToString() + " DESC"
                ElseIf gridContacts.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                    gridContacts.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    strCellHdr = CStr(i) & "|" & "gridHeaderSortDESC"
                    Me.ViewState("OrderBy") = e.SortExpression.ToString() + " DESC"
                ElseIf gridContacts.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                    gridContacts.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC"
                    strCellHdr = CStr(i) & "|" & "gridHeaderSortASC"
                    Me.ViewState("OrderBy") = e.SortExpression.ToString() + " ASC"
                Else 'don't sort if cssclass not recognized
                    gridContacts.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"

                End If
            Else
                gridContacts.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"

            End If

        Next

        ' Clicking column 2 with expression contact_name while its header is NoSort saves
        ' "2|gridHeaderSortDESC|contact_name DESC" under "ContactListSortOrder|" plus the user id.
        ' fp_getGridSortOrder reads that back on the next first load.
        strListCode = "ContactListSortOrder" & "|" & Session("gs_user_Id").ToString()
        strCellHdrIndex = strCellHdr & "|" & Me.ViewState("OrderBy")
        Call gf_WriteSettings("", strListCode, strCellHdrIndex)
        If Me.ViewState("SearchedDatatable") IsNot Nothing Then
            fp_BindContactGrid(False, , Me.ViewState("SearchedDatatable"))
        Else
            fp_BindContactGrid(False, Me.ViewState("ListType"))
        End If

    End Sub

    ''' <summary>
    ''' Restores the saved sort. An empty setting defaults to contact_name. Otherwise the parts are
    ''' column index, CSS class and OrderBy; for example, "2|gridHeaderSortDESC|contact_name DESC"
    ''' sets OrderBy to "contact_name DESC" and column 2's header class to DESC. Parsing errors are
    ''' swallowed. Because OrderBy is set before the index is parsed, a bad index can leave OrderBy
    ''' restored with the header unchanged.
    ''' </summary>
    Private Sub fp_getGridSortOrder()
        Try
            Dim sBlank As String = ""

            Dim sColIndex As String
            Dim iColIndex As Integer
            sColIndex = gf_GetSettings(sBlank, "ContactListSortOrder|" + Session("gs_user_Id"), "", "String")
            If sColIndex = "" Then
                Me.ViewState("OrderBy") = "contact_name"
            Else
                Me.ViewState("OrderBy") = sColIndex.Split("|")(2)
                iColIndex = CType(sColIndex.Split("|")(0), Integer)
                gridContacts.Columns(iColIndex).HeaderStyle.CssClass = sColIndex.Split("|")(1)
            End If
        Catch ex As Exception
        End Try


    End Sub


    ''' <summary>
    ''' Prints the Contact List report, filtered to the ids stored in Session("ContactListIDs") by
    ''' the last grid bind and sorted on CONLAST. An empty return from report.PrintReport is treated
    ''' as success. The viewer window opens only if a report document is found in the session under
    ''' "ReportDocument_Contact List". Any error is silently ignored.
    ''' </summary>
    Private Sub lnkPrintContactlist_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintContactlist.Click
        Try
            Dim strResult As String

            Dim sRptTitle As String = "Contact List"
            Dim sWhere As String = "CONID IN (" & Session("ContactListIDs") & ")"

            Dim rptSesionName As String = "ReportDocument_" & sRptTitle

            'Direct to report open page
            If report.PrintReport(sRptTitle, 0, strResult, Nothing, Nothing, Nothing, False, sWhere, "CONLAST") = String.Empty Then
                ' The session key is URL-encoded because the report title in it contains a space.
                If Session(rptSesionName) IsNot Nothing Then
                    Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", "<script language=Javascript>" & _
                                        "window.open('../ReportCenter/ReportView.aspx?SessionName=" & Server.UrlEncode(rptSesionName) & _
                                                 "','_Blank','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
                End If

            End If

        Catch ex As Exception

        End Try
    End Sub
End Class
