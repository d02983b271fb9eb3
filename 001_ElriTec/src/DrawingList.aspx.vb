' Lists drawings in a paged, sortable grid, with each row's project, creator, number, title and
' issue date, and lets the user open, search and print them. On first load, Page_Load caches the
' drawing security flags and calls lf_BindGrid, which picks one of four ways to bind grddring: all
' rows, rows filtered by query string, a quick text search, or results from the search page. The
' FindAll and QuickFind ViewState flags remember which way was used, so paging and sorting rebind
' the same way. Every bind stores the shown drawing IDs in Session("DrawingIDs") for the print
' report. Each user's sort column is saved by gf_WriteSettings and restored by
' fp_getGridSortOrder.
Option Explicit On
Imports BQTimeLock2014Net
Imports Jayrock.JSON.Conversion
Imports System
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.HttpContext
Imports System.Web.UI.ClientScriptManager
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.[Shared]

Partial Class DrawingList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Base select that ends in "from ", so callers append " Drawing ", then gs_JoinClaus, then an
    ''' optional WHERE. Style 100 renders a date like "Jan  1 2014  3:45PM", and right(...,7) keeps
    ''' " 3:45PM" as create_Time. DISTINCT removes duplicate rows that the joins to projects and
    ''' contacts can produce.
    ''' </summary>
    Public Shared gs_SQL = "select distinct Drawing.drawing_id,Project.project_id,Drawing.create_date,right(convert(varchar,Drawing.create_date,100),7) as create_Time,Drawing.created_by_id, [user_table].clc_user_Name ,Project.project_number,Project.project_name,Drawing.drawing_nr, Drawing.title,Drawing.date_issued from "
    ''' <summary>
    ''' The joins are LEFT, so drawings with no project, contact or creator still appear. The DC
    ''' alias is what the Contact_Id filter in lf_BindGrid refers to.
    ''' </summary>
    Public Shared gs_JoinClaus = " LEFT JOIN Drawing_Project  on Drawing_Project.drawing_id=DRAWING.DRAWING_id LEFT JOIN project ON Drawing_Project.project_id = project.project_id  LEFT JOIN Drawing_Contact DC ON  DC.drawing_id=DRAWING.DRAWING_id  Left Outer Join [user_table] on [user_table].user_id=DRAWING.created_by_id "

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The session counts as valid only when Session("ID") matches the current SessionID;
        ' otherwise the timeout message is written and Response.End stops the page before anything
        ' below runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        ' Set Hidden Fields
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        If Not Page.IsPostBack Then
            ' Cached once per first load; grddring_RowDataBound reads positions 10 and 11 of this
            ' value on every row.
            Session("DrawingSec") = Security.gf_getSecurity(Security.SecModules.Drawings)

            lf_BindGrid(False, False)
        End If
    End Sub

    Private Sub lf_BindGrid(Optional ByVal _findAll As Boolean = False, Optional ByVal pFind As Boolean = False)
        Dim lCriteria As String = ""
        ' When both pid and Contact_Id are given, the Contact_Id test runs second and replaces the
        ' project filter. Single quotes are doubled so the value stays inside the SQL literal.
        If Not Request.QueryString("pid") Is Nothing Then
            If Request.QueryString("pid").ToString <> "" Then
                lCriteria = " WHERE drawing_project.project_id='" & Replace(Request.QueryString("pid"), "'", "''") & "'"
            End If
        End If
        If Not Request.QueryString("Contact_Id") Is Nothing Then
            If Request.QueryString("Contact_Id").ToString <> "" Then
                lCriteria = " WHERE DC.contact_id='" & Replace(Request.QueryString("Contact_Id"), "'", "''") & "'"
            End If
        End If

        ' Stays 0 when no DataSource was set, so the client total then shows 0.
        Dim lGridTotalRecords As Single
        ' Find All ignores the pid and Contact_Id criteria and binds every drawing.
        If _findAll = True Then
            Search.gf_BindGrid(Me, grddring, "Drawing", True, gs_SQL + " Drawing " + gs_JoinClaus, 15)
        ElseIf (Me.Page.Request.QueryString("requestFromSearch") Is Nothing) And pFind = False Then
            Search.gf_BindGrid(Me, grddring, "Drawing", True, gs_SQL + " Drawing " + gs_JoinClaus + lCriteria, 15)
        ElseIf pFind = True Then
            Dim cols(4) As String
            cols(0) = "user_table.clc_user_Name"
            cols(1) = "Project.project_number"
            cols(2) = "Project.project_name"
            cols(3) = "Drawing.drawing_nr"
            cols(4) = "Drawing.title"
            grddring.DataSource = gf_QuickSearchTable(gs_SQL + " Drawing " + gs_JoinClaus, " Drawing", cols, txtFind.Text.Trim)
            grddring.DataBind()
        Else
            ' Reached when requestFromSearch is present; it passes False and no SQL, so the rows
            ' come from whatever Search.gf_BindGrid uses in that case.
            Search.gf_BindGrid(Me, grddring, "Drawing", False, String.Empty, 15)
        End If

        ' Runs after binding so the saved sort column's header class is applied to the grid just
        ' bound.
        fp_getGridSortOrder()
        If Not grddring.DataSource Is Nothing Then
            Dim dt As New DataTable
            dt = grddring.DataSource
            lGridTotalRecords = dt.Rows.Count
        End If

        ' Passes the row count of the whole bound table, not just the visible page, to the
        ' client-side total display.
        ScriptManager.RegisterStartupScript(Me, Me.GetType, "Tot", "gf_SetGridTotalRecords('grddring', " & lGridTotalRecords & ", 25)", True)
    End Sub
    ''' <summary>
    ''' Fires on every DataBind, including the rebind in grddring_Sorting, so Session("DrawingIDs")
    ''' always holds the comma-separated drawing_id list of the latest data, which
    ''' lnkPrintDrawinglist_Click uses as an IN list.
    ''' </summary>
    Private Sub grddring_DataBinding(ByVal sender As Object, ByVal e As System.EventArgs) Handles grddring.DataBinding
        With Me.grddring
            Dim lDataSource As Object = .DataSource
            TypeHelper.gf_SetSessionListID(lDataSource, "drawing_id", "DrawingIDs", ",")
            .DataSource = lDataSource
        End With
    End Sub

    Private Sub grddring_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles grddring.PageIndexChanging
        grddring.PageIndex = e.NewPageIndex
        ' Rebinds in the mode stored in ViewState. A missing flag compares as False, so before any
        ' Find click the default path is used.
        lf_BindGrid(CBool(Me.ViewState("FindAll") = True), CBool(Me.ViewState("QuickFind") = True))
    End Sub

    Private Sub grddring_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grddring.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim sItmeID As String = CType(e.Row.FindControl("hdndrwid"), HiddenField).Value
            ' A row is blocked when it belongs to the current user and flag 10 is "0", or belongs
            ' to someone else and flag 11 is "0". Blocked rows get a security message instead of
            ' the detail popup.
            If (((Session("DrawingSec")(10) = "0") And (Session("gs_user_id") = CType(e.Row.FindControl("hdnuserid"), HiddenField).Value))) Or ((Session("DrawingSec")(11) = "0") And (Not (Session("gs_user_id") = CType(e.Row.FindControl("hdnuserid"), HiddenField).Value))) Then
                ' Repeats the first half of the test above only to choose which message to show.
                If Session("DrawingSec")(10) = "0" And Session("gs_user_id") = CType(e.Row.FindControl("hdnuserid"), HiddenField).Value Then
                    CType(e.Row.FindControl("cmd_copyitem"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View Drawings (Personal)','Drawings');return false;")
                Else
                    CType(e.Row.FindControl("cmd_copyitem"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View Drawing (Others)','Drawings');return false;")
                End If
            Else
                ' Cells(0).Text is sent as Project_ID, so the grid's first column must hold the
                ' project id.
                CType(e.Row.FindControl("cmd_copyitem"), ImageButton).Attributes.Add("onclick", "window.open('../Project/ProjectDrawingDetailView.aspx?LogPage=Project&FromList=true&drawingID=" & sItmeID & "&Project_ID=" & e.Row.Cells(0).Text & "&createUserID=" & CType(e.Row.FindControl("hdnuserid"), HiddenField).Value & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=660,width=1108,left=80,top=10');")
            End If
        End If
    End Sub
    Private Sub grddring_RowDeleted(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewDeletedEventArgs) Handles grddring.RowDeleted

    End Sub
    Protected Sub grddring_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles grddring.Sorting
        ' Rebinding first refreshes DataSource as a DataTable, which the DataView at the end of
        ' this method sorts.
        If Me.ViewState("FindAll") = True Then
            lf_BindGrid(True, False)
        Else
            lf_BindGrid(False, CBool(Me.ViewState("QuickFind") = True))
        End If
        If (IsNothing(Me.ViewState("Sortgrid")) = False) Then
            If (Me.ViewState("Sortgrid").ToString = "desc") Then
                Me.ViewState("Sortgrid") = "Asc"
            Else
                Me.ViewState("Sortgrid") = "desc"
            End If
        Else
            Me.ViewState("Sortgrid") = "desc"
        End If
        Me.ViewState("sortBy") = e.SortExpression
        Dim lsSortExp As String
        ' Starts at 1, so column 0 (the project id) is never sorted. Headers cycle
        ' NoSort→DESC→ASC→DESC, and every other column is reset to NoSort. Example: clicking Title
        ' twice gives "Desc" then "Asc".
        For i As Integer = 1 To (grddring.Columns.Count - 1) Step 1
            If grddring.Columns(i).SortExpression = "" Then Continue For
            If (e.SortExpression = grddring.Columns(i).SortExpression) Then
                If grddring.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                    grddring.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    lsSortExp = i & "|" + "gridHeaderSortDESC"
                    Me.ViewState("sSortDir") = "Desc"
                ElseIf grddring.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                    grddring.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                    lsSortExp = i & "|" + "gridHeaderSortDESC"
                    Me.ViewState("sSortDir") = "Desc"
                ElseIf grddring.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                    grddring.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC"
                    lsSortExp = i & "|" + "gridHeaderSortASC"
                    Me.ViewState("sSortDir") = "Asc"
                Else
                    grddring.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            Else
                grddring.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
            End If
        Next
        ' The key is per user, and the value has the form "columnIndex|cssClass|sortExpression",
        ' for example "4|gridHeaderSortDESC|title", which fp_getGridSortOrder splits in the same
        ' order.
        Dim lsName As String = "ListDrawingListSortOrder" + "|" + Session("gs_user_Id").ToString, lsSortOrder As String = lsSortExp & "|" & Me.ViewState("sortBy")

        gf_WriteSettings("", lsName, lsSortOrder)
        Dim dt As DataTable = TryCast(grddring.DataSource, DataTable)
        Dim dv As New DataView(dt)
        ' The direction comes from sSortDir, which follows the header class; the Sortgrid toggle
        ' above does not affect it.
        dv.Sort = e.SortExpression + " " & Me.ViewState("sSortDir")
        grddring.DataSource = dv
        grddring.DataBind()
    End Sub

    Private Sub lnkbtnFindAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkbtnFindAll.Click
        ' Binds before setting the flags; later paging and sorting then stay in Find All mode, and
        ' quick find is switched off.
        lf_BindGrid(True)
        Me.ViewState("FindAll") = True
        Me.ViewState("QuickFind") = False
    End Sub
    Private Sub lnk_return_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnk_return.Click
        ' Checked in order: contact, then search page, then project. If none is present, the click
        ' does nothing.
        If Not Request.QueryString("Contact_id") Is Nothing Then
            Response.Redirect("../Contact/ContactEdit.aspx?ContactId=" & Request.QueryString("Contact_id") & "&Page=Contact&PanelToShow=Contact_Log.aspx&InnerLink=pnlDrawing")
            Exit Sub
        End If
        If Not Request.QueryString("requestFromSearch") Is Nothing Then
            If Request.QueryString("Page") = "Contact" Then
                Response.Redirect("../Search/DrawingSearch.aspx?Page=Contact")
            Else
                Response.Redirect("../Search/DrawingSearch.aspx?Page=Project")
            End If
            Exit Sub
        End If

        If Not Request.QueryString("pid") Is Nothing Then
            Response.Redirect("../Project/ProjectDetailView.aspx?pid=" & Request.QueryString("pid") & "&Page=Project&PanelToShow=ProjectLogs.aspx&InnerLink=pnlDrawing")
        End If
    End Sub

    Private Sub DrawingList_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        Dim _queryStirng As String = "page=" & Request.QueryString("page")
        ' Adds the page parameter to both find links, using "?" or "&" as the href needs, and
        ' skips a link whose href already contains it, so it is never appended twice.
        If Not Request.QueryString("page") Is Nothing Then
            If drawingListFindLink.HRef.IndexOf(_queryStirng) = -1 Then
                If drawingListFindLink.HRef.IndexOf("?") = -1 Then drawingListFindLink.HRef += "?page=" & Request.QueryString("Page") Else drawingListFindLink.HRef += ("&page=" & Request.QueryString("Page"))
            End If
            If drawingListReFindLink.HRef.IndexOf(_queryStirng) = -1 Then
                If drawingListReFindLink.HRef.IndexOf("?") = -1 Then drawingListReFindLink.HRef += "?page=" & Request.QueryString("Page") Else drawingListReFindLink.HRef += ("&page=" & Request.QueryString("Page"))
            End If
        End If
    End Sub

    Private Sub fp_getGridSortOrder()
        Try
            Dim ls_sQry As String = "", lsSortDetails As String, sGridSortColumn As Integer
            ' Reads the string saved by grddring_Sorting. When no setting exists, the sort falls
            ' back to title.
            lsSortDetails = gf_GetSettings(ls_sQry, "ListDrawingListSortOrder" + "|" + Session("gs_user_Id"), "", "String")
            If (lsSortDetails = "") Then
                Me.ViewState("sortBy") = "title"
            Else
                Me.ViewState("sortBy") = lsSortDetails.Split("|")(2)
                ' The index from the setting selects which column's header class is restored. Any
                ' parse or index error is caught and ignored, leaving the headers unchanged.
                sGridSortColumn = lsSortDetails.Split("|")(0)
                '--- Set Header CSS class ---
                grddring.Columns(sGridSortColumn).HeaderStyle.CssClass = lsSortDetails.Split("|")(1)
            End If
        Catch ex As Exception

        End Try


    End Sub
    Private Sub cmdFind_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdFind.Click

        ' The first argument is omitted, so _findAll is False and only the quick-find branch runs.
        lf_BindGrid(, True)
        Me.ViewState("FindAll") = False
        Me.ViewState("QuickFind") = True

    End Sub
    Private Sub lnkPrintDrawinglist_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrintDrawinglist.Click

        Try
            Dim reportName As String = "Drawing Register"
            ' Limits the report to the drawings bound last, taken from the list that
            ' grddring_DataBinding stored.
            Dim extraCriteria As String = "DRAWINGID IN (" & Session("DrawingIDs") & ")"
            Dim userCriteria As String
            Dim sReportSessionName As String = "ReportDocument" + "_" & reportName
            Dim sErrorMessage = report.PrintReport(reportName, 0, userCriteria, Nothing, Nothing, Nothing, Nothing, extraCriteria, "")
            ' The viewer opens only when PrintReport returns no message and a report document is
            ' in session under "ReportDocument_Drawing Register". Errors are shown as a
            ' JavaScript-encoded alert.
            If sErrorMessage = String.Empty Then
                If Session(sReportSessionName) IsNot Nothing Then
                    Me.Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", "<script language=Javascript>window.open('../ReportCenter/ReportView.aspx?Sess" &
                    "ionName=" & Server.UrlEncode(sReportSessionName) & "','_Blank','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,reso" &
                    "lizable=1, width=900');</script>")
                End If
            Else
                ScriptManager.RegisterStartupScript(Me, Me.GetType, "PrintErr", "alert('" & HttpUtility.JavaScriptStringEncode(sErrorMessage) & "');", True)
            End If

        Catch ex As Exception
            ScriptManager.RegisterStartupScript(Me, Me.GetType, "PrintErr", "alert('" & HttpUtility.JavaScriptStringEncode(ex.Message) & "');", True)
        End Try
    End Sub
End Class
