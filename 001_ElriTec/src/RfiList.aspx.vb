Imports System.Data
Imports System.Data.SqlClient

Public Class RFIList
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shared select list used by every query on this page; it ends with "from", so callers append
    ''' the table name and then the join clause, as in gs_SQL + " Rfi " + gs_JoinClaus + sWhere.
    ''' </summary>
    Public Shared gs_SQL = "select rfi_project.project_id,rfi.created_by_id,rfi.rfi_id," _
                    & "rfi.clc_due_date,project.project_number,project.project_name,rfi.description from "
    ''' <summary>
    ''' Left outer joins keep RFIs that have no project or contact link; the rc alias is what the
    ''' Contact_Id filter in lf_BindGrid refers to.
    ''' </summary>
    Public Shared gs_JoinClaus = " left outer join rfi_project on rfi_project.rfi_id=rfi.rfi_id " _
                          & "left outer join rfi_contact rc on rc.rfi_id=rfi.rfi_id " _
                          & "left Outer Join Project on rfi_project.project_id=project.project_id "

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Session("ID") must equal the current SessionID, otherwise the timeout message is written
        ' and Response.End stops the request so nothing below runs.
        If Session("ID") <> Session.SessionID Then  'prevent direct page access without logging on
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        ' These hidden fields are registered on every request, postbacks included, unlike the
        ' binding below.
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' Only the first load binds here; postbacks rebind through the event handlers, which read
        ' the FindAll and QuickFind flags from ViewState.
        If Not Page.IsPostBack Then

            'Get the security from the Session variables
            If Session("RFISec") Is Nothing Then
                Session("RFISec") = Security.gf_getSecurity(Security.SecModules.RFIs)
            End If

            If Session("ProjectSec") Is Nothing Then
                Session("ProjectSec") = Security.gf_getSecurity(Security.SecModules.Projects)
            End If

            lf_BindGrid()
        End If

    End Sub


    ''' <summary>
    ''' Picks one data source: _findAll wins over pFind, then the query-string list when not coming
    ''' from search, then quick find, else search results; afterwards it restores the saved sort
    ''' header and sends the row count to the client script.
    ''' </summary>
    Private Sub lf_BindGrid(Optional ByVal _findAll As Boolean = False, Optional ByVal pFind As Boolean = False)

        ' In this function all the RFI information is retrieved from the database and displayed in a data grid

        Dim sWhere = ""
        ' Project filter from pid; the Contact_Id check runs afterwards and replaces it rather
        ' than combining, so ?pid=5&Contact_Id=9 gives " WHERE rc.contact_id='9'". Single quotes
        ' are doubled, so O'Neil becomes O''Neil inside the literal.
        If Not Request.QueryString("pid") Is Nothing Then
            If Request.QueryString("pid").ToString <> "" Then
                sWhere = " WHERE rfi_project.project_id='" & Request.QueryString("pid").Replace("'", "''") & "'"
            End If
        End If

        If Not Request.QueryString("Contact_Id") Is Nothing Then
            If Request.QueryString("Contact_Id").ToString <> "" Then
                sWhere = " WHERE rc.contact_id='" & Request.QueryString("Contact_Id").Replace("'", "''") & "'"
            End If
        End If

        ' Stays 0 when DataSource is Nothing, so the client script then receives 0.
        Dim iTotalRecords As Single

        If _findAll Then ' processes all RFI's that this user is a part of

            Dim sTemp As String = String.Empty
            ' When the Project56_See flag is "0", only RFIs created by the current user are
            ' listed; the query-string filter in sWhere is not used in this branch.
            If Session("ProjectSec")(FormSecurity.Project56_See) = "0" Then sTemp = " Where Rfi.created_by_id='" & Session("gs_user_id").ToString & "'"
            Search.gf_BindGrid(Me, grid_RFIList, "Rfi", True, gs_SQL + " Rfi " + gs_JoinClaus + sTemp, 15)


        ElseIf Me.Page.Request.QueryString("requestFromSearch") Is Nothing And Not pFind Then

            Search.gf_BindGrid(Me, grid_RFIList, "Rfi", True, gs_SQL + " Rfi " + gs_JoinClaus + sWhere, 15)


        ElseIf pFind Then

            ' Columns matched against the quick-find text; this branch also ignores sWhere.
            Dim fieldlist() As String = {"project_number", "project.project_name", "rfi.description"}

            ' This branch sets DataSource and calls DataBind itself instead of going through
            ' Search.gf_BindGrid.
            grid_RFIList.DataSource = gf_QuickSearchTable(gs_SQL + " Rfi " + gs_JoinClaus, " Rfi", fieldlist, txtFind.Text.Trim)
            grid_RFIList.DataBind()


        Else 'else open from search   
            Search.gf_BindGrid(Me, grid_RFIList, "Rfi", False, String.Empty, 15)
        End If

        ' Runs after binding so the stored header class is applied to the freshly bound grid; it
        ' also sets ViewState("sortBy").
        fp_getGridSortOrder()

        If Not grid_RFIList.DataSource Is Nothing Then
            ' The row count is read by treating DataSource as a DataTable.
            Dim dt As New DataTable
            dt = grid_RFIList.DataSource
            iTotalRecords = dt.Rows.Count
        End If
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Tot", "gf_SetGridTotalRecords('grid_RFIList', " & iTotalRecords & ", 25)", True)
    End Sub

    Private Sub grid_RFIList_DataBinding(ByVal sender As Object, ByVal e As System.EventArgs) Handles grid_RFIList.DataBinding
        ' Runs on each bind with the rfi_id column, the key "rfiIDs" and a comma separator; the
        ' print handler builds its report filter from Session("rfiIDs").
        TypeHelper.gf_SetSessionListID(grid_RFIList.DataSource, "rfi_id", "rfiIDs", ",")
    End Sub

    Private Sub grid_RFIList_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles grid_RFIList.PageIndexChanging
        grid_RFIList.PageIndex = e.NewPageIndex
        ' Rebinds in the same mode the buttons recorded; a missing ViewState value does not equal
        ' True, so both flags then default to False.
        lf_BindGrid(CBool(ViewState("FindAll") = True), CBool(ViewState("QuickFind") = True))
    End Sub

    Private Sub grid_RFIList_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grid_RFIList.RowDataBound
        ' Sets the click action of the selectedrfi image per row: Rfi10 governs rows the current
        ' user created, Rfi11 rows created by others; "0" shows a security message and cancels,
        ' otherwise the detail window opens.
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim Rfi_ID As String

            Rfi_ID = CType(e.Row.FindControl("invoiceid"), HiddenField).Value
            '**** Can't select form if more than view if no security
            If Session("RFISec")(FormSecurity.Rfi10_Access) = "0" And Session("gs_user_id") = CType(e.Row.FindControl("hdnRFIuserid"), HiddenField).Value Then
                CType(e.Row.FindControl("selectedrfi"), Image).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View RFI (Personal)','RFI');return false;")
            ElseIf Session("RFISec")(FormSecurity.Rfi11_Access) = "0" And Not Session("gs_user_id") = CType(e.Row.FindControl("hdnRFIuserid"), HiddenField).Value Then
                CType(e.Row.FindControl("selectedrfi"), Image).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View RFI (Others)','RFI');return false;")
            Else
                ' Cells(0).Text supplies the project id and the hidden field "invoiceid" the RFI
                ' id, so the first column of the grid must hold the project id.
                CType(e.Row.FindControl("selectedrfi"), Image).Attributes.Add("onclick", _
                    "window.open('../Project/ProjectRFIDetailview.aspx?LogPage=Project&FromList=true&Project_ID=" & e.Row.Cells(0).Text _
                    & "&RFI_ID=" & Rfi_ID & "&createUserID=" & CType(e.Row.FindControl("hdnRFIuserid"), HiddenField).Value & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=660,width=1108,left=80,top=10');")
            End If
        End If
    End Sub

    Private Sub lnkbtnFindAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkbtnFindAll.Click
        ' lf_BindGrid gets True directly, so setting the flags afterwards only affects later
        ' paging and sorting.
        lf_BindGrid(True)
        ViewState("FindAll") = True   'set sort state to true
        ViewState("QuickFind") = False
    End Sub

    Private Sub lnk_return_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnk_return.Click
        ' Return target is chosen in order Contact_id, then requestFromSearch, then pid; with none
        ' present the click does nothing. Query string keys are case-insensitive, so "Contact_id"
        ' matches "Contact_Id".
        If Request.QueryString("Contact_id") IsNot Nothing Then
            Response.Redirect("../Contact/ContactEdit.aspx?ContactId=" & Request.QueryString("Contact_id") & "&Page=Contact&PanelToShow=Contact_Log.aspx&InnerLink=pnlRFI")
        ElseIf Request.QueryString("requestFromSearch") IsNot Nothing Then
            If Request.QueryString("Page") = "Contact" Then
                Response.Redirect("../Search/RFISearch.aspx?Page=Contact")
            Else
                Response.Redirect("../Search/RFISearch.aspx?Page=Project")
            End If
        ElseIf Request.QueryString("pid") IsNot Nothing Then
            Response.Redirect("../Project/ProjectDetailView.aspx?pid=" & Request.QueryString("pid") & "&Page=Project&PanelToShow=ProjectLogs.aspx&InnerLink=pnlRFI")
        End If
    End Sub

    Private Sub grid_RFIList_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles grid_RFIList.Sorting
        ' Rebinding first leaves a fresh DataTable in DataSource for the DataView below to sort.
        If ViewState("FindAll") = True Then
            lf_BindGrid(True)
        Else
            lf_BindGrid(False, CBool(ViewState("QuickFind") = True))
        End If

        ' Direction toggles on each sort, but the loop below overrides it for the clicked column
        ' when that column's header class is one of the three known ones.
        If Not ViewState("sSortDir") Is Nothing Then
            If ViewState("sSortDir").ToString = "Asc" Then
                ViewState("sSortDir") = "Desc"
            Else
                ViewState("sSortDir") = "Asc"
            End If
        Else
            ViewState("sSortDir") = "Asc"
        End If

        ViewState("sortBy") = e.SortExpression


        Dim sStyle As String
        ' Starts at 1, so column 0 never gets a sort class. For the clicked column NoSort becomes
        ' DESC, ASC becomes DESC, DESC becomes ASC; each other sortable column is reset to NoSort.
        ' Example: clicking a column showing gridHeaderSortASC leaves it gridHeaderSortDESC with
        ' sSortDir "Desc", whatever the toggle above produced.
        For col As Integer = 1 To grid_RFIList.Columns.Count - 1
            If grid_RFIList.Columns(col).SortExpression = "" Then
                'Do not try to sort
            Else

                If e.SortExpression = grid_RFIList.Columns(col).SortExpression Then

                    If grid_RFIList.Columns(col).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                        grid_RFIList.Columns(col).HeaderStyle.CssClass = "gridHeaderSortDESC"
                        sStyle = col & "|" & "gridHeaderSortDESC"
                        ViewState("sSortDir") = "Desc"

                    ElseIf grid_RFIList.Columns(col).HeaderStyle.CssClass = "gridHeaderSortASC" Then 'this must be an old column that is being re-sorted so flip the sort direction
                        grid_RFIList.Columns(col).HeaderStyle.CssClass = "gridHeaderSortDESC"
                        sStyle = col & "|" & "gridHeaderSortDESC"
                        ViewState("sSortDir") = "Desc"

                    ElseIf grid_RFIList.Columns(col).HeaderStyle.CssClass = "gridHeaderSortDESC" Then 'this must be an old column that is being re-sorted so flip the sort direction
                        grid_RFIList.Columns(col).HeaderStyle.CssClass = "gridHeaderSortASC"
                        sStyle = col & "|" & "gridHeaderSortASC"
                        ViewState("sSortDir") = "Asc"

                    Else
                        ' there could have been a column that was sorted descending and now it is being sorted ascending so turn off the descending header image
                        grid_RFIList.Columns(col).HeaderStyle.CssClass = "gridHeaderNoSort"
                    End If
                Else
                    grid_RFIList.Columns(col).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If

            End If
        Next


        ' Per-user setting key; the stored value is "column|class|sortExpression", for example
        ' "3|gridHeaderSortDESC|project_number", which fp_getGridSortOrder splits back by
        ' positions 0, 1 and 2.
        Dim sKey As String = "ListRfiListSortOrder|" & Session("gs_user_Id").ToString

        'save it to DB
        gf_WriteSettings("", sKey, sStyle & "|" & ViewState("sortBy"))

        ' Sorts the DataTable already in memory with the direction chosen above instead of
        ' querying again.
        Dim dv As New DataView(TryCast(grid_RFIList.DataSource, DataTable))
        dv.Sort = e.SortExpression & " " & ViewState("sSortDir").ToString
        grid_RFIList.DataSource = dv
        grid_RFIList.DataBind()

    End Sub

    Private Sub RfiList_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        '*** TO PRESERVE THE PARAMETERS IN THE FIND LINKS
        Dim sPage As String = "page=" & Request.QueryString("page")
        ' Without a page parameter both find links are left as they are; otherwise "page=" is
        ' appended with "?" or "&" depending on whether the href already has a query, e.g.
        ' "RFISearch.aspx" becomes "RFISearch.aspx?page=Contact".
        If Request.QueryString("page") Is Nothing Then Exit Sub
        ' The case-sensitive IndexOf check skips links that already contain the same page value.
        If rfiListFindLink.HRef.IndexOf(sPage) = -1 Then
            If rfiListFindLink.HRef.IndexOf("?") = -1 Then
                rfiListFindLink.HRef = rfiListFindLink.HRef & "?page=" & Request.QueryString("Page")
            Else
                rfiListFindLink.HRef = rfiListFindLink.HRef & "&page=" & Request.QueryString("Page")
            End If
        End If

        If rfiListReFindLink.HRef.IndexOf(sPage) = -1 Then
            If rfiListReFindLink.HRef.IndexOf("?") = -1 Then
                rfiListReFindLink.HRef = rfiListReFindLink.HRef & "?page=" & Request.QueryString("Page")
            Else
                rfiListReFindLink.HRef = rfiListReFindLink.HRef & "&page=" & Request.QueryString("Page")
            End If
        End If
        '*** END - TO PRESERVE THE PARAMETERS IN THE FIND LINKS



    End Sub

    Private Sub fp_getGridSortOrder()
        Try

            Dim sSettingStr As String
            sSettingStr = gf_GetSettings("", "ListRfiListSortOrder|" + Session("gs_user_Id"), "", "String")
            ' No saved setting sets sortBy to note_comment; otherwise part 0 is converted to a
            ' column index and part 1 becomes that header's class. Too few parts, a non-numeric
            ' index or an out-of-range column throws, and the exception is caught, leaving the
            ' headers unchanged.
            If sSettingStr = "" Then
                ViewState("sortBy") = "note_comment"
            Else
                ViewState("sortBy") = sSettingStr.Split("|")(2)
                Dim idx As Integer = sSettingStr.Split("|")(0)
                grid_RFIList.Columns(idx).HeaderStyle.CssClass = sSettingStr.Split("|")(1)
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdFind_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdFind.Click
        ' Quick find binds from the text box and records the mode so paging and sorting repeat it.
        lf_BindGrid(False, True)
        ViewState("FindAll") = False
        ViewState("QuickFind") = True
    End Sub


    Private Sub lnkPrintRFIlist_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkPrintRFIlist.Click
        Try
            'Get report  name
            Dim reportName As String = "Request for Information (RFI) Log"

            ' Filters the report to the IDs of the last bound list, e.g. "RFIID IN (12,15,20)".
            Dim recFilter As String = "RFIID IN (" & Session("rfiIDs") & ")"

            Dim sessionVariableName As String = "ReportDocument_" & reportName

            ' The viewer opens only when PrintReport returns an empty string and the
            ' "ReportDocument_" session entry exists; the name is URL-encoded because it contains
            ' spaces and parentheses.
            If report.PrintReport(reportName, 0, Nothing, Nothing, Nothing, Nothing, False, recFilter, "") = String.Empty Then
                If Session(sessionVariableName) IsNot Nothing Then
                    Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", "<script language=Javascript>window.open('../ReportCenter/ReportView.aspx?SessionName=" & Server.UrlEncode(sessionVariableName) & "','_Blank','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
                End If
            End If

        Catch ex As Exception
            ' Any exception during report generation shows this alert instead of opening a window.
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "RptErr", "alert('The report could not be generated.');", True)
        End Try
    End Sub

End Class
