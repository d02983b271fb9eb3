#Region " Imports "
Imports System.Data.SqlClient
Imports System.Web
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Configuration
Imports System.Net.Mime.MediaTypeNames

#End Region
''' <summary>
''' Code-behind for a project's budget page. It shows the project's phases and job codes as nested
''' GridViews, each nesting level having its own grid inside the parent row. It saves the budget
''' option flags and totals to the project and project_bill records. It also writes every visible
''' phase or job-code row back to the database when one of the two save links is clicked.
''' </summary>
Public Class ProjectBugdets
    Inherits System.Web.UI.Page
#Region " Variables "
    ''' <summary>
    ''' Holds the value that lf_getValue converted most recently. It is written and read only inside
    ''' that function.
    ''' </summary>
    Dim fldvalue As Nullable(Of Decimal)
#End Region

#Region " Page events "
    ''' <summary>
    ''' Checks the session first, then registers hidden fields and currency info for client script.
    ''' On the first load it fills the grids. On postbacks raised by client script, it dispatches on
    ''' the posted event target, which is either "deleteJobCode" or "deletephase", and the posted
    ''' argument carries the row id.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A missing Session("ID") compares as an empty string here, so it also takes the timeout
        ' path.
        If Session("ID") <> Session.SessionID Then

            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()

            Response.Write(gs_SessionExpireMessageRoot)
            ' Response.End stops the request, so nothing below runs for an expired session.
            Response.End()
        End If
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        AOCulture.gf_AddSystemCurrencyInfo(Page)

        Try
            ' This runs on every request, so the hidden project id always follows the current
            ' session project. A missing "Pid" makes ToString throw, and the Catch below handles
            ' it.
            hdnProjectId.Value = Session.Item("Pid").ToString

            If Not Page.IsPostBack Then

                ' Records this page view under the Projects module for the current project id.
                AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Projects, "ProjectBilling&BillingTab=budgetBtn", CStr(Session("pid")))

                If Session.Item("clientid").ToString <> String.Empty Then
                    hdnClientId.Value = Session.Item("clientid").ToString
                End If

                Me.billingclientTxt.Text = Session.Item("clientname").ToString

                ' Loads phases, job codes and the option radios. The total labels are set
                ' afterwards with the current currency symbol.
                lf_fillControl()
                dollarhours.Text = AOCulture.gf_getCurrencySymbol & "/Hrs"
                dollarActhrs.Text = dollarhours.Text
            Else
                If Request.Form(postEventSourceID).Trim() = "deleteJobCode" Then
                    ' ff_DeleteJobCode returns False only when an exception occurs. When the code
                    ' is refused because it is in use, that function shows its own alert and still
                    ' returns True.
                    If Not ff_DeleteJobCode(Request.Form(postEventArgumentID).Trim()) Then
                        Alert.Show("This Job code could not be deleted.")
                    End If
                    ' Rebinds the grids so that a deleted job code disappears.
                    lf_fillControl()
                ElseIf Request.Form(postEventSourceID).Trim() = "deletephase" Then
                    Dim phaseid As Guid
                    ' A posted argument that is not a GUID makes Guid.Parse throw, and the Catch
                    ' below traps it.
                    phaseid = Guid.Parse(Request.Form(postEventArgumentID).Trim())
                    Dim phase As New project_phase
                    ' A phase referenced by slips is refused. Exit Sub also skips the date-format
                    ' and currency registration at the end of this handler.
                    If project_phase.validateIfPhasehasSlips(phaseid.ToString()) = True Then
                        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "checkslip", "alert('This phase can not be deleted as it is already in use by slips for this project')", True)
                        Exit Sub
                    Else
                        ' Removes the phase along with its tasks and codes, then rebinds so the
                        ' tree reflects the removal.
                        phase.delete_PhasesTasksCodes(phaseid.ToString())
                        lf_fillControl()
                    End If

                End If
            End If
        Catch ex As Exception
            ' The exception is not rethrown. It is written to the page trace, and the page keeps
            ' rendering.
            Me.Trace.IsEnabled = True
            Me.Trace.Write(ex.ToString)
        End Try
        AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)
    End Sub
#End Region

#Region " Functions and procedures "
    ''' <summary>
    ''' Reloads all page data. The phase and job-code tables are kept in ViewState so that
    ''' ff_GridSource can filter them later, when nested rows bind. Only root rows (parent_id IS
    ''' NULL) are bound here; each grid's RowDataBound handler binds the next level. It then sets
    ''' the radios and totals from the project row and applies the invoice-method override from
    ''' project_bill.
    ''' </summary>
    Sub lf_fillControl()

        Dim Table As DataTable
        Dim sReader As SqlDataReader
        Dim SQLNative As New SQLNative
        Dim sqlQuery As String = "Select * FROM project_phase WHERE project_id = '" & Session.Item("pid").ToString & "' ORDER BY sort_order ASC"
        Table = project_phase.Get_Project_phases(sqlQuery)
        If Table IsNot Nothing Then
            ' StateBag.Add replaces an existing entry, so each reload overwrites the previous
            ' table.
            Me.ViewState.Add("PhaseTable", Table)
            GrdProjectPhase.DataSource = ff_GridSource("parent_id IS NULL", 0)
            GrdProjectPhase.DataBind()
        End If

        ' Job codes follow the same root-then-children binding as phases, using option 1 of
        ' ff_GridSource.
        Table = project_job_code.gf_GetProjectDetailJobCodes(Guid.Parse(hdnProjectId.Value))
        If Table IsNot Nothing Then
            Me.ViewState.Add("JobCodeTable", Table)
            GrdjobCodes.DataSource = ff_GridSource("parent_id IS NULL", 1)
            GrdjobCodes.DataBind()
        End If

        Table = Project.gf_getProjectInfo(Guid.Parse(hdnProjectId.Value))
        If Table IsNot Nothing AndAlso Table.Rows.Count > 0 Then
            ' The two flags are copied into the session and read back right away to choose the
            ' radio buttons.
            Session("flag_set_budget_by_percent") = Table(0).Item("flag_set_budget_by_percent")
            Session("flag_set_rate") = Table(0).Item("flag_set_rate")

            'check the billing rate option
            If Session("flag_set_rate") & "" = "0" Then
                ' Only a stored 0 selects the rate option. A 1, any other value, or DBNull (which
                ' & "" turns into an empty string) selects hours.
                Me.rdobugdethour.Checked = False
                Me.rdobugdetrate.Checked = True
            Else
                Me.rdobugdetrate.Checked = False
                Me.rdobugdethour.Checked = True
            End If

            'check the billing fee option
            If Session("flag_set_budget_by_percent") & "" = "1" Then
                ' Only a stored 1 selects percent. Any other value, including DBNull, selects fee,
                ' and the DBNull check below also forces fee.
                Me.rdobudgetpercent.Checked = True
                Me.rdobudgetfee.Checked = False
            Else
                Me.rdobudgetfee.Checked = True
                Me.rdobudgetpercent.Checked = False
            End If

            ' The fixed-fee total and the user total are also placed in hidden fields, because
            ' lf_UpdateProject reads them back on save.
            txtfixedfeetotal.Text = Table(0).Item("clc_phase_t_bgt_fees_fix").ToString
            hdnFixedFeeToo.Value = Table(0).Item("clc_phase_t_bgt_fees_fix").ToString
            hiddenusertotalbugdetfee.Value = Table(0).Item("user_total_budget_fees").ToString
            If Table(0).Item("flag_set_budget_by_percent") Is System.DBNull.Value Then
                Me.rdobudgetfee.Checked = True
            End If
        End If

        sqlQuery = "SELECT * FROM project_bill WHERE project_id = '" & Me.hdnProjectId.Value.ToString & "'"
        sReader = SQLNative.ExecuteSqlReader(sqlQuery)
        ' Only the first project_bill row for the project is read.
        If sReader.HasRows Then
            sReader.Read()

            Me.hdnInvMethod.Value = CStr(sReader.Item("invoice_method") & "")
            ' These two invoice methods force the percent option, whatever the project's own flag
            ' says.
            If hdnInvMethod.Value = "Percent of Construction" Or hdnInvMethod.Value = "Unit Cost" Then
                Me.rdobudgetpercent.Checked = True
                ' Table still holds the project row loaded above, so this repeats the fixed-fee
                ' total set earlier.
                hdnFixedFeeToo.Value = Table(0).Item("clc_phase_t_bgt_fees_fix").ToString

            End If

        End If
        sReader.Close()
    End Sub

    ''' <summary>
    ''' Example: a 12-character text with a limit of 10 keeps 7 characters and appends " ...",
    ''' giving 11 characters. A limit below 3 gives Substring a negative length, which throws.
    ''' </summary>
    Function TruncateString(ByVal strText As String, ByVal truncteove As Integer) As String
        If strText.Length > truncteove Then
            Return strText.Substring(0, truncteove - 3) & " ..."
        Else
            Return strText
        End If
    End Function
    ''' <summary>
    ''' Converts currency-formatted text to a decimal and maps zero to Nothing, so a zero total is
    ''' stored as null. Example: text converting to 0 returns Nothing, while text converting to 1250
    ''' returns 1250.
    ''' </summary>
    Private Function lf_getValue(ByVal value As String) As Nullable(Of Decimal)
        fldvalue = AOCulture.gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(value)
        If (fldvalue = 0) Then
            Return Nothing
        Else
            Return fldvalue
        End If
    End Function

    ''' <summary>
    ''' Deletes a job code only when no time_expense rows reference it for the current project. An
    ''' empty id does nothing and returns True. Any exception, such as a malformed GUID in
    ''' Guid.Parse, returns False.
    ''' </summary>
    Private Function ff_DeleteJobCode(ByVal pJobCodeId As String) As Boolean
        Try
            If pJobCodeId <> String.Empty Then
                Dim Count As Object
                ' Count first holds the query text and is then reused for the scalar result.
                Count = "SELECT COUNT(time_expense_id) FROM time_expense WHERE job_code_id='" & Guid.Parse(pJobCodeId).ToString & "' AND project_id='" & Session("pid") & "'"
                Count = gf_ExecuteQueryScalar(CStr(Count), Web.HttpContext.Current.Session.Item("cnGlobal"))

                ' A Nothing or empty scalar result is treated as zero uses.
                If Count = "" Then Count = "0"

                If CInt(Count) = 0 Then
                    Dim SQLNative As New project_job_code
                    SQLNative.Delete_project_job_code(Guid.Parse(pJobCodeId), "")

                Else
                    ' This path returns True, so Page_Load does not add its own failure alert on
                    ' top of this one.
                    Alert.Show("This Job code cannot be deleted as it is in use by the slips for this project.")

                End If
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves the option radios and budget totals to the project. It then recomputes the
    ''' percent-of-construction values on the project's first project_bill row from the fixed-fee
    ''' total.
    ''' </summary>
    Private Sub lf_UpdateProject()
        Dim lc_Project As New Project
        Dim lc_Project_bill As New project_bill
        Dim SQLNative As New SQLNative
        Dim sReader As SqlDataReader

        Dim qry As String
        If rdobugdethour.Checked Then
            ' The hours radio is stored as 1 and the rate radio as 0. This matches how
            ' lf_fillControl reads the flag back.
            lc_Project.flag_set_rate = 1
        Else
            lc_Project.flag_set_rate = 0

        End If
        If rdobudgetpercent.Checked Then
            lc_Project.flag_set_budget_by_percent = 1
        Else
            lc_Project.flag_set_budget_by_percent = 0
        End If


        ' The fixed-fee total is assigned only when the hidden field holds a number.
        If IsNumeric(Me.hdnFixedFeeToo.Value) AndAlso Not System.Double.IsNaN(Me.hdnFixedFeeToo.Value) Then
            lc_Project.clc_phase_t_bgt_fees_fix = Me.hdnFixedFeeToo.Value

        End If
        ' A zero user total is saved as null, through lf_getValue.
        lc_Project.user_total_budget_fees = lf_getValue(Me.hiddenusertotalbugdetfee.Value)
        lc_Project.Update_project(Guid.Parse(hdnProjectId.Value), False)

        Dim pocValue As Decimal
        ' If the fee text does not convert to a number, project_bill is left unchanged.
        If Not IsNumeric(AOCulture.gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(Me.hdnFixedFeeToo.Value)) Then Exit Sub
        pocValue = AOCulture.gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(Me.hdnFixedFeeToo.Value)
        qry = "SELECT * FROM project_bill WHERE project_id = '" & Me.hdnProjectId.Value.ToString & "'"

        sReader = SQLNative.ExecuteSqlReader(qry)
        If sReader.HasRows Then

            sReader.Read()
            lc_Project_bill.poc_fees_clc = CDbl(pocValue)
            ' A missing or non-numeric poc_percent counts as 1, so poc_value then equals the fee
            ' itself.
            If Not IsNumeric(sReader.Item("poc_percent")) Then
                pocValue = 1
            Else
                pocValue = CDec(sReader.Item("poc_percent"))
            End If
            If Not pocValue = 0 Then
                ' Example: a fee of 10000 with a poc_percent of 3 gives 3333.33. A percent of 0
                ' skips this step and leaves poc_value unassigned.
                lc_Project_bill.poc_value = CDbl(Decimal.Round(lc_Project_bill.poc_fees_clc / pocValue, 2, MidpointRounding.AwayFromZero))
            End If
            lc_Project_bill.poc_percent = CDbl(pocValue)

            ' The update targets the project_bill_id of the row that was read.
            lc_Project_bill.Update_project_bill(sReader.Item("project_bill_id"))
        End If
        sReader.Close()

    End Sub


    ''' <summary>
    ''' Saves the project settings first, then every phase row at every nesting level, then rebinds.
    ''' </summary>
    Protected Sub btnsaveProjectPhase_DataBinding(ByVal sender As Object, ByVal e As EventArgs) Handles lnksavephase.Click
        Me.hdnBufferState.Value = "0"

        lf_UpdateProject()

        Dim oGrid As GridView
        oGrid = Me.GrdProjectPhase
        ' The grid id must be "GrdProjectPhase" so that fp_UpdateGridVals can derive the child
        ' grid id "GrdProjectPhase1".
        oGrid.ID = "GrdProjectPhase"

        fp_UpdateGridVals(oGrid)
        lf_fillControl()

    End Sub

    ''' <summary>
    ''' For each row, builds a project_phase from the row's checkboxes and hidden fields and saves
    ''' it. It then recurses into the row's child grid, whose id is derived from this grid's id.
    ''' </summary>
    Private Sub fp_UpdateGridVals(ByVal pGrid As GridView)
        Dim lv_gv As GridView

        Dim oPhase As project_phase
        For Each oGridRow As GridViewRow In pGrid.Rows
            oPhase = New project_phase
            oPhase.project_phase_id = New System.Guid(CType(oGridRow.FindControl("pid"), HiddenField).Value.ToString)

            ' A checked box is stored as 1 and an unchecked one as 0.
            oPhase.flag_hourly_fee = CShort(IIf(CType(oGridRow.FindControl("chkhourlyfeeflag"), CheckBox).Checked = False, 0, 1))
            oPhase.flag_hourly_cap = CShort(IIf(CType(oGridRow.FindControl("chkflaghourlycap"), CheckBox).Checked = False, 0, 1))
            oPhase.flag_active = CShort(IIf(CType(oGridRow.FindControl("chkflag_active"), CheckBox).Checked = False, 0, 1))

            ' An empty hidden field is stored as 0. Any other text is converted implicitly when
            ' assigned.
            If CType(oGridRow.FindControl("hiddenbugdetpercent"), HiddenField).Value = Nothing OrElse CType(oGridRow.FindControl("hiddenbugdetpercent"), HiddenField).Value = String.Empty Then
                oPhase.budget_percent = 0
            Else
                oPhase.budget_percent = CType(oGridRow.FindControl("hiddenbugdetpercent"), HiddenField).Value
            End If
            ' Each clc_ budget field mirrors the value just entered.
            oPhase.clc_budget_percent = oPhase.budget_percent
            If CType(oGridRow.FindControl("hiddenbugdethours"), HiddenField).Value = Nothing OrElse CType(oGridRow.FindControl("hiddenbugdethours"), HiddenField).Value = String.Empty Then
                oPhase.budget_hours = 0
            Else
                oPhase.budget_hours = CType(oGridRow.FindControl("hiddenbugdethours"), HiddenField).Value
            End If

            oPhase.clc_budget_hours = oPhase.budget_hours

            If CType(oGridRow.FindControl("hiddenbugdetrate"), HiddenField).Value = Nothing OrElse CType(oGridRow.FindControl("hiddenbugdetrate"), HiddenField).Value = String.Empty Then
                oPhase.budget_rate = 0
            Else
                oPhase.budget_rate = CType(oGridRow.FindControl("hiddenbugdetrate"), HiddenField).Value
            End If

            ' node_expanded is set only when the hidden field is numeric, so the tree's open or
            ' closed state can be saved with the row.
            If IsNumeric(CType(oGridRow.FindControl("hdnExpanded"), HiddenField).Value) Then
                oPhase.node_expanded = CType(CType(oGridRow.FindControl("hdnExpanded"), HiddenField).Value, Short)
            End If
            oPhase.clc_budget_rate = oPhase.budget_rate

            ' A phase billed hourly has its fixed fee zeroed, and a fixed-fee phase has its hourly
            ' fee zeroed, so only one fee kind is kept.
            If oPhase.flag_hourly_fee = 1 Then
                If CType(oGridRow.FindControl("hiddenbugdetfeehourly"), HiddenField).Value = Nothing OrElse CType(oGridRow.FindControl("hiddenbugdetfeehourly"), HiddenField).Value = String.Empty Then
                    oPhase.budget_fees_hourly = 0
                Else
                    oPhase.budget_fees_hourly = CType(oGridRow.FindControl("hiddenbugdetfeehourly"), HiddenField).Value
                End If
                oPhase.clc_budget_fees_hourly = oPhase.budget_fees_hourly

                oPhase.budget_fees_fixed = 0
                oPhase.clc_budget_fees_fixed = 0
            Else
                If CType(oGridRow.FindControl("hiddenbugdetfeefixed"), HiddenField).Value = Nothing OrElse CType(oGridRow.FindControl("hiddenbugdetfeefixed"), HiddenField).Value = String.Empty Then
                    oPhase.budget_fees_fixed = 0
                Else
                    oPhase.budget_fees_fixed = CType(oGridRow.FindControl("hiddenbugdetfeefixed"), HiddenField).Value
                End If
                oPhase.clc_budget_fees_fixed = oPhase.budget_fees_fixed

                oPhase.budget_fees_hourly = 0
                oPhase.clc_budget_fees_hourly = 0

                If Not IsNumeric(oPhase.budget_fees_fixed) Then oPhase.budget_fees_fixed = 0
                If Not IsNumeric(oPhase.clc_invoiced_fees_fixed) Then oPhase.clc_invoiced_fees_fixed = 0
                ' Example: a fixed budget of 5000 with 1200 invoiced leaves 3800 remaining. The
                ' guards above turn non-numeric operands into 0 first.
                oPhase.clc_invoiced_fees_remaining = oPhase.budget_fees_fixed - oPhase.clc_invoiced_fees_fixed
            End If
            ' Each row is saved before its children are processed.
            oPhase.Update_project_phase(oPhase.project_phase_id)

            Dim sGridID As String = pGrid.ID
            Dim sLastLevel As String

            ' Child grid id: a non-digit ending gets "1" appended, and a trailing digit is
            ' incremented. Example: "GrdProjectPhase" becomes "GrdProjectPhase1", and
            ' "GrdProjectPhase1" becomes "GrdProjectPhase2".
            If IsNumeric(sGridID.Substring(sGridID.Length - 1, 1)) Then
                sLastLevel = sGridID.Substring(sGridID.Length - 1, 1)
                sGridID = sGridID.Replace(sLastLevel, (CDbl(sLastLevel) + 1))
            Else
                sGridID = sGridID & "1"
            End If

            lv_gv = CType(oGridRow.FindControl(sGridID), GridView)

            If lv_gv IsNot Nothing AndAlso lv_gv.Rows.Count > 0 Then
                fp_UpdateGridVals(lv_gv)
            End If
        Next oGridRow

        ' This reload runs at the end of every call, nested calls included, and the click handler
        ' reloads again afterwards.
        lf_fillControl()
    End Sub

    ''' <summary>
    ''' Binds the first nested phase grid for root rows. Header and footer rows have no DataItem and
    ''' are skipped.
    ''' </summary>
    Private Sub GrdProjectPhase_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles GrdProjectPhase.RowDataBound
        Dim lv_GridRowView As GridViewRow
        lv_GridRowView = e.Row
        If lv_GridRowView.DataItem Is Nothing Then Exit Sub

        ' At root level, an empty or null node_has_children is treated like "1", so the child grid
        ' is still bound. The deeper-level handler requires an explicit "1".
        If (e.Row.DataItem("node_has_children") & "" = "" Or e.Row.DataItem("node_has_children") & "" = "1") Then
            Dim lv_GridView As GridView
            lv_GridView = CType(lv_GridRowView.FindControl("GrdProjectPhase1"), GridView)
            lv_GridView.DataSource = ff_GridSource("parent_id = '" & e.Row.DataItem("project_phase_id").ToString & "'", 0)
            lv_GridView.DataBind()
        End If


    End Sub

    ''' <summary>
    ''' Binds the next nested phase grid below a nested row. The target id is the sender's id with
    ''' its last digit incremented; for example, GrdProjectPhase1 looks for GrdProjectPhase2. A
    ''' sender id that does not end in a digit makes CDbl throw.
    ''' </summary>
    Protected Sub ProjectPhaseGrdN_RowBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs)
        Dim lc_GridRowView As GridViewRow
        lc_GridRowView = e.Row
        If lc_GridRowView.DataItem Is Nothing Then Exit Sub
        Dim sGridID As String = CType(sender, GridView).ID
        Dim sLastLevel As String = sGridID.Substring(sGridID.Length - 1, 1)
        sGridID = sGridID.Replace(sLastLevel, (CDbl(sLastLevel) + 1))

        If e.Row.DataItem("node_has_children") & "" = "1" Then
            Dim lc_GridView As GridView
            lc_GridView = CType(lc_GridRowView.FindControl(sGridID), GridView)
            lc_GridView.DataSource = ff_GridSource("parent_id = '" & e.Row.DataItem("project_phase_id").ToString & "'", 0)
            lc_GridView.DataBind()
        End If

    End Sub

    ''' <summary>
    ''' Returns the rows of a ViewState table that match pFilter, in a fresh table with the same
    ''' schema. pOption 0 selects phases and any other value selects job codes.
    ''' </summary>
    Private Function ff_GridSource(ByVal pFilter As String, ByVal pOption As Short) As DataTable
        Dim oTable As New DataTable
        Dim oRowArray() As DataRow

        If pOption = 0 Then
            oTable = CType(Me.ViewState("PhaseTable"), DataTable).Clone
            oRowArray = CType(Me.ViewState("PhaseTable"), DataTable).Select(pFilter)
        Else
            oTable = CType(Me.ViewState("JobCodeTable"), DataTable).Clone
            oRowArray = CType(Me.ViewState("JobCodeTable"), DataTable).Select(pFilter)
        End If

        Dim oRow As DataRow
        For Each oRow In oRowArray
            If oRow.Item("node_has_children").ToString = "1" Then
                ' Select returns rows of the ViewState table itself, so the cleared budget_rate of
                ' parent rows is also cleared in the stored table before the row is copied.
                oRow.Item("budget_rate") = DBNull.Value
            End If
            oTable.ImportRow(oRow)
        Next
        Return oTable
    End Function

    ''' <summary>
    ''' Binds the first nested job-code grid. Unlike phases, only an explicit "1" in
    ''' node_has_children triggers it.
    ''' </summary>
    Private Sub GrdjobCodes_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles GrdjobCodes.RowDataBound
        Dim lv_GridRowView As GridViewRow
        lv_GridRowView = e.Row
        If lv_GridRowView.DataItem Is Nothing Then Exit Sub

        If e.Row.DataItem("node_has_children") & "" = "1" Then
            Dim lv_GridView As GridView
            lv_GridView = CType(lv_GridRowView.FindControl("GrdjobCodes1"), GridView)
            lv_GridView.DataSource = ff_GridSource("parent_id = '" & e.Row.DataItem("project_job_code_id").ToString & "'", 1)
            lv_GridView.DataBind()

        End If
    End Sub

    ''' <summary>
    ''' Binds the deeper job-code levels by incrementing the last digit of the sender's id, in the
    ''' same way as ProjectPhaseGrdN_RowBound.
    ''' </summary>
    Protected Sub JobCodeGrdN_RowBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs)
        Dim lc_GridRowView As GridViewRow
        lc_GridRowView = e.Row
        If lc_GridRowView.DataItem Is Nothing Then Exit Sub
        Dim sGridID As String = CType(sender, GridView).ID
        Dim sLastLevel As String = sGridID.Substring(sGridID.Length - 1, 1)
        sGridID = sGridID.Replace(sLastLevel, (CDbl(sLastLevel) + 1))

        If e.Row.DataItem("node_has_children") & "" = "1" Then
            Dim lc_GridView As GridView
            lc_GridView = CType(lc_GridRowView.FindControl(sGridID), GridView)
            lc_GridView.DataSource = ff_GridSource("parent_id = '" & e.Row.DataItem("project_job_code_id").ToString & "'", 1)
            lc_GridView.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Saves the project settings, then the whole job-code tree, then rebinds once.
    ''' </summary>
    Private Sub lnksavejobcode_Click(sender As Object, e As EventArgs) Handles lnksavejobcode.Click
        Me.hdnBufferState.Value = "0"
        lf_UpdateProject()
        fp_UpdateJCGridVals(GrdjobCodes)
        lf_fillControl()
    End Sub

    ''' <summary>
    ''' Runs just before rendering, so the formatting applies to whatever values the totals fields
    ''' hold after any rebinding in this request.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        Dim values As Integer = 3
        AOCulture.gf_ApplyFormat(values, Me.txtbudgettoalfee, Me.txtfixedfeetotal, Me.txthourlyfeetotal, Me.txttotalhorrate, Me.txttotalavgjobcodrate, Me.txttotaljobcodefee)
    End Sub

    ''' <summary>
    ''' Same walk as fp_UpdateGridVals, but for job codes. Non-numeric hidden values become 0, each
    ''' row is stamped with the current time, and no reload happens inside the recursion.
    ''' </summary>
    Private Sub fp_UpdateJCGridVals(ByVal pGrid As GridView)
        Dim lv_gv As GridView

        Dim oBillingJobCode As project_job_code
        For Each oGrid In pGrid.Rows
            oBillingJobCode = New project_job_code
            oBillingJobCode.project_job_code_id = New System.Guid(CType(oGrid.FindControl("pjcid"), HiddenField).Value.ToString)

            oBillingJobCode.flag_cap = CShort(IIf(CType(oGrid.FindControl("chkflagcap"), CheckBox).Checked = False, 0, 1))
            oBillingJobCode.flag_active = CShort(IIf(CType(oGrid.FindControl("chkflag_active"), CheckBox).Checked = False, 0, 1))

            If IsNumeric(CType(oGrid.FindControl("hiddenbudgethours"), HiddenField).Value) Then
                oBillingJobCode.budget_hours = CType(oGrid.FindControl("hiddenbudgethours"), HiddenField).Value
            Else
                oBillingJobCode.budget_hours = 0
            End If
            oBillingJobCode.clc_budget_hours = oBillingJobCode.budget_hours

            If IsNumeric(CType(oGrid.FindControl("hiddenbudgetrate"), HiddenField).Value) Then
                oBillingJobCode.budget_rate = CType(oGrid.FindControl("hiddenbudgetrate"), HiddenField).Value
            Else
                oBillingJobCode.budget_rate = 0
            End If
            oBillingJobCode.clc_budget_rate = oBillingJobCode.budget_rate

            If IsNumeric(CType(oGrid.FindControl("hiddenbudgetfees"), HiddenField).Value) Then
                oBillingJobCode.budget_fees = CType(oGrid.FindControl("hiddenbudgetfees"), HiddenField).Value
            Else
                oBillingJobCode.budget_fees = 0
            End If
            oBillingJobCode.clc_budget_fees = oBillingJobCode.budget_fees

            ' The bill rate comes from the hiddenbudgetfeesrate field, not from the budget rate
            ' field.
            If IsNumeric(CType(oGrid.FindControl("hiddenbudgetfeesrate"), HiddenField).Value) Then
                oBillingJobCode.bill_rate = CType(oGrid.FindControl("hiddenbudgetfeesrate"), HiddenField).Value
            Else
                oBillingJobCode.bill_rate = 0
            End If

            oBillingJobCode.modify_date = DateTime.Now

            If IsNumeric(CType(oGrid.FindControl("hdnExpanded"), HiddenField).Value) Then
                oBillingJobCode.node_expanded = CType(CType(oGrid.FindControl("hdnExpanded"), HiddenField).Value, Short)
            End If

            oBillingJobCode.Update_project_job_code(oBillingJobCode.project_job_code_id)

            Dim sGridID As String = pGrid.ID
            Dim sLastLevel As String

            ' Example: "GrdjobCodes" becomes "GrdjobCodes1", and "GrdjobCodes1" becomes
            ' "GrdjobCodes2", matching the ids that JobCodeGrdN_RowBound binds.
            If IsNumeric(sGridID.Substring(sGridID.Length - 1, 1)) Then
                sLastLevel = sGridID.Substring(sGridID.Length - 1, 1)
                sGridID = sGridID.Replace(sLastLevel, (CDbl(sLastLevel) + 1))
            Else
                sGridID = sGridID & "1"
            End If

            lv_gv = CType(oGrid.FindControl(sGridID), GridView)

            If lv_gv IsNot Nothing AndAlso lv_gv.Rows.Count > 0 Then
                fp_UpdateJCGridVals(lv_gv)
            End If
        Next oGrid
    End Sub
#End Region
End Class
