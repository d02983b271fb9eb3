' Runs a drawing search page. On load it checks the session, tags lookup textboxes with table
' names, restores saved control values and notes whether the request comes from the report center.
' The three search buttons share one handler, which picks a NEW, EXTEND or REDUCE search; the mode
' decides how fresh results combine with the previous result kept in session. The final table goes
' out through Search.SearchedDataTable, and the page then either transfers to the drawing list or
' reports the row count to the report center.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Partial Public Class DrawingSearch
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set in Page_Load and read in fp_SearchDrawing. It starts False on every request because each
    ''' request gets a new page instance.
    ''' </summary>
    Dim bRequestFromReport As Boolean

    '----------------------------------------------------------------------------------------------------------------
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' 2Apr2014
        If Session("ID") <> Session.SessionID Then
            'overcome duplicate session ID problem
            MaintainScrollPositionOnPostBack = False
            ' Response.End stops the request here, so nothing below runs when the session IDs
            ' differ.
            Call gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        Call JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        Call JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        Dim sTblName As String = "drawing_contact"
        ' Attributes are rendered onto the textbox's HTML element; "HiddenField" names the hidden
        ' input paired with this box.
        txtcontact_id_ft.Attributes.Add("tablename", sTblName)
        txtcontact_id_ft.Attributes.Add("tablename", sTblName)
        txtcontact_id_ft.Attributes.Add("HiddenField", "hdncontact_id_ft")

        sTblName = "project"
        Me.txtproject_name_fm.Attributes.Add("tablename", sTblName)

        Me.txtproject_number_fm.Attributes.Add("tablename", sTblName)
        Me.txtdescription_fm.Attributes.Add("tablename", "value_lists_values")

        Try

            If Not Page.IsPostBack Then

                ' Call only on initial load.  

                If Session("ProjectSec") Is Nothing Then ' 18Oct2011
                    ' Fetched once per session; fp_SearchDrawing later reads element 44 of this
                    ' value to decide on the creator filter.
                    Session("ProjectSec") = Security.gf_getSecurity(Security.SecModules.Projects)
                End If ' 18Oct2011

                ' Refills controls from the values fp_SearchDrawing saves under the same session
                ' key, so a returning user sees their last criteria.
                Call Search.gf_InitilizeControlsValues(Me, "DrawingSearchFindControl")

            End If

            ' Checked on postbacks too, because a dynamically added control must be added again on
            ' every request to exist.
            If Search.gb_RequestFromReportCenter Then

                bRequestFromReport = True

                Dim hdnRequestFromReport As New System.Web.UI.WebControls.HiddenField
                hdnRequestFromReport.ID = "requestFrom"
                hdnRequestFromReport.Value = "report"

                pnlmain.Controls.Add(hdnRequestFromReport)
            End If

        Catch ex As Exception
            ' Rethrows with the original stack; nothing is handled here.
            Throw
        End Try
    End Sub

    '-------------------------------------------------------------------------------------------------------
    Private Sub Page_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender


    End Sub


    '-------------------------------------------------------------------------------------------------------
    Protected Sub btnsearch_Click(sender As Object, e As EventArgs) Handles btnsearch.Click,
        btnreduce.Click, btnextend.Click
        ' The mode comes from the uppercased ClientID. If a button's ClientID gained a container
        ' prefix, no branch would match and the click would do nothing.
        Dim btn As Button = DirectCast(sender, Button)
        Dim strSearchType As String = btn.ClientID.ToUpper()
        If strSearchType = "BTNSEARCH" Then
            fp_SearchDrawing("NEW")
        ElseIf strSearchType = "BTNREDUCE" Then
            fp_SearchDrawing("REDUCE")
        ElseIf strSearchType = "BTNEXTEND" Then
            fp_SearchDrawing("EXTEND")
        End If
    End Sub

    '------------------------------------------------------------------------------------------------------------------------------
    Private Sub fp_SearchDrawing(ByVal pSearchType As String)
        Try
            ' The "page" query value is passed through unchanged; report center requests replace
            ' this target entirely.
            Dim gs_MainDetailListFormName As String = "../ListForms/DrawingList.aspx?requestFromSearch=true&page=" + Request.QueryString("page")
            If Search.gb_RequestFromReportCenter Then
                gs_MainDetailListFormName = Search.ReportCenterURL
            End If

            Dim oSearch As New Search
            Dim dtLastSearch As DataTable = Nothing

            oSearch.ListOfRelation.Add("project")
            oSearch.ListOfRelation.Add("drawing_Project")
            oSearch.ListOfRelation.Add("user_table")
            Dim sSearchQuery As String = String.Empty
            Dim sTblName As String = String.Empty

            ' When element 44 of the project security value is "0", results are limited to the
            ' current user's drawings. Single quotes are doubled so the ID stays inside the SQL
            ' literal.
            If Session("ProjectSec")(44) = "0" Then sTblName = " Where drawing.created_by_id='" & Session("gs_user_id").ToString.Replace("'", "''") & "'"

            ' With no previous query to build on, EXTEND and REDUCE fall back to a fresh search.
            If Session("PreviousSearchQueryDrawing") = Nothing Then pSearchType = "NEW"

            If pSearchType = "EXTEND" Then

                Dim dtPrevSearched As DataTable = Nothing
                ' Uses the cached result table if there is one, otherwise re-runs the saved query.
                If Session("dtPreviousSearchTableDrawing") Is Nothing Then
                    dtPrevSearched = TypeHelper.gf_GetDataTable(Session("PreviousSearchQueryDrawing").ToString())
                Else
                    dtPrevSearched = Session("dtPreviousSearchTableDrawing")
                End If

                dtLastSearch = oSearch.SearchResultSet(Me, DrawingList.gs_SQL, "DRAWING", DrawingList.gs_JoinClaus, sTblName,
                                                       sSearchQuery, "EXTEND", "")

                If dtLastSearch IsNot Nothing Then
                    Session("PreviousSearchQueryDrawing") = sSearchQuery
                    ' The old rows are appended to the new ones, and ToTable(True) keeps only
                    ' distinct rows. For example, previous A,B plus new B,C gives A,B,C.
                    dtLastSearch.Merge(dtPrevSearched)
                    Session("dtPreviousSearchTableDrawing") = dtLastSearch.DefaultView.ToTable(True)
                    Search.SearchedDataTable = Session("dtPreviousSearchTableDrawing")
                Else
                    ' If the new search returns nothing, the earlier result is shown unchanged and
                    ' the session cache is left as it was.
                    Search.SearchedDataTable = dtPrevSearched
                End If
            ElseIf pSearchType = "REDUCE" Then
                Dim dtPrevSearched As DataTable = Nothing
                If Session("dtPreviousSearchTableDrawing") Is Nothing Then
                    dtPrevSearched = TypeHelper.gf_GetDataTable(Session("PreviousSearchQueryDrawing").ToString())
                Else
                    dtPrevSearched = Session("dtPreviousSearchTableDrawing")
                End If

                dtLastSearch = oSearch.SearchResultSet(Me, DrawingList.gs_SQL, "DRAWING", DrawingList.gs_JoinClaus, sTblName,
                                                       sSearchQuery, "", "")

                If dtLastSearch IsNot Nothing Then
                    Session("PreviousSearchQueryDrawing") = sSearchQuery
                    Dim dtResult As DataTable = Nothing
                    ' Rows are compared by column values, and rows matching the new criteria are
                    ' removed. For example, previous A,B,C minus new B gives A,C. If the new
                    ' search returns nothing, neither the session nor SearchedDataTable changes in
                    ' this branch.
                    Dim drResult As IEnumerable(Of DataRow) = dtPrevSearched.AsEnumerable().Except(dtLastSearch.AsEnumerable(),
                                                                                                   DataRowComparer.Default)
                    ' If every row was removed, an empty table with the same columns is kept and
                    ' shown.
                    If drResult IsNot Nothing AndAlso drResult.Count() > 0 Then dtResult = drResult.CopyToDataTable() Else dtResult = dtPrevSearched.Clone()
                    Session("dtPreviousSearchTableDrawing") = dtResult
                    If dtResult IsNot Nothing Then
                        Search.SearchedDataTable = dtResult
                    Else
                        Search.SearchedDataTable = dtPrevSearched
                    End If
                End If
            ElseIf pSearchType = "NEW" Then
                Session("PreviousSearchQueryDrawing") = Nothing

                dtLastSearch = oSearch.SearchResultSet(Me, DrawingList.gs_SQL, "DRAWING", DrawingList.gs_JoinClaus, sTblName,
                                                       sSearchQuery, "", "")

                Session("PreviousSearchQueryDrawing") = sSearchQuery
                ' Clearing the cached table makes a later EXTEND or REDUCE re-run the saved query
                ' as its base.
                Session("dtPreviousSearchTableDrawing") = Nothing
                Search.SearchedDataTable = dtLastSearch
            End If

            ' Saved so Page_Load can restore these controls on the next initial visit.
            Session("DrawingSearchFindControl") = oSearch.PageControlsWithValues
            Session("DrawingSearchFindControlHidden") = oSearch.PageControlsWithHiddenFields
            If bRequestFromReport Then
                Dim rowCount As Integer = 0
                If Not IsNothing(Search.SearchedDataTable) Then

                    rowCount = Search.SearchedDataTable.Rows.Count
                End If
                ' Element 1 of the report center's session list receives the result table.
                If Session("CurrentReportCenterSession") IsNot Nothing Then CType(Session("CurrentReportCenterSession"), ArrayList)(1) = Search.SearchedDataTable
                ' Passes the row count to client script, or 0 when no table was produced.
                ClientScript.RegisterStartupScript(Me.Page.GetType, "close", "<script>fp_SetRecordCount(" & rowCount & ");</script>")
                ' Reset so the next search without a report center request transfers to the list
                ' page.
                Search.gb_RequestFromReportCenter = False


            Else
                ' Server.Transfer runs the list page in this same request and does not return
                ' here.
                Server.Transfer(gs_MainDetailListFormName)
            End If

        Catch ex As Exception
            Throw
        End Try

    End Sub


    '-------------------------------------------------------------------------------------------------------
End Class
