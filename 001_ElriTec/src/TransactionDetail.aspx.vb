Imports System.Web
Imports System.Web.UI.WebControls

Partial Public Class TransactionDetail
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.  
    'Do not modify it using the code editor.
    Protected WithEvents Head1 As System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents TransactionDetailFrm As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents lnklist As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkfind As System.Web.UI.WebControls.LinkButton
    Protected WithEvents transnoTxt As System.Web.UI.WebControls.TextBox
    Protected WithEvents clinetLnl As System.Web.UI.WebControls.LinkButton
    Protected WithEvents billingclinetTXt As System.Web.UI.WebControls.TextBox
    Protected WithEvents notesTxt As System.Web.UI.WebControls.TextBox
    Protected WithEvents transDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkexported As System.Web.UI.WebControls.CheckBox
    Protected WithEvents selectedtranstype1 As System.Web.UI.WebControls.HiddenField
    Protected WithEvents paymentRdo As System.Web.UI.WebControls.RadioButton
    Protected WithEvents retainerRdo As System.Web.UI.WebControls.RadioButton
    Protected WithEvents creditRdo As System.Web.UI.WebControls.RadioButton
    Protected WithEvents refundRdo As System.Web.UI.WebControls.RadioButton
    Protected WithEvents amountbalanceTxt As System.Web.UI.WebControls.TextBox
    Protected WithEvents amountTxt As System.Web.UI.WebControls.TextBox
    Protected WithEvents retainerbalanceTxt As System.Web.UI.WebControls.TextBox
    Protected WithEvents amountremaingTxt As System.Web.UI.WebControls.TextBox
    Protected WithEvents hiddenamountremain As System.Web.UI.WebControls.HiddenField
    Protected WithEvents amounttoapplyTxt As System.Web.UI.WebControls.TextBox
    Protected WithEvents donBtn As System.Web.UI.WebControls.Button
    Protected WithEvents creditaccountlst As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents lbliiii As System.Web.UI.WebControls.Label
    Protected WithEvents ddlaccountcode As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents ddlproject As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlprojectname As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btncancelallocation As System.Web.UI.WebControls.Button
    Protected WithEvents btnallocatfund As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Holds the id of the chosen type radio button, such as "paymentRdo" or "refundRdo". Page_Load
    ''' sets it for a new transaction, and lf_SetTransactionFromPage maps it back to the transaction
    ''' type flags, treating any other value as a payment.
    ''' </summary>
    Protected WithEvents selectedtranstype As System.Web.UI.WebControls.HiddenField
    Protected WithEvents _creditAcCode As System.Web.UI.WebControls.HiddenField
    Protected WithEvents _creditAcName As System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' "1" marks a payment into the retainer. lf_ControlValue writes 1 or 0 from
    ''' flag_payment_to_retainer, and lf_SetTransactionFromPage changes the to/from retainer flags
    ''' only when it reads "1".
    ''' </summary>
    Protected WithEvents _paymentToRetainer As System.Web.UI.WebControls.HiddenField
    Protected WithEvents _retainerBalance As System.Web.UI.WebControls.HiddenField
    Protected WithEvents _transAmt As System.Web.UI.WebControls.HiddenField
    Protected WithEvents _amtRemaning As System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' Page_Load sets this to "0" only when the project security entry it checks is "0"; otherwise
    ''' it keeps the value it already had.
    ''' </summary>
    Protected WithEvents hdnDelTran As System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' Holds "NEW" or "OLD", set from the transaction's state on every request that has a
    ''' transaction.
    ''' </summary>
    Protected WithEvents hndTransactionTypeStatus As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdnclientid As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdntranProjectID As System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' CreateNewTransaction fills this with the client's account balance, not with the refund
    ''' amount.
    ''' </summary>
    Protected WithEvents hdnRefundAmount As System.Web.UI.WebControls.HiddenField
    Protected WithEvents crInfocontainer As System.Web.UI.WebControls.Panel
    Protected WithEvents CrSymbol As System.Web.UI.WebControls.HiddenField
    Protected WithEvents CrDecimalSeperator As System.Web.UI.WebControls.HiddenField
    Protected WithEvents CrGroupSeperator As System.Web.UI.WebControls.HiddenField
    Protected WithEvents AODateFormat As System.Web.UI.WebControls.HiddenField
    Protected WithEvents crTestValue As System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' For a new refund this receives the already negated amount, so a Refund value of 150 gives
    ''' "-150".
    ''' </summary>
    Protected WithEvents hdnTransactionAmount As System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' Taken from the RQF query value on the first load only. lnklist_Click compares it with
    ''' "CONTACT" and "LIST" to choose which opener window to send back to the list.
    ''' </summary>
    Protected WithEvents hdnRequestFrom As System.Web.UI.WebControls.HiddenField
#End Region
    ''' <summary>
    ''' A new page instance is made for every request, so these are empty on a postback unless the
    ''' TransID=NEW block in Page_Load sets them again from the query string or session.
    ''' </summary>
    Private _projectId As Guid?
    Private _clientid As Guid?
    ''' <summary>
    ''' On the first load this transaction is built or fetched and then stored in
    ''' Session("transObj"). On a postback Page_Load reads it back from there, so every handler
    ''' works on the session copy.
    ''' </summary>
    Dim _transaction As Transaction
    ''' <summary>
    ''' Set only in the refund branch of Page_Load. CreateNewTransaction reads it to choose between
    ''' the refund and the project payment setup.
    ''' </summary>
    Dim _transactiontype As TransactionType

    ''' <summary>
    ''' Runs in this order: the session check, the hidden field registration, resolving the project
    ''' and client for a new transaction, first-load setup or the session restore on postback, the
    ''' delete request, and removing formatting. The Finally block re-adds the regional format data
    ''' on every request, even after an error.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' On a mismatch the expiry message is written and Response.End stops the request, so
        ' nothing below runs for an expired session.
        If Session("ID") <> Session.SessionID Then
            '-- Show session expiration message.
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        Try
            If Not Page.IsPostBack Then
                _projectId = Nothing
                _clientid = Nothing
                If Page.Request.QueryString("RQF") IsNot Nothing Then
                    hdnRequestFrom.Value = Page.Request.QueryString("RQF")
                End If
            End If
            ' This block runs on postbacks as well as on the first load, because the query string
            ' is kept. The "NEW" test ignores case.
            If Page.Request.QueryString("TransID") IsNot Nothing AndAlso Page.Request.QueryString("TransID").ToUpper() = "NEW".ToUpper() Then
                ' The project id comes first from the ProjectID query value, then from
                ' Session("Pid"). Malformed Guid text throws, and the Catch below turns that into
                ' the load error alert.
                If Request.QueryString("ProjectID") IsNot Nothing Then
                    _projectId = New Guid(Request.QueryString("ProjectID").ToString())
                ElseIf Session("Pid") IsNot Nothing Then
                    _projectId = New Guid(Session("Pid").ToString())
                End If
                ' The session gets the project id as text when one is known, otherwise the
                ' Guid.Empty value itself. The read above converts either form with ToString.
                If Not _projectId Is Nothing Then
                    Session("Pid") = _projectId.ToString()
                Else
                    Session("Pid") = Guid.Empty
                End If
                Dim contactid As String
                If Page.Request.QueryString("ContactID") IsNot Nothing Then
                    contactid = Page.Request.QueryString("ContactID")
                Else
                    ' With no ContactID in the query, the client is taken from the contact_id of
                    ' the project's row.
                    contactid = gf_ExecuteQueryScalar("SELECT contact_id FROM project WHERE project_id = '" & _projectId.ToString() & "'", HttpContext.Current.Session("cnGlobal"))
                End If
                ' A non-empty contact id becomes the client and is stored in the session as text.
                ' Otherwise the session holds Guid.Empty as text.
                If Not contactid Is Nothing And contactid <> "" Then
                    _clientid = New Guid(contactid)
                    Session("clientid") = _clientid.ToString()
                Else
                    Session("clientid") = Guid.Empty.ToString()
                End If

            End If

            If Not Page.IsPostBack Then
                'load the tranaction type detail
                If Session("ProjectSec") Is Nothing Then
                    ' The security entry is fetched once and cached in the session for later
                    ' loads.
                    Session("ProjectSec") = gf_getSecurity(SecModules.Projects)
                End If
                ' The check tests only the single character at index 74 of the cached security
                ' entry.
                If Session("ProjectSec")(74) = "0" Then
                    Me.hdnDelTran.Value = "0"
                End If

                ' Any query value at all enters here. TransID is then read, and if it is absent,
                ' ToUpper throws and the Catch shows the load error alert.
                If Page.Request.QueryString.Count > 0 Then
                    'some thing is being passed so right a transactiondetail routine to 
                    Dim transid As String = Page.Request.QueryString("TransID")
                    If transid.ToUpper() <> "New".ToUpper() Then
                        ' For an existing transaction the client and project come from the stored
                        ' record and replace anything resolved from the query above. _transaction
                        ' must be set before lf_SetTransactionBalance, which reads the field, and
                        ' _clientid must be set before lf_SetTransactionMiscellaneousData, which
                        ' uses its Value.
                        _transaction = Transaction.gf_GetTransaction(New Guid(transid))
                        _clientid = _transaction.contact_id
                        _projectId = _transaction.project_id
                        Call lf_SetTransactionBalance()
                        'set helper fields
                        lf_SetTransactionMiscellaneousData(_transaction, False)
                        If _projectId.HasValue Then
                            ' Invoices are listed only when the transaction has a project. The
                            ' helper field string names the invoice columns to use.
                            _transaction.InvoiceCollection = Invoice.gf_GetInvoicesByProjectID(CType(_projectId, Guid), 1S)
                            _transaction.helperInvocieFields = "invoice_id,invoice_number, invoice_date, invoice_amount, invoice_method, invoice_paid, invoice_remaining, flag_fully_paid"
                        End If
                        Call lf_ControlValue()
                    Else
                        'the Transaction Is New
                        If Page.Request.QueryString("Refund") IsNot Nothing Then
                            ' The presence of the Refund query value picks a refund;
                            ' CreateNewTransaction parses its value as the refund amount.
                            refundRdo.Checked = True
                            selectedtranstype.Value = "refundRdo"
                            _transactiontype = TransactionType.Refund
                        Else
                            paymentRdo.Checked = True
                            selectedtranstype.Value = "paymentRdo"

                        End If
                        ' Depends on _projectId and _clientid having been resolved in the
                        ' TransID=NEW block above.
                        CreateNewTransaction()
                    End If
                End If
                ' lf_fillDDL rereads the transaction from the session, so it binds to whatever
                ' lf_SetTransactionMiscellaneousData stored there. When the session holds no
                ' transaction, it binds nothing.
                lf_fillDDL()
                If _projectId.HasValue Then hdntranProjectID.Value = _projectId.Value.ToString()
            Else
                ' Postbacks restore the working transaction from the session instead of rebuilding
                ' it, so changes made by earlier postbacks carry over until Done clears the entry.
                _transaction = CType(Session("transObj"), Transaction) 'a control on posting back cause the page to reload this creates a serialization error
            End If

            'This secton is to ensure the getDataSet new Invoice are called if not done from the constructor
            If Not _transaction Is Nothing Then
                ' Only a transaction whose State is BoState.New counts as "NEW"; every other state
                ' shows "OLD".
                If _transaction.State = BoState.New Then
                    Me.hndTransactionTypeStatus.Value = "NEW"
                Else
                    Me.hndTransactionTypeStatus.Value = "OLD"
                End If
                If Not _transaction.contact_id Is Nothing Then
                    hdnclientid.Value = _transaction.contact_id.Value.ToString()
                End If

            End If
            '$This is for handling delete
            If Me.Page.IsPostBack AndAlso IsNothing(Request.Form(postEventSourceID)) = False AndAlso Request.Form(postEventSourceID).Trim = "Delete" Then
                ' A delete is requested when the posted event source equals "Delete". A result of
                ' -1 shows the retainer message in place of closing the window.
                If _transaction.gf_Delete() = -1 Then
                    'The project has some payment from retainer
                    ClientScript.RegisterStartupScript(Me.Page.GetType, "showRetainer", "<script>lf_showDialog($('#amountTxt'),'The project has some payment from retainer. You cannot delete this retainer');</script>")
                Else
                    ClientScript.RegisterStartupScript(Me.Page.GetType, "close", "<script>closeMe();</script>")
                End If
            End If
            ' On postback, the formatting is taken off the date and amount text so that later
            ' parsing, such as IsNumeric in lf_SetTransactionFromPage, sees plain values.
            ' Page_PreRender applies the formatting again before rendering.
            If Page.IsPostBack Then
                '# remove formatting from controls
                AOCulture.gf_RemoveFormat(AOCulture.Format.Time, transDate)
                AOCulture.gf_RemoveFormat(AOCulture.Format.Currency, amountTxt)
            End If
        Catch ex As Exception
            ' Any failure while loading, restoring or deleting, including malformed Guid text in
            ' the query or session, ends in this one alert.
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "loadError", "alert('The transaction could not be loaded or deleted.');", True)
        Finally
            '# Add format to controls according to region setting
            AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)
        End Try

    End Sub
    ''' <summary>
    ''' getterstter
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub lf_ControlValue()

        ' Copies the stored transaction into the controls. A missing remaining amount is first set
        ' to 0 so that the Value reads below cannot fail on it.
        If _transaction.clc_amount_remaining Is Nothing Then _transaction.clc_amount_remaining = 0
        notesTxt.Text = _transaction.notes
        amountTxt.Text = _transaction.amount
        amountremaingTxt.Text = _transaction.clc_amount_remaining

        transnoTxt.Text = _transaction.trans_id.ToString()
        transDate.Text = _transaction.transaction_date
        amountbalanceTxt.Text = If(_transaction.clc_account_balance Is Nothing, 0D, _transaction.clc_account_balance.Value)
        retainerbalanceTxt.Text = If(_transaction.clc_retainer_balance Is Nothing, 0D, _transaction.clc_retainer_balance.Value)

        ' This replaces the amount text set a few lines above with the Value of the same amount.
        amountTxt.Text = _transaction.amount.Value.ToString()
        amounttoapplyTxt.Text = _transaction.clc_amount_remaining.Value.ToString()
        billingclinetTXt.Text = _transaction.clc_contact_name

        chkexported.Checked = If(_transaction.flag_exported_to_accounting = 1, 1, 0)
        ' This overwrites the trans_id text set earlier, so the field ends up showing the
        ' transaction number.
        transnoTxt.Text = (_transaction.trans_no.ToString())
        ' The stored type text is matched case-insensitively. A payment also gets flag_payment set
        ' to 1, and a type that matches no case leaves every radio button unchecked.
        Select Case _transaction.clc_transaction_type.ToUpper()
            Case "Payment".ToUpper()
                paymentRdo.Checked = True
                _transaction.flag_payment = 1
            Case "Retainer".ToUpper()
                retainerRdo.Checked = True
                ' The hidden value becomes 1 only when the to-retainer flag is present and equals
                ' 1; otherwise it becomes 0.
                _paymentToRetainer.Value = If(Not _transaction.flag_payment_to_retainer Is Nothing AndAlso _transaction.flag_payment_to_retainer.Value = 1, 1, 0)
            Case "Credit".ToUpper()
                creditRdo.Checked = True
            Case "Refund".ToUpper()
                refundRdo.Checked = True
        End Select
    End Sub

    ''' <summary>
    ''' Binds the project lists and account code lists from the transaction in the session. Without
    ''' one, nothing is bound.
    ''' </summary>
    Private Sub lf_fillDDL()

        _transaction = CType(Session("transObj"), Transaction)
        If Not _transaction Is Nothing Then
            ' Both project lists bind to the same HelperTable with project_id as their value, so a
            ' project's number and name share one value across the two lists.
            ddlproject.DataTextField = "project_number"
            ddlproject.DataValueField = "project_id"
            ddlproject.DataSource = _transaction.HelperTable
            ddlproject.DataBind()

            ddlprojectname.DataTextField = "project_name"
            ddlprojectname.DataValueField = "project_id"
            ddlprojectname.DataSource = _transaction.HelperTable
            ddlprojectname.DataBind()


            ' ''Account Codes DDL
            Dim dt As DataTable
            ' The account code table is fetched once per session and cached in
            ' Session("AccountcodeTbl"). lf_SetTransactionMiscellaneousData shares the same cache,
            ' so whichever runs first fills it.
            If Session("AccountcodeTbl") Is Nothing Then
                Dim strQuery As String = "SELECT name, code, account_code_id FROM account_code WHERE ol_client_id = 1 order by name "
                dt = Invoice.gf_GetTable(strQuery)
                Session("AccountcodeTbl") = dt
            Else
                dt = Session("AccountcodeTbl")

            End If
            creditaccountlst.DataSource = dt
            creditaccountlst.DataTextField = "name"
            creditaccountlst.DataValueField = "code"
            creditaccountlst.DataBind()
            ddlaccountcode.DataSource = dt
            ddlaccountcode.DataTextField = "name"
            ddlaccountcode.DataValueField = "code"
            ddlaccountcode.DataBind()
        End If
    End Sub


    ''' <summary>
    ''' Builds the unsaved transaction for TransID=NEW and shows its starting values. Any exception
    ''' is caught here and shows nothing, leaving the page partly filled.
    ''' </summary>
    Public Sub CreateNewTransaction()
        Try
            'It is new so create new
            Dim _trnsobj As Transaction
            ' Refund branch. Decimal.TryParse sets the amount to 0 when the Refund text is not a
            ' number. The amount is then stored negated, so Refund=150 gives -150, and only the
            ' refund radio stays enabled.
            If _transactiontype = TransactionType.Refund Then
                _trnsobj = New Transaction(_clientid, 1S)
                Dim strRune As String = Page.Request.QueryString("Refund")
                With _trnsobj
                    Dim refundamount As Decimal = _trnsobj.amount
                    Decimal.TryParse(strRune, refundamount)
                    .amount = refundamount
                End With

                _trnsobj.amount = (_trnsobj.amount * -1)

                paymentRdo.Enabled = False
                creditRdo.Enabled = False
                retainerRdo.Enabled = False
                Session("transObj") = _trnsobj
                notesTxt.Text = "Refund"
                Me.hdnTransactionAmount.Value = _trnsobj.amount

            Else
                ' Payment branch. The new transaction is tied to the project, its invoices are
                ' loaded, and the refund choice is disabled.
                _trnsobj = New Transaction(_projectId, _clientid, 1S)
                paymentRdo.Checked = True
                _trnsobj.InvoiceCollection = Invoice.gf_GetInvoicesByProjectID(_projectId, 1S)
                _trnsobj.helperInvocieFields = "invoice_id,invoice_number, invoice_date, invoice_amount, invoice_method, invoice_paid, invoice_remaining, flag_fully_paid, project_id"
                refundRdo.Enabled = False
            End If
            ' _transaction is assigned before lf_SetTransactionBalance because that method reads
            ' the field, not the local.
            _transaction = _trnsobj
            Call lf_SetTransactionBalance()
            'set helper fields
            lf_SetTransactionMiscellaneousData(_trnsobj, True)
            ' lf_SetTransactionMiscellaneousData has already stored this object in the session, so
            ' the assignments that follow change the same object the session holds.
            _trnsobj.create_date = Date.Now
            _trnsobj.Modify_date = Date.Now
            ' The transaction date is the date part of Session("ClientDate") when present,
            ' otherwise the server's current time.
            If Session("ClientDate") IsNot Nothing Then
                _trnsobj.transaction_date = Session("ClientDate").Date()
            Else
                _trnsobj.transaction_date = Date.Now
            End If
            ' A fresh trans_id is given, and project and client are set explicitly after the
            ' constructors run.
            _trnsobj.trans_id = Guid.NewGuid()
            _trnsobj.project_id = _projectId
            _trnsobj.contact_id = _clientid
            ' These session lists are cleared so that the new transaction starts without invoice
            ' lists left over from an earlier one.
            Session("_invoicescollection") = Nothing
            Session("_tranInvoices") = Nothing
            Session("_invCollection") = Nothing
            ' The "d" format gives the current culture's short date.
            transDate.Text = _trnsobj.transaction_date.Value.ToString("d")
            amountbalanceTxt.Text = _trnsobj.clc_account_balance
            hdnRefundAmount.Value = _trnsobj.clc_account_balance
            ' A missing retainer balance becomes 0 before it is displayed and copied to the hidden
            ' field.
            If _trnsobj.clc_retainer_balance Is Nothing Then _trnsobj.clc_retainer_balance = 0
            retainerbalanceTxt.Text = _trnsobj.clc_retainer_balance
            amountTxt.Text = _trnsobj.amount.Value.ToString()
            amounttoapplyTxt.Text = _trnsobj.clc_amount_remaining.Value.ToString()
            _retainerBalance.Value = If(_trnsobj.clc_retainer_balance Is Nothing, 0D, _trnsobj.clc_retainer_balance.Value)
            amountremaingTxt.Text = 0
            billingclinetTXt.Text = _trnsobj.clc_contact_name
            transnoTxt.Text = _trnsobj.trans_no.ToString()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Loads the client's projects into HelperTable, adds each project's balance, stores the
    ''' transaction in the session, and binds the credit account list. It requires _clientid to have
    ''' a value; otherwise Value throws and the empty Catch skips everything, including the session
    ''' store.
    ''' </summary>
    Private Sub lf_SetTransactionMiscellaneousData(ByVal _trnsobj As Transaction, ByVal isnew As Boolean)
        Try
            ' 1. client project
            _trnsobj.HelperTable = Project.gf_GetClientProjects(_clientid.Value, 1S, "")
            For Each projectrate As Object In _trnsobj.HelperTable.Rows
                Dim id As Guid
                ' Rows whose Project_id is not a valid Guid keep whatever balance they already
                ' had.
                If Guid.TryParse(projectrate("Project_id").ToString(), id) Then

                    Dim totalInvoice As Decimal = Project.gf_ProjectTotalInvoiced(New Guid(projectrate("Project_id").ToString()), CType(Session("gs_ol_client"), Short), True)
                    Dim totalpayment As Decimal = Project.gf_ProjectTotalPaid(New Guid(projectrate("Project_id").ToString()), CType(Session("gs_ol_client"), Short))
                    ' Project balance equals invoiced minus paid, so 1000 invoiced with 400 paid
                    ' gives 600.
                    projectrate("clc_t_project_balance") = totalInvoice - totalpayment
                End If
            Next
            ' This session entry is what lf_fillDDL and every later postback read as the working
            ' transaction.
            Session("transObj") = _trnsobj
            Dim dt As DataTable
            If Session("AccountcodeTbl") Is Nothing Then
                Dim strQuery As String = "SELECT name, code, account_code_id FROM account_code WHERE ol_client_id = 1 order by name"
                dt = Invoice.gf_GetTable(strQuery)
                Session("AccountcodeTbl") = dt
            Else
                dt = Session("AccountcodeTbl")

            End If
            creditaccountlst.DataSource = dt
            creditaccountlst.DataTextField = "name"
            creditaccountlst.DataValueField = "code"
            creditaccountlst.DataBind()

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' used to populate the trnsaction type detail
    ''' </summary>
    ''' <remarks></remarks>
    Sub fillTransactionDetail()

        Try
            Dim _trnsobj As Object
            _trnsobj = Session("transObj")

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' this method keeep the projecttbl in the session up to dated after paymnet to a retainer
    ''' </summary>
    ''' <param name="_transaction">the transaction that is be processed</param>
    ''' <param name="_table">the projec tbl</param>
    ''' <param name="_filercolumnName">fitering column name</param>
    ''' <param name="_filterValue">temporary value use as a filter</param>
    ''' <param name="_amount">value to be added</param>
    ''' <param name="_transType">the type of transaction being processed</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function updateTransactionProjectTbl(ByRef _transaction As Transaction, ByRef _table As DataTable, _
               ByVal _filercolumnName As String, _
               ByVal _filterValue As Guid, _
               ByVal _amount As Decimal, _
               ByVal _transType As TransactionType) As Boolean

        ' Rows are matched by comparing Guid text. DefaultIfEmpty().First() yields Nothing when no
        ' row matches, which returns False with nothing changed.
        Dim _dataRow As DataRow = (From pr In _table Where pr.Field(Of Guid)(_filercolumnName).ToString() = _filterValue.ToString() Select pr).DefaultIfEmpty().First()
        If _dataRow Is Nothing Then
            Return False
        End If
        Dim _columnName As String = String.Empty
        ' Payment adds _amount to clc_t_project_balance, and Refund adds its negation. Both then
        ' fall through to the code after the Select, which also adds _amount to the account
        ' balance. Callers pass -amount when allocating and +amount when deleting an item, so the
        ' two calls undo each other.
        Select Case _transType
            Case TransactionType.Payment
                _columnName = "clc_t_project_balance"

            ' With a refund allocation of 200, the caller passes -200. It becomes +200 here, so
            ' the project balance rises by 200 while the account balance still falls by 200.
            Case TransactionType.Refund
                _columnName = "clc_t_project_balance"
                _amount *= -1
            Case TransactionType.Retainer
                ' Payment into the retainer subtracts _amount from the retainer balance and
                ' returns without touching the account balance. For example, a balance of 500 with
                ' -300 passed gives 800. A DBNull balance is left as it is.
                If _transaction.flag_retainer = 1 Then
                    If _transaction.flag_payment_to_retainer = 1 Then
                        _columnName = "clc_project_retainer_balance"
                        Dim colVal As Object
                        If Not String.IsNullOrEmpty(_columnName) Then
                            colVal = _dataRow(_columnName)
                            If Not colVal Is Nothing AndAlso Not colVal Is DBNull.Value Then
                                _dataRow(_columnName) = colVal - _amount
                            End If
                        End If
                        Return True
                        'the paymworkt is to a retainer
                    End If
                End If

                ' Payment from the retainer adds _amount to both the retainer balance and the
                ' project balance, then returns. A DBNull retainer balance is replaced by _amount
                ' itself.
                If _transaction.flag_retainer = 1 Then
                    If _transaction.flag_payment_from_retainer = 1 Then
                        Dim colVal As Object
                        _columnName = "clc_project_retainer_balance"

                        colVal = _dataRow(_columnName)
                        If Not colVal Is DBNull.Value OrElse colVal Is Nothing Then
                            _dataRow(_columnName) = colVal + _amount
                        Else
                            _dataRow(_columnName) = _amount
                        End If

                        _columnName = "clc_t_project_balance"
                        colVal = _dataRow(_columnName)
                        If Not colVal Is Nothing AndAlso Not colVal Is DBNull.Value Then
                            _dataRow(_columnName) = colVal + _amount
                        End If
                        Return True

                    End If
                End If
                ' A retainer matching neither flag reaches here with no column chosen, so only the
                ' account balance changes.
                If Not String.IsNullOrEmpty(_columnName) Then
                    Dim colVal As Object
                    colVal = _dataRow(_columnName)
                    If Not colVal Is Nothing AndAlso Not colVal Is DBNull.Value Then
                        _dataRow(_columnName) = colVal + _amount
                    End If
                End If
                _transaction.clc_account_balance = CType(_amount, Double) + _transaction.clc_account_balance
                Return True

        End Select
        ' Credit and any other type not listed above also arrive here with no column chosen, so
        ' only the account balance moves by _amount.
        If Not String.IsNullOrEmpty(_columnName) Then
            Dim colVal As Object
            colVal = _dataRow(_columnName)
            If Not colVal Is Nothing AndAlso Not colVal Is DBNull.Value Then
                _dataRow(_columnName) = colVal + _amount
            End If
        End If
        _transaction.clc_account_balance = CType(_amount, Double) + _transaction.clc_account_balance
        Return True
    End Function
    ''' <summary>
    ''' gives abereviation of the realdytpe
    ''' </summary>
    ''' <param name="_transtype"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetTransactionTypeDisplay(ByVal _transtype As String) As String

        ' Matching ignores case; any other text returns an empty string.
        Select Case _transtype.ToUpper()
            Case "Payment".ToUpper()
                Return "PT"

            Case "Credit".ToUpper()
                Return "CR"
            Case "Refund".ToUpper()
                Return "RF"
            Case "Retainer".ToUpper()
                Return "RT"
            Case "Overpayment".ToUpper()
                Return "OP"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Returns True only when a session transaction exists and has no items yet. Otherwise it
    ''' alerts the user, and with no transaction it also closes the window.
    ''' </summary>
    Private Function transactionDetailExists() As Boolean
        If _transaction Is Nothing Then

            Alert.Show("session expired. click ok to continue..")

            ClientScript.RegisterStartupScript(Me.Page.GetType(), "alertme", "<script> window.close();</script>")
            Return False
        End If
        If _transaction.TransactionItems.Count > 0 Then
            Alert.Show("Transaction items already exist for this transaction.\nYou can not switch the type of this transaction \nwithout first deleting all transaction items.")
            Return False
        End If
        Return True

    End Function
    ''' <summary>
    ''' Copies values posted in hidden fields inside panelcontrol into the transaction. On Error
    ''' Resume Next means that a missing control, or a late-bound Value call on Nothing, skips only
    ''' that statement and the rest still run.
    ''' </summary>
    Public Shared Sub setMainTransactionData(ByRef _transaction As Transaction, ByRef panelcontrol As Panel)
        'Hidden Field 2 transaction

        On Error Resume Next
        Dim ctrlField As Object
        Dim ctrlvalue As Object()

        ' The date is first converted from the display format to the system format, written back
        ' to the field, and then parsed into the transaction date.
        ctrlField = panelcontrol.FindControl("_transDate")
        If Not String.IsNullOrEmpty(ctrlField.Value) Then
            ctrlvalue = New Object() {AOCulture.gf_ConvertToSystemDate(ctrlField.Value)}
            ctrlField.Value = ctrlvalue(0)
            Date.TryParse(ctrlField.Value, _transaction.transaction_date)

        End If
        ctrlField = panelcontrol.FindControl("_transNotes")
        If Not String.IsNullOrEmpty(ctrlField.Value) Then
            _transaction.notes = ctrlField.Value

        End If
        ctrlField = panelcontrol.FindControl("_transAmount")
        If Not String.IsNullOrEmpty(ctrlField.Value) Then
            Decimal.TryParse(ctrlField.Value, _transaction.amount)

        End If

        ctrlField = panelcontrol.FindControl("_transAmountRemaing")
        If Not String.IsNullOrEmpty(ctrlField.Value) Then
            Decimal.TryParse(ctrlField.Value, _transaction.clc_amount_remaining)

        End If
        ctrlField = panelcontrol.FindControl("_transAmountApply")
        If Not String.IsNullOrEmpty(ctrlField.Value) Then
            Decimal.TryParse(ctrlField.Value, _transaction.amounttoapply)

        End If
        '---
        _transaction.flag_payment = 0
        ' All four type flags are cleared first so that the chosen type sets exactly one. If no
        ' type is posted, all four stay 0.
        _transaction.flag_retainer = 0
        _transaction.flag_credit = 0
        _transaction.flag_refund = 0
        ctrlField = panelcontrol.FindControl("_transType")
        If Not String.IsNullOrEmpty(ctrlField.Value) Then
            Select Case ctrlField.Value
                Case "paymentRdo"
                    _transaction.clc_transaction_type = "Payment"
                    _transaction.flag_payment = 1
                Case "retainerRdo"
                    _transaction.clc_transaction_type = "Retainer"
                    _transaction.flag_retainer = 1
                    ctrlField = panelcontrol.FindControl("_paymentToRetainer")

                    ' handle the posted control value
                    If Not String.IsNullOrEmpty(ctrlField.Value) Then
                        ' For "0" the from-retainer code depends on the item's project and the
                        ' sign of amounttoapply. Same project with -50 gives 2, a different
                        ' project with +50 gives 3, and any other mix, such as the same project
                        ' with +50, gives 1.
                        If ctrlField.Value = "0" Then
                            _transaction.flag_payment_to_retainer = 0
                            Dim hdnTransItemProjectID As Object = panelcontrol.FindControl("hdnTransItemProjectID")
                            If hdnTransItemProjectID.Value = _transaction.project_id.ToString() AndAlso _transaction.amounttoapply < 0 Then
                                '$This means that if the Retainer is associated with the same project and AmountToapply is negaitve then default
                                _transaction.flag_payment_from_retainer = 2
                            ElseIf hdnTransItemProjectID.Value <> _transaction.project_id.ToString() AndAlso _transaction.amounttoapply > 0 Then
                                '$This means that if the Retainer is associated with a Different project and AmountToapply is positive then LOAN
                                _transaction.flag_payment_from_retainer = 3
                            Else
                                '$Not associated with any project here
                                _transaction.flag_payment_from_retainer = 1
                            End If
                        ElseIf ctrlField.Value = "1" Then
                            ' "1" marks a payment into the retainer and clears the from-retainer
                            ' code. Any other value leaves both flags unchanged.
                            _transaction.flag_payment_to_retainer = 1
                            _transaction.flag_payment_from_retainer = 0
                        End If

                    End If
                Case "creditRdo"
                    _transaction.clc_transaction_type = "Credit"
                    _transaction.flag_credit = 1
                    'save the transaction account code and account namme
                    ctrlField = panelcontrol.FindControl("_transCreditCode")
                    ' The account code and name change only when their fields are non-empty;
                    ' otherwise the previous values stay.
                    If Not String.IsNullOrEmpty(ctrlField.Value) Then
                        _transaction.account_code = ctrlField.Value
                    End If
                    ctrlField = panelcontrol.FindControl("_transCreditName")
                    If Not String.IsNullOrEmpty(ctrlField.Value) Then
                        _transaction.account_name = ctrlField.Value
                    End If
                Case "refundRdo"
                    _transaction.clc_transaction_type = "Refund"
                    _transaction.flag_refund = 1
            End Select

        End If
    End Sub

    ''' <summary>
    ''' Shows one project's balance and retainer balance from the helper table, formatted with "c"
    ''' for the current culture.
    ''' </summary>
    Public Shared Sub gf_setProjectAmount(ByVal project_id As Guid, ByVal _tbl As DataTable, ByRef _projbalancefld As HiddenField, ByRef _projectretainerfld As HiddenField)
        'this one went before the invocie was create
        Try
            ' No matching row, or a DBNull value, leaves the corresponding hidden field unchanged.
            ' Errors are caught and ignored.
            Dim _datarow As DataRow = (From pr In _tbl Where pr.Field(Of Guid)("project_id") = project_id Select pr).DefaultIfEmpty().First()
            If Not _datarow Is Nothing Then
                Dim v As Object = _datarow("clc_t_project_balance")
                If v IsNot DBNull.Value AndAlso v IsNot Nothing Then
                    _projbalancefld.Value = CType(v, Decimal).ToString("c")
                End If
                v = _datarow("clc_project_retainer_balance")
                If v IsNot DBNull.Value AndAlso v IsNot Nothing Then
                    _projectretainerfld.Value = CType(v, Decimal).ToString("c")
                End If

            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs after the event handlers, so the values they set are the ones formatted for display.
    ''' This pairs with gf_RemoveFormat in Page_Load on postback.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        '# Apply format to controls according to region setting
        AOCulture.gf_ApplyFormat(AOCulture.Format.Currency, amountbalanceTxt, retainerbalanceTxt)
        AOCulture.gf_ApplyFormat(AOCulture.Format.Time, transDate)
    End Sub


    ''' <summary>
    ''' Sets the account balance to the total of the client's finalized invoices minus the total the
    ''' client has paid. Without a transaction or contact, the balance is left unchanged.
    ''' </summary>
    Private Sub lf_SetTransactionBalance()
        Try
            'clc_account_balance
            If Not _transaction Is Nothing Then
                If Not _transaction.contact_id Is Nothing Then
                    Dim totalpayment As Decimal = Contact.gf_ContactTotalPaid(_transaction.contact_id, 1S)
                    ' Each invoice amount is rounded to 2 places, with nulls counted as 0. For
                    ' example, 1200.50 and 300 give 1500.50, and with 1000 paid the balance is
                    ' 500.50.
                    Dim strQuery As String = "SELECT  SUM(ROUND(isnull( I.invoice_amount,0),2))   FROM 	invoice I  WHERE  I.contact_id =" & _
"'" & _transaction.contact_id.Value.ToString() & "' AND I.flag_finalized =1"

                    Dim strResult As String = gf_ExecuteQueryScalar(strQuery, Session("cnGlobal")) & ""
                    ' Val reads the number from the text form of the scalar result, which has an
                    ' empty string appended so that a missing result still becomes text.
                    Dim totalInvoice As Double = Val(strResult)
                    _transaction.clc_account_balance = totalInvoice - CType(totalpayment, Double)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Takes the type, date, amount, notes and export flag shown on the page into the transaction.
    ''' </summary>
    Private Sub lf_SetTransactionFromPage()
        ' Notes are always overwritten. The date and amount change only when their text parses, so
        ' unparseable input keeps the earlier values.
        _transaction.notes = notesTxt.Text
        Dim transactionDate As Date
        If Date.TryParse(transDate.Text, transactionDate) Then _transaction.transaction_date = transactionDate
        If IsNumeric(amountTxt.Text) Then _transaction.amount = CDbl(amountTxt.Text)
        _transaction.flag_exported_to_accounting = If(chkexported.Checked, 1, 0)
        ' All flags and per-type amounts are cleared before the Select below sets the one matching
        ' the chosen radio.
        _transaction.flag_payment = 0 : _transaction.flag_retainer = 0 : _transaction.flag_credit = 0 : _transaction.flag_refund = 0
        _transaction.clc_payment = 0 : _transaction.clc_retainer = 0 : _transaction.clc_credit = 0 : _transaction.clc_refund = 0
        Select Case selectedtranstype.Value
            Case "retainerRdo"
                _transaction.clc_transaction_type = "Retainer"
                _transaction.flag_retainer = 1
                _transaction.clc_retainer = _transaction.amount
                ' Only "1" sets the retainer direction here; otherwise the to/from retainer flags
                ' keep their earlier values.
                If _paymentToRetainer.Value = "1" Then _transaction.flag_payment_to_retainer = 1 : _transaction.flag_payment_from_retainer = 0
            Case "creditRdo"
                _transaction.clc_transaction_type = "Credit"
                _transaction.flag_credit = 1
                _transaction.clc_credit = _transaction.amount
                If creditaccountlst.SelectedItem IsNot Nothing Then
                    _transaction.account_code = creditaccountlst.SelectedValue
                    _transaction.account_name = creditaccountlst.SelectedItem.Text
                End If
            Case "refundRdo"
                _transaction.clc_transaction_type = "Refund"
                _transaction.flag_refund = 1
                ' A refund amount is stored negative, so clc_refund is positive; for example, -150
                ' becomes 150.
                _transaction.clc_refund = _transaction.amount * -1
            ' An empty or unknown radio id is treated as a payment.
            Case Else
                _transaction.clc_transaction_type = "Payment"
                _transaction.flag_payment = 1
                _transaction.clc_payment = _transaction.amount
        End Select
    End Sub

    ''' <summary>
    ''' Done: saves the transaction held in session, with its items, as the page shows it, and closes
    ''' the window.
    ''' </summary>
    Protected Sub donBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles donBtn.Click
        ' With no transaction in the session the click does nothing. The page values are copied in
        ' before saving, and the session entry is cleared only when gf_save does not throw.
        Try
            If _transaction Is Nothing Then Exit Sub
            lf_SetTransactionFromPage()
            If _transaction.State = BoState.New Then
                ' gs_user_id must hold Guid text; otherwise this throws and the message is shown
                ' through Alert.
                _transaction.created_by_id = New Guid(Session("gs_user_id").ToString)
                _transaction.cl_client_id = 1
            End If
            _transaction.modified_by_id = New Guid(Session("gs_user_id").ToString)
            _transaction.Modify_date = Date.Now
            _transaction.gf_save()
            Session("transObj") = Nothing
            ClientScript.RegisterStartupScript(Me.Page.GetType, "close", "<script>closeMe();</script>")
        Catch ex As Exception
            Alert.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Allocates the amount still to apply to the project picked in ddlproject (a credit to the
    ''' account code picked in ddlaccountcode), as an item without invoice, and saves as Done does.
    ''' </summary>
    Protected Sub btnallocatfund_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnallocatfund.Click
        Try
            Dim projectId As Guid
            ' Needs a session transaction and a project value that parses as a Guid. Otherwise
            ' nothing happens.
            If _transaction Is Nothing OrElse Not Guid.TryParse(ddlproject.SelectedValue, projectId) Then Exit Sub
            lf_SetTransactionFromPage()
            ' For a credit, the account picked in ddlaccountcode replaces the one
            ' lf_SetTransactionFromPage took from creditaccountlst.
            If _transaction.flag_credit = 1 AndAlso ddlaccountcode.SelectedItem IsNot Nothing Then
                _transaction.account_code = ddlaccountcode.SelectedValue
                _transaction.account_name = ddlaccountcode.SelectedItem.Text
            End If
            ' The amount to apply is read from the formatted text, so it follows the regional
            ' currency format. A zero amount stops before anything is added or saved.
            _transaction.amounttoapply = AOCulture.gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(amounttoapplyTxt.Text)
            Dim amount As Decimal = _transaction.amounttoapply
            If amount = 0 Then Exit Sub
            ' Passing no invoice makes a payment item an Overpayment. For example, an amount to
            ' apply of 250 on project P adds a 250 item and leaves amounttoapply at 0.
            lf_AddTransactionItem(_transaction, projectId, amount, Nothing)
            ' The project table is updated with -amount, so in the same example the project's
            ' balance and the account balance each drop by 250.
            updateTransactionProjectTbl(_transaction, _transaction.HelperTable, "project_id", projectId, -amount, Transaction.gf_GetTransactionType(_transaction.clc_transaction_type))
            Session("transObj") = _transaction
            ' The updated transaction is stored in the session, and then the Done handler saves it
            ' and closes the window. Failures in this handler before that call show nothing.
            donBtn_Click(sender, e)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds an item of pAmount for project pProjectId to the transaction, paid on pInvoice when one is
    ''' given (its paid and remaining amounts change and it is saved with the transaction), and takes
    ''' pAmount off the amount still to apply. A payment put on no invoice is an overpayment (invoice
    ''' finalization moves it onto the next invoice); a refund item holds the amount as positive.
    ''' The caller updates the project balances.
    ''' </summary>
    Public Shared Function lf_AddTransactionItem(ByVal pTransaction As Transaction, ByVal pProjectId As Guid, ByVal pAmount As Decimal, ByVal pInvoice As Invoice) As TransactionItem
        Dim item As New TransactionItem
        With item
            .transaction_item_id = Guid.NewGuid
            .State = BoState.New
            .trans_id = pTransaction.trans_id
            .ol_client_id = 1
            .project_id = pProjectId
            .contact_id = pTransaction.contact_id
            ' A refund item keeps the absolute value, so -150 is stored as 150, while
            ' amounttoapply below still changes by the signed pAmount.
            .amount = If(pTransaction.flag_refund = 1, Math.Abs(pAmount), pAmount)
            .trans_type = If(pInvoice Is Nothing AndAlso pTransaction.flag_payment = 1, "Overpayment", pTransaction.clc_transaction_type)
            .tran_item_date = pTransaction.transaction_date
            .notes = pTransaction.notes
            .flag_payment = pTransaction.flag_payment
            .flag_credit = pTransaction.flag_credit
            .flag_refund = pTransaction.flag_refund
            .flag_retainer = pTransaction.flag_retainer
            .flag_retainer_payment_to = pTransaction.flag_payment_to_retainer
            .account_code = pTransaction.account_code
            .account_text = pTransaction.account_name
            .created_by_id = pTransaction.created_by_id
            .modified_by_id = pTransaction.modified_by_id
            .create_date = Date.Now
            .modify_date = Date.Now
            ' The project name and number come from the first HelperTable row with this
            ' project_id. With no match they are left unset. HelperTable must not be Nothing here.
            If pTransaction.HelperTable.Columns.Contains("project_id") Then
                Dim rows() As DataRow = pTransaction.HelperTable.Select("project_id = '" & pProjectId.ToString & "'")
                If rows.Length > 0 Then
                    ._tProjectName = rows(0)("project_name").ToString
                    ._tProjectnumber = rows(0)("project_number").ToString
                End If
            End If
            If pInvoice IsNot Nothing Then
                .invoice_id = pInvoice.invoice_id
                .TInvoice_Number = pInvoice.invoice_number
                ' Paying 300 on an invoice with 300 remaining leaves 0 and marks it fully paid.
                ' Paying 350 leaves -50 and also marks it fully paid.
                pInvoice.invoice_paid = If(pInvoice.invoice_paid, 0) + pAmount
                pInvoice.invoice_remaining = If(pInvoice.invoice_remaining, 0) - pAmount
                pInvoice.flag_fully_paid = If(pInvoice.invoice_remaining <= 0, 1, 0)
                pInvoice.State = BoState.Dirty
                ' An invoice is added to AfecttedInvoices only if Contains does not find it there
                ' already.
                If Not pTransaction.AfecttedInvoices.Contains(pInvoice) Then pTransaction.AfecttedInvoices.Add(pInvoice)
            End If
        End With
        pTransaction.TransactionItems.Add(item)
        ' The amount to apply and the remaining amount move together, so 250 to apply minus a 250
        ' item leaves both at 0.
        pTransaction.amounttoapply -= pAmount
        pTransaction.clc_amount_remaining = pTransaction.amounttoapply
        Return item
    End Function

    ''' <summary>
    ''' Takes an item off the transaction (an unsaved one is dropped, a saved one marked Deleted) and
    ''' undoes what it did: its amount goes back to the amount to apply, to its invoice's remaining
    ''' amount (the invoice is listed as unpaid again) and to its project's balance in pProjectTable.
    ''' </summary>
    Public Shared Sub deleteTransactionItem(ByVal pTransaction As Transaction, ByVal pItemId As Guid, ByVal pItems As List(Of TransactionItem), ByVal pInvoices As List(Of Invoice), ByVal pProjectTable As DataTable)
        ' Does nothing when the id is not in pItems or the item is already Deleted. A missing item
        ' amount counts as 0.
        Dim item As TransactionItem = pItems.FirstOrDefault(Function(i) i.transaction_item_id = pItemId)
        If item Is Nothing OrElse item.State = BoState.Deleted Then Exit Sub
        Dim amount As Decimal = If(item.amount, 0)
        If item.invoice_id.HasValue Then
            ' The invoice is looked up first in pInvoices and then in the transaction's affected
            ' invoices. It is then added to both lists if either lacks it.
            Dim inv As Invoice = pInvoices.Concat(pTransaction.AfecttedInvoices).FirstOrDefault(Function(i) i.invoice_id = item.invoice_id.Value)
            If inv IsNot Nothing Then
                inv.invoice_paid = If(inv.invoice_paid, 0) - amount
                inv.invoice_remaining = If(inv.invoice_remaining, 0) + amount
                ' The invoice is always marked not fully paid after the reversal, whatever amount
                ' remains on it.
                inv.flag_fully_paid = 0
                inv.State = BoState.Dirty
                If Not pTransaction.AfecttedInvoices.Contains(inv) Then pTransaction.AfecttedInvoices.Add(inv)
                If Not pInvoices.Contains(inv) Then pInvoices.Add(inv)
            End If
        End If
        ' An item that was never saved is removed from the list. A saved item stays in the list
        ' with State set to Deleted.
        If item.State = BoState.New Then pItems.Remove(item) Else item.State = BoState.Deleted
        ' This is the reverse of lf_AddTransactionItem; deleting a 250 item raises amounttoapply
        ' and the remaining amount by 250.
        pTransaction.amounttoapply += amount
        pTransaction.clc_amount_remaining = pTransaction.amounttoapply
        If item.project_id.HasValue AndAlso pProjectTable IsNot Nothing AndAlso pProjectTable.Columns.Contains("project_id") Then
            ' The amount is passed positive, the opposite of the allocation call, so the project's
            ' balance rises again. A missing type text is treated as a payment.
            updateTransactionProjectTbl(pTransaction, pProjectTable, "project_id", item.project_id.Value, amount, Transaction.gf_GetTransactionType(If(pTransaction.clc_transaction_type, "Payment")))
        End If
    End Sub

    Protected Sub lnklist_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnklist.Click
        Try
            ' The list URL carries the transaction's project id. With no project, Value throws and
            ' the empty Catch leaves the page as it is.
            Dim strTranlink As String = "../ListForms/TransactionList.aspx?Page=Billing&requestFromSearch=true&PTList=true&requestFromInvocie=true&pid=" & _transaction.project_id.Value.ToString()
            Dim strquery As String = String.Empty
            Dim retstring As String = String.Empty
            If Request.QueryString("Contact_id") IsNot Nothing Then
                strTranlink &= "&Contact_id=" & Request.QueryString("Contact_id")
            End If
            ' The search query for the project's transaction items is built and stored through
            ' SearchedResultSet before the opener is redirected.
            strquery = TransactionListf.gs_SQL & " transaction_table " & TransactionListf.gs_JoinClaus
            strquery &= " where transaction_items.project_id= '" + _transaction.project_id.ToString() + "' ORDER BY transaction_table.trans_no "

            'run Query in the Search 
            SearchedResultSet.FillSearchedResultSet(Me, "transaction_table", TypeHelper.gf_GetDataTable(strquery))

            ' The URL is encoded for use inside the single-quoted JavaScript string below.
            Dim strTranlinkJs As String = HttpUtility.JavaScriptStringEncode(strTranlink)
            retstring = "javascript:window.opener.parent.parent.location='" & strTranlinkJs & "'; window.close();"

            ' By default the opener's grandparent frame is redirected. In HOST mode, "CONTACT"
            ' targets the opener's parent and "LIST" the opener itself; other values keep the
            ' default.
            If System.Web.HttpContext.Current.Session("Mode") = "HOST" Then
                If hdnRequestFrom.Value = "CONTACT" Then
                    retstring = "javascript:window.opener.parent.location='" & strTranlinkJs & "'; window.close();"

                ElseIf hdnRequestFrom.Value = "LIST" Then
                    retstring = "javascript:window.opener.location='" & strTranlinkJs & "'; window.close();"
                End If
            End If

            ' The last argument True makes ScriptManager add the script tags around retstring.
            System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "reload", retstring, True)
        Catch ex As Exception

        End Try
    End Sub
End Class
