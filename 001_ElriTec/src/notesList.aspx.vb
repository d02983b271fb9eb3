Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class NotesList
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The select list ends with "from " so callers append " Note " and then gs_JoinClaus. Style
    ''' 100 renders a date such as "Jan  5 2024  9:05AM", and RIGHT(...,7) keeps only the time part
    ''' (" 9:05AM"). note_comment is cast to nvarchar(MAX) so it can take part in DISTINCT.
    ''' </summary>
    Public Shared gs_SQL As String = "select distinct note.created_by_id,note.note_id,note.create_date,right(convert(varchar,note.create_date,100),7) as create_Time,value_lists_values.description, project.project_number, project.project_name,convert(nvarchar(MAX),note_comment) as note_comment, [user_table].clc_user_Name,note.clc_contact_name from "
    ''' <summary>
    ''' Left joins keep notes that have no project, contact, user or note type. A note linked to
    ''' several projects or contacts yields one row per link, and DISTINCT only merges rows whose
    ''' selected columns all match.
    ''' </summary>
    Public Shared gs_JoinClaus = " Left join note_project on note_project.note_id=note.note_id Left join note_contact on note_contact.note_id=note.note_id Left join project on note_project.project_id=project.project_id Left Outer Join [user_table] on [user_table].user_id=note.created_by_id  Left Outer Join value_lists_values on value_lists_values.vl_values_id=note.pref_note_type_id "

    ''' <summary>
    ''' A mismatch between the stored ID and the current session ID writes the timeout message and
    ''' ends the response, so nothing below runs for an expired session.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not Page.IsPostBack Then

            ' The Notes security array is fetched once per session; RowDataBound reads positions
            ' 10 and 11 of it.
            If Session("NotesSec") Is Nothing Then
                Session("NotesSec") = Security.gf_getSecurity(Security.SecModules.Notes)
            End If

            ' Only the first request binds here; postbacks rebind through the find, paging and
            ' sorting handlers.
            lf_BindGrid()
        End If
    End Sub

    ''' <summary>
    ''' Picks one of four data sources. _findAll lists every note with no filter. A normal visit (no
    ''' requestFromSearch and no quick find) filters by pid or Contact_Id. pFind runs a quick search
    ''' of txtFind over five columns. A visit from the search page falls through to the last branch.
    ''' </summary>
    Private Sub lf_BindGrid(Optional ByVal _findAll As Boolean = False, Optional ByVal pFind As Boolean = False)
        Dim sWhereClause As String = ""

        ' Quotes are doubled before the value is embedded in the SQL literal.
        If Request.QueryString("pid") IsNot Nothing AndAlso Request.QueryString("pid").ToString() <> "" Then
            sWhereClause = " WHERE note_project.project_id='" & Request.QueryString("pid").Replace("'", "''") & "'"
        End If
        ' When both keys are present this assignment replaces the project filter, so the contact
        ' filter wins.
        If Request.QueryString("Contact_Id") IsNot Nothing AndAlso Request.QueryString("Contact_Id").ToString() <> "" Then
            sWhereClause = " WHERE note_contact.contact_id='" & Request.QueryString("Contact_Id").Replace("'", "''") & "'"
        End If
        ' Stays 0 when nothing set a DataSource, so the client total then shows 0.
        Dim iCount As Single
        If _findAll = True Then
            Search.gf_BindGrid(Me, GrdNotesList, "Note", True, gs_SQL + " Note " + gs_JoinClaus, 15)

        ElseIf Page.Request.QueryString("requestFromSearch") Is Nothing And pFind = False Then
            Search.gf_BindGrid(Me, GrdNotesList, "Note", True, gs_SQL + " Note " + gs_JoinClaus + sWhereClause, 15)
        ElseIf pFind = True Then
            Dim sFields As String() = {"value_lists_values.description", "project.project_number", "project.project_name", "[user_table].clc_user_Name", "note.clc_contact_name"}
            GrdNotesList.DataSource = gf_QuickSearchTable(gs_SQL + " Note " + gs_JoinClaus, " Note", sFields, txtFind.Text.Trim)
            GrdNotesList.DataBind()

        Else
            Search.gf_BindGrid(Me, GrdNotesList, "Note", False, String.Empty, 15)
        End If

        ' Runs after binding to restore the user's saved header styling and sortBy value.
        fp_getGridSortOrder()

        ' The count is taken from the bound DataTable, so it covers every row, not just the
        ' visible page.
        If GrdNotesList.DataSource IsNot Nothing Then
            Dim dt As New DataTable
            dt = GrdNotesList.DataSource
            iCount = dt.Rows.Count
        End If

        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Tot", "gf_SetGridTotalRecords('GrdNotesList', " & iCount & ", 25)", True)
    End Sub

    ''' <summary>
    ''' Every DataBind, including the one after sorting, stores the bound note_id values in session
    ''' key NotelistIDs as a comma-separated list.
    ''' </summary>
    Private Sub GrdNotesList_DataBinding(ByVal sender As Object, ByVal e As System.EventArgs) Handles GrdNotesList.DataBinding
        With GrdNotesList
            gf_SetSessionListID(.DataSource, "note_id", "NotelistIDs", ",")
        End With
    End Sub


    ''' <summary>
    ''' Rebinds in the mode recorded by the find handlers. An unset ViewState flag compares as
    ''' False, which selects the normal filtered listing.
    ''' </summary>
    Private Sub GrdNotesList_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles GrdNotesList.PageIndexChanging
        GrdNotesList.PageIndex = e.NewPageIndex
        lf_BindGrid(CBool(ViewState("FindAll") = True), CBool(ViewState("QuickFind") = True))
    End Sub

    Private Sub GrdNotesList_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles GrdNotesList.RowDataBound

        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim _noteId As String = CType(e.Row.FindControl("hdnnoteid"), HiddenField).Value
            ' The edit button is blocked when flag 10 is "0" for a row created by the current
            ' user, or flag 11 is "0" for a row created by someone else. Otherwise it opens the
            ' detail popup with the note id and creator id.
            If ((Session("NotesSec")(10) = "0" And Session("gs_user_id") = CType(e.Row.FindControl("hdnuserid"), HiddenField).Value) Or (Session("NotesSec")(11) = "0" And Not (Session("gs_user_id") = CType(e.Row.FindControl("hdnuserid"), HiddenField).Value))) Then
                CType(e.Row.FindControl("btnEditNote"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View Notes ','Notes');return false;")


            Else
                CType(e.Row.FindControl("btnEditNote"), ImageButton).Attributes.Add("onclick", "window.open('../Project/ProjectNotesDetailview.aspx?LogPage=Project&FromList=true&noteID=" & _noteId & "&createUserID=" & DirectCast(e.Row.FindControl("hdnuserid"), HiddenField).Value & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=660,width=1108,left=80,top=10');")
            End If

        End If

    End Sub

    ''' <summary>
    ''' First rebinds the current mode so DataSource holds a fresh DataTable, then works out the
    ''' direction, header styles and saved setting, and finally binds a sorted view of that table.
    ''' </summary>
    Private Sub GrdNotesList_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles GrdNotesList.Sorting

        If ViewState("FindAll") = True Then
            lf_BindGrid(True)
        Else
            lf_BindGrid(False, CBool(ViewState("QuickFind") = True))
        End If

        ' Plain toggle. For the clicked column it is overridden below whenever the header carries
        ' one of the three known classes.
        If ViewState("sSortDir") IsNot Nothing AndAlso ViewState("sSortDir").ToString = "Asc" Then
            ViewState("sSortDir") = "Desc"

        Else
            ViewState("sSortDir") = "Asc"
        End If
        ViewState("sortBy") = e.SortExpression
        Dim i As Integer
        Dim sHeaderText As String
        Dim sCssClass As String
        ' Starts at 1, so column 0 is never styled. Columns without a SortExpression keep their
        ' current class.
        For i = 1 To GrdNotesList.Columns.Count - 1
            If GrdNotesList.Columns(i).SortExpression = "" Then
                Continue For
            ElseIf e.SortExpression = GrdNotesList.Columns(i).SortExpression Then
                ' Class cycle for the clicked column: NoSort goes to DESC, ASC to DESC, DESC to
                ' ASC. For example, if column 3 is gridHeaderSortASC, it becomes
                ' gridHeaderSortDESC and sCssClass becomes "3|gridHeaderSortDESC".
                If GrdNotesList.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                    GrdNotesList.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    sCssClass = i & "|" & "gridHeaderSortDESC"
                    ViewState("sSortDir") = "Desc"

                ElseIf GrdNotesList.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                    GrdNotesList.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    sCssClass = i & "|" & "gridHeaderSortDESC"
                    ViewState("sSortDir") = "Desc"

                ElseIf GrdNotesList.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                    GrdNotesList.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC"
                    sCssClass = i & "|" & "gridHeaderSortASC"
                    ViewState("sSortDir") = "Asc"

                Else
                    GrdNotesList.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If


            Else
                GrdNotesList.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
            End If
        Next

        ' Saved per user as "index|cssClass|sortExpression", the format fp_getGridSortOrder splits
        ' apart on load.
        sHeaderText = "ListNotesListSortOrder|" & Session("gs_user_Id").ToString
        gf_WriteSettings("", sHeaderText, sCssClass & "|" & ViewState("sortBy"))

        ' Sorts the table produced by the rebind above, so quick-find and find-all results keep
        ' their filter when sorted.
        Dim SortedView As New DataView(TryCast(GrdNotesList.DataSource, DataTable))
        SortedView.Sort = e.SortExpression & " " & ViewState("sSortDir").ToString()
        GrdNotesList.DataSource = SortedView
        GrdNotesList.DataBind()
    End Sub
    ''' <summary>
    ''' Flags are recorded after binding so that later paging and sorting repeat the unfiltered
    ''' listing.
    ''' </summary>
    Private Sub lnkbtnFindAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkbtnFindAll.Click
        lf_BindGrid(True)
        ViewState("FindAll") = True
        ViewState("QuickFind") = False
    End Sub

    ''' <summary>
    ''' The first query key present decides the target: Contact_id, then requestFromSearch, then
    ''' pid. With none of them the click only posts back.
    ''' </summary>
    Private Sub lnk_return_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnk_return.Click
        If Request.QueryString("Contact_id") IsNot Nothing Then
            Response.Redirect("../Contact/ContactEdit.aspx?ContactId=" & Request.QueryString("Contact_id") & "&Page=" & "Contact" & "&PanelToShow=Contact_Log.aspx" & "&InnerLink=pnlNotes")
        ElseIf Request.QueryString("requestFromSearch") IsNot Nothing Then
            If Request.QueryString("Page") = "Contact" Then
                Response.Redirect("../Search/NotesSearch.aspx?Page=Contact")
            Else
                Response.Redirect("../Search/NotesSearch.aspx?Page=Project")
            End If
        ElseIf Request.QueryString("pid") IsNot Nothing Then
            Response.Redirect("../Project/ProjectDetailView.aspx?pid=" & Request.QueryString("pid") & "&Page=" & "Project" & "&PanelToShow=ProjectLogs.aspx" & "&InnerLink=pnlNotes")
        End If

    End Sub

    ''' <summary>
    ''' Carries the incoming page value onto both find links, using "?" or "&amp;" depending on
    ''' whether the link already has a query. The IndexOf check stops the parameter being appended
    ''' again on each postback.
    ''' </summary>
    Private Sub NotesList_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Dim sPageValue As String = Server.UrlEncode(Request.QueryString("page"))
        Dim sPageText As String = "page=" & sPageValue
        If (Request.QueryString("page") IsNot Nothing) Then
            If notesListFindLink.HRef.IndexOf(sPageText) = -1 Then
                If notesListFindLink.HRef.IndexOf("?") = -1 Then
                    notesListFindLink.HRef = notesListFindLink.HRef & "?page=" & sPageValue
                Else
                    notesListFindLink.HRef = notesListFindLink.HRef & "&page=" & sPageValue
                End If
            End If
            If notesListReFindLink.HRef.IndexOf(sPageText) = -1 Then
                If notesListReFindLink.HRef.IndexOf("?") = -1 Then
                    notesListReFindLink.HRef = notesListReFindLink.HRef & "?page=" & sPageValue
                Else
                    notesListReFindLink.HRef = notesListReFindLink.HRef & "&page=" & sPageValue
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the saved "index|cssClass|sortExpression" setting for the current user. For example,
    ''' "2|gridHeaderSortASC|project_name" sets sortBy to project_name and styles column 2 as
    ''' ascending.
    ''' </summary>
    Private Sub fp_getGridSortOrder()
        Dim sCssClass As String, iCellNo As Integer
        Try
            Dim sSubKey As String
            Dim sSettingsGroup As String = ""
            sSubKey = "ListNotesListSortOrder|" + Session("gs_user_Id")
            sCssClass = gf_GetSettings(sSettingsGroup, sSubKey, "", "String")

            ' With no saved setting the default sort key is note_comment and no header style is
            ' changed.
            If sCssClass = "" Then
                ViewState("sortBy") = "note_comment"
                Exit Sub
            End If


            ' A malformed value (too few parts or a bad index) throws here or below and is
            ' swallowed by the empty Catch, which leaves whatever was already assigned.
            ViewState("sortBy") = sCssClass.Split(CChar("|"))(2)

            iCellNo = CInt(sCssClass.Split(CChar("|"))(0))
            GrdNotesList.Columns(iCellNo).HeaderStyle.CssClass = sCssClass.Split(CChar("|"))(1)

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Flags are set so that paging and sorting keep running the quick search.
    ''' </summary>
    Private Sub cmdFind_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdFind.Click
        lf_BindGrid(False, True)
        ViewState("FindAll") = False
        ViewState("QuickFind") = True
    End Sub

    Private Sub lnkPrintNotelist_Click(sender As Object, e As EventArgs) Handles lnkPrintNotelist.Click
        Try

            Dim sReportName As String = "Note List"
            ' Selects the notes whose ids are in the comma list held in session key NoteListIDs.
            Dim sSelcFormula As String = "NOTEID IN (" & Session("NoteListIDs") & ")"
            Dim ssessionKey As String = "ReportDocument_" & sReportName
            Dim sReportParam As String

            ' The viewer popup opens only when PrintReport returns an empty string and a report
            ' document exists in session under "ReportDocument_Note List". The viewer receives
            ' that session key URL-encoded.
            If report.PrintReport(sReportName, 0, sReportParam, Nothing, Nothing, Nothing, False, sSelcFormula, "") = String.Empty AndAlso Session(ssessionKey) IsNot Nothing Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", "<script language=Javascript>window.open('../ReportCenter/ReportView.aspx?SessionName=" & Server.UrlEncode(ssessionKey) & _
                                                                                      "','_Blank'," & "'status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
            End If

        Catch ex As Exception
            ' Any failure while building the report becomes a client alert instead of an error
            ' page.
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "RptErr", "alert('Unable to generate the report.');", True)
        End Try
    End Sub

End Class
