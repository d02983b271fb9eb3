' Billing II: payments, credits, refunds and retainers (Transaction.vb, TransactionDAL, TransactionItemDALC and
' the apply steps of TransactionDetail / TransactionDetailInvoiceList) on a new company file (CompanyDatabase)
' with the administrator's session open: a client with two projects, two finalized invoices on the first.
Public Class TransactionTests
    Implements IClassFixture(Of CompanyDatabase)

    Private ReadOnly f_Db As CompanyDatabase
    Private f_Client, f_Project, f_Project2, f_Invoice1, f_Invoice2 As Guid

    Public Sub New(ByVal pDb As CompanyDatabase)
        f_Db = pDb
    End Sub

    Private Function fp_Scalar(ByVal pSQL As String) As String
        Return gf_ExecuteQueryScalar(pSQL, f_Db.Connection)
    End Function

    ' The client, its projects and invoices of 1000 and 500 (finalized, unpaid).
    Private Sub fp_AddClient()
        f_Db.NewSession(CompanyDatabase.AdminID)
        f_Client = Guid.NewGuid : f_Project = Guid.NewGuid : f_Project2 = Guid.NewGuid : f_Invoice1 = Guid.NewGuid : f_Invoice2 = Guid.NewGuid
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO contact (contact_id, contact_name, ol_client_id) VALUES ('" & f_Client.ToString & "', 'Harbor Trust', 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO project (project_id, project_number, project_name, status, contact_id, ol_client_id) VALUES " & _
            "('" & f_Project.ToString & "', 'P-100', 'Harbor Library', 'Active', '" & f_Client.ToString & "', 1), ('" & f_Project2.ToString & "', 'P-200', 'Harbor Pier', 'Active', '" & f_Client.ToString & "', 1);")
        gf_ExecuteQuery(f_Db.Connection, "INSERT INTO invoice (invoice_id, project_id, contact_id, invoice_number, invoice_date, invoice_amount, invoice_paid, invoice_remaining, flag_finalized, flag_draft, flag_fully_paid, ol_client_id, create_date) VALUES " & _
            "('" & f_Invoice1.ToString & "', '" & f_Project.ToString & "', '" & f_Client.ToString & "', '1001', '2026-11-01', 1000, 0, 1000, 1, 0, 0, 1, '2026-11-01'), " & _
            "('" & f_Invoice2.ToString & "', '" & f_Project.ToString & "', '" & f_Client.ToString & "', '1002', '2026-12-01', 500, 0, 500, 1, 0, 0, 1, '2026-12-01');")
    End Sub

    ' A new transaction of the project as TransactionDetail starts it and its Done button finishes it.
    Private Function fp_NewTransaction(ByVal pType As String, ByVal pAmount As Decimal, Optional ByVal pProject As Guid? = Nothing) As Transaction
        Dim lo_Trans As New Transaction(If(pProject, f_Project), f_Client, 1)
        lo_Trans.trans_id = Guid.NewGuid
        lo_Trans.cl_client_id = 1
        lo_Trans.flag_exported_to_accounting = 0
        lo_Trans.created_by_id = New Guid(CompanyDatabase.AdminID)
        lo_Trans.transaction_date = Date.Today
        lo_Trans.clc_transaction_type = pType
        lo_Trans.flag_payment = If(pType = "Payment", 1, 0)
        lo_Trans.flag_credit = If(pType = "Credit", 1, 0)
        lo_Trans.flag_refund = If(pType = "Refund", 1, 0)
        lo_Trans.flag_retainer = If(pType = "Retainer", 1, 0)
        lo_Trans.amount = pAmount
        lo_Trans.amounttoapply = pAmount
        lo_Trans.InvoiceCollection = Invoice.gf_GetInvoicesByProjectID(If(pProject, f_Project), 1S)
        lo_Trans.helperInvocieFields = "invoice_id,invoice_number, invoice_date, invoice_amount, invoice_method, invoice_paid, invoice_remaining, flag_fully_paid, project_id"
        Return lo_Trans
    End Function

    ' The apply frame's page object as ProjectOptions uses it (no request here: its constructor is skipped).
    Private Function fp_ApplyPage() As TransactionDetailInvoiceList
        Return CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(TransactionDetailInvoiceList)), TransactionDetailInvoiceList)
    End Function

    ' The page as a request with pQuery gets it, in a context of its own on the current session: its controls, its form
    ' and, for TransactionDetail, the markup's ScriptManager1 at the page's Init; then its Page_Load.
    Private Function fp_Open(ByVal pPage As Web.UI.Page, ByVal pQuery As String) As Web.UI.Page
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Context As New Web.HttpContext(New Web.HttpRequest("TransactionDetail.aspx", "http://127.0.0.1/Billing/TransactionDetail.aspx?" & pQuery, pQuery), New Web.HttpResponse(New IO.StringWriter()))
        Web.SessionState.SessionStateUtility.AddHttpSessionStateToContext(lo_Context, Web.SessionState.SessionStateUtility.GetHttpSessionStateFromContext(Web.HttpContext.Current))
        Web.HttpContext.Current = lo_Context
        For Each lo_Field In pPage.GetType().GetFields(lo_Flags)
            If GetType(Web.UI.Control).IsAssignableFrom(lo_Field.FieldType) Then lo_Field.SetValue(pPage, Activator.CreateInstance(lo_Field.FieldType))
        Next
        GetType(Web.UI.Page).GetField("_context", lo_Flags).SetValue(pPage, lo_Context)
        GetType(Web.UI.Page).GetField("_request", lo_Flags).SetValue(pPage, lo_Context.Request)
        Dim lo_Form As New Web.UI.HtmlControls.HtmlForm
        pPage.Controls.Add(lo_Form)
        GetType(Web.UI.Page).GetField("_form", lo_Flags).SetValue(pPage, lo_Form)
        If TypeOf pPage Is TransactionDetail Then
            CompanyDatabase.AddScriptManager(pPage)
        End If
        pPage.GetType().GetMethod("Page_Load", lo_Flags Or Reflection.BindingFlags.Public).Invoke(pPage, {Nothing, EventArgs.Empty})
        Return pPage
    End Function

    Private Function fp_Invoice(ByVal pId As Guid) As String
        Dim lo_Row = gf_GetDataTable2(f_Db.Connection, "SELECT invoice_paid, invoice_remaining, flag_fully_paid FROM invoice WHERE invoice_id = '" & pId.ToString & "';").Rows(0)
        Return CDec(lo_Row("invoice_paid")) & "|" & CDec(lo_Row("invoice_remaining")) & "|" & CInt(lo_Row("flag_fully_paid"))
    End Function

    Private Function fp_ProjectBalance(ByVal pProject As Guid) As Decimal
        Return CDec(fp_Scalar("SELECT clc_t_project_balance FROM project WHERE project_id = '" & pProject.ToString & "';"))
    End Function

    <Fact>
    Public Sub Payment_AppliedToTwoInvoices_PaysThemAndLowersTheBalance()
        fp_AddClient()
        Dim lo_Trans = fp_NewTransaction("Payment", 1200)
        Dim lo_Apply = fp_ApplyPage()
        lo_Apply.applyToInvoice(f_Invoice1, 1000, lo_Trans)
        lo_Apply.applyToInvoice(f_Invoice2, 500, lo_Trans)
        Assert.Equal(1, lo_Trans.gf_save())

        Assert.Equal("1000|0|1", fp_Invoice(f_Invoice1))
        Assert.Equal("200|300|0", fp_Invoice(f_Invoice2))
        Assert.Equal(300D, fp_ProjectBalance(f_Project))
        Assert.Equal(1200D, Project.gf_ProjectTotalPaid(f_Project, 1))
    End Sub

    <Fact>
    Public Sub Payment_WithNoAmount_AppliesNothing()
        fp_AddClient()
        Dim lo_Trans = fp_NewTransaction("Payment", 0)
        Dim lo_Apply = fp_ApplyPage()
        lo_Apply.applyToInvoice(f_Invoice1, 1000, lo_Trans)
        Assert.Empty(lo_Trans.TransactionItems)
        Assert.Equal("0|1000|0", fp_Invoice(f_Invoice1))
    End Sub

    ' More than is owed: the invoices are paid up, the rest is allocated to the project (btnallocatfund) as an
    ' overpayment, and a refund then pays it back.
    <Fact>
    Public Sub Overpayment_IsAllocatedToTheProject_AndRefunded()
        fp_AddClient()
        Dim lo_Trans = fp_NewTransaction("Payment", 1700)
        Dim lo_Apply = fp_ApplyPage()
        lo_Apply.applyToInvoice(f_Invoice1, 1000, lo_Trans)
        lo_Apply.applyToInvoice(f_Invoice2, 500, lo_Trans)
        Dim lo_Rest = TransactionDetail.lf_AddTransactionItem(lo_Trans, f_Project, lo_Trans.amounttoapply, Nothing)
        Assert.Equal("Overpayment", lo_Rest.trans_type)
        lo_Trans.gf_save()
        Assert.Equal(-200D, fp_ProjectBalance(f_Project))

        Dim lo_Refund = fp_NewTransaction("Refund", -200)
        Dim lo_Item = TransactionDetail.lf_AddTransactionItem(lo_Refund, f_Project, lo_Refund.amounttoapply, Nothing)
        Assert.Equal(200, lo_Item.amount)
        lo_Refund.gf_save()
        Assert.Equal(0D, fp_ProjectBalance(f_Project))
    End Sub

    <Fact>
    Public Sub Credit_WithAccountCode_LowersWhatTheInvoiceOwes()
        fp_AddClient()
        Dim lo_Trans = fp_NewTransaction("Credit", 100)
        lo_Trans.account_code = "4900" : lo_Trans.account_name = "Discounts"
        Dim lo_Apply = fp_ApplyPage()
        lo_Apply.applyToInvoice(f_Invoice2, 500, lo_Trans)
        lo_Trans.gf_save()

        Assert.Equal("100|400|0", fp_Invoice(f_Invoice2))
        Assert.Equal("Credit|4900", fp_Scalar("SELECT trans_type + '|' + account_code FROM transaction_items WHERE trans_id = '" & lo_Trans.trans_id.ToString & "';"))
    End Sub

    <Fact>
    Public Sub Retainer_PaidToTheOtherProject_RaisesItsRetainerBalance()
        fp_AddClient()
        Dim lo_Trans = fp_NewTransaction("Retainer", 400)
        lo_Trans.flag_payment_to_retainer = 1
        Dim lo_Item = TransactionDetail.lf_AddTransactionItem(lo_Trans, f_Project2, 400, Nothing)
        Assert.Equal("Retainer", lo_Item.trans_type)
        lo_Trans.gf_save()

        Assert.Equal(400D, CDec(fp_Scalar("SELECT clc_project_retainer_balance FROM project WHERE project_id = '" & f_Project2.ToString & "';")))
        Assert.Equal(0D, CDec(fp_Scalar("SELECT ISNULL(clc_project_retainer_balance, 0) FROM project WHERE project_id = '" & f_Project.ToString & "';")))
    End Sub

    ' Two users open a new payment in TransactionDetail at once, each for a project of their own; the apply frame
    ' (TransactionDetailInvoiceList) of the first still works on the first user's project.
    <Fact>
    Public Sub TwoUsersOpeningPayments_EachApplyFrameKeepsItsOwnProject()
        fp_AddClient()
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        fp_Open(New TransactionDetail, "TransID=New&ProjectID=" & f_Project.ToString)
        Dim lo_FirstSession = Web.HttpContext.Current
        f_Db.NewSession(CompanyDatabase.AdminID)
        fp_Open(New TransactionDetail, "TransID=New&ProjectID=" & f_Project2.ToString)

        Web.HttpContext.Current = lo_FirstSession
        Dim lo_Apply = fp_Open(New TransactionDetailInvoiceList, "")
        Assert.Equal(f_Project, CType(GetType(TransactionDetailInvoiceList).GetField("_projectId", lo_Flags).GetValue(lo_Apply), Guid?))
    End Sub

    ' The transaction popup opened with the id of no transaction tells the user it could not be loaded.
    <Fact>
    Public Sub TransactionDetail_OpenedWithAnUnknownId_TellsTheUser()
        f_Db.NewSession(CompanyDatabase.AdminID)

        Dim lo_Page = fp_Open(New TransactionDetail, "TransID=" & Guid.NewGuid.ToString & "&RQF=LIST")

        Assert.True(lo_Page.ClientScript.IsStartupScriptRegistered(GetType(TransactionDetail), "loadError"))
    End Sub

    ' A retainer transfer (flag 3) to two items of the other project: the source is stored negated once, and each
    ' target gets a number of its own.
    <Fact>
    Public Sub RetainerTransfer_InTwoItems_NegatesTheSourceOnce()
        fp_AddClient()
        Dim lo_Trans = fp_NewTransaction("Retainer", 300)
        lo_Trans.flag_payment_from_retainer = 3
        TransactionDetail.lf_AddTransactionItem(lo_Trans, f_Project2, 100, Nothing)
        TransactionDetail.lf_AddTransactionItem(lo_Trans, f_Project2, 200, Nothing)
        lo_Trans.gf_save()

        Dim ls_Id As String = lo_Trans.trans_id.ToString
        Assert.Equal(-300D, CDec(fp_Scalar("SELECT amount FROM transaction_table WHERE trans_id = '" & ls_Id & "';")))
        Assert.Equal(3, CInt(fp_Scalar("SELECT COUNT(DISTINCT trans_no) FROM transaction_table WHERE trans_id = '" & ls_Id & "' OR transfer_trans_id = '" & ls_Id & "';")))
    End Sub

    ' Editing takes an item off again (the invoice owes it again), deleting undoes the rest; the project's list shows them.
    <Fact>
    Public Sub Transaction_EditedAndDeleted_GivesTheInvoicesBack()
        fp_AddClient()
        Dim lo_Trans = fp_NewTransaction("Payment", 1200)
        Dim lo_Apply = fp_ApplyPage()
        lo_Apply.applyToInvoice(f_Invoice1, 1000, lo_Trans)
        lo_Apply.applyToInvoice(f_Invoice2, 500, lo_Trans)
        lo_Trans.gf_save()
        Assert.Equal(2, Transaction.gf_GetProjectTransactions(f_Project, 1).Rows.Count)

        Dim lo_Edit = Transaction.gf_GetTransaction(lo_Trans.trans_id)
        lo_Edit.helperInvocieFields = "invoice_id,invoice_number, invoice_date, invoice_amount, invoice_method, invoice_paid, invoice_remaining, flag_fully_paid"
        Dim lo_Second = lo_Edit.TransactionItems.First(Function(i) i.invoice_id = f_Invoice2)
        TransactionDetail.deleteTransactionItem(lo_Edit, lo_Second.transaction_item_id, lo_Edit.TransactionItems, lo_Edit.InvoiceCollection, lo_Edit.HelperTable)
        lo_Edit.gf_save()
        Assert.Equal("0|500|0", fp_Invoice(f_Invoice2))
        Assert.Equal(1, Transaction.gf_GetProjectTransactions(f_Project, 1).Rows.Count)

        Assert.Equal(1, Transaction.gf_GetTransaction(lo_Trans.trans_id).gf_Delete())
        Assert.Equal("0|1000|0", fp_Invoice(f_Invoice1))
        Assert.Equal(0, Transaction.gf_GetProjectTransactions(f_Project, 1).Rows.Count)
    End Sub

    ' An item loaded with its transaction and marked exported for accounting is saved on its own.
    <Fact>
    Public Sub LoadedItem_MarkedExported_IsSaved()
        fp_AddClient()
        Dim lo_Trans = fp_NewTransaction("Payment", 1000)
        fp_ApplyPage().applyToInvoice(f_Invoice1, 1000, lo_Trans)
        lo_Trans.gf_save()

        Dim lo_Item = Transaction.gf_GetTransaction(lo_Trans.trans_id).TransactionItems.First()
        lo_Item.flag_exported_for_accounting = 1
        Assert.Equal(1, lo_Item.gf_Save())

        Assert.Equal("1", fp_Scalar("SELECT flag_exported_for_accounting FROM transaction_items WHERE transaction_item_id = '" & lo_Item.transaction_item_id.ToString & "';"))
    End Sub

    ' The transaction list (ListForms/TransactionList.aspx) with no saved sort: after Find All, a quick search lists
    ' only what it finds, sorted by notes, and paging keeps it.
    <Fact>
    Public Sub TransactionList_QuickSearchAfterFindAll_KeepsItsRowsWhenPaging()
        fp_AddClient()
        For li_N As Integer = 16 To 1 Step -1
            Dim lo_Trans = fp_NewTransaction("Payment", li_N)
            lo_Trans.notes = "Ledger check " & li_N.ToString("00")
            TransactionDetail.lf_AddTransactionItem(lo_Trans, f_Project, li_N, Nothing)
            lo_Trans.gf_save()
        Next
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page As TransactionListf = CompanyDatabase.NewPage(Of TransactionListf)()
        GetType(Web.UI.Page).GetField("_context", lo_Flags).SetValue(lo_Page, Web.HttpContext.Current)
        GetType(Web.UI.Page).GetField("_request", lo_Flags).SetValue(lo_Page, Web.HttpContext.Current.Request)
        Dim lo_Grid = CType(GetType(TransactionListf).GetProperty("projecttransactionGrd", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.GridView)
        Dim lf_Notes = Function() CType(lo_Grid.DataSource, DataTable).Rows.Cast(Of DataRow).Select(Function(r) r("notes").ToString).ToArray()
        Dim la_Found = Enumerable.Range(1, 16).Select(Function(n) "Ledger check " & n.ToString("00")).ToArray()
        GetType(TransactionListf).GetMethod("fp_getGridSortOrder", lo_Flags).Invoke(lo_Page, Nothing)

        GetType(TransactionListf).GetMethod("lnkbtnFindAll_Click", lo_Flags).Invoke(lo_Page, {Nothing, EventArgs.Empty})
        CType(GetType(TransactionListf).GetProperty("txtFind", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.TextBox).Text = "Ledger check"
        GetType(TransactionListf).GetMethod("cmdFind_Click", lo_Flags).Invoke(lo_Page, {Nothing, Nothing})
        Assert.Equal(la_Found, lf_Notes())

        GetType(TransactionListf).GetMethod("grdtransactions_PageIndexChanging", lo_Flags).Invoke(lo_Page, {lo_Grid, New Web.UI.WebControls.GridViewPageEventArgs(1)})
        Assert.Equal(la_Found, lf_Notes())
    End Sub

    ' A payment of 2026-11-05 opened again in TransactionDetail and saved with Done with a date that is no date: it keeps
    ' its date rather than taking today's.
    <Fact>
    Public Sub TransactionDetail_SavedWithADateThatIsNoDate_KeepsItsDate()
        fp_AddClient()
        Dim lo_Trans = fp_NewTransaction("Payment", 100)
        lo_Trans.transaction_date = New Date(2026, 11, 5)
        lo_Trans.gf_save()
        Dim lo_Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim lo_Page = fp_Open(New TransactionDetail, "TransID=" & lo_Trans.trans_id.ToString)

        GetType(Web.UI.Page).GetField("isPostBack", lo_Flags).SetValue(lo_Page, True)
        CType(GetType(TransactionDetail).GetProperty("transDate", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.TextBox).Text = "45/45/2026"
        CType(GetType(TransactionDetail).GetProperty("notesTxt", lo_Flags).GetValue(lo_Page), Web.UI.WebControls.TextBox).Text = "Checked"
        GetType(TransactionDetail).GetMethod("Page_Load", lo_Flags Or Reflection.BindingFlags.Public).Invoke(lo_Page, {Nothing, EventArgs.Empty})
        GetType(TransactionDetail).GetMethod("donBtn_Click", lo_Flags Or Reflection.BindingFlags.Public).Invoke(lo_Page, {Nothing, EventArgs.Empty})

        Assert.Equal("2026-11-05|Checked", fp_Scalar("SELECT CONVERT(varchar(10), transaction_date, 120) + '|' + notes FROM transaction_table WHERE trans_id = '" & lo_Trans.trans_id.ToString & "';"))
    End Sub

    ' Once the highest transaction number is 32767, a new transaction takes 32768: trans_no is an int column.
    <Fact>
    Public Sub NewTransaction_AfterNumber32767_Takes32768()
        fp_AddClient()
        Dim lo_Trans = fp_NewTransaction("Payment", 100)
        lo_Trans.trans_no = 32767
        lo_Trans.gf_save()
        Try
            Assert.Equal(32768, fp_NewTransaction("Payment", 100).trans_no)
        Finally
            gf_ExecuteQuery(f_Db.Connection, "DELETE FROM transaction_table WHERE trans_id = '" & lo_Trans.trans_id.ToString & "';")
        End Try
    End Sub

End Class
