' Drives the report center page. On each load it ends the response when the stored session ID no
' longer matches, and on postback it restores the last search results. On first load it builds the
' report tree, creates the ViewState tables, hides the option controls and selects a report.
' Postbacks are then routed by the control named in the posted event source field, and the
' permission string cached in Session("ReportSec") hides or disables the run, save and sharing
' features. The three fill routines copy a string array into the shared ViewState table
' "dtDropDownTable" and bind it to one dropdown. When a custom report is marked selected, they
' preselect the value stored in that report's database row.
Imports System.Web.UI

Partial Public Class Reports
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Page load event consist of
    ''' populate root level of treeview, and sessions that required in
    ''' searchFilter ascx
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Session("ID") holds the session ID recorded when the session was set up, so a mismatch
        ' or a missing value means the session expired. Response.End stops the page here, so
        ' nothing below runs for an expired session.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' This is reset on every load. Any code that wants the fill routines to preselect saved
        ' custom report values must set it to True after this point and before they run.
        ViewState("CustomReportSelected") = False

        ' Any exception while restoring the saved search is ignored, and the load continues with
        ' whatever values were already set.
        Try
            If Page.IsPostBack Then
                'May not need this if statement.
                If Not (Session("CurrentReportCenterSession") Is Nothing) Then

                    ' The new ArrayList is replaced at once by the session object. Its layout is
                    ' assumed to be: index 0 the owning session ID, index 1 the search DataTable,
                    ' index 2 the search table name.
                    Dim SearchWindowSessions As New ArrayList
                    SearchWindowSessions = Session("CurrentReportCenterSession")

                    ' Results are restored only when they were saved by this same session.
                    If SearchWindowSessions(0) = Session.SessionID Then
                        'assign its value back to current values
                        dt_CurrentSearchtable = SearchWindowSessions(1)
                        fstrSearchTableName = CStr(SearchWindowSessions(2))
                        ' The label shows the row count, for example 12 rows gives "12 Records
                        ' found".
                        lblRecordCount.Text = dt_CurrentSearchtable.Rows.Count & " Records found"
                    End If
                End If
            End If
        Catch ex As Exception

        End Try


        If Not Page.IsPostBack Then
            fp_PopulateRootLevel()
            AOCulture.gf_SetUserPageView(Me, Security.SecModules.Reports)

            '1. This datatable stores New Defined Sort string values
            '2. the next datables store DropDownList values, each for 2 drop downs
            ViewState.Add("dtSortOptionsTable", fp_CreateSortOptionTable())
            ' Both dropdown tables share the one-column layout "DropDownItem". All three fill
            ' routines below use only "dtDropDownTable".
            ViewState.Add("dtDropDownTable", fp_CreateDropDownTable())
            ViewState.Add("dtDropDownTable2", fp_CreateDropDownTable())

            ' Every option control starts hidden. The fill routines and the selection handler show
            ' only the ones the chosen report uses.
            ddOne.Visible = False
            ddTwo.Visible = False
            lblAddressToUse.Visible = False
            lblDropDownOne.Visible = False
            lblDropDownTwo.Visible = False
            chkShowHide.Visible = False
            lblShowHide.Visible = False
            firstSortDD.Visible = False
            lblSortddOne.Visible = False
            lblSortBy.Visible = False
            chkEmployee.Visible = False
            lblEmployee.Visible = False
            chkServiceType.Visible = False
            lblServiceType.Visible = False
            chkProject.Visible = False
            lblProject.Visible = False
            chkExpenseType.Visible = False
            lblExpenseType.Visible = False
            imgPreview.Visible = False
            chkAddressToUse.Visible = False
            txtASOFDate.Visible = False
            lblAsOf.Visible = False
            lblDateRange.Visible = False
            drsstart_date_ft.Visible = False
            ddProjectStatus.Visible = False
            lblProjectStatus.Visible = False


            ' The selection handler is called directly with Nothing arguments, so it must not rely
            ' on sender or e. If no node is selected, the first root node is selected first so the
            ' page never opens with empty options.
            If Not tvStandardReports.SelectedNode Is Nothing Then
                tvStandardReports_SelectedNodeChanged(Nothing, Nothing)
            ElseIf tvStandardReports.Nodes.Count > 0 Then
                tvStandardReports.Nodes(0).Selected = True
                tvStandardReports_SelectedNodeChanged(Nothing, Nothing)
            End If
            ' The permission string is cached here on first load only. The checks at the end of
            ' this method index characters 1 to 4 of it on every load, where "0" means no right.
            Session("ReportSec") = Security.gf_getSecurity(Security.SecModules.Reports)
        End If
        If Page.IsPostBack Then
            ' postEventSourceID is read as a form field naming the control that caused the
            ' postback. Its trimmed value is compared to control IDs to pick the action.
            If Not IsNothing(Request.Form(postEventSourceID)) Then
                If Request.Form(postEventSourceID).Trim = "btnSaveCustomReport" Then
                    fp_SaveCustomReport()
                End If
                If Request.Form(postEventSourceID).Trim = "ddCustomReports" Then
                    fp_BindCustomReports()
                End If
                If Request.Form(postEventSourceID).Trim = "tvStandardReports" Then
                    ' Picking a standard report clears any custom report selection, both the flag
                    ' and the grid row, before the controls are filled from the tree's selected
                    ' value.
                    ViewState("CustomReportSelected") = False
                    gridCustomReports.SelectedIndex = -1
                    fp_fillControls(tvStandardReports.SelectedValue)
                End If
            End If
        End If
        'if (user has no right(0) for run move the button)
        If Session("ReportSec")(1) = "0" Then
            hdnRunReport.Value = "false"
            rdbExport.Visible = False
        End If
        'if (user has no right(0) for create, update, delete report name)
        If Session("ReportSec")(2) = "0" Then
            hdnSaveModify.Value = "false"
        End If
        If Session("ReportSec")(3) = "0" Then
            hdnShowChkShared.Value = "false"
        End If
        'if (user has no right(0) for view share report)
        If Session("ReportSec")(4) = "0" Then
            ' The shared entry is blanked in place, not removed, so the list keeps the same item
            ' count.
            If ddCustomReports.Items.FindByValue("public") IsNot Nothing Then
                ddCustomReports.Items.FindByValue("public").Text = ""
                ddCustomReports.Items.FindByValue("public").Value = ""
            End If
        End If
        AOCulture.gf_AddDateFormatInfo(Me)
        ' The date format is applied to the page first, then the grid date format is removed from
        ' the as-of date box.
        AOCulture.gf_RemoveFormat(AOCulture.Format.GridDate, txtASOFDate)
    End Sub

    ''' <summary>
    ''' Builds an empty table with a string "SortDesc" and a Boolean "SortCheck" column. It is kept
    ''' in ViewState, so it survives postbacks.
    ''' </summary>
    Private Function fp_CreateSortOptionTable() As DataTable
        Dim dc1 As DataColumn = New DataColumn("SortDesc", Type.GetType("System.String"))

        Dim dc2 As DataColumn = New DataColumn("SortCheck", Type.GetType("System.Boolean"))

        'Create the table
        Dim SortOptionTable As DataTable = New DataTable()
        SortOptionTable.Columns.Add(dc1)
        SortOptionTable.Columns.Add(dc2)

        Return SortOptionTable
    End Function

    ''' <summary>
    ''' Builds an empty table with one string column, "DropDownItem". It serves as both text and
    ''' value when bound to a dropdown.
    ''' </summary>
    Private Function fp_CreateDropDownTable() As DataTable
        Dim dc As DataColumn = New DataColumn("DropDownItem", Type.GetType("System.String"))

        'Create the table
        Dim DropDownTable As DataTable = New DataTable()
        DropDownTable.Columns.Add(dc)

        Return DropDownTable
    End Function

    ''' <summary>
    ''' Fills ddOne from arrVals and shows it, or empties and hides it when ShowDropDown is False.
    ''' For a custom report, it selects the saved mreports_param07 value.
    ''' </summary>
    Private Sub fp_FillddOne(ByVal arrVals() As String, Optional ByVal ShowDropDown As Boolean = True)
        CType(ViewState("dtDropDownTable"), DataTable).Clear()
        Dim readerCR As SqlClient.SqlDataReader
        Dim cr_row As DataRow
        ' The report ID comes from Session("Reports_report_id"), and single quotes are doubled
        ' before it is placed in the literal.
        Dim SQLquery As String = "SELECT mreports_param07 FROM report WHERE report_id = '" & Session("Reports_report_id").ToString.Replace("'", "''") & "'"
        If ViewState("CustomReportSelected") = True Then
            Dim apps As New SQLNative
            ' The reader is opened only for a custom report. Otherwise readerCR stays Nothing,
            ' which the close at the end allows for.
            readerCR = apps.ExecuteSqlReader(SQLquery)
            ' Read moves to the first row, so the later readerCR(column) call reads that row.
            readerCR.Read()
        End If

        If ShowDropDown = True Then
            For i As Integer = 0 To arrVals.Length - 1
                cr_row = CType(ViewState("dtDropDownTable"), DataTable).NewRow
                cr_row(0) = arrVals(i)
                CType(ViewState("dtDropDownTable"), DataTable).rows.add(cr_row)
            Next
            ddOne.DataSource = CType(ViewState("dtDropDownTable"), DataTable)
            ddOne.DataTextField = "DropDownItem"
            ddOne.DataValueField = "DropDownItem"
            ddOne.DataBind()
            If ViewState("CustomReportSelected") = True Then
                If readerCR.HasRows Then
                    ' If the saved text is not in the list, FindByText returns Nothing, IndexOf
                    ' gives -1 and the selection is cleared.
                    ddOne.SelectedIndex = ddOne.Items.IndexOf(ddOne.Items.FindByText(readerCR("mreports_param07").ToString))
                End If
            Else
                ' For standard reports, "Summary" is the default. For example,
                ' {"Detail","Summary"} selects index 1. Without a "Summary" item the index is -1.
                ddOne.SelectedIndex = ddOne.Items.IndexOf(ddOne.Items.FindByText("Summary"))
            End If
            ddOne.Visible = True
            lblDropDownOne.Visible = True
        Else
            ' Clearing the items and binding Nothing leaves the hidden list empty, so no items
            ' from a previous report remain.
            ddOne.Items.Clear()
            ddOne.DataSource = Nothing
            ddOne.DataBind()
            ddOne.Visible = False
            lblDropDownOne.Visible = False
        End If
        If readerCR IsNot Nothing Then readerCR.Close()

    End Sub

    ''' <summary>
    ''' Works like fp_FillddOne for ddTwo, reading mreports_param08. It reuses and clears the same
    ''' ViewState table, so the two lists hold separate bound copies.
    ''' </summary>
    Private Sub fp_FillddTwo(ByVal arrVals() As String, Optional ByVal ShowDropDown As Boolean = True)
        CType(ViewState("dtDropDownTable"), DataTable).Clear()
        Dim readerCR As SqlClient.SqlDataReader
        Dim cr_row As DataRow
        Dim SQLquery As String = "SELECT mreports_param08 FROM report WHERE report_id = '" & Session("Reports_report_id").ToString.Replace("'", "''") & "'"
        If ViewState("CustomReportSelected") = True Then
            Dim apps As New SQLNative
            readerCR = apps.ExecuteSqlReader(SQLquery)
            readerCR.Read()
        End If

        If ShowDropDown = True Then
            For i As Integer = 0 To arrVals.Length - 1
                cr_row = CType(ViewState("dtDropDownTable"), DataTable).NewRow
                cr_row(0) = arrVals(i)
                CType(ViewState("dtDropDownTable"), DataTable).rows.add(cr_row)
            Next
            ddTwo.DataSource = CType(ViewState("dtDropDownTable"), DataTable)
            ddTwo.DataTextField = "DropDownItem"
            ddTwo.DataValueField = "DropDownItem"
            ddTwo.DataBind()
            If ViewState("CustomReportSelected") = True Then
                If readerCR.HasRows Then
                    ddTwo.SelectedIndex = ddTwo.Items.IndexOf(ddTwo.Items.FindByText(readerCR("mreports_param08").ToString))
                End If
            Else
                ' Unlike ddOne, the default "Only Summary Totals" is applied only when present.
                ' Otherwise the index set by DataBind stays.
                If ddTwo.Items.IndexOf(ddTwo.Items.FindByText("Only Summary Totals")) >= 0 Then ddTwo.SelectedIndex = ddTwo.Items.IndexOf(ddTwo.Items.FindByText("Only Summary Totals"))
            End If
            ddTwo.DataTextField = "DropDownItem"
            ddTwo.DataValueField = "DropDownItem"
            ddTwo.Visible = True
            lblDropDownTwo.Visible = True
        Else
            ddTwo.Items.Clear()
            ddTwo.DataSource = Nothing
            ddTwo.DataBind()
            ddTwo.Visible = False
            lblDropDownTwo.Visible = False
        End If
        If readerCR IsNot Nothing Then readerCR.Close()

    End Sub

    ''' <summary>
    ''' Works like fp_FillddOne for the first sort list, reading mreports_param01. Standard reports
    ''' get no default, so the index set by DataBind stays.
    ''' </summary>
    Private Sub fp_FillddSort(ByVal arrVals() As String, Optional ByVal ShowDropDown As Boolean = True)
        CType(ViewState("dtDropDownTable"), DataTable).Clear()
        Dim readerCR As SqlClient.SqlDataReader
        Dim cr_row As DataRow
        Dim SQLquery As String = "SELECT mreports_param01 FROM report WHERE report_id = '" & Session("Reports_report_id").ToString.Replace("'", "''") & "'"
        If ViewState("CustomReportSelected") = True Then
            Dim apps As New SQLNative
            readerCR = apps.ExecuteSqlReader(SQLquery)
            readerCR.Read()
        End If

        If ShowDropDown = True Then
            For i As Integer = 0 To arrVals.Length - 1
                cr_row = CType(ViewState("dtDropDownTable"), DataTable).NewRow
                cr_row(0) = arrVals(i)
                CType(ViewState("dtDropDownTable"), DataTable).rows.add(cr_row)
            Next
            firstSortDD.DataSource = CType(ViewState("dtDropDownTable"), DataTable)
            firstSortDD.DataTextField = "DropDownItem"
            firstSortDD.DataValueField = "DropDownItem"
            firstSortDD.DataBind()
            If ViewState("CustomReportSelected") = True Then
                If readerCR.HasRows Then
                    firstSortDD.SelectedIndex = firstSortDD.Items.IndexOf(firstSortDD.Items.FindByText(readerCR("mreports_param01").ToString))
                End If
            End If
            firstSortDD.Visible = True
            lblSortddOne.Visible = True
        Else
            firstSortDD.Items.Clear()
            firstSortDD.DataSource = Nothing
            firstSortDD.DataBind()
            firstSortDD.Visible = False
            lblSortddOne.Visible = False
        End If
        ' The reader is closed here on both the show and hide paths.
        If readerCR IsNot Nothing Then readerCR.Close()

    End Sub

End Class
