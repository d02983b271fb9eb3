' Runs the document search form and hands its results to the document list or to the report
' center. On load it stops the request if the session marker does not match, restores saved
' control values on first view, and flags report-center requests. Each search button runs a new,
' extended or reduced search. The session keys "PreviousSearchQueryDoc" and
' "dtPreviousSearchTableDoc" carry the last query text and the last result table from one search
' to the next. The result goes out through Search.SearchedDataTable, followed by either a
' client-side record count or a Server.Transfer to the list page.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing.Imaging
Imports System.Web.UI.DataVisualization.Charting

Public Class DocumentsSearch
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Defaults to False on each new page instance; Page_Load sets it before any click handler
    ''' runs, so fp_SearchDocuments sees the current request's origin.
    ''' </summary>
    Dim bRequestFromReport As Boolean


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' On a mismatch the timeout message is written and Response.End stops the request, so
        ' nothing below runs for a stale session.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        Try

            If Not IsPostBack Then
                ' Restores the control values that fp_SearchDocuments saved under
                ' "DocumentSearchControl" after the previous search; on postbacks the posted
                ' values are kept instead.
                Search.gf_InitilizeControlsValues(Me, "DocumentSearchControl")
            End If


            If Search.gb_RequestFromReportCenter Then
                bRequestFromReport = True
                Dim hfRequestFrom = New HiddenField()
                hfRequestFrom.ID = "requestFrom"
                hfRequestFrom.Value = "report"
                pnlmain.Controls.Add(hfRequestFrom)
            End If

        Catch ex As Exception
            Throw
        End Try

        AOCulture.gf_AddDateFormatInfo(Me)
    End Sub


    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' Tags each free-text box with the table its column belongs to; the one variable is
        ' reassigned per table group.
        Dim tableame As String = "project"
        txtproject_number_ft.Attributes.Add("tablename", tableame)
        txtproject_name_ft.Attributes.Add("tablename", tableame)
        tableame = "contact"
        txtcontact_name_ft.Attributes.Add("tablename", tableame)
        tableame = "user_table"
        txtclc_user_name_ft.Attributes.Add("tablename", tableame)
        txtcclc_user_name_ft.Attributes.Add("tablename", tableame)
        txtmclc_user_name_ft.Attributes.Add("tablename", tableame)
        tableame = "email"
        txtemail_sent_on_ft.Attributes.Add("tablename", tableame)
        txtemail_to_ft.Attributes.Add("tablename", tableame)
        txtemail_from_ft.Attributes.Add("tablename", tableame)
        txtemail_cc_ft.Attributes.Add("tablename", tableame)
        txtemail_bcc_ft.Attributes.Add("tablename", tableame)
        txtemail_subject_ft.Attributes.Add("tablename", tableame)
        txtemail_text_body_ft.Attributes.Add("tablename", tableame)
        tableame = "email_attachment"
        txtfilename_original_ft.Attributes.Add("tablename", tableame)
    End Sub


    Protected Sub btnsearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnsearch.Click, btnreduce.Click, btnextend.Click
        'For search and refined search
        Dim searchtype As Button = DirectCast(sender, Button)
        ' Assumes each button's ClientID equals its plain ID; if the buttons sit inside a naming
        ' container, the ClientIDs differ and no case matches.
        Select Case searchtype.ClientID.ToUpper()
            Case "BTNSEARCH"
                fp_SearchDocuments("NEW")
            Case "BTNREDUCE"
                fp_SearchDocuments("REDUCE")
            Case "BTNEXTEND"
                fp_SearchDocuments("EXTEND")
        End Select

    End Sub

    Private Sub fp_SearchDocuments(ByVal pSearchType As String)
        Try


            ' Unless the request is a refined search, the culture-formatted date text is converted
            ' to a system date and then rewritten as MM/dd/yyyy before the search reads the boxes.
            If (Not Me.Request.QueryString("Refined") & "" = "true") Then
                If (Not txtcreate_date.Text.Trim() = "") Then
                    txtcreate_date.Text = gf_GetMeDate(AOCulture.gf_ConvertToSystemDate(txtcreate_date.Text)).ToString()
                    Dim dt1 As Date = CType(txtcreate_date.Text, Date)
                    Dim stDate1 As String = dt1.ToString("MM/dd/yyyy")
                    txtcreate_date.Text = stDate1
                End If
                If (Not txtmodify_date.Text.Trim() = "") Then
                    txtmodify_date.Text = gf_GetMeDate(AOCulture.gf_ConvertToSystemDate(txtmodify_date.Text))
                    Dim dt As Date = CType(txtmodify_date.Text, Date)
                    Dim stDate As String = dt.ToString("MM/dd/yyyy")
                    txtmodify_date.Text = stDate
                End If
            End If

            Dim joinClause As String = ""
            ' The contact join is added to the list's own join clause for NEW, EXTEND and REDUCE
            ' searches alike.
            If txtcontact_name_ft.Text <> "" Then
                ' Needed only when filtering by contact name, because that column lives in the
                ' contact table reached through document_contact.
                joinClause = " LEFT JOIN document_contact dc  ON dc.document_id=Document.document_id LEFT JOIN contact  ON dc.contact_id=contact.contact_id "
            End If
            Dim strNavigatePath As String = ""
            If Not Me.Request.QueryString("Page") Is Nothing Then
                ' The Page query value is passed on so the list opens on the same page.
                strNavigatePath = "../ListForms/DocumentList.aspx?requestFromSearch=true&Page=" & Me.Request.QueryString("Page") & ""
            Else
                strNavigatePath = "../ListForms/DocumentList.aspx?requestFromSearch=true"
            End If

            Dim objSearch As New Search
            'Adding relation in the list which are joined in the above sql query
            objSearch.ListOfRelation.Add("document")
            objSearch.ListOfRelation.Add("document_project")
            objSearch.ListOfRelation.Add("document_contact")
            objSearch.ListOfRelation.Add("project")
            objSearch.ListOfRelation.Add("contact")
            objSearch.ListOfRelation.Add("user_table")
            'End of Adding relations
            Dim [strSearchQuery] As String = String.Empty
            Dim dtResultSet As DataTable = Nothing
            ' With no earlier query there is nothing to extend or reduce, so the search falls back
            ' to NEW.
            If Session("PreviousSearchQueryDoc") = Nothing Then
                pSearchType = "NEW"
            End If
            If (pSearchType = "EXTEND") Then
                Dim dtPrevious As DataTable = Nothing
                ' Uses the cached result table if there is one; otherwise it rebuilds the previous
                ' result by re-running the stored query text.
                If Session("dtPreviousSearchTableDoc") Is Nothing Then
                    dtPrevious = TypeHelper.gf_GetDataTable(Session("PreviousSearchQueryDoc").ToString)
                Else
                    dtPrevious = Session("dtPreviousSearchTableDoc")
                End If
                ' The query text left in strSearchQuery after this call becomes the stored
                ' previous query.
                dtResultSet = objSearch.SearchResultSet(Me, DocumentList.gs_SQL, "Document", DocumentList.gs_JoinClaus + joinClause, DocumentList.gs_WhereClaus, [strSearchQuery], "EXTEND", "")
                If Not dtResultSet Is Nothing Then
                    Session("PreviousSearchQueryDoc") = [strSearchQuery]
                    ' If the tables have no primary key, Merge appends rows and ToTable(True) then
                    ' drops exact duplicates; e.g. 5 previous rows plus 4 new ones, 2 of them
                    ' identical, give 9 merged rows and 7 distinct.
                    dtResultSet.Merge(dtPrevious)
                    Session("dtPreviousSearchTableDoc") = dtResultSet.DefaultView.ToTable(True)
                    Search.SearchedDataTable = Session("dtPreviousSearchTableDoc")

                Else
                    ' When the extend query yields no table, the previous result is shown
                    ' unchanged.
                    Search.SearchedDataTable = DirectCast(dtPrevious, DataTable)
                End If

            ElseIf (pSearchType = "REDUCE") Then

                Dim dtPrevious As DataTable = Nothing
                If Session("dtPreviousSearchTableDoc") Is Nothing Then
                    dtPrevious = TypeHelper.gf_GetDataTable(Session("PreviousSearchQueryDoc").ToString)
                Else
                    dtPrevious = Session("dtPreviousSearchTableDoc")
                End If
                ' The list's default where clause is not passed here, unlike the NEW and EXTEND
                ' calls.
                dtResultSet = objSearch.SearchResultSet(Me, DocumentList.gs_SQL, "Document", DocumentList.gs_JoinClaus + joinClause, String.Empty, [strSearchQuery], "", "")

                If Not dtResultSet Is Nothing Then
                    Session("PreviousSearchQueryDoc") = [strSearchQuery]
                    Dim dtResult As DataTable = Nothing
                    Dim onlyBinResults As System.Collections.Generic.IEnumerable(Of DataRow) =
                              (From b In dtPrevious Select b).Except((From b2 In dtResultSet Select b2), DataRowComparer.Default)

                    ' CopyToDataTable throws on an empty sequence, so an empty result uses a
                    ' column-only Clone instead.
                    If Not onlyBinResults Is Nothing AndAlso onlyBinResults.Count > 0 Then dtResult = onlyBinResults.CopyToDataTable Else dtResult = dtPrevious.Clone()

                    ' When no rows remain, the cached table is an empty table with the same
                    ' columns.
                    Session("dtPreviousSearchTableDoc") = dtResult


                    If Not dtResult Is Nothing Then
                        Search.SearchedDataTable = Session("dtPreviousSearchTableDoc")
                    Else
                        Search.SearchedDataTable = dtPrevious
                    End If
                End If
            ElseIf (pSearchType = "NEW") Then
                ' The stored query and the cached table are replaced, so a later extend or reduce
                ' starts from this search.
                Session("PreviousSearchQueryDoc") = Nothing
                dtResultSet = objSearch.SearchResultSet(Me, DocumentList.gs_SQL, "Document", DocumentList.gs_JoinClaus + joinClause, DocumentList.gs_WhereClaus, [strSearchQuery], "", "")
                Session("PreviousSearchQueryDoc") = [strSearchQuery]
                Session("dtPreviousSearchTableDoc") = Nothing
                Search.SearchedDataTable = dtResultSet
            End If


            ' Saved so Page_Load can refill the controls on the next first view.
            Session("DocumentSearchControl") = objSearch.PageControlsWithValues

            If bRequestFromReport Then
                Dim intRecordCount As Integer = 0
                If (Not (IsNothing(Search.SearchedDataTable))) Then
                    intRecordCount = Search.SearchedDataTable.Rows.Count
                End If
                ' The count comes from the resulting table, merged or reduced where the search
                ' widened or narrowed, and the report center gets that table as its found set.
                If Session("CurrentReportCenterSession") IsNot Nothing Then CType(Session("CurrentReportCenterSession"), ArrayList)(1) = Search.SearchedDataTable
                ' Sends the count to the client function fp_SetRecordCount instead of navigating
                ' to the list.
                ClientScript.RegisterStartupScript(Me.Page.GetType(), "close", "<script>fp_SetRecordCount(" & intRecordCount & ");</script>")
                Search.gb_RequestFromReportCenter = False
            Else
                If (Me.Request.QueryString("AssignDocument") = "y") Then
                    ' For document assignment, the caller's context parameters are carried through
                    ' to the list page.
                    Server.Transfer(strNavigatePath & "&LogPage=" & Me.Request.QueryString("LogPage") & "&cancel=" & Me.Request.QueryString("cancel") & "&_id=" & Me.Request.QueryString("_id") & "&AssignDocument=y&LogID=" & Me.Request.QueryString("LogID") & "&PName= " & Me.Request.QueryString("PName") & "")
                Else
                    Server.Transfer(strNavigatePath)
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub
End Class
