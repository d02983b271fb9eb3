' Creates and saves a new draft invoice from an Invoice object whose totals are already computed,
' and provides the pre-invoice checks and the invoice-number generator that surround that step.
' completeNewInvoiceRecord rejects an invoice id that already exists for the client. It then fills
' the contact and principal from the project and maps the calculated totals onto the stored
' payment, retainer and adjustment fields. After gf_Save it flags the project as holding a draft
' and calls fp_FillInvoiceOptions to copy the project's billing settings into invoice_options. The
' check functions count draft invoices and held, unapproved or incomplete time_expense slips,
' optionally limited to a cutoff date range, and return 0 when anything throws. Database work goes
' through SQLNative or the SqlConnection kept in session key "cnGlobal", and the user and client
' come from session keys "gs_user_id" and "gs_ol_client".
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports mdlGlobalFunctions
Imports mdlUIFunctions
Imports mdlConstants

Imports System.Windows
Imports System.Text.RegularExpressions
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Security.Cryptography
Imports System.Linq
Imports System.Web.SessionState
Imports System.Web.HttpServerUtility
Imports Jayrock.Json

Partial Public Class Invoice

    ''' <summary>
    ''' Returns False both when the invoice id already exists for the client and when any step
    ''' throws, so callers cannot tell the two apart; True comes only after the save, the project
    ''' update and the options call.
    ''' </summary>
    Public Shared Function completeNewInvoiceRecord(ByVal ls_ProjectID As String, ByRef objInv As Invoice, ByVal ls_UserID As Guid) As Boolean
        Dim ls_ExistingInv As Object
        ' Nothing assigned to a Double gives 0.
        Dim TotalRecd As Double = Nothing
        Try
            Dim lo_sql As New SQLNative
            ls_ExistingInv = lo_sql.ExecuteScalar(
            "SELECT i.invoice_id FROM invoice i WHERE i.ol_client_id = " & objInv.ol_client_id &
            " AND i.invoice_id = '" & objInv.invoice_id.ToString & "' ORDER BY i.invoice_id ")
            ' Appending "" turns a Nothing result into an empty string, so only a found invoice id
            ' ends the method early.
            If Not ls_ExistingInv & "" = String.Empty Then
                Return False
            Else
                Dim ls_sql As String
                Dim rsData As SqlDataReader
                ' The project id is wrapped in braces and has its quotes doubled before going into
                ' the literal.
                ls_sql = "SELECT contact_id, principle_id FROM PROJECT WHERE project_id='{" & Replace(ls_ProjectID, "'", "''") & "}'"
                rsData = lo_sql.ExecuteSqlReader(ls_sql)
                ' The Finally closes the reader even if one of the casts below throws.
                Try
                If rsData.HasRows Then
                    rsData.Read()

                    ' A column is copied only when it is non-empty, so a null column leaves the
                    ' object's existing value in place.
                    If rsData.Item("contact_id").ToString <> "" Then objInv.contact_id = DirectCast(rsData.Item("contact_id"), System.Nullable(Of System.Guid))
                    If rsData.Item("principle_id").ToString <> "" Then objInv.principle_id = DirectCast(rsData.Item("principle_id"), System.Nullable(Of System.Guid))
                End If
                Finally
                rsData.Close()
                End Try

                objInv.create_date = Date.Now
                ' If the session has no user id, Guid.Parse throws and the outer Catch turns that
                ' into False.
                objInv.created_by_id = Guid.Parse(HttpContext.Current.Session("gs_user_id"))

                objInv.cutoff_date = gf_GetMeDate(objInv.cutOffEnd)
                objInv.flag_draft = 1
                ' Example: hourly basic 1000 plus fixed fee 500 minus basic slip adjustment 100
                ' gives a cap amount of 1400.
                objInv.cap_amount = objInv.hourlyBasicSvcTotal + objInv.fixedFeeTotal - objInv.slipAdjustmentBasic
                objInv.account_balance = objInv.projectBalance
                objInv.credit_payment = objInv.credits + objInv.creditsForInvoice

                objInv.expense_amount = objInv.expenseTotal - objInv.expense_markup_amount
                objInv.invoice_amount = objInv.total
                ' A TotalRecd of zero or less means payments and refunds have offset the previous
                ' balance, which selects the branches below.
                TotalRecd = objInv.previousBalance + objInv.payments - objInv.refunds

                If TotalRecd <= 0 Then 'check payments and refunds will total to more than total
                    ' Example: TotalRecd -300 and total 500 with no credits or retainer gives 500
                    ' > 300, so the invoice is only partly covered; a total of 200 fails the test
                    ' and is marked fully paid with nothing remaining.
                    If objInv.total + objInv.creditsForInvoice + objInv.retainerFromForInvoice > TotalRecd * -1 Then
                        If objInv.showRetainer = "show" Then
                            ' Only when showRetainer is "show" is TotalRecd applied. Example:
                            ' credits 0, retainer 0 and TotalRecd -300 give paid (0+0-300)*-1 =
                            ' 300 and remaining 500-300 = 200.
                            objInv.invoice_paid = (objInv.creditsForInvoice + objInv.retainerFromForInvoice + TotalRecd) * -1
                            objInv.invoice_remaining = objInv.total + objInv.creditsForInvoice + objInv.retainerFromForInvoice + TotalRecd
                        Else
                            objInv.invoice_paid = (objInv.creditsForInvoice + objInv.retainerFromForInvoice) * -1
                            objInv.invoice_remaining = objInv.total + objInv.creditsForInvoice + objInv.retainerFromForInvoice
                        End If
                    Else
                        objInv.invoice_paid = objInv.total
                        objInv.invoice_remaining = 0
                        objInv.flag_fully_paid = 1
                    End If
                Else
                    ' When a balance is still owed, only credits and retainer count as paid.
                    ' Example: credits -50, retainer -100 and total 500 give paid 150 and
                    ' remaining 350.
                    objInv.invoice_paid = (objInv.creditsForInvoice + objInv.retainerFromForInvoice) * -1
                    objInv.invoice_remaining = objInv.total + objInv.creditsForInvoice + objInv.retainerFromForInvoice
                End If
                ' invoice_remaining is nullable, so rounding applies only when it holds a value;
                ' 12.125 rounds away from zero to 12.13.
                If Not objInv.invoice_remaining Is Nothing Then
                    objInv.invoice_remaining = Math.Round(objInv.invoice_remaining.Value, 2, MidpointRounding.AwayFromZero)
                End If
                ' Adding "" stores an empty string rather than Nothing when there is no message.
                objInv.invoice_system_message = objInv.invoice_message + ""

                objInv.modified_by_id = Guid.Parse(HttpContext.Current.Session("gs_user_id"))
                objInv.modify_date = Date.Now

                objInv.no_cap_amount = objInv.additionalTotal - objInv.slipAdjustmentAdditional

                ' With the retainer hidden, retainer draws are removed from payments. Example:
                ' payments -500, retainerFromForInvoice -100 and retainerFrom -50 give
                ' (-500+100+50)*-1 = 350; otherwise the value would be 500.
                If objInv.showRetainer = "hide" Then
                    objInv.payment_received = ((objInv.payments - objInv.retainerFromForInvoice) - objInv.retainerFrom) * -1
                Else
                    objInv.payment_received = objInv.payments * -1
                End If
                objInv.previous_balance = objInv.previousBalance
                objInv.refund_amount = objInv.refunds
                objInv.remit_date = objInv.dueDate
                objInv.retainer_balance = objInv.retainerBalance
                ' Both retainer draws are summed and their sign flipped, as for payment_received.
                objInv.retainer_payment_from = (objInv.retainerFromForInvoice + objInv.retainerFrom) * -1
                objInv.retainer_payment_to = objInv.retainerTo
                objInv.retainer_refund = objInv.retainerRefund
                objInv.tax_amount1 = objInv.tax1Total
                objInv.tax_amount2 = objInv.tax2Total
                objInv.time_amount = objInv.timeTotal

                ' When both the additional and hourly basic totals are positive, timeAdjustment is
                ' counted twice. Example: total adjustment 10 and time adjustment 5, with the
                ' others 0, give 20 here and 15 in the other branch.
                If objInv.additionalTotal > 0 And objInv.hourlyBasicSvcTotal > 0 Then
                    objInv.clc_total_adjustment = objInv.totalAdjustment + (objInv.timeAdjustment * 2) + objInv.expenseAdjustment + objInv.slipAdjustment
                Else
                    objInv.clc_total_adjustment = objInv.totalAdjustment + objInv.timeAdjustment + objInv.expenseAdjustment + objInv.slipAdjustment
                End If
                ' Tax percents and the separate adjust_ fields start at zero, and the whole
                ' computed adjustment goes into adjust_total_charges.
                objInv.expense_tax_percent = 0
                objInv.service_tax_percent = 0
                objInv.adjust_credit_payments = 0
                objInv.adjust_payments_received = 0
                objInv.adjust_previous_balance = 0
                objInv.adjust_refund_amount = 0
                objInv.adjust_total_charges = objInv.clc_total_adjustment

                ' The project is flagged only after gf_Save, so the flag follows a saved draft.
                objInv.gf_Save()
                ls_sql = "UPDATE project SET clc_flag_draft_invoice_exists = 1 WHERE project_id='" & objInv.project_id.ToString() & "'"
                lo_sql.ExecuteSql(ls_sql, False)

                ' The return value is not checked, so a failed options copy still leaves this
                ' method returning True.
                Call fp_FillInvoiceOptions(objInv.project_id.ToString(), objInv.invoice_id.ToString(), objInv.cutOffStart, objInv.cutOffEnd)

                Return True

            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads every existing invoice_options row into dtb so that the table has the schema the new
    ''' row needs. It returns True both after inserting a row and when the project has no
    ''' project_bill row, and False on any exception.
    ''' </summary>
    Private Shared Function fp_FillInvoiceOptions(ByVal pPId As String, ByVal pInvId As String, ByVal pFromDate As Date, ByVal pToDate As Date)
        'copy project_bill record to the invoice_options table
        Dim da As SqlDataAdapter
        Dim dr As DataRow
        Dim dtb As New DataTable
        Dim rsData As SqlDataReader
        Dim SQLCmd As New SqlCommand
        Dim SQLBuilder As SqlCommandBuilder

        Try
            ' Fill opens and closes the connection by itself, but ExecuteReader below needs the
            ' session connection to be open already.
            da = New SqlDataAdapter("SELECT * FROM invoice_options", DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            ' The builder derives the INSERT command that da.Update uses from the schema of the
            ' SELECT.
            SQLBuilder = New SqlCommandBuilder(da)
            da.Fill(dtb)
            With SQLCmd
                .Connection = DirectCast(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection)
                .CommandText = "SELECT TOP 1 * FROM project_bill WHERE project_id = @project_id"
                .Parameters.AddWithValue("@project_id", pPId)
            End With
            ' TOP 1 means only one project_bill row is copied, even if the project has several.
            rsData = SQLCmd.ExecuteReader
            If rsData.HasRows Then
                dr = dtb.NewRow

                rsData.Read()
                ' Each options row gets a fresh Guid as its key.
                dr("invoice_options_id") = Guid.NewGuid()   'Guid option
                dr("invoice_id") = pInvId
                dr("project_id") = pPId
                ' The session's client, like the invoice itself.
                dr("ol_client_id") = HttpContext.Current.Session("gs_ol_client")

                ' Columns are copied by name; a column missing from either table throws and makes
                ' the method return False.
                dr("charge_status") = rsData("charge_status")
                dr("flag_compound_interest") = rsData("flag_compound_interest")

                dr("interest_rate") = rsData("interest_rate")
                dr("interest_terms") = rsData("interest_terms")
                dr("last_invoice_amount") = rsData("last_invoice_amount")
                dr("last_invoice_date") = rsData("last_invoice_date")
                dr("last_invoice_no") = rsData("last_invoice_no")
                dr("payment_terms") = rsData("payment_terms")
                dr("previous_balance") = rsData("previous_balance")
                dr("project_balance_adjustment") = rsData("project_balance_adjustment")
                dr("invoice_method") = rsData("invoice_method")
                dr("flag_cap") = rsData("flag_cap")
                dr("hourly_cap_amount") = rsData("hourly_cap_amount")
                dr("adjustment_type") = rsData("adjustment_type")
                dr("adjustment_by") = rsData("adjustment_by")
                dr("adjustment_amount") = rsData("adjustment_amount")
                dr("adjustment_apply_to") = rsData("adjustment_apply_to")
                dr("adjustment_description") = rsData("adjustment_description")
                dr("expense_markup_by") = rsData("expense_markup_by")
                dr("expense_markup_amount") = rsData("expense_markup_amount")
                dr("show_optional_report") = rsData("show_optional_report")
                dr("flag_include_statement") = rsData("flag_include_statement")
                dr("flag_show_retainer") = rsData("flag_show_retainer")
                dr("invoice_report") = rsData("invoice_report")
                dr("flag_invoice_msg_top") = rsData("flag_invoice_msg_top")
                dr("tax_rate1") = rsData("tax_rate1")
                dr("tax_rate2") = rsData("tax_rate2")
                dr("unit_cost_size") = rsData("unit_cost_size")
                dr("unit_cost_rate") = rsData("unit_cost_rate")
                dr("unit_cost_units") = rsData("unit_cost_units")
                dr("tax_method") = rsData("tax_method")
                dr("tax_rate_time") = rsData("tax_rate_time")
                dr("tax_rate_exp") = rsData("tax_rate_exp")
                dr("flag_invoice_time") = rsData("flag_invoice_time")
                dr("flag_invoice_time_showrate") = rsData("flag_invoice_time_showrate")
                dr("flag_invoice_exp") = rsData("flag_invoice_exp")
                dr("flag_invoice_time_showhrs") = rsData("flag_invoice_time_showhrs")
                dr("invoice_time_method") = rsData("invoice_time_method")
                dr("invoice_exp_method") = rsData("invoice_exp_method")
                dr("invoice_summarize_by") = rsData("invoice_summarize_by")
                dr("flag_invoice_exp_qtyrate") = rsData("flag_invoice_exp_qtyrate")
                dr("flag_show_fee_calc") = rsData("flag_show_fee_calc")
                dr("invoice_balance_due") = rsData("invoice_balance_due")
                dr("dsedpe_rate") = rsData("dsedpe_rate")
                dr("dsedpe_type") = rsData("dsedpe_type")
                dr("poc_value") = rsData("poc_value")
                dr("poc_percent") = rsData("poc_percent")
                dr("poc_fees_clc") = rsData("poc_fees_clc")
                dr("invoice_output") = rsData("invoice_output")
                ' The date range comes from the caller's cutoff start and end, not from
                ' project_bill.
                dr("date_range_from") = pFromDate
                dr("date_range_to") = pToDate

                dr("Flag_Show_Task") = rsData("Flag_Show_Task")

                ' The reader is closed before da.Update because the shared connection cannot run
                ' another command while a reader is open on it.
                rsData.Close()
                dtb.Rows.Add(dr)
                ' Update inserts the single Added row, and AcceptChanges then marks it as
                ' unchanged in dtb.
                da.Update(dtb)
                dtb.AcceptChanges()
            End If
            Return True
        Catch ex As Exception
            Return False
        Finally
            ' rsData is Nothing if the failure came before ExecuteReader; calling Close on a
            ' reader that is already closed does no harm.
            If rsData IsNot Nothing Then rsData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns True when at least one invoice row has the number after gf_CleanString has processed
    ''' it.
    ''' </summary>
    Public Shared Function fp_checkInvoiceNumberInUse(ByVal ls_InvoiceNumber As String) As Boolean
        Dim lo_sql As String
        lo_sql = "SELECT COUNT(*) FROM invoice WHERE invoice_number ='" & gf_CleanString(ls_InvoiceNumber) & "'"

        Dim lo_gs_sql As New SQLNative
        If lo_gs_sql.ExecuteScalar(lo_sql) > 0 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns 1 when the project_bill row names an invoice report, and 0 when the value is empty
    ''' or null or when anything throws, for example when CInt fails on a non-numeric client id.
    ''' </summary>
    Private Shared Function fnCheckForInvTemplate(ByVal ol_client_id As String, ByVal ls_ProjectID As String) As Integer
        Dim ls_msg As String, ls_Value As String
        Try
            ls_msg = "SELECT invoice_report FROM project_bill " & "WHERE ol_client_id=" & CInt(ol_client_id) & " AND  project_id='{" & Replace(ls_ProjectID, "'", "''") & "}'"

            ls_Value = gf_ExecuteQueryScalar(ls_msg, DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection))

            If String.IsNullOrEmpty(ls_Value) Then
                Return 0
            Else
                Return 1
            End If

        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Counts slips that show the hold image and have charge_status_id -1.
    ''' </summary>
    Public Shared Function checkSlipsOnHold(ByVal ls_ProjectID As String, ByVal ol_client_id As String, ByVal bCutOffStart As Boolean, ByVal ls_cutOffStart As String, ByVal ls_cutOffEnd As String) As Integer
        Dim lo_sql As String

        Try

            lo_sql = "SELECT COUNT(TE.time_expense_id) FROM time_expense TE WHERE TE.ol_client_id=" & CInt(ol_client_id)
            lo_sql = lo_sql & " AND TE.project_id='" & Replace(ls_ProjectID, "'", "''") & "'"
            lo_sql = lo_sql & " AND TE.completion_image = '../AO_Images/slip_hold.png' AND TE.charge_status_id=-1 "
            ' With bCutOffStart both ends of the range are inclusive; otherwise only a non-empty
            ' end date limits the slips, and with neither there is no date filter.
            If bCutOffStart Then
                lo_sql = lo_sql & " AND TE.slip_date >= '" & Replace(ls_cutOffStart, "'", "''") & "' AND TE.slip_date <= '" & Replace(ls_cutOffEnd, "'", "''") & "'"
            ElseIf ls_cutOffEnd <> "" Then
                lo_sql = lo_sql & " AND TE.slip_date <=  '" & Replace(ls_cutOffEnd, "'", "''") & "'"
            End If

            ' An error returns 0, which is the same result as finding no held slips.
            Return gf_ExecuteQueryScalar(lo_sql, DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Private Shared Function fnSlipApprovalRequird(ByVal ls_ProjectID As String) As Boolean
        Try
            Dim lo_sql As String
            Dim lo_value As Boolean

            lo_sql = "SELECT flag_slip_approval FROM PROJECT WHERE project_id='" & Replace(ls_ProjectID, "'", "''") & "'"
            ' Any exception, including a failed conversion of the flag, returns False.
            lo_value = gf_ExecuteQueryScalar(lo_sql, DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection))

            Return lo_value

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counts the draft invoices (flag_draft=1) for the project and client; a count above zero
    ''' means a draft exists.
    ''' </summary>
    Public Shared Function HasDraftInvoice(ByVal ls_ProjectID As String, ByVal ol_client_id As String) As Integer
        Try
            Dim lo_sql As String = " SELECT count(invoice_id) FROM invoice "
            lo_sql = lo_sql & " WHERE project_id='{" & Replace(ls_ProjectID, "'", "''") & "}'"
            lo_sql = lo_sql & " AND ol_client_id=" & CInt(ol_client_id)
            lo_sql = lo_sql & " AND flag_draft=1"

            Return gf_ExecuteQueryScalar(lo_sql, DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection))

        Catch ex As Exception

            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Counts completed slips whose flag_approved is null or 0. The date filter works the same way
    ''' as in checkSlipsOnHold.
    ''' </summary>
    Public Shared Function checkSlipsUnapproved(ByVal ls_ProjectID As String, ByVal ol_client_id As String, ByVal bCutOffStart As Boolean, ByVal ls_cutOffStart As String, ByVal ls_cutOffEnd As String) As Integer
        Dim lo_sql As String
        Try
            'Check and stop invoicing if there are slips unapproved
            lo_sql = "SELECT COUNT(TE.time_expense_id) FROM time_expense TE WHERE TE.ol_client_id=" & CInt(ol_client_id)
            lo_sql = lo_sql & " AND " &
            "TE.project_id='{" & Replace(ls_ProjectID, "'", "''") & "}'"
            lo_sql = lo_sql & " AND TE.completion_image LIKE '%slip_complete%'"
            lo_sql = lo_sql & " AND (flag_approved IS null OR flag_approved=0)"
            If bCutOffStart Then
                lo_sql = lo_sql & " AND TE.slip_date >= '" & Replace(ls_cutOffStart, "'", "''") & "' AND TE.slip_date <= '" & Replace(ls_cutOffEnd, "'", "''") & "'"
            ElseIf ls_cutOffEnd <> "" Then

                lo_sql = lo_sql & " AND TE.slip_date <= '" & Replace(ls_cutOffEnd, "'", "''") & "'"

            End If


            Return gf_ExecuteQueryScalar(lo_sql, DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Counts slips whose completion image marks them as incomplete, using the same cutoff filter.
    ''' </summary>
    Public Shared Function checkSlipsIncomplete(ByVal ls_ProjectID As String, ByVal ol_client_id As String, ByVal bCutOffStart As Boolean, ByVal ls_cutOffStart As String, ByVal ls_cutOffEnd As String) As Integer
        Dim lo_sql As String

        Try
            lo_sql = "SELECT COUNT(TE.time_expense_id) FROM time_expense TE WHERE TE.ol_client_id=" & CInt(ol_client_id)
            lo_sql = lo_sql & " AND TE.project_id='{" & Replace(ls_ProjectID, "'", "''") & "}'"
            lo_sql = lo_sql & " AND TE.completion_image LIKE '%slip_incomplete%'"
            If bCutOffStart Then
                lo_sql = lo_sql & " AND TE.slip_date >= '" & Replace(ls_cutOffStart, "'", "''") & "' AND TE.slip_date <= '" & Replace(ls_cutOffEnd, "'", "''") & "'"
            ElseIf ls_cutOffEnd <> "" Then
                lo_sql = lo_sql & " AND TE.slip_date <=  '" & Replace(ls_cutOffEnd, "'", "''") & "'"
            End If


            Return gf_ExecuteQueryScalar(lo_sql, DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored invoice number as it was before the increment, and saves the next number
    ''' only when IncReq is True. Example: "INV-0041" finds "-" at index 3, so the suffix is "0041",
    ''' li_length is 5, the base is "INV-" and the number becomes 42. Two zeros are padded in,
    ''' giving "INV-0042", while "INV-0041" is returned.
    ''' </summary>
    Public Shared Function invoiceNumber_increment(Optional ByVal IncReq As Boolean = True) As String
        Dim ls_sql As String
        Dim Separator As String
        Dim li_InvoiceNumber As Integer
        Dim li_length As Integer, li_ZeroCount As String, ls_StripInvNo As String
        Dim ls_new As String, ls_base As String, ls_tempInvNo As String
        Dim SeparatorList As String()
        Dim regexSearchPattern As Regex
        Dim MatchCount As Integer
        Dim LastDelimiter As Object

        Dim lo_sql As New SQLNative
        ls_sql = "SELECT Top 1 invoice_number FROM Invoice_defaults"
        ls_tempInvNo = lo_sql.ExecuteScalar(ls_sql)
        ' String comparison with Nothing is also true for "", so an empty stored number also falls
        ' back to "TEMP - " plus a random number.
        If ls_tempInvNo = Nothing Then
            ls_tempInvNo = "TEMP - " & New Random().Next
        End If

        ' The separators are tried in order, and the first one with any regex match is used. "."
        ' as a pattern matches any character, so for "1041" LastIndexOf(".") gives -1, the suffix
        ' is the whole "1041", the base is "" and the result is "1042".
        SeparatorList = New String() {"-", " ", "."}

        Separator = ""

        For i As Integer = 0 To SeparatorList.Length - 1 Step 1

            Separator = SeparatorList(i)

            regexSearchPattern = New Regex(Separator)

            MatchCount = regexSearchPattern.Matches(ls_tempInvNo).Count

            If MatchCount > 0 Then Exit For
        Next

        If MatchCount > 0 Then

            LastDelimiter = ls_tempInvNo.LastIndexOf(Separator)
        Else
            LastDelimiter = 0
        End If

        If LastDelimiter >= ls_tempInvNo.Length Then LastDelimiter = ls_tempInvNo.Length - 1

        'get lastposition of separator and then get its length
        'throw away execess or unwanted zeros
        ls_StripInvNo = ls_tempInvNo.Substring(LastDelimiter + 1)
        li_length = ls_tempInvNo.Length - LastDelimiter
        ' The base keeps everything up to and including the separator, and the suffix width
        ' li_length counts one extra place.
        ls_base = ls_tempInvNo.Substring(0, (ls_tempInvNo.Length - li_length + 1))

        ' A non-numeric suffix leaves the number at 0. Example: "INV-ABC" becomes "INV-" plus "00"
        ' plus "0", which is "INV-000".
        If IsNumeric(ls_StripInvNo) Then
            ' The suffix goes through CDbl before the add, so leading zeros drop: "0041" becomes
            ' 42.
            li_InvoiceNumber = CInt(CDbl(ls_StripInvNo) + 1)
        End If
        li_ZeroCount = ""
        ' Zeros keep the original suffix width; when the number grows longer, as from 999 to 1000,
        ' the loop does not run and the width grows.
        For i As Integer = 1 To li_length - li_InvoiceNumber.ToString.Length - 1
            li_ZeroCount = li_ZeroCount & "0"
        Next
        ls_new = ls_base & li_ZeroCount & li_InvoiceNumber.ToString

        'I added this check, previously this function was always increasing the count no matter what was coming out of the gf_Save function"
        If IncReq Then
            ' The new number is written back so that the next call starts from ls_new.
            ls_sql = "UPDATE invoice_defaults SET invoice_number='" & Replace(ls_new, "'", "''") & "'"
            lo_sql.ExecuteScalar(ls_sql)
        End If

        ' The returned value is the number read at the start, not ls_new.
        invoiceNumber_increment = ls_tempInvNo

    End Function

End Class
