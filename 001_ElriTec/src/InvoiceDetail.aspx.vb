Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
''' <summary>
''' Code-behind for a popup page that shows one invoice, chosen by the InvoiceID query string value.
''' It shows the invoice's amounts, its project and client, the retainer totals summed over the
''' project, and its status flags. Most of its buttons and links finish by pointing a window above
''' the opener at another page and then closing this popup.
''' </summary>
Public Class InvoiceDetail
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The session check and the hidden fields run on every request. The form fields are filled
    ''' only on the first, non-postback request. Postbacks rely on view state to keep those values,
    ''' and the culture info is added at the end each time.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim dt1 As DataTable
        Dim InvoiceObj As Invoice
        Dim Invoicevalue As String
        Dim ls_SQL As String

        ' A session whose stored "ID" differs from the current SessionID is treated as expired.
        ' Response.End stops the request here, so no field is filled and no handler runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)


        If Not IsPostBack Then

            ' The project security array is cached in the session and built only when it is
            ' absent. A later change to the user's rights is not seen until "ProjectSec" is
            ' cleared.
            If Session("ProjectSec") Is Nothing Then
                Session("ProjectSec") = Security.gf_getSecurity(Security.SecModules.Projects)
            End If

            If Page.Request.QueryString("RQF") IsNot Nothing Then
                hdnRequestFrom.Value = Page.Request.QueryString("RQF")
            End If

            ' Only entry 73 of the cached array is read here. A value of exactly "0" gives "0" in
            ' hdnDelInvoice, and any other value gives "1".
            If Session("ProjectSec")(73) = "0" Then
                hdnDelInvoice.Value = "0"
            Else
                hdnDelInvoice.Value = "1"
            End If

            Dim invoiceId As System.Guid

            InvoiceObj = New Invoice
            dt1 = New DataTable
            ' The raw id is kept in ViewState because lnkSave_Click reads it back on postback. The
            ' Guid constructor on the next line throws when InvoiceID is missing or is not a
            ' well-formed GUID.
            ViewState("Invoice_id") = Page.Request.QueryString("InvoiceID")
            invoiceId = New System.Guid(Page.Request.QueryString("InvoiceID"))
            InvoiceObj = Invoice.gf_GetInvoiceDetail(invoiceId)

            ' The joins return one row per invoice of the project, so DISTINCT reduces them to a
            ' single project, name and contact row.
            ls_SQL = "SELECT DISTINCT P.project_number, project_name, contact_name FROM project P INNER JOIN invoice I ON P.project_id = I.project_id INNER JOIN contact C ON P.contact_id = C.contact_id "
            ls_SQL &= "WHERE P.project_id = '" & InvoiceObj.project_id.ToString & "'"
            dt1 = gf_GetDataTable2(CType(Session("cnGlobal"), SqlClient.SqlConnection), ls_SQL)

            txtMsg.Text = InvoiceObj.invoice_system_message
            txtTitle.Text = InvoiceObj.invoice_title

            invoicenoLbl.Text = InvoiceObj.invoice_number
            invoicenoTxt.Text = InvoiceObj.invoice_number


            inviceDatetxt.Text = InvoiceObj.invoice_date

            ' When no project row comes back, the project number, project name and client fields
            ' keep their markup values.
            If dt1 IsNot Nothing AndAlso dt1.Rows.Count > 0 Then

                projectnoTxt.Text = dt1.Rows(0)("project_number").ToString()
                projectname.Text = dt1.Rows(0)("project_name").ToString()
                cleintTxt.Text = dt1.Rows(0)("contact_name").ToString()

            End If
            invoicemethodTxt.Text = InvoiceObj.invoice_method

            'debit memo changes on 09may2012
            invoiceTerm.Text = InvoiceObj.TermDays
            remitdateTxt.Text = InvoiceObj.remit_date


            capfeeTxt.Text = InvoiceObj.cap_amount
            ' Appending "" turns a Nothing amount into an empty string instead of failing.
            nocapfeeTxt.Text = InvoiceObj.no_cap_amount & ""
            ' A missing expense amount or markup is shown as 0. A missing total adjustment leaves
            ' its textbox untouched.
            If InvoiceObj.expense_amount.HasValue Then reimbursableTxt.Text = InvoiceObj.expense_amount Else reimbursableTxt.Text = 0
            If InvoiceObj.expense_markup_amount.HasValue Then reimbursablesmarkupTxt.Text = InvoiceObj.expense_markup_amount Else reimbursablesmarkupTxt.Text = 0
            If InvoiceObj.clc_total_adjustment.HasValue Then totaladjustmentTXt.Text = InvoiceObj.clc_total_adjustment
            intrestTxt.Text = InvoiceObj.interest
            taxamount2Txt.Text = InvoiceObj.tax_amount2
            taxamount1Txt.Text = InvoiceObj.tax_amount1
            invoiceamountTxt.Text = InvoiceObj.invoice_amount

            ' Paid, received, credit and refund amounts are shown negated, so a payment of 150
            ' reads -150. The retainer payment below is shown as stored.
            If InvoiceObj.invoice_paid.HasValue Then
                If IsNumeric(InvoiceObj.invoice_paid) Then paidamountTxt.Text = InvoiceObj.invoice_paid * -1
            End If

            balancedueTxt.Text = InvoiceObj.invoice_remaining
            invoiceamountTxt1.Text = InvoiceObj.invoice_amount
            previousbalanceTxt.Text = InvoiceObj.previous_balance

            If InvoiceObj.payment_received.HasValue Then
                If IsNumeric(InvoiceObj.payment_received) Then paymentreceivedTxt.Text = InvoiceObj.payment_received * -1
            End If

            If InvoiceObj.retainer_payment_from.HasValue Then
                If IsNumeric(InvoiceObj.retainer_payment_from) Then paymentfromretainerTxt1.Text = InvoiceObj.retainer_payment_from
            End If

            If InvoiceObj.credit_payment.HasValue Then
                If IsNumeric(InvoiceObj.credit_payment) Then creditpaymentTxt.Text = InvoiceObj.credit_payment * -1
            End If

            If InvoiceObj.refund_amount.HasValue Then
                If IsNumeric(InvoiceObj.refund_amount) Then refundamountTxt.Text = InvoiceObj.refund_amount * -1
            End If

            ' The account balance is computed only when at least one of the tested fields holds a
            ' number. Missing parts count as zero.
            If IsNumeric(invoiceamountTxt.Text) Or IsNumeric(invoiceamountTxt.Text) Or IsNumeric(paymentreceivedTxt.Text) Or _
                IsNumeric(paymentfromretainerTxt1.Text) Or IsNumeric(creditpaymentTxt.Text) Or IsNumeric(refundamountTxt.Text) Then
                ' Invoicevalue is a String, but + with a number coerces it to a numeric sum. For
                ' example, invoice 1000, previous balance 200, received -300, retainer 100, credit
                ' -50 and refund -20 give 1000+200-300-100+50-20 = 830.
                Invoicevalue = 0

                If IsNumeric(invoiceamountTxt.Text) Then
                    Invoicevalue = invoiceamountTxt.Text
                End If
                If IsNumeric(previousbalanceTxt.Text) Then
                    Invoicevalue = Invoicevalue + Val(previousbalanceTxt.Text)
                End If
                If IsNumeric(paymentreceivedTxt.Text) Then
                    Invoicevalue = Invoicevalue + Val(paymentreceivedTxt.Text)
                End If

                If IsNumeric(paymentfromretainerTxt1.Text) Then
                    ' The retainer payment is stored positive and is subtracted. The credit is
                    ' subtracted too, which cancels its negated display, while received and refund
                    ' are added as shown.
                    Invoicevalue = Invoicevalue - Val(paymentfromretainerTxt1.Text)
                End If
                If IsNumeric(creditpaymentTxt.Text) Then
                    Invoicevalue = Invoicevalue - Val(creditpaymentTxt.Text)
                End If
                If IsNumeric(refundamountTxt.Text) Then
                    Invoicevalue = Invoicevalue + Val(refundamountTxt.Text)
                End If
                accountbalanceTxt.Text = Invoicevalue
            End If


            ' This query takes every invoice of the project, not only this one, so the retainer
            ' fields are project-wide totals.
            Dim dt7 As New DataTable
            ls_SQL = "SELECT retainer_payment_to, retainer_payment_from, retainer_refund " & _
                     "FROM invoice " & _
                     "WHERE project_id = '" & InvoiceObj.project_id.ToString & "'"
            dt7 = gf_GetDataTable2(CType(Session("cnGlobal"), SqlClient.SqlConnection), ls_SQL)

            If dt7 IsNot Nothing AndAlso dt7.Rows.Count > 0 Then

                ' Compute returns DBNull when every row is null, and its ToString gives an empty
                ' string. IsNumeric then skips that part in the balance below.
                paymenttoretainerTxt.Text = dt7.Compute("SUM(retainer_payment_to)", "retainer_payment_to IS NOT NULL").ToString()
                Dim lo_RetainerFrom As Object = dt7.Compute("SUM(retainer_payment_from)", "retainer_payment_from IS NOT NULL")
                ' The summed retainer payments are shown negated, matching the per-invoice payment
                ' fields.
                If lo_RetainerFrom IsNot DBNull.Value Then paymentfromretainerTxt.Text = lo_RetainerFrom * -1
                retainerrefundTxt.Text = dt7.Compute("SUM(retainer_refund)", "retainer_refund IS NOT NULL").ToString()
            End If


            ' Retainer balance = paid to retainer + shown (negated) paid from + refunds. For
            ' example, 500 to, 200 from (shown -200) and 50 refund give 350.
            If IsNumeric(paymenttoretainerTxt.Text) Or IsNumeric(paymentfromretainerTxt.Text) Or IsNumeric(retainerrefundTxt.Text) Then
                Invoicevalue = 0

                If IsNumeric(paymenttoretainerTxt.Text) Then
                    Invoicevalue = paymenttoretainerTxt.Text
                End If
                If IsNumeric(paymentfromretainerTxt.Text) Then
                    Invoicevalue = Invoicevalue + Val(paymentfromretainerTxt.Text)
                End If
                If IsNumeric(retainerrefundTxt.Text) Then
                    Invoicevalue = Invoicevalue + Val(retainerrefundTxt.Text)
                End If

                retainerbalanceTXt.Text = Invoicevalue
            End If

            filenameTxt.Text = InvoiceObj.invoice_filename

            ' Concatenating "" makes a Nothing flag compare as "" rather than fail, so only a
            ' stored "1" checks the box.
            If InvoiceObj.flag_finalized & "" = "1" Then
                finalizedChk.Checked = True
            End If


            If InvoiceObj.flag_accounting_export & "" = "1" Then
                exportedChk.Checked = True
            End If

            ' A fully paid flag of 1 shows zero outstanding days. Any other number, or a
            ' non-numeric flag, asks the database for the days since the invoice date.
            If IsNumeric(InvoiceObj.flag_fully_paid) Then
                If InvoiceObj.flag_fully_paid = 1 Then
                    fullypaidChk.Checked = True
                    outstandingforTxt.Text = 0
                Else
                    outstandingforTxt.Text = fp_CalculateOutstandingDays(Page.Request.QueryString("InvoiceID").ToString)
                End If
            Else
                outstandingforTxt.Text = fp_CalculateOutstandingDays(Page.Request.QueryString("InvoiceID").ToString)
            End If


            ' When no project number is in the session, pid and pnum are copied from the on-demand
            ' keys and the project name is looked up. The three values feed the project link
            ' below.
            If Session("pnum") = Nothing Then
                Session("pid") = Session("pidondemand")
                Session("pnum") = Session("pnumber")

                ' fp_SqlGuid replaces a missing or unparseable pid with its fallback string before
                ' it goes into the query.
                ls_SQL = "SELECT project_name FROM project WHERE project_id='" & fp_SqlGuid(Session("pid")) & "'"
                Session("pname") = gf_ExecuteQueryScalar(ls_SQL, CType(Session("cnGlobal"), SqlClient.SqlConnection)).ToString

            End If

            Dim ProjectlnkNavigateUrl As String
            ' The project link is wired only when a pid exists. Its script moves the opener's
            ' grandparent window to the project billing tab and closes this popup.
            If Session("pid") IsNot Nothing Then
                ProjectlnkNavigateUrl = "../Project/ProjectDetailView.aspx?pid=" & Session("pid").ToString & "&pnum=" & Session("pnum").ToString & "&pname=" & Session("pname").ToString & "&Page=Project&_setTab=ProjectBilling&FromInvoice=true"
                projectnoLnk.Attributes.Add("onclick", "javascript:window.opener.parent.parent.location='" & ProjectlnkNavigateUrl & "'; window.close();")
            End If

            Dim Navigateurl As String
            ' The contact id is looked up by the client name stored in the session, with single
            ' quotes doubled. The trailing "" turns a Nothing result into an empty ContactId.
            Navigateurl = "../Contact/ContactEdit.aspx?Page=Contact&ContactId=" & gf_ExecuteQueryScalar("select distinct contact_id from contact where contact_name='" & CStr(Session("clientname") & "").Replace("'", "''") & "';", CType(Session("cnGlobal"), SqlClient.SqlConnection)) & ""
            clinetLnl.Attributes.Add("onclick", "javascript:window.opener.parent.parent.location='" & Navigateurl & "';window.close();")

            ' Each of the three slip links follows the same order of checks. Without view_all it
            ' prompts for "View Slips (others)", and without view_hours_all it prompts for "View
            ' Hours (others)". Only with both rights does it open the time and expense list with
            ' flag C, N or R.
            If InvoiceObj.cap_amount > 0 Then
                If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_all") = False Then
                    capfeeChk.Attributes.Add("onclick", "return fp_IntializePrompt('TESec','View Slips (others)','true');")
                Else
                    If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_hours_all") = False Then
                        capfeeChk.Attributes.Add("onclick", "return fp_IntializePrompt('TESec','View Hours (others)','true');")
                    Else
                        Navigateurl = "../TimeExpense/TEList.aspx?" & "Page=Time&requestFromInvoice=true" & "&flag=C&invid=" & Request.QueryString("InvoiceID") & ""
                        capfeeChk.Attributes.Add("onclick", "javascript:window.opener.parent.parent.location='" & Navigateurl & "';window.close();")
                    End If
                End If
            Else
                capfeeChk.Attributes.Add("onclick", "alert('Cap Slips do not exist for this Invoice.');")
            End If

            If InvoiceObj.no_cap_amount > 0 Then
                If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_all") = False Then
                    nocapfeeLnk.Attributes.Add("onclick", "return fp_IntializePrompt('TESec','View Slips (others)','true');")
                Else
                    If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_hours_all") = False Then
                        nocapfeeLnk.Attributes.Add("onclick", "return fp_IntializePrompt('TESec','View Hours (others)','true');")
                    Else
                        Navigateurl = "../TimeExpense/TEList.aspx?" & "Page=Time&requestFromInvoice=true" & "&flag=N&invid=" & Request.QueryString("InvoiceID") & ""
                        nocapfeeLnk.Attributes.Add("onclick", "javascript:window.opener.parent.parent.location='" & Navigateurl & "';window.close();")

                    End If
                End If
            Else
                nocapfeeLnk.Attributes.Add("onclick", "alert('No Cap Slips do not exist for this Invoice.');")
            End If

            ' expense_amount is nullable, so a null compares as Nothing, which If treats as False.
            ' A null amount therefore shows the "do not exist" alert.
            If InvoiceObj.expense_amount > 0 Then
                If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_all") = False Then
                    reimbursableLnk.Attributes.Add("onclick", " return fp_IntializePrompt('TESec','View Slips (others)','true');")
                Else
                    If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_hours_all") = False Then
                        reimbursableLnk.Attributes.Add("onclick", " return fp_IntializePrompt('TESec','View Hours (others)','true');")
                    Else
                        Navigateurl = "../TimeExpense/TEList.aspx?" & "Page=Time&requestFromInvoice=true" & "&flag=R&invid=" & Request.QueryString("InvoiceID") & ""
                        reimbursableLnk.Attributes.Add("onclick", "javascript:window.opener.parent.parent.location='" & Navigateurl & "';window.close();")

                    End If
                End If
            Else
                reimbursableLnk.Attributes.Add("onclick", "alert('Expense Slips do not exist for this Invoice.');")
            End If

        End If

        ' This runs on postbacks too, so the client script always gets the current date and
        ' currency settings.
        AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)
    End Sub

    ''' <summary>
    ''' Returns the number of day boundaries crossed between the invoice date and the SQL Server
    ''' clock, so an invoice dated yesterday evening gives 1. Any failure, including a null result,
    ''' is swallowed and the Integer default 0 is returned.
    ''' </summary>
    Private Function fp_CalculateOutstandingDays(ByVal pInvId As String) As Integer
        Dim returnValue As Integer
        Dim ls_sql As String

        Try

            ls_sql = "SELECT  DATEDIFF(day, invoice_date, SYSDATETIME()) AS NumberOfDays FROM invoice WHERE invoice_id = '" & fp_SqlGuid(pInvId) & "'"
            returnValue = CType(gf_ExecuteQueryScalar(ls_sql, CType(Session("cnGlobal"), SqlClient.SqlConnection)), Integer)

        Catch

        End Try

        Return returnValue

    End Function

    ''' <summary>
    ''' Normalises a value into a canonical GUID string for use inside quoted SQL. For example,
    ''' "{0F8FAD5B-D9CB-469F-A165-70867728950E}" becomes "0f8fad5b-d9cb-469f-a165-70867728950e".
    ''' Nothing and unparseable text both fall through to Guid.Empty.
    ''' </summary>
    Private Function fp_SqlGuid(ByVal pValue As Object) As String
        Dim lg_Value As System.Guid

        If pValue IsNot Nothing AndAlso System.Guid.TryParse(pValue.ToString, lg_Value) Then
            Return lg_Value.ToString
        End If

        Return System.Guid.Empty.ToString
    End Function

    ''' <summary>
    ''' The preview works from the invoice number shown on the page, not from the query string id.
    ''' </summary>
    Protected Sub invoicesBtn_Click(sender As Object, e As EventArgs) Handles invoicesBtn.Click
        'preview
        Invoice.gf_PreviewInvoice(invoicenoTxt.Text)

        ' A true AbortTemplateLoad flag is reset so it does not block the next preview, and the
        ' report window is not opened.
        If Session("AbortTemplateLoad") = True Then
            Session("AbortTemplateLoad") = False
            Exit Sub
        End If
        ' The report viewer opens in a separate window, while this popup stays open.
        Page.ClientScript.RegisterClientScriptBlock(GetType(ElriTec.ProjectOptions), "MyWin", "<script language=Javascript>window.open('../ReportCenter/Reportview.aspx?SessionName=""','Test','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
    End Sub

    ''' <summary>
    ''' The project id is read first because the delete call needs it. An invoice id that matches no
    ''' row deletes nothing.
    ''' </summary>
    Protected Sub LnkDel_Click(sender As Object, e As EventArgs) Handles LnkDel.Click

        Dim ls_SQL As String = ""
        Dim l_projid As String = ""

        ls_SQL = "SELECT project_id FROM invoice I WHERE invoice_id = '" & fp_SqlGuid(Page.Request.QueryString("InvoiceID").ToString) & "'"
        l_projid = gf_ExecuteQueryScalar(ls_SQL, CType(Session("cnGlobal"), SqlClient.SqlConnection))

        ' In VB a Nothing string equals String.Empty, so a missing row and an empty value both
        ' exit here.
        If l_projid = String.Empty Then
            Exit Sub
        End If

        ' The follow-up script depends on sCaller. INVLIST makes the opener reload its grid
        ' through gf_ReloadMe, CONTACT reloads the opener page, and any other caller sends the
        ' opener to the project invoices page. A failed delete registers nothing.
        If InvoiceDAL.gf_DeleteInvoice(Page.Request.QueryString("InvoiceID").ToString, l_projid) = True Then
            'If the page is opened from history, it gives views of incorrect grid.

            'check  on delete from where it came to UI


            If Request.QueryString("sCaller") <> Nothing AndAlso Request.QueryString("sCaller") = "INVLIST" Then

                ClientScript.RegisterStartupScript(Me.GetType(), "ClosePage", "window.close(); parent.window.opener.gf_ReloadMe('" & Page.Request.QueryString("InvoiceID").ToString & "');", True)

            ElseIf Request.QueryString("sCaller") <> Nothing AndAlso Request.QueryString("sCaller") = "CONTACT" Then
                'This will reload the contact edit 
                ClientScript.RegisterStartupScript(Me.GetType(), "ClosePage", "window.close(); parent.window.opener.document.location=parent.window.opener.document.location;", True)
            Else

                'If the page is opened from history, it gives views of incorrect grid.

                ClientScript.RegisterStartupScript(Me.GetType(), "ClosePage", "window.close(); parent.window.opener.document.location='../Billing/ProjectInvoices.aspx';", True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' PreRender comes after Load and the click handlers, so every value set on this request gets
    ''' the short date or currency format just before rendering.
    ''' </summary>
    Private Sub Page_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
        AOCulture.gf_ApplyFormat(AOCulture.Format.DateShort, inviceDatetxt, remitdateTxt)
        AOCulture.gf_ApplyFormat(AOCulture.Format.CurrencyDecimals, capfeeTxt, nocapfeeTxt, reimbursableTxt, reimbursablesmarkupTxt, totaladjustmentTXt, intrestTxt,
                                 taxamount1Txt, taxamount2Txt, invoiceamountTxt1, paidamountTxt, balancedueTxt, invoiceamountTxt, previousbalanceTxt, paymentreceivedTxt,
                                 paymentfromretainerTxt1, creditpaymentTxt, refundamountTxt, accountbalanceTxt, paymenttoretainerTxt, paymentfromretainerTxt, retainerrefundTxt,
                                 retainerbalanceTXt)
    End Sub

    ''' <summary>
    ''' The list query is built from the transaction list's shared SELECT and JOIN text, filtered to
    ''' this invoice's items. An empty result shows the 'notransaction' prompt. Otherwise the rows
    ''' are stored for the list page, which the opener is sent to.
    ''' </summary>
    Private Sub transactionBtn_Click(sender As Object, e As EventArgs) Handles transactionBtn.Click

        Dim Navigateurl As String
        Dim ls_SQL As String
        Dim dt As DataTable

        Navigateurl = "../ListForms/TransactionList.aspx?" & "Page=Billing&requestFromSearch=true" & "&requestFromInvoiceDetail=true" & "&&PTList=true&Page=Billing&pid=" & Session("pid")
        ls_SQL = TransactionListf.gs_SQL + " transaction_table " + TransactionListf.gs_JoinClaus + " WHERE "
        ls_SQL &= "transaction_items.invoice_id = '" & fp_SqlGuid(Page.Request.QueryString("InvoiceID")) & "'"
        dt = gf_GetDataTable2(CType(Context.Session("cnGlobal"), SqlClient.SqlConnection), ls_SQL)

        ' Only an empty table prompts. A Nothing table takes the second branch.
        If dt IsNot Nothing AndAlso dt.Rows.Count() = 0 Then
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "refresh", "fp_IntializePrompt('notransaction');", True)
        Else
            SearchedResultSet.FillSearchedResultSet(Me, "transaction_table", dt)
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "refresh", "javascript:window.opener.parent.parent.location='" & Navigateurl & "'; window.close();", True)
        End If

    End Sub

    ''' <summary>
    ''' The rights are checked in the same order as the slip links in Page_Load. A missing right
    ''' prompts with its reason and returns before any query runs.
    ''' </summary>
    Private Sub slipsBtn_Click(sender As Object, e As EventArgs) Handles slipsBtn.Click

        Dim sReason As String = String.Empty
        If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_all") = False Then
            sReason = "View Slips (others)"
        Else
            If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "view_hours_all") = False Then
                sReason = "View Hours (others)"
            End If
        End If

        If Not String.IsNullOrEmpty(sReason) Then
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "refresh", "fp_IntializePrompt('TESec','" & sReason & "');", True)
            Return
        End If

        Dim Navigateurl As String
        Dim ls_SQL As String = ""
        Dim dt As DataTable

        Navigateurl = "../TimeExpense/TEList.aspx?" & "Page=Time&requestFromSearch=true"
        dt = New DataTable
        ' Slips are matched by invoice_id, using the time-expense list's shared SELECT and JOIN
        ' text. The table stored under "Time_Expense" is what the list page shows after
        ' navigation.
        ls_SQL = TEList.gs_SQL + " time_expense " + TEList.gs_JoinSQL + " WHERE invoice_id = '" & fp_SqlGuid(Page.Request.QueryString("InvoiceID")) & "'"
        dt = gf_GetDataTable2(CType(Context.Session("cnGlobal"), SqlClient.SqlConnection), ls_SQL)

        ' Unlike the transaction button, a Nothing table is treated the same as no slips.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "refresh", "fp_IntializePrompt('noslips');", True)
        Else
            SearchedResultSet.FillSearchedResultSet(Me, "Time_Expense", dt)

            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "refresh", "javascript:window.opener.parent.parent.location='" & Navigateurl & "'; window.close();", True)

        End If

    End Sub

    Private Sub projectnoLnk_Click(sender As Object, e As EventArgs) Handles projectnoLnk.Click

    End Sub

    Private Sub doneBtn_Click(sender As Object, e As EventArgs) Handles doneBtn.Click
        Dim ls_SQL As String

        ' CInt(True) is -1 in VB, so multiplying by -1 stores 1 for checked and 0 for unchecked.
        ls_SQL = "UPDATE invoice SET flag_fully_paid = " & CInt(fullypaidChk.Checked) * -1

        ls_SQL &= ", flag_accounting_export = " & CInt(exportedChk.Checked) * -1

        ls_SQL &= "WHERE invoice_id = '" & fp_SqlGuid(Page.Request.QueryString("InvoiceID").ToString) & "'"

        gf_ExecuteQuery(CType(Context.Session("cnGlobal"), SqlClient.SqlConnection), ls_SQL)

        ' The closeMe client function is left to close the popup after the flags are saved.
        ClientScript.RegisterStartupScript(Page.GetType(), "close", "<script>closeMe();</script>")

    End Sub

    ''' <summary>
    ''' Builds the project's invoice list, stores it for the list page, then sends a window up the
    ''' opener chain there.
    ''' </summary>
    Private Sub lnklist_Click(sender As Object, e As EventArgs) Handles lnklist.Click
        Dim Navigateurl As String
        Dim ls_SQL As String
        Dim dt As DataTable

        Navigateurl = "../ListForms/InvoiceList.aspx?" & "Page=Billing&requestFromSearch=true"
        dt = New DataTable

        ' Only a present, non-empty ReturnPage is carried over, JavaScript-encoded because the URL
        ' ends up inside a quoted script string.
        If Not (Request.QueryString("ReturnPage") Is Nothing) And Not (Request.QueryString("ReturnPage") = String.Empty) Then
            If Navigateurl.IndexOf("ReturnPage") = -1 Then
                Navigateurl &= "&ReturnPage=" & HttpUtility.JavaScriptStringEncode(Request.QueryString("ReturnPage"))
            End If
        End If

        Dim projid As String = ""
        projid = "" & gf_ExecuteQueryScalar("SELECT Project_Id  FROM Invoice where Invoice_id='" & fp_SqlGuid(Request.QueryString("InvoiceID")) & "'", CType(Context.Session("cnGlobal"), SqlClient.SqlConnection))

        ' The project is taken from the invoice itself. The session pid is used only when the
        ' invoice yields no project id.
        If projid <> "" Then
            ls_SQL = InvoiceList.gs_SQL + " invoice " + InvoiceList.gs_JoinClaus + " WHERE invoice.project_id = '" & projid & "'"
        Else

            ls_SQL = InvoiceList.gs_SQL + " invoice " + InvoiceList.gs_JoinClaus + " WHERE invoice.project_id = '" & fp_SqlGuid(Session("pid")) & "'"

        End If

        If (Request.QueryString("Contact_Id") IsNot Nothing) Then
            If Navigateurl.IndexOf("Contact_Id") = -1 Then
                Navigateurl &= "&Contact_Id=" & HttpUtility.JavaScriptStringEncode(Request.QueryString("Contact_Id"))
            End If
        End If


        dt = gf_GetDataTable2(CType(Context.Session("cnGlobal"), SqlClient.SqlConnection), ls_SQL)

        If dt IsNot Nothing Then
            Dim openPage As String = "javascript:window.opener.parent.parent.location='" & Navigateurl & "'; window.close();"

            SearchedResultSet.FillSearchedResultSet(Me, "invoice", dt)
            ' In HOST mode, hdnRequestFrom picks how far up to navigate. CONTACT targets the
            ' opener's parent, LIST targets the opener itself, and any other value keeps the
            ' grandparent default.
            If HttpContext.Current.Session("Mode") = "HOST" Then
                If hdnRequestFrom.Value = "CONTACT" Then
                    openPage = "javascript:window.opener.parent.location='" & Navigateurl & "'; window.close();"
                ElseIf hdnRequestFrom.Value = "LIST" Then
                    openPage = "javascript:window.opener.location='" & Navigateurl & "'; window.close();"
                End If


            End If
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "refresh", openPage, True)

        End If



    End Sub

    ''' <summary>
    ''' Opens the billing search in the opener's grandparent window. Known ReturnPage values choose
    ''' the requestFrom page and the cancel or tab target, and unknown values keep the default URL.
    ''' </summary>
    Private Sub A2_Click(sender As Object, e As EventArgs) Handles A2.Click

        Dim Navigateurl As String

        Navigateurl = "../Search/BillingSearch.aspx?" & "Page=Billing&requestFromSearch=true"

        If Not (Request.QueryString("ReturnPage") Is Nothing) And Not (Request.QueryString("ReturnPage") = String.Empty) Then
            If Request.QueryString("ReturnPage") = "Project_Invoices" Then
                Navigateurl = "../Search/BillingSearch.aspx?" & "Page=Billing&requestFrom=../Project/ProjectDetailView.aspx&cancel=billingTab^^Invoices&headerPage=Project"
            ElseIf Request.QueryString("ReturnPage") = "Project_Options" Then
                Navigateurl = "../Search/BillingSearch.aspx?" & "Page=Billing&requestFrom=../Project/ProjectDetailView.aspx&cancel=billingTab^^Options&headerPage=Project"
            ElseIf Request.QueryString("ReturnPage") = "Contact_Invoices" Then
                Navigateurl = "../Search/BillingSearch.aspx?" & "Page=Billing&requestFrom=../Contact/ContactEdit.aspx&cancel=Contact_Invoice.aspx&headerPage=Contact"
            ElseIf Request.QueryString("ReturnPage") = "Billing_Outstanding" Then
                Navigateurl = "../Search/BillingSearch.aspx?" & "Page=Billing&requestFrom=../Billing/Billing.aspx&SelTab=Outstanding&headerPage=Billing"
            ElseIf Request.QueryString("ReturnPage") = "Billing_History" Then
                Navigateurl = "../Search/BillingSearch.aspx?" & "Page=Billing&requestFrom=../Billing/Billing.aspx&SelTab=History&headerPage=Billing"
            ElseIf Request.QueryString("ReturnPage") = "Billing_Drafts" Then
                Navigateurl = "../Search/BillingSearch.aspx?" & "Page=Billing&requestFrom=../Billing/Billing.aspx&SelTab=Drafts&headerPage=Billing"
            End If

            ' None of the built URLs contain "ReturnPage", so a present ReturnPage is always
            ' appended here.
            If Navigateurl.IndexOf("ReturnPage") = -1 Then
                Navigateurl &= "&ReturnPage=" & HttpUtility.JavaScriptStringEncode(Request.QueryString("ReturnPage"))
            End If
        End If

        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "refresh", "javascript:window.opener.parent.parent.location='" & Navigateurl & "'; window.close();", True)

    End Sub

    ''' <summary>
    ''' Saves only the message and title fields. The invoice is identified by the id kept in
    ''' ViewState on the first load, and the text is passed through gf_CleanString into N'' Unicode
    ''' literals.
    ''' </summary>
    Private Sub lnkSave_Click(sender As Object, e As EventArgs) Handles lnkSave.Click
        Dim cmd As SqlClient.SqlCommand
        cmd = New SqlClient.SqlCommand

        Try
            Dim sqlString As String = "UPDATE invoice SET invoice_system_message = N'" & gf_CleanString(txtMsg.Text) & "'" & _
            ", invoice_title = N'" & gf_CleanString(txtTitle.Text) & "'" & _
            " WHERE invoice_id = '" & fp_SqlGuid(ViewState("Invoice_id")) & "'"


            cmd.Connection = CType(Session("cnGlobal"), SqlClient.SqlConnection)
            cmd.CommandText = sqlString

            cmd.ExecuteNonQuery()
        Catch ex As Exception
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "saveError", "alert('The invoice message and title could not be saved.');", True)
        End Try

    End Sub


End Class
