' Shows the billing options for the project whose id is held in Session("pid"). Every request
' first checks that the stored session id matches the live one and registers two hidden fields. On
' first load it fills the phase grid, the job code grid, the dropdowns and control values, then
' uses the draft invoice count to pick which draft links show. Phase rows are read with fee
' totals, parent phases are re-totalled from their children in memory, and the full table is kept
' in ViewState as "PhaseTable" while only root phases are bound.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class ProjectOptions
    Inherits System.Web.UI.Page


#Region "Form field initialization"
#End Region
#Region "Label"
#End Region


    Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' A mismatch writes the expiry message and Response.End stops the request, so nothing
        ' below runs for a stale session.
        If (Session("ID") <> Session.SessionID) Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' These run before the postback check, so both hidden fields are registered on every
        ' request.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not Page.IsPostBack Then
            If Session("ProjectSec")(SecDef.ProjectOptions) = "0" Then
                hdnoptNew.Value = "0"
            End If

            gp_FillTemplateDD(Me.invoicetemplateLst)

            lf_fillprojectPhase()
            fp_FillDetailGrid()
            fp_FloodDD()
            fp_SetCtrlVals()
            fp_fillDates()
            'Save the BillingID in the ViewState object to prevent the injection attack.
            ViewState("pbID") = CStr(gf_ExecuteQueryScalar("SELECT project_bill_id from project_bill WHERE project_id = '" & Replace(Context.Session("pid") & "", "'", "''") & "'", Context.Session("cnGlobal")))
            ' Guid.Parse throws on an empty or malformed id, so the parse happens only when a pid
            ' exists; the hidden field then holds the draft count as text.
            If Session("pid") & "" <> "" Then
                hdnDraftExists.Value = Invoice.HasDraftInvoice(Guid.Parse(CStr(Session("pid"))).ToString(), "1")
            End If
            hdnHelper.Value = CStr(gf_ExecuteQueryScalar("SELECT project_type_display from project WHERE project_id = '" & Replace(Context.Session("pid") & "", "'", "''") & "'", Context.Session("cnGlobal")))

            'there is no draft 
            If Session("pid") & "" <> "" AndAlso hdnDraftExists.Value <= 0 Then
                ' A count of zero or less hides every draft link; when pid is empty this test
                ' fails and the Else branch shows the links instead.
                Me.lnkViewDraft.Visible = False
                Me.lnkDelDraft.Visible = False
                Me.lnkFinDraft.Visible = False
                Me.lnkFinRetDraft.Visible = False
                If Request.QueryString("Mode") IsNot Nothing AndAlso Request.QueryString("Mode").ToString() = "NEW" Then
                    hdnMode.Value = "NEW"
                End If


            Else
                ' "0" or non-numeric text hides the finalize-retainer link, while "12.50" shows
                ' it.
                If IsNumeric(Me.txtRetAvail.Text) AndAlso txtRetAvail.Text > 0 Then
                    Me.lnkFinRetDraft.Visible = True
                Else
                    Me.lnkFinRetDraft.Visible = False
                End If


                Me.lnkViewDraft.Visible = True
                Me.lnkDelDraft.Visible = True
                Me.lnkFinDraft.Visible = True

            End If

            dollarPast.Text = "Past " & AOCulture.gf_getCurrencySymbol()
            dollarCurrent.Text = "Current " & AOCulture.gf_getCurrencySymbol()

            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Projects, "ProjectBilling&BillingTab=OptionsBtn", CStr(Session("pid")))

        End If
        ' Sits outside the first-load block, so date and currency info is added on every postback
        ' too.
        AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)
    End Sub

    ''' <summary>
    ''' Text over the limit keeps limit-3 characters plus " ..." (four characters), so "ABCDEFGHIJ"
    ''' with 8 gives "ABCDE ..." (nine characters); a limit under 3 on longer text makes Substring
    ''' throw.
    ''' </summary>
    Function TruncateString(ByVal strText As String, ByVal truncteove As Integer) As String
        ' If length of strText is greater than truncate, truncate it and append "..."
        If strText.Length > truncteove Then
            Return strText.Substring(0, truncteove - 3) & " ..."
        Else
            Return strText
        End If
    End Function

    Sub lf_fillprojectPhase()
        Dim dtTables As Data.DataTable
        Dim strSQL As String
        Try

            ' Spent fees count only capped job codes with slip type 1, or type 2 when
            ' reimbursable; invoiced sums count only finalized invoices; percentages fall to 0
            ' when there is no budget. The filter flag_hourly_fee <> 1 also drops rows where that
            ' flag is NULL.
            strSQL = "SELECT ISNULL(pp.node_expanded_for_billing, 0) As node_expanded_for_billing, pp.node_has_children, pp.project_phase_id, pp.parent_id, pp.phase_name, pp.clc_budget_percent, pp.budget_fees_fixed, FeeExp, CASE WHEN ISNULL(budget_fees_fixed,0) > 0 THEN ISNULL(IL.clc_invoiced_fees_fixed, 0)/budget_fees_fixed ELSE 0 END  As clc_invoiced_percent, IL.clc_invoiced_fees_fixed, pp.invoice_bill_percent, pp.invoice_bill_fees, "
            strSQL = strSQL & "ISNULL(pp.budget_fees_fixed, 0) - ISNULL(IL.clc_invoiced_fees_fixed, 0) - ISNULL(invoice_bill_fees, 0) "
            strSQL = strSQL & "As clc_invoiced_fees_remaining, pp.flag_show_on_invoice, ISNULL(te.FeeExp,0) As FeeExp, " _
            & "CASE WHEN ISNULL(budget_fees_fixed,0) > 0 THEN ISNULL(te.FeeExp,0)/budget_fees_fixed ELSE 0 END As ActPerc, pp.sort_order" _
            & " From project_phase pp LEFT JOIN (SELECT SUM(ISNULL(total, 0)) As FeeExp, phase_id FROM time_expense " _
            & "INNER JOIN project_job_code ON project_job_code.project_job_code_id=time_expense.job_code_id " _
            & "WHERE isnull(project_job_code.flag_cap,0)=1 AND  ((slip_type_id = 1) OR " _
            & "(slip_type_id = 2 AND flag_reimbursable=1)) GROUP BY phase_id) te ON pp.project_phase_id=te.phase_id LEFT JOIN " _
            & "(SELECT project_phase_id, SUM(ISNULL(amount,0)) As clc_invoiced_fees_fixed FROM invoice_lineitems inner join invoice I on I.invoice_id=invoice_lineitems.invoice_id where I.flag_finalized=1 GROUP BY project_phase_id) IL " _
            & "ON pp.project_phase_id = IL.project_phase_id " _
            & "Where project_id = '" & Replace(Session("pid") & "", "'", "''") & "' AND flag_hourly_fee <> 1 ORDER BY sort_order"

            dtTables = project_phase.Get_Project_phases(strSQL)

            If Not dtTables Is Nothing Then

                For i As Integer = dtTables.Rows.Count - 1 To 0 Step -1
                    Dim dr As DataRow = dtTables.Rows(i)
                    ' Parents are rebuilt only from their direct children. Rows are visited in
                    ' reverse sort order, so a child that is itself a parent has already added up
                    ' its own children before this row.
                    If dr("node_has_children") & "" <> "" And dr("node_has_children") & "" <> "0" Then
                        ' If no row names this phase as parent, Compute returns DBNull, which the
                        ' IsNumeric checks below then skip. Children of 100 and 250 give 350.
                        dr("FeeExp") = dtTables.Compute("SUM(FeeExp)", "parent_id = '" & dr("project_phase_id").ToString() & "'") 'SUM up fees for parent 
                        dr("clc_invoiced_fees_fixed") = dtTables.Compute("SUM(clc_invoiced_fees_fixed)", "parent_id = '" & dr("project_phase_id").ToString() & "'") 'SUM up fees for parent 

                        ' The zero-budget guard matches the SQL CASE; with a budget of 500 and
                        ' rolled-up spend of 350, ActPerc becomes 0.7.
                        If IsNumeric(dr("budget_fees_fixed")) AndAlso dr("budget_fees_fixed") <> 0 Then
                            If IsNumeric(dr("FeeExp")) Then
                                dr("ActPerc") = dr("FeeExp") / dr("budget_fees_fixed")
                            End If


                            If IsNumeric(dr("clc_invoiced_fees_fixed")) Then
                                dr("clc_invoiced_percent") = dr("clc_invoiced_fees_fixed") / dr("budget_fees_fixed")
                            End If

                        End If

                        ' Remaining is rebuilt from the parent's own budget minus rolled-up
                        ' invoiced fees and its own bill fees: 1000 - 300 - 200 = 500. With no
                        ' numeric budget the subtractions apply to the value from SQL.
                        If IsNumeric(dr("budget_fees_fixed")) Then
                            dr("clc_invoiced_fees_remaining") = dr("budget_fees_fixed")
                        End If

                        If IsNumeric(dr("clc_invoiced_fees_fixed")) Then
                            dr("clc_invoiced_fees_remaining") -= dr("clc_invoiced_fees_fixed")
                        End If

                        If IsNumeric(dr("invoice_bill_fees")) Then
                            dr("clc_invoiced_fees_remaining") -= dr("invoice_bill_fees")
                        End If
                    End If
                Next

                ' The whole table, children included, is kept so later requests can filter it
                ' without querying again.
                Me.ViewState.Add("PhaseTable", dtTables)

                ' Only root phases are bound here; child rows stay in the cached table.
                Me.ProjectPhaseGrd.DataSource = ff_GridSource("parent_id IS NULL")

                Me.ProjectPhaseGrd.DataBind()

            End If

        Catch myExcept As Exception
            ' Rethrows with the stack trace intact; the catch adds no handling.
            Throw
        End Try

    End Sub

    Private Sub fp_FillDetailGrid()
        Try
            Dim dt As New Data.DataTable
            Dim strSQL As String
            ' Reads top-level job codes for this client and project in sort order, with NULL tax
            ' and cap flags read as 0.
            strSQL = "SELECT p.project_job_code_id, job_code_name, ISNULL(tax_slipspecific_rate, 0) As tax_slipspecific_rate, ISNULL(tax_tworates_userate1, 0) As tax_tworates_userate1, ISNULL(tax_tworates_userate2, 0) As tax_tworates_userate2, ISNULL(flag_cap,0) As flag_cap FROM project_job_code p WHERE p.ol_client_id = " & Session("gs_ol_client") _
                & "  AND p.project_id = '" & Replace(Session("pid") & "", "'", "''") & "' AND p.parent_id IS NULL " _
                                    & "ORDER BY p.sort_order Asc"

            dt = TypeHelper.gf_GetDataTable(strSQL)
            gridDetails.DataSource = dt
            gridDetails.DataBind()
            ' Control values are set again after binding, so on first load fp_SetCtrlVals runs
            ' here and again from Page_Load.
            fp_SetCtrlVals()
        Catch ex As Exception
            Throw
        End Try
    End Sub
End Class
