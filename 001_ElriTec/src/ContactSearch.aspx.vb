' Runs the contact search form. On load it checks the session, restores the last criteria and
' marks report-center requests, and before rendering it tags each criteria control with the table
' it searches. The search, reduce and extend buttons all route to fp_SearchContact, which either
' runs a new query or combines a new result with the previous one kept in session: a merge for
' extend and a set difference for reduce. The result is published through Search.SearchedDataTable
' and the criteria are saved for the next visit. Control then either returns a record count to the
' report center or transfers to the contact list page.
Imports System
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class ContactSearch
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Base URL of the transfer target; the transfers at the end of fp_SearchContact append the
    ''' caller's query-string values to it.
    ''' </summary>
    Dim gs_RedirectURl = "../contact/ContactList.aspx?requestFromSearch=true&Page=Contact"
    ''' <summary>
    ''' As an instance field it starts False on every request, so Page_Load must set it before the
    ''' click handler reads it.
    ''' </summary>
    Dim bRequestFromReport As Boolean
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A session whose stored ID differs from the current session id is treated as expired; the
        ' message is written and Response.End stops the page before any control is touched.
        If (Session("ID") <> Session.SessionID) Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        ' These date-range controls are tagged here rather than in Page_PreRender, so they carry
        ' their table name before a click handler runs on a postback.
        drscreate_date_ft.Attributes.Add("tablename", "address")
        drsmodify_date_ft.Attributes.Add("tablename", "address")
        Try
            If (Not IsPostBack) Then
                ' Only on first load: restores criteria using the same session key that
                ' fp_SearchContact fills with the last search's control values.
                Search.gf_InitilizeControlsValues(Me, "ContactSearchFindControl")
                ' Set only on first load; view state carries the text across postbacks.
                chkflag_for_search_ft.Text = Contact.gf_GetMACSetting()
                'Request from reportcenter       
            End If

            ' This sits outside the IsPostBack check because neither the flag nor a dynamically
            ' added control survives a postback on its own, so the hidden requestFrom field is
            ' recreated in pnlmain on each request.
            If (Search.gb_RequestFromReportCenter) Then
                bRequestFromReport = True
                Dim HiddenField As New HiddenField()
                HiddenField.ID = "requestFrom"
                HiddenField.Value = "report"
                pnlmain.Controls.Add(HiddenField)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Click handlers run before PreRender, so during a search these controls hold the attributes
    ''' restored from an earlier request, not the ones added here.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' s_TableName is reassigned before each group, so a control's table depends on which group
        ' it is placed in.
        Dim s_TableName As String = "user_sync_contact"
        chkflag_for_search_ft.Attributes.Add("tablename", s_TableName)
        s_TableName = "address"
        txtsalutation_ft.Attributes.Add("tablename", s_TableName)
        txtfirst_name_ft.Attributes.Add("tablename", s_TableName)
        txtmiddle_initial_ft.Attributes.Add("tablename", s_TableName)
        txtlast_name_ft.Attributes.Add("tablename", s_TableName)
        txtcompany_name_ft.Attributes.Add("tablename", s_TableName)
        txtaddress1_ft.Attributes.Add("tablename", s_TableName)
        txtaddress2_ft.Attributes.Add("tablename", s_TableName)
        txtcity_ft.Attributes.Add("tablename", s_TableName)
        txtstate_ft.Attributes.Add("tablename", s_TableName)
        txtzip_ft.Attributes.Add("tablename", s_TableName)
        txtcountry_ft.Attributes.Add("tablename", s_TableName)
        ' MatchType "exect" is set only on salutation here and on project number and name below;
        ' other controls get no MatchType attribute.
        txtsalutation_ft.Attributes.Add("MatchType", "exect")
        chkdirectory_flag_ft.Attributes.Add("tablename", s_TableName)
        chkbilling_flag_ft.Attributes.Add("tablename", s_TableName)
        chkmailing_flag_ft.Attributes.Add("tablename", s_TableName)
        chksync_flag_ft.Attributes.Add("tablename", s_TableName)

        s_TableName = "communications"

        txtcommunication_type_id_ft.Attributes.Add("tablename", s_TableName)
        txtdescription_ft.Attributes.Add("tablename", s_TableName)
        txtextension_ft.Attributes.Add("tablename", s_TableName)
        s_TableName = "contact_misc"
        txtnotes_secure_ft.Attributes.Add("tablename", s_TableName)
        s_TableName = "project"
        txtproject_type_id_fm.Attributes.Add("tablename", s_TableName)
        txtProject_number_fm.Attributes.Add("tablename", s_TableName)
        txtProject_name_fm.Attributes.Add("tablename", s_TableName)
        ' Contact description sits among the project controls but gets its own table name,
        ' contact_Checkbox.
        txtcontactdescription_fm.Attributes.Add("tablename", "contact_Checkbox")
        txtProject_number_fm.Attributes.Add("MatchType", "exect")
        txtProject_name_fm.Attributes.Add("MatchType", "exect")

        s_TableName = "user_table"
        txtclc_user_name_fm.Attributes.Add("tablename", s_TableName)
        modcontact_clc_user_name_fm.Attributes.Add("tablename", s_TableName)
    End Sub
    Protected Sub btnsearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnsearch.Click, btnextend.Click, btnreduce.Click
        Dim btn As Button = DirectCast(sender, Button)
        ' The upper-cased ClientID matches a case only when it equals the bare button id; any
        ' other ClientID falls through and no search runs.
        Select Case btn.ClientID.ToUpper
            Case "BTNSEARCH"
                Me.fp_SearchContact("NEW")
            Case "BTNREDUCE"
                Me.fp_SearchContact("REDUCE")
            Case "BTNEXTEND"
                Me.fp_SearchContact("EXTEND")
        End Select

    End Sub


    ''' <summary>
    ''' pSearchType is NEW, EXTEND or REDUCE; the previous query and its result table live in
    ''' session under the Contact keys, and the result ends in Search.SearchedDataTable.
    ''' </summary>
    Private Sub fp_SearchContact(ByVal pSearchType As String)
        Try
            Dim sItemTypeID As String = String.Empty
            ' The typed communication type is saved while the box takes the hidden hndcomtype
            ' value for the query; the saved criteria are switched back to the typed text after
            ' the search.
            sItemTypeID = txtcommunication_type_id_ft.Text
            If (Not String.IsNullOrEmpty(txtcommunication_type_id_ft.Text)) Then
                txtcommunication_type_id_ft.Text = hndcomtype.Value
            End If
            Dim objSearch As New Search
            Dim sLastSearchQuery As String = String.Empty
            Dim dtResult As System.Data.DataTable
            dtResult = Nothing
            ' With no previous query (null, or under VB's Object comparison an empty string),
            ' extend and reduce have nothing to combine with, so they fall back to a new search.
            If (Session("PreviousSearchQueryContact") = Nothing) Then
                pSearchType = "NEW"
            End If

            If pSearchType = "EXTEND" Then
                Dim dtPreviousSearchTable As System.Data.DataTable = Nothing
                ' Every NEW search clears the cached table, so the first extend or reduce after it
                ' rebuilds the previous result by rerunning the saved query.
                If Session("dtPreviousSearchTableContact") Is Nothing Then
                    dtPreviousSearchTable = gf_GetDataTable(Session("PreviousSearchQueryContact").ToString())
                Else
                    dtPreviousSearchTable = DirectCast(Session("dtPreviousSearchTableContact"), System.Data.DataTable)
                End If
                dtResult = objSearch.SearchResultSet(Me, ContactList.gs_SQL, "contact", String.Empty, String.Empty, sLastSearchQuery, "EXTEND", "")
                If dtResult IsNot Nothing Then
                    ' sLastSearchQuery, as it stands after the call, becomes the query to rerun
                    ' later.
                    Session("PreviousSearchQueryContact") = sLastSearchQuery
                    ' Merge followed by ToTable(True) keeps distinct rows over all columns:
                    ' previous rows A,B plus new rows B,C give A,B,C.
                    dtResult.Merge(dtPreviousSearchTable)
                    Session("dtPreviousSearchTableContact") = dtResult.DefaultView.ToTable(True)
                    Search.SearchedDataTable = DirectCast(Session("dtPreviousSearchTableContact"), DataTable)
                Else
                    ' When the search returns Nothing, the previous result is shown unchanged and
                    ' session is left as it was.
                    Search.SearchedDataTable = dtPreviousSearchTable
                End If
            ElseIf pSearchType = "REDUCE" Then
                Dim dtPreviousSearchTable As System.Data.DataTable = Nothing
                If Session("dtPreviousSearchTableContact") Is Nothing Then
                    dtPreviousSearchTable = gf_GetDataTable(Session("PreviousSearchQueryContact").ToString())
                Else
                    dtPreviousSearchTable = DirectCast(Session("dtPreviousSearchTableContact"), System.Data.DataTable)
                End If
                dtResult = objSearch.SearchResultSet(Me, ContactList.gs_SQL, "contact", String.Empty, String.Empty, sLastSearchQuery, "", "")
                ' If the reduce search returns Nothing, neither session nor
                ' Search.SearchedDataTable is changed.
                If dtResult IsNot Nothing Then
                    Session("PreviousSearchQueryContact") = sLastSearchQuery
                    Dim dtReduce As System.Data.DataTable = Nothing
                    ' Except with DataRowComparer compares rows by field values, so rows matching
                    ' the new criteria are removed: previous A,B,C with new result B leaves A,C.
                    Dim query = dtPreviousSearchTable.AsEnumerable.[Except](dtResult.AsEnumerable(), DataRowComparer.Default)
                    If Not query Is Nothing AndAlso query.Count > 0 Then
                        ' CopyToDataTable throws on an empty sequence, which is why the Clone
                        ' branch supplies an empty table with the same columns.
                        dtReduce = query.CopyToDataTable()
                    Else
                        dtReduce = dtPreviousSearchTable.Clone()
                    End If
                    ' If every row was removed, an empty table with the same columns is kept and
                    ' shown.
                    Session("dtPreviousSearchTableContact") = dtReduce
                    If dtReduce IsNot Nothing Then
                        Search.SearchedDataTable = dtReduce
                    Else
                        Search.SearchedDataTable = dtPreviousSearchTable
                    End If
                End If
            ElseIf pSearchType = "NEW" Then
                ' The previous query is cleared before the call and the cached table after it, so
                ' the next extend or reduce starts from this search alone.
                Session("PreviousSearchQueryContact") = Nothing
                dtResult = objSearch.SearchResultSet(Me, ContactList.gs_SQL, "contact", String.Empty, String.Empty, sLastSearchQuery, "", "")
                Session("PreviousSearchQueryContact") = sLastSearchQuery
                Session("dtPreviousSearchTableContact") = Nothing
                Search.SearchedDataTable = dtResult
            End If
            ' Puts the typed communication type back into the saved criteria in place of the
            ' hidden value the query used, and also stores the hidden value under its own id, so
            ' both are present when Page_Load restores the form.
            If Not String.IsNullOrEmpty(sItemTypeID) Then
                If (objSearch.PageControlsWithValues.Keys.Contains(txtcommunication_type_id_ft.ID)) Then
                    objSearch.PageControlsWithValues.Item(txtcommunication_type_id_ft.ID) = sItemTypeID
                End If

                If (Not objSearch.PageControlsWithValues.Keys.Contains(hndcomtype.ID)) Then
                    objSearch.PageControlsWithValues.Add(hndcomtype.ID, hndcomtype.Value)
                End If
            End If
            Session("ContactSearchFindControl") = objSearch.PageControlsWithValues
            ' The count comes from the stored result, the merged or reduced table for extend and
            ' reduce, and the report center gets that table as its found set.
            If bRequestFromReport Then
                Dim resultCount As Integer = 0
                If Not IsNothing(Search.SearchedDataTable) Then
                    resultCount = Search.SearchedDataTable.Rows.Count
                End If
                ' Index 1 of the report center's session ArrayList receives the found table, and
                ' the startup script passes the row count to the client-side fp_SetRecordCount.
                If Session("CurrentReportCenterSession") IsNot Nothing Then CType(Session("CurrentReportCenterSession"), ArrayList)(1) = Search.SearchedDataTable
                ClientScript.RegisterStartupScript(Page.GetType(), "close", "<script>fp_SetRecordCount(" & resultCount & ");</script>")
                ' The flag is read through the Search type in Page_Load, so resetting it keeps
                ' later requests from taking this branch.
                Search.gb_RequestFromReportCenter = False
            Else
                ' Server.Transfer ends the current page, so only the first matching branch runs:
                ' the UserDetails tab, then an event id, then AssignContact, then AddContact,
                ' otherwise the plain list URL.
                If Request.QueryString("_setTab") = "UserDetails" Then
                    Server.Transfer("../Contact/Contactlist.aspx?Page=UserDetails&_setTab=UserDetails&requestFromSearch=true&AssignContact=y&UserId=" + Request.QueryString("UserId"))

                End If
                If (Request.QueryString("pEventID") IsNot Nothing) Then
                    ' Only the first id of a comma-separated pEventID is passed on.
                    Server.Transfer("../Contact/ContactList.aspx?Page=Contact&_setTab=ProjectDetails&requestFromSearch=true&AssignContact=y&pEventID=" & Request.QueryString("pEventID").Split(",")(0))
                End If
                If Request.QueryString("AssignContact") = "y" Then
                    Server.Transfer(gs_RedirectURl & "&LogPage=" & Request.QueryString("LogPage") & "&_id=" & Request.QueryString("_id") & "&AssignContact=y&LogID=" & Request.QueryString("LogID") & "&PName=" & Request.QueryString("PName") & "&_setTab=" & Request.QueryString("_setTab") & "")
                End If
                If Request.QueryString("AddContact") = "y" Then
                    Server.Transfer(gs_RedirectURl & "&LogPage=" & Request.QueryString("LogPage") & "&_id=" & Request.QueryString("_id") & "&AddContact=y&PName=" & Request.QueryString("PName") & "&_setTab=" & Request.QueryString("_setTab") & "")
                Else
                    Server.Transfer(gs_RedirectURl)
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub
End Class
