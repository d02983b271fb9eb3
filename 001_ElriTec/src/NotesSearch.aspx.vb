' Runs a notes search form, combining each new search with the previous result kept in Session. On
' load it checks the session, tags the filter textboxes with table names and, on first load,
' restores saved control values. The three buttons all call fp_SearchNotes with a mode: NEW
' replaces the stored result, EXTEND adds rows to it and REDUCE removes rows from it. Afterwards
' the control values are saved for the next visit. The page then either reports the row count to
' client script for the report center or transfers to the notes list.
Option Explicit On
Imports System.Web.UI.WebControls

Public Class NotesSearch
    Inherits System.Web.UI.Page
    Private bRequestFromReport As Boolean
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' A stored ID that differs from the current SessionID, as after a new session starts,
        ' writes the timeout message, and Response.End stops the rest of the page from running.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        ' These hidden fields pass the product flavor and mode to client-side script.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        Dim lsTableName As String = ""
        'Determining table name for sorting and
        'Adding attributes to TextBoxes
        lsTableName = "note_contact"
        ' The contact box also names its companion hidden field next to its table attribute.
        txtcontact_id_ft.Attributes.Add("tablename", lsTableName)
        txtcontact_id_ft.Attributes.Add("HiddenField", "hdncontact_id_ft")

        lsTableName = "project"
        txtproject_number_ft.Attributes.Add("tablename", lsTableName)
        txtproject_name_ft.Attributes.Add("tablename", lsTableName)

        lsTableName = "user_table"
        txtclc_user_name_ft.Attributes.Add("tablename", lsTableName)

        Try
            If Not IsPostBack Then
                ' The security value is fetched once per session and reused by fp_SearchNotes,
                ' which reads its position 38.
                If Session("ProjectSec") Is Nothing Then
                    Session("ProjectSec") = Security.gf_getSecurity(Security.SecModules.Projects)
                End If
                ' This restores control values that fp_SearchNotes saves under this same session
                ' key.
                Search.gf_InitilizeControlsValues(Me, "NotesSearchFindControl")
            End If
            ' This runs on every load, postbacks included, so the flag is set before the click
            ' handler runs, and the dynamic hidden field is re-added because added controls are
            ' not kept across postbacks.
            If Search.gb_RequestFromReportCenter = True Then
                bRequestFromReport = True
                Dim hField As New HiddenField
                hField.ID = "requestFrom"
                hField.Value = "report"
                pnlmain.Controls.Add(hField)
            End If


        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

    End Sub
    ''' <summary>
    ''' The mode is chosen by the uppercased ClientID, so a button whose ClientID differs from its
    ''' bare ID matches no case and the click does nothing.
    ''' </summary>
    Protected Sub btnsearch_Click(sender As Object, e As EventArgs) Handles btnsearch.Click, btnreduce.Click, btnextend.Click
        Dim lsControlName As String = String.Empty
        Dim lButton As Button = CType(sender, Button)
        lsControlName = lButton.ClientID.ToUpper
        Select Case lsControlName
            Case Is = "BTNSEARCH"
                fp_SearchNotes("NEW")
            Case Is = "BTNREDUCE"
                fp_SearchNotes("REDUCE")
            Case Is = "BTNEXTEND"
                fp_SearchNotes("EXTEND")
        End Select
    End Sub
    Protected Sub fp_SearchNotes(pSearchType As String)
        Try
            ' The return URL carries over the current page query value; report center requests
            ' replace it.
            Dim lsReturnURL As String = "../ListForms/NotesList.aspx?requestFromSearch=true&page=" & Request.QueryString("page")
            If Search.gb_RequestFromReportCenter Then
                lsReturnURL = Search.ReportCenterURL
            End If

            Dim lobjSearch As New Search
            lobjSearch.ListOfRelation.Add("user_table")
            lobjSearch.ListOfRelation.Add("note_project")
            lobjSearch.ListOfRelation.Add("project")
            lobjSearch.ListOfRelation.Add("pref_note_type")

            Dim lsSearchCriteria As String = String.Empty
            Dim ldtSearchResult As DataTable = Nothing
            Dim lsSecuritySearch As String = String.Empty

            ' When position 38 of the security value is "0", results are limited to notes created
            ' by the current user, and single quotes are doubled to keep the SQL literal intact.
            If Session("ProjectSec")(38) = "0" Then
                lsSecuritySearch = " Where Notes.created_by_id='" & Session("gs_user_id").ToString.Replace("'", "''") & "'"
            End If

            ' With no saved query, any mode falls back to NEW. In VB an empty string also equals
            ' Nothing, so empty saved criteria force a new search too.
            If Session("PreviousSearchQueryNotes") = Nothing Then
                pSearchType = "NEW"
            End If
            If pSearchType = "EXTEND" Then
                Dim OldResult As DataTable = Nothing
                ' The cached table is used if present; otherwise the previous result is rebuilt
                ' from the saved query string.
                If Session("dtPreviousSearchTableNotes") Is Nothing Then
                    OldResult = TypeHelper.gf_GetDataTable(Session("PreviousSearchQueryNotes").ToString)
                Else
                    OldResult = Session("dtPreviousSearchTableNotes")
                End If
                ldtSearchResult = lobjSearch.SearchResultSet(Me, NotesList.gs_SQL, "note", NotesList.gs_JoinClaus, lsSecuritySearch, lsSearchCriteria, "EXTEND", "")
                If ldtSearchResult IsNot Nothing Then
                    Session("PreviousSearchQueryNotes") = lsSearchCriteria
                    ' Merge appends the old rows, and ToTable(True) keeps distinct rows across all
                    ' columns. For example, 3 new rows and 5 old rows with 2 shared give 6 rows.
                    ldtSearchResult.Merge(OldResult)
                    Session("dtPreviousSearchTableNotes") = ldtSearchResult.DefaultView.ToTable(True)
                    Search.SearchedDataTable = CType(Session("dtPreviousSearchTableNotes"), DataTable)
                Else
                    ' With no new result, the old result is shown and the session cache is left as
                    ' it was.
                    Search.SearchedDataTable = OldResult
                End If
            ElseIf pSearchType = "REDUCE" Then
                Dim OldResult As DataTable = Nothing
                If Session("dtPreviousSearchTableNotes") Is Nothing Then
                    OldResult = TypeHelper.gf_GetDataTable(Session("PreviousSearchQueryNotes").ToString)
                Else
                    OldResult = Session("dtPreviousSearchTableNotes")
                End If
                ldtSearchResult = lobjSearch.SearchResultSet(Me, NotesList.gs_SQL, "note", NotesList.gs_JoinClaus, lsSecuritySearch, lsSearchCriteria, "", "")
                Session("PreviousSearchQueryNotes") = lsSearchCriteria
                If ldtSearchResult IsNot Nothing Then
                    Session("PreviousSearchQueryNotes") = lsSearchCriteria
                    Dim dt As DataTable = Nothing
                    ' Old rows that have an exact all-column match in the new result are dropped.
                    ' For example, 5 old rows with 2 matches leave 3 rows.
                    Dim difRecord As IEnumerable(Of DataRow) = OldResult.AsEnumerable().Except(ldtSearchResult.AsEnumerable(), DataRowComparer.Default)
                    If difRecord IsNot Nothing Then
                        If difRecord.Count > 0 Then
                            dt = difRecord.CopyToDataTable
                        Else
                            dt = OldResult.Clone()
                        End If
                    End If
                    ' If every old row matched, an empty table with the same columns is kept and
                    ' shown.
                    Session("dtPreviousSearchTableNotes") = dt
                    If dt IsNot Nothing Then
                        Search.SearchedDataTable = CType(dt, DataTable)
                    Else
                        ' dt stays Nothing only when difRecord is Nothing.
                        Search.SearchedDataTable = OldResult
                    End If
                End If
            ElseIf pSearchType = "NEW" Then
                Session("PreviousSearchQueryNotes") = Nothing
                lobjSearch.ListOfRelation.AddRange({"note_project", "note_contact", "project", "user_table", "value_lists_values", "note"})
                ldtSearchResult = lobjSearch.SearchResultSet(Me, NotesList.gs_SQL, "note", NotesList.gs_JoinClaus, lsSecuritySearch, lsSearchCriteria, "", "")
                Session("PreviousSearchQueryNotes") = lsSearchCriteria
                ' Clearing the cached table makes a later EXTEND or REDUCE rebuild from the saved
                ' query.
                Session("dtPreviousSearchTableNotes") = Nothing

                Search.SearchedDataTable = ldtSearchResult
            End If

            ' These values are restored on the next first load through
            ' Search.gf_InitilizeControlsValues.
            Session("NotesSearchFindControl") = lobjSearch.PageControlsWithValues
            Session("NotesSearchFindControlHidden") = lobjSearch.PageControlsWithHiddenFields
            If bRequestFromReport = True Then
                Dim nTotalRecord As Integer = 0
                If Not IsNothing(Search.SearchedDataTable) Then
                    nTotalRecord = Search.SearchedDataTable.Rows.Count
                End If
                ' Index 1 of the report center list receives the result table.
                If Session("CurrentReportCenterSession") IsNot Nothing Then CType(Session("CurrentReportCenterSession"), ArrayList)(1) = Search.SearchedDataTable

                ' The startup script hands the row count to the client. The flag is reset so later
                ' loads are not treated as report requests.
                ClientScript.RegisterStartupScript(Me.Page.GetType, "close", "<script>fp_SetRecordCount(" & nTotalRecord & ");</script>")
                Search.gb_RequestFromReportCenter = False
            Else
                ' Server.Transfer ends the request with a ThreadAbortException, which rethrows
                ' after the Catch.
                Server.Transfer(lsReturnURL)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
End Class
