Imports System.Data
Imports System.Collections.Generic
Imports System.Web.HttpContext
Imports System.Runtime.CompilerServices
Imports System.Web.Mail

Partial Public Class Invoice

    ''' <summary>
    ''' One copy per thread, so requests handled at the same time (invoices for two projects) do
    ''' not overwrite each other's values. A value stored here while one invoice is handled is the
    ''' value the next reader on the same thread sees.
    ''' </summary>
    <ThreadStatic()> Private Shared dtBillDefaults As DataTable
    ''' <summary>
    ''' The field is Shared as well as ThreadStatic, so it belongs to the thread and not to an
    ''' Invoice object. Two Invoice instances used one after another on the same thread read and
    ''' write the same query text. On each new thread it starts as Nothing, so reading it before
    ''' anything on that thread has assigned it gives Nothing.
    ''' </summary>
    <ThreadStatic()> Private Shared strSQL As String
    ''' <summary>
    ''' The field starts at 0 on every thread and outlives any single Invoice on that thread. A
    ''' running sum kept here must be set back to 0 before a new invoice is totalled, or the earlier
    ''' amount is carried in. For example, 250 left over plus a new 100 reads 350.
    ''' </summary>
    <ThreadStatic()> Private Shared iTotal As Double

#Region "Properties"

    ' Variables for class
    Private _invoice_id As Guid
    ''' <summary>
    ''' _invoice_id above is a plain Guid, so it always holds some value and cannot express "not
    ''' set". This field and the other Nullable fields can: HasValue stays False until they are
    ''' assigned, and reading .Value while empty throws InvalidOperationException. Test HasValue or
    ''' use GetValueOrDefault first.
    ''' </summary>
    Private _project_id As Nullable(Of Guid)
    ''' <summary>
    ''' Comparisons on Nullable fields are lifted too. When this field holds Nothing, an expression
    ''' such as _contact_id = someGuid yields Nothing, which an If treats as False. An unset contact
    ''' therefore never matches any Guid, not even Guid.Empty.
    ''' </summary>
    Private _contact_id As Nullable(Of Guid)
    ''' <summary>
    ''' Nullable(Of Integer) keeps "no client number" apart from 0. GetValueOrDefault() merges the
    ''' two and returns 0 for both.
    ''' </summary>
    Private _ol_client_id As Nullable(Of Integer)
    ''' <summary>
    ''' An unset date reads as HasValue False, not as DateTime.MinValue. Code that needs a date must
    ''' branch on HasValue instead of comparing with MinValue.
    ''' </summary>
    Private _create_date As Nullable(Of DateTime)
    Private _modify_date As Nullable(Of DateTime)
    ''' <summary>
    ''' For Nullable(Of Double) amounts, Nothing and 0 are different states. In VB, arithmetic with
    ''' a Nothing operand yields Nothing rather than treating it as zero. For example, 100 + Nothing
    ''' gives Nothing, not 100.
    ''' </summary>
    Private _account_balance As Nullable(Of Double)
    ''' <summary>
    ''' Flag fields of this type have three states: Nothing, 0 and any other integer. Nothing limits
    ''' them to 0 and 1, so a test such as = 1 treats a stored 2 the same as an unset flag.
    ''' </summary>
    Private _flag_accounting_export As Nullable(Of Integer)
    ''' <summary>
    ''' The adjust_ amounts are separate Nullable values. A sum over several of them becomes Nothing
    ''' as soon as any one is Nothing, even if the rest are set. For example, 20 + Nothing + 5 is
    ''' Nothing, while calling GetValueOrDefault on each term gives 25.
    ''' </summary>
    Private _adjust_credit_payments As Nullable(Of Double)
    Private _adjust_payments_received As Nullable(Of Double)
    Private _adjust_refund_amount As Nullable(Of Double)
    Private _adjust_total_charges As Nullable(Of Double)
    ''' <summary>
    ''' _cap_amount and _capAmount further down are separate fields behind separate properties.
    ''' Setting one leaves the other unchanged, and only this one can be Nothing.
    ''' </summary>
    Private _cap_amount As Nullable(Of Double)
    Private _credit_payment As Nullable(Of Double)
    Private _expense_amount As Nullable(Of Double)
    Private _expense_markup_amount As Nullable(Of Double)
    Private _expense_tax_percent As Nullable(Of Double)
    Private _flag_finalized As Nullable(Of Integer)
    Private _flag_fully_paid As Nullable(Of Integer)
    Private _interest As Nullable(Of Double)
    ''' <summary>
    ''' A lifted comparison on an unset amount yields Nothing for both _invoice_amount &gt; 0 and
    ''' _invoice_amount &lt;= 0. A pair of If tests written that way skips an unset amount in both
    ''' branches.
    ''' </summary>
    Private _invoice_amount As Nullable(Of Double)
    Private _invoice_date As Nullable(Of DateTime)
    ''' <summary>
    ''' String fields are Nothing until assigned, so calling a method on one before then throws
    ''' NullReferenceException.
    ''' </summary>
    Private _invoice_filename As String
    ''' <summary>
    ''' This field is separate from _alt_invoice_number further down. The two strings are stored and
    ''' returned independently, and neither is filled in from the other.
    ''' </summary>
    Private _invoice_number As String
    Private _invoice_system_message As String
    Private _no_cap_amount As Nullable(Of Double)
    Private _retainer_payment_from As Nullable(Of Double)
    Private _payment_received As Nullable(Of Double)
    ''' <summary>
    ''' _payment_terms and _terms are two Nullable(Of Guid) fields behind two properties. Assigning
    ''' one leaves the other as it was.
    ''' </summary>
    Private _payment_terms As Nullable(Of Guid)
    Private _retainer_payment_to As Nullable(Of Double)
    Private _previous_balance As Nullable(Of Double)
    Private _refund_amount As Nullable(Of Double)
    Private _remit_date As Nullable(Of DateTime)
    Private _retainer_balance As Nullable(Of Double)
    Private _retainer_refund As Nullable(Of Double)
    Private _tax_amount1 As Nullable(Of Double)
    Private _tax_amount2 As Nullable(Of Double)
    Private _terms As Nullable(Of Guid)
    Private _user_id As Nullable(Of Guid)
    Private _adjust_previous_balance As Nullable(Of Double)
    Private _invoice_paid As Nullable(Of Double)
    Private _invoice_remaining As Nullable(Of Double)
    ''' <summary>
    ''' This field is separate from _principal below, which is a String with its own property.
    ''' Neither is derived from the other.
    ''' </summary>
    Private _principle_id As Nullable(Of Guid)
    ''' <summary>
    ''' _project_number and _clc_project_number are independent strings. Setting one does not fill
    ''' in the other.
    ''' </summary>
    Private _project_number As String
    Private _time_amount As Nullable(Of Double)
    Private _service_tax_percent As Nullable(Of Double)
    Private _created_by_id As Nullable(Of Guid)
    Private _modified_by_id As Nullable(Of Guid)
    Private _clc_contact_name As String
    Private _clc_leader_name As String
    Private _clc_principle_name As String
    Private _clc_project_number As String
    Private _clc_project_name As String
    Private _invoice_method As String
    Private _clc_project_name_full As String
    ''' <summary>
    ''' _clc_total_adjustment and _clc_total_adjustments are two distinct fields with their own
    ''' properties. Writing one does not update the other.
    ''' </summary>
    Private _clc_total_adjustment As Nullable(Of Double)
    Private _clc_total_tax As Nullable(Of Double)
    Private _flag_draft As Nullable(Of Integer)
    Private _clc_balance_due As Nullable(Of Double)
    ''' <summary>
    ''' This is a nullable date, while _cutOffStart and _cutOffEnd further down are strings. No code
    ''' keeps the three consistent.
    ''' </summary>
    Private _cutoff_date As Nullable(Of DateTime)
    Private _clc_last_invoice_date As Nullable(Of DateTime)
    Private _clc_last_invoice_amount As Nullable(Of Double)
    Private _clc_due_date As Nullable(Of DateTime)
    ''' <summary>
    ''' The value is held independently of _clc_due_date. Changing the due date does not update it,
    ''' and negative values are stored as given.
    ''' </summary>
    Private _clc_days_past_due As Nullable(Of Integer)
    Private _flag_selected_invoice As Nullable(Of Integer)
    Private _clc_total_adjustments As Nullable(Of Double)
    ''' <summary>
    ''' _qb_id and _qblinkid are two unrelated strings, each with its own property.
    ''' </summary>
    Private _qb_id As String
    Private _billoptexpmarkuptype As String
    ''' <summary>
    ''' This field is Nullable, while _expenseMarkup below is a plain Double. The two are unrelated,
    ''' so an unset value reads Nothing here but 0 there.
    ''' </summary>
    Private _billoptexpmarkupvalue As Nullable(Of Double)
    Private _qblinkid As String
    Private _clc_outstanding As Nullable(Of Double)
    Private _invoice_title As String
    ''New properties
    Private _InvoiceLineItems As List(Of InvoiceLineItem)
    ''' <summary>
    ''' The field holds the default value of BoState until assigned. Setting other properties does
    ''' not change it.
    ''' </summary>
    Private _State As BoState
    ' ADDS - FROM PROJECT INFORMATION TAB
    Private _cutOffStart As String  ' Start Date for hourly computations
    Private _cutOffEnd As String    ' End Date for hourly computations
    ''' <summary>
    ''' The field starts at 0 and accepts any Short. Nothing limits it to a pair of values.
    ''' </summary>
    Private _cap As Short           'cap or no cap
    ''' <summary>
    ''' A plain Double, so it reads 0 when never assigned. An unset cap amount cannot be told apart
    ''' from a cap of zero.
    ''' </summary>
    Private _capAmount As Double          ' Maximum dollar amount of hourly fee
    Private _principal As String   ' Principal name, first last
    ''' <summary>
    ''' This count is held as text, so arithmetic on it needs Integer.Parse. That call throws on
    ''' Nothing or on non-numeric text.
    ''' </summary>
    Private _numberPrevious As String  ' Number of Previous bills
    Private _compoundInterest As String  ' Compounding Interest on Unpaid Balances
    ''' <summary>
    ''' The rate is held as text. Double.Parse uses the current culture and by default allows group
    ''' separators, so "1.5" can read as 15 where a comma is the decimal mark. Pass
    ''' CultureInfo.InvariantCulture when the text uses a period.
    ''' </summary>
    Private _interestRate As String    ' Interest Rate
    Private _interestTerms As String    ' Interest Terms
    ' SQL QUERIES
    Private _fixedFeeSQLQuery As String    ' Fixed Fee SQL Query 
    Private _fixedFeeTotal As String    ' Fixed Fee Total
    ''' <summary>
    ''' Each ...Per string sits beside an amount string of a similar name. The pairs are set
    ''' separately, and no code keeps them in step.
    ''' </summary>
    Private _fixedFeeTotalBudgetPer As String
    Private _fixedFeeTotalBudget As String
    Private _fixedFeeTotalPreviousPer As String
    Private _fixedFeeTotalPrevious As String
    Private _fixedFeeTotalBillPer As String
    Private _fixedFeeTotalBill As String
    Private _fixedFeeTotalRemain As String
    ''' <summary>
    ''' These tax values are strings, while _timeTax1 and _expenseTax1 further down are Double.
    ''' Combining them needs a parse.
    ''' </summary>
    Private _fixedFeeTax1 As String    ' Tax rates
    Private _fixedFeeTax2 As String    ' Tax rates
    Private _fixedFeeTotal_withTax As String    ' Fixed Fee Total
    ''' <summary>
    ''' DataSet is a reference type, so the property hands out this same object. Rows added or
    ''' removed through it change what this invoice holds.
    ''' </summary>
    Private _ds_fixedFees As DataSet
    Private _timeShow As Boolean
    ''' <summary>
    ''' The field is Nothing until assigned. Reading .Tables on it before then throws
    ''' NullReferenceException.
    ''' </summary>
    Private _ds_HourlyBasicSvc As DataSet
    Private _hourlyBasicSvcSQLQuery As String    ' This will be the SQL Query 
    ''' <summary>
    ''' From here on, plain Double fields start at 0. A total that was never computed looks exactly
    ''' like a real zero total.
    ''' </summary>
    Private _timeTax1 As Double
    Private _timeTax2 As Double
    Private _timeTaxTotal As Double
    ''' <summary>
    ''' This flag is a String, while _timeShow is a Boolean. A test on it compares text, and Nothing
    ''' and "" both differ from any non-empty value.
    ''' </summary>
    Private _showTimeAdj As String
    ''' <summary>
    ''' Totals held as Double are binary floating point, so 0.1 + 0.2 gives 0.30000000000000004.
    ''' Round a total, for example with Math.Round(x, 2), before comparing it for equality or
    ''' printing it.
    ''' </summary>
    Private _timeTotal As Double
    Private _hourlyBasicSvcTotal As Double
    Private _taxTotal As Double
    Private _expenseTotal As Double
    ''' <summary>
    ''' _retainerFromForInvoice and _retainerFrom are separate fields. Setting one does not change
    ''' the other.
    ''' </summary>
    Private _retainerFromForInvoice As Double
    Private _showRetainer As String
    Private _retainerFrom As Double
    ''' <summary>
    ''' _creditsForInvoice and _credits are stored independently. No code keeps one as part of the
    ''' other.
    ''' </summary>
    Private _creditsForInvoice As Double
    Private _credits As Double
    Private _expenseTax1 As Double
    Private _expenseTax2 As Double
    Private _hourlyBasicSvcTax1 As Double
    Private _hourlyBasicSvcTax2 As Double
    ''' <summary>
    ''' No code recomputes this field when _hourlyBasicSvcTotal or the two service taxes change. It
    ''' keeps whatever value was last assigned.
    ''' </summary>
    Private _hourlyBasicSvcTotal_withTax As Double
    Private _hourlyBasicSvcTaxTotal As Double
    ''' <summary>
    ''' _tax1 and _tax2 are separate from _tax1Total and _tax2Total further down. Each of the four
    ''' holds its own value.
    ''' </summary>
    Private _tax1 As Double
    Private _tax2 As Double
    Private _additionalTotal As Double
    Private _timeTotal_withTax As Double
    ' ADDS Time Adjustment values
    Private _timeAdjustment As Double      '' Time Adjustment
    ''' <summary>
    ''' The trailing comment gives 1 and 0 as the two codes. Because an Integer starts at 0, an
    ''' invoice that never sets this field cannot be told apart from one that chose the 0 option.
    ''' Values other than 0 and 1 are also accepted.
    ''' </summary>
    Private _adjustmentApplyTo As Integer        '' Apply time adjustment to [1] Base/[0] Bill 
    ''' <summary>
    ''' The field starts at 0, and no set of allowed values is enforced on it.
    ''' </summary>
    Private _adjustmentMethod As Integer      '' Dollar or Percentage
    Private _adjustmentValue As Double        '' Value of the adjustment
    Private _adjustmentBy As String     '' ID of network person making adjustment
    ' ADDS Expense values
    Private _expenseShow As Boolean
    Private _expenseSQLQuery As String
    Private _expenseAdjustment As Double         '' Expense Adjustment
    Private _expenseMarkup As Double       '' Expense Markup
    Private _expenseTaxTotal As Double       '' Expense Tax Total
    Private _expenseTotal_withTax As Double     '' Expense Total
    ''' <summary>
    ''' Int16 is the same type as Short. The field starts at 0 and accepts negative values.
    ''' </summary>
    Private _expense_markup_by As Int16

    '' Totals and balance due.
    Private _dtUnpaidInvs As DataTable
    Private _payments As Double
    Private _retainerTo As Double
    Private _retainerRefund As Double
    Private _retainerBalance As Double
    ''' <summary>
    ''' This plain Double is separate from the Nullable _refund_amount. An unset refund reads 0 here
    ''' and Nothing there.
    ''' </summary>
    Private _refunds As Double
    Private _tax1Total As Double
    Private _tax2Total As Double
    ''' <summary>
    ''' Both labels are Nothing until set. Concatenating Nothing with &amp; yields "" in VB, but
    ''' calling a method on it throws NullReferenceException.
    ''' </summary>
    Private _taxLabel1 As String
    Private _taxLabel2 As String
    ''' <summary>
    ''' A plain DateTime, so it holds DateTime.MinValue until assigned. _clc_due_date, which is
    ''' Nullable, can be Nothing instead.
    ''' </summary>
    Private _dueDate As DateTime
    ''' <summary>
    ''' _totalAdjustment, _clc_total_adjustment and _clc_total_adjustments are three separate
    ''' fields. Only the last two can be Nothing.
    ''' </summary>
    Private _totalAdjustment As Double
    ''' <summary>
    ''' This field is separate from the Nullable _previous_balance. Assigning one does not change
    ''' the other.
    ''' </summary>
    Private _previousBalance As Double
    ''' <summary>
    ''' Held as String while the surrounding totals and balances are Double. Any arithmetic on it
    ''' needs a parse, and it is Nothing until set.
    ''' </summary>
    Private _invoiceBalanceDue As String
    ''' <summary>
    ''' _total, _balance and _projectBalance are stored independently. No relation between them is
    ''' enforced.
    ''' </summary>
    Private _total As Double
    Private _balance As Double
    Private _projectBalance As Double
    ''' <summary>
    ''' The whole slip adjustment and its Basic and Additional parts are stored separately. No code
    ''' makes the parts add up to the whole, so 30 and 20 beside a whole of 40 are all accepted.
    ''' </summary>
    Private _slipAdjustment As Double
    Private _slipAdjustmentBasic As Double
    Private _slipAdjustmentAdditional As Double

    Private _showFeeCalc As Boolean
    ''' <summary>
    ''' This field is separate from _invoice_system_message. Each has its own property.
    ''' </summary>
    Private _invoice_message As String

    Private _timeSQLQuery As String
    Private _projectTaxModel As String
    ''' <summary>
    ''' Both rates are plain Double and start at 0. A product with an unset rate therefore gives 0
    ''' tax, not an error.
    ''' </summary>
    Private _projectTaxRate1 As Double
    Private _projectTaxRate2 As Double
    Private _dpesMult As Double
    Private _dpesType As String

    ''' <summary>
    ''' The term is held as a String. Using it as a day count needs a parse first, for example
    ''' Integer.Parse("30") before AddDays(30).
    ''' </summary>
    Private _TermDays As String
    ''' <summary>
    ''' The alternate number is stored independently of _invoice_number.
    ''' </summary>
    Private _alt_invoice_number As String
#End Region


#Region "Primary Keys and Foreign Keys"

    ''' <summary>
    ''' Every property in this file is a pass-through. The setter stores the value with no
    ''' validation or range check, and the getter returns it unchanged, so negative amounts and
    ''' Nothing are accepted as given.
    ''' </summary>
    Public Property invoice_id() As Guid
        Get
            ' Guid is a structure, so the getter returns a copy of the stored value.
            Return _invoice_id
        End Get
        Set(ByVal Value As Guid)
            ' Assigning Nothing to this property stores Guid.Empty. Unlike the Nullable keys
            ' below, it has no separate "unset" state.
            _invoice_id = Value
        End Set
    End Property


    ''' <summary>
    ''' A plain Guid passed to the setter converts implicitly to a Nullable with HasValue True. Pass
    ''' Nothing to clear the value.
    ''' </summary>
    Public Property project_id() As Nullable(Of Guid)
        Get
            Return _project_id
        End Get
        Set(ByVal Value As Nullable(Of Guid))
            _project_id = Value
        End Set
    End Property


    Public Property contact_id() As Nullable(Of Guid)
        Get
            Return _contact_id
        End Get
        Set(ByVal Value As Nullable(Of Guid))
            _contact_id = Value
        End Set
    End Property


    Public Property ol_client_id() As Nullable(Of Integer)
        Get
            Return _ol_client_id
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _ol_client_id = Value
        End Set
    End Property


    ''' <summary>
    ''' The setter does not run automatically. Constructing an Invoice or changing other properties
    ''' leaves create_date and modify_date as they were.
    ''' </summary>
    Public Property create_date() As Nullable(Of DateTime)
        Get
            Return _create_date
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _create_date = Value
        End Set
    End Property


    Public Property modify_date() As Nullable(Of DateTime)
        Get
            Return _modify_date
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _modify_date = Value
        End Set
    End Property


    ''' <summary>
    ''' DBNull.Value taken from a DataRow cannot be cast to Nullable(Of Double). A caller loading
    ''' from data must map DBNull to Nothing before assigning.
    ''' </summary>
    Public Property account_balance() As Nullable(Of Double)
        Get
            Return _account_balance
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _account_balance = Value
        End Set
    End Property


    Public Property flag_accounting_export() As Nullable(Of Integer)
        Get
            Return _flag_accounting_export
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _flag_accounting_export = Value
        End Set
    End Property


    Public Property adjust_credit_payments() As Nullable(Of Double)
        Get
            Return _adjust_credit_payments
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _adjust_credit_payments = Value
        End Set
    End Property


    Public Property adjust_payments_received() As Nullable(Of Double)
        Get
            Return _adjust_payments_received
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _adjust_payments_received = Value
        End Set
    End Property


    Public Property adjust_refund_amount() As Nullable(Of Double)
        Get
            Return _adjust_refund_amount
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _adjust_refund_amount = Value
        End Set
    End Property


    Public Property adjust_total_charges() As Nullable(Of Double)
        Get
            Return _adjust_total_charges
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _adjust_total_charges = Value
        End Set
    End Property


    Public Property cap_amount() As Nullable(Of Double)
        Get
            Return _cap_amount
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _cap_amount = Value
        End Set
    End Property


    Public Property credit_payment() As Nullable(Of Double)
        Get
            Return _credit_payment
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _credit_payment = Value
        End Set
    End Property


    Public Property expense_amount() As Nullable(Of Double)
        Get
            Return _expense_amount
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _expense_amount = Value
        End Set
    End Property


    Public Property expense_markup_amount() As Nullable(Of Double)
        Get
            Return _expense_markup_amount
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _expense_markup_amount = Value
        End Set
    End Property


    Public Property expense_tax_percent() As Nullable(Of Double)
        Get
            Return _expense_tax_percent
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _expense_tax_percent = Value
        End Set
    End Property


    ''' <summary>
    ''' If inv.flag_finalized = 1 Then is False when the flag is Nothing, and so is If Not
    ''' (inv.flag_finalized = 1) Then, because Not Nothing is still Nothing. Both tests skip an
    ''' unset flag, so use HasValue or GetValueOrDefault to decide.
    ''' </summary>
    Public Property flag_finalized() As Nullable(Of Integer)
        Get
            Return _flag_finalized
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _flag_finalized = Value
        End Set
    End Property


    Public Property flag_fully_paid() As Nullable(Of Integer)
        Get
            Return _flag_fully_paid
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _flag_fully_paid = Value
        End Set
    End Property


    Public Property interest() As Nullable(Of Double)
        Get
            Return _interest
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _interest = Value
        End Set
    End Property


    ''' <summary>
    ''' Nullable(Of Double) is a structure, so the getter returns a copy. To change the stored
    ''' amount, write the new value back through the setter.
    ''' </summary>
    Public Property invoice_amount() As Nullable(Of Double)
        Get
            Return _invoice_amount
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _invoice_amount = Value
        End Set
    End Property


    ''' <summary>
    ''' GetValueOrDefault on an empty date returns DateTime.MinValue. Formatting that result prints
    ''' a real-looking date instead of a blank.
    ''' </summary>
    Public Property invoice_date() As Nullable(Of DateTime)
        Get
            Return _invoice_date
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _invoice_date = Value
        End Set
    End Property


    ''' <summary>
    ''' Strings are immutable, so a caller cannot change the stored text through the returned
    ''' reference. Only the setter replaces it.
    ''' </summary>
    Public Property invoice_filename() As String
        Get
            Return _invoice_filename
        End Get
        Set(ByVal Value As String)
            _invoice_filename = Value
        End Set
    End Property


    ''' <summary>
    ''' Nothing and "" are both accepted and stored as given. The VB = operator treats them as
    ''' equal, but String.Equals does not.
    ''' </summary>
    Public Property invoice_number() As String
        Get
            Return _invoice_number
        End Get
        Set(ByVal Value As String)
            _invoice_number = Value
        End Set
    End Property


    Public Property invoice_system_message() As String
        Get
            Return _invoice_system_message
        End Get
        Set(ByVal Value As String)
            _invoice_system_message = Value
        End Set
    End Property


    Public Property no_cap_amount() As Nullable(Of Double)
        Get
            Return _no_cap_amount
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _no_cap_amount = Value
        End Set
    End Property


    Public Property retainer_payment_from() As Nullable(Of Double)
        Get
            Return _retainer_payment_from
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _retainer_payment_from = Value
        End Set
    End Property


    Public Property payment_received() As Nullable(Of Double)
        Get
            Return _payment_received
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _payment_received = Value
        End Set
    End Property


    ''' <summary>
    ''' payment_terms and terms read and write two different fields.
    ''' </summary>
    Public Property payment_terms() As Nullable(Of Guid)
        Get
            Return _payment_terms
        End Get
        Set(ByVal Value As Nullable(Of Guid))
            _payment_terms = Value
        End Set
    End Property


    Public Property retainer_payment_to() As Nullable(Of Double)
        Get
            Return _retainer_payment_to
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _retainer_payment_to = Value
        End Set
    End Property


    ''' <summary>
    ''' previous_balance and adjust_previous_balance are stored separately. Neither adjusts the
    ''' other.
    ''' </summary>
    Public Property previous_balance() As Nullable(Of Double)
        Get
            Return _previous_balance
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _previous_balance = Value
        End Set
    End Property


    Public Property refund_amount() As Nullable(Of Double)
        Get
            Return _refund_amount
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _refund_amount = Value
        End Set
    End Property


    Public Property remit_date() As Nullable(Of DateTime)
        Get
            Return _remit_date
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _remit_date = Value
        End Set
    End Property


    Public Property retainer_balance() As Nullable(Of Double)
        Get
            Return _retainer_balance
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _retainer_balance = Value
        End Set
    End Property


    Public Property retainer_refund() As Nullable(Of Double)
        Get
            Return _retainer_refund
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _retainer_refund = Value
        End Set
    End Property


    ''' <summary>
    ''' Setting tax_amount1 or tax_amount2 does not recompute clc_total_tax. Each keeps its own
    ''' assigned value.
    ''' </summary>
    Public Property tax_amount1() As Nullable(Of Double)
        Get
            Return _tax_amount1
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _tax_amount1 = Value
        End Set
    End Property


    Public Property tax_amount2() As Nullable(Of Double)
        Get
            Return _tax_amount2
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _tax_amount2 = Value
        End Set
    End Property


    Public Property terms() As Nullable(Of Guid)
        Get
            Return _terms
        End Get
        Set(ByVal Value As Nullable(Of Guid))
            _terms = Value
        End Set
    End Property


    Public Property user_id() As Nullable(Of Guid)
        Get
            Return _user_id
        End Get
        Set(ByVal Value As Nullable(Of Guid))
            _user_id = Value
        End Set
    End Property


    Public Property adjust_previous_balance() As Nullable(Of Double)
        Get
            Return _adjust_previous_balance
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _adjust_previous_balance = Value
        End Set
    End Property


    Public Property invoice_paid() As Nullable(Of Double)
        Get
            Return _invoice_paid
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _invoice_paid = Value
        End Set
    End Property


    ''' <summary>
    ''' The value is not derived from invoice_amount and invoice_paid. With an amount of 500 and 200
    ''' paid, this property still returns whatever was last assigned.
    ''' </summary>
    Public Property invoice_remaining() As Nullable(Of Double)
        Get
            Return _invoice_remaining
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _invoice_remaining = Value
        End Set
    End Property


    Public Property principle_id() As Nullable(Of Guid)
        Get
            Return _principle_id
        End Get
        Set(ByVal Value As Nullable(Of Guid))
            _principle_id = Value
        End Set
    End Property


    Public Property project_number() As String
        Get
            Return _project_number
        End Get
        Set(ByVal Value As String)
            _project_number = Value
        End Set
    End Property


    ''' <summary>
    ''' This Nullable amount is separate from the Double timeTotal. Setting one leaves the other
    ''' unchanged.
    ''' </summary>
    Public Property time_amount() As Nullable(Of Double)
        Get
            Return _time_amount
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _time_amount = Value
        End Set
    End Property


    Public Property service_tax_percent() As Nullable(Of Double)
        Get
            Return _service_tax_percent
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _service_tax_percent = Value
        End Set
    End Property


    Public Property created_by_id() As Nullable(Of Guid)
        Get
            Return _created_by_id
        End Get
        Set(ByVal Value As Nullable(Of Guid))
            _created_by_id = Value
        End Set
    End Property


    Public Property modified_by_id() As Nullable(Of Guid)
        Get
            Return _modified_by_id
        End Get
        Set(ByVal Value As Nullable(Of Guid))
            _modified_by_id = Value
        End Set
    End Property

#End Region

#Region "Addl Properties"
    ''' <summary>
    ''' The clc_ properties store and return values like every other property. None of them is
    ''' recalculated when related amounts or names change.
    ''' </summary>
    Public Property clc_contact_name() As String
        Get
            Return _clc_contact_name
        End Get
        Set(ByVal Value As String)
            _clc_contact_name = Value
        End Set
    End Property

    Public Property clc_leader_name() As String
        Get
            Return _clc_leader_name
        End Get
        Set(ByVal Value As String)
            _clc_leader_name = Value
        End Set
    End Property

    Public Property clc_principle_name() As String
        Get
            Return _clc_principle_name
        End Get
        Set(ByVal Value As String)
            _clc_principle_name = Value
        End Set
    End Property

    Public Property clc_project_number() As String
        Get
            Return _clc_project_number
        End Get
        Set(ByVal Value As String)
            _clc_project_number = Value
        End Set
    End Property

    Public Property clc_project_name() As String
        Get
            Return _clc_project_name
        End Get
        Set(ByVal Value As String)
            _clc_project_name = Value
        End Set
    End Property

    Public Property invoice_method() As String
        Get
            Return _invoice_method
        End Get
        Set(ByVal Value As String)
            _invoice_method = Value
        End Set
    End Property

    Public Property clc_project_name_full() As String
        Get
            Return _clc_project_name_full
        End Get
        Set(ByVal Value As String)
            _clc_project_name_full = Value
        End Set
    End Property

    Public Property clc_total_adjustment() As Nullable(Of Double)
        Get
            Return _clc_total_adjustment
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _clc_total_adjustment = Value
        End Set
    End Property

    Public Property clc_total_tax() As Nullable(Of Double)
        Get
            Return _clc_total_tax
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _clc_total_tax = Value
        End Set
    End Property

    ''' <summary>
    ''' GetValueOrDefault() returns 0 for an unset flag, so a test on that result treats unset the
    ''' same as 0.
    ''' </summary>
    Public Property flag_draft() As Nullable(Of Integer)
        Get
            Return _flag_draft
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _flag_draft = Value
        End Set
    End Property

    Public Property clc_balance_due() As Nullable(Of Double)
        Get
            Return _clc_balance_due
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _clc_balance_due = Value
        End Set
    End Property

    Public Property cutoff_date() As Nullable(Of DateTime)
        Get
            Return _cutoff_date
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _cutoff_date = Value
        End Set
    End Property

    Public Property clc_last_invoice_date() As Nullable(Of DateTime)
        Get
            Return _clc_last_invoice_date
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _clc_last_invoice_date = Value
        End Set
    End Property

    Public Property clc_last_invoice_amount() As Nullable(Of Double)
        Get
            Return _clc_last_invoice_amount
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _clc_last_invoice_amount = Value
        End Set
    End Property

    Public Property clc_due_date() As Nullable(Of DateTime)
        Get
            Return _clc_due_date
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _clc_due_date = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter accepts negative counts and Nothing. It is not derived from clc_due_date.
    ''' </summary>
    Public Property clc_days_past_due() As Nullable(Of Integer)
        Get
            Return _clc_days_past_due
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _clc_days_past_due = Value
        End Set
    End Property

    Public Property flag_selected_invoice() As Nullable(Of Integer)
        Get
            Return _flag_selected_invoice
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _flag_selected_invoice = Value
        End Set
    End Property


    ''' <summary>
    ''' Not the same property as clc_total_adjustment. Each reads and writes its own field.
    ''' </summary>
    Public Property clc_total_adjustments() As Nullable(Of Double)
        Get
            Return _clc_total_adjustments
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _clc_total_adjustments = Value
        End Set
    End Property

    ''' <summary>
    ''' qb_id and qblinkid are separate strings. Assigning one does not change the other.
    ''' </summary>
    Public Property qb_id() As String
        Get
            Return _qb_id
        End Get
        Set(ByVal Value As String)
            _qb_id = Value
        End Set
    End Property

    Public Property billoptexpmarkuptype() As String
        Get
            Return _billoptexpmarkuptype
        End Get
        Set(ByVal Value As String)
            _billoptexpmarkuptype = Value
        End Set
    End Property

    ''' <summary>
    ''' An unset value reads Nothing here, while the expense markup Double further down reads 0.
    ''' </summary>
    Public Property billoptexpmarkupvalue() As Nullable(Of Double)
        Get
            Return _billoptexpmarkupvalue
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _billoptexpmarkupvalue = Value
        End Set
    End Property

    Public Property qblinkid() As String
        Get
            Return _qblinkid
        End Get
        Set(ByVal Value As String)
            _qblinkid = Value
        End Set
    End Property

    Public Property clc_outstanding() As Nullable(Of Double)
        Get
            Return _clc_outstanding
        End Get
        Set(ByVal Value As Nullable(Of Double))
            _clc_outstanding = Value
        End Set
    End Property

    Public Property invoice_title() As String
        Get
            Return _invoice_title
        End Get
        Set(ByVal Value As String)
            _invoice_title = Value
        End Set
    End Property
#End Region


#Region "New Properties"
    ''' <summary>
    ''' The getter returns the stored list itself and the setter keeps the caller's list, not a
    ''' copy. Adding or removing items through either reference changes this invoice's line items,
    ''' and assigning Nothing is accepted.
    ''' </summary>
    Public Property InvoiceLineItems() As List(Of InvoiceLineItem)
        Get
            Return _InvoiceLineItems
        End Get
        Set(ByVal value As List(Of InvoiceLineItem))
            _InvoiceLineItems = value
        End Set
    End Property


    ''' <summary>
    ''' State is not updated when other properties are set. It changes only through this setter.
    ''' </summary>
    Public Property State() As BoState
        Get
            Return _State
        End Get
        Set(ByVal value As BoState)
            _State = value
        End Set
    End Property

    ''' <summary>
    ''' Any text is accepted, including Nothing or a value that does not parse as a date. Parsing
    ''' happens wherever the value is used.
    ''' </summary>
    Public Property cutOffStart() As String
        Get
            Return _cutOffStart
        End Get
        Set(ByVal value As String)
            _cutOffStart = value
        End Set
    End Property
    Public Property cutOffEnd() As String
        Get
            Return _cutOffEnd
        End Get
        Set(ByVal value As String)
            _cutOffEnd = value
        End Set
    End Property
    ''' <summary>
    ''' Any Short is accepted, for example 5 or -1, even though the value stands for a two-way
    ''' choice.
    ''' </summary>
    Public Property cap() As Short
        Get
            Return _cap
        End Get
        Set(ByVal value As Short)
            _cap = value
        End Set
    End Property
    ''' <summary>
    ''' Independent of cap_amount: setting capAmount does not change cap_amount, and unlike
    ''' cap_amount it reads 0 rather than Nothing when unset.
    ''' </summary>
    Public Property capAmount() As Double
        Get
            Return _capAmount
        End Get
        Set(ByVal value As Double)
            _capAmount = value
        End Set
    End Property
    Public Property principal() As String
        Get
            Return _principal
        End Get
        Set(ByVal value As String)
            _principal = value
        End Set
    End Property
    ''' <summary>
    ''' The count is returned as text. Numeric use needs Integer.Parse or Integer.TryParse.
    ''' </summary>
    Public Property numberPrevious() As String
        Get
            Return _numberPrevious
        End Get
        Set(ByVal value As String)
            _numberPrevious = value
        End Set
    End Property
    Public Property compoundInterest() As String
        Get
            Return _compoundInterest
        End Get
        Set(ByVal value As String)
            _compoundInterest = value
        End Set
    End Property
    ''' <summary>
    ''' The rate is returned as stored text. See the note on _interestRate about culture-dependent
    ''' parsing.
    ''' </summary>
    Public Property interestRate() As String
        Get
            Return _interestRate
        End Get
        Set(ByVal value As String)
            _interestRate = value
        End Set
    End Property
    Public Property interestTerms() As String
        Get
            Return _interestTerms
        End Get
        Set(ByVal value As String)
            _interestTerms = value
        End Set
    End Property
    ''' <summary>
    ''' The query text passes through unchanged. The property neither validates nor runs it.
    ''' </summary>
    Public Property fixedFeeSQLQuery() As String
        Get
            Return _fixedFeeSQLQuery
        End Get
        Set(ByVal value As String)
            _fixedFeeSQLQuery = value
        End Set
    End Property
    ''' <summary>
    ''' Returned as the stored string. Callers adding it to Double totals such as timeTotal must
    ''' parse it and handle Nothing.
    ''' </summary>
    Public Property fixedFeeTotal() As String
        Get
            Return _fixedFeeTotal
        End Get
        Set(ByVal value As String)
            _fixedFeeTotal = value
        End Set
    End Property
    ''' <summary>
    ''' This percentage string is set independently of fixedFeeTotalBudget. No code keeps the two
    ''' consistent.
    ''' </summary>
    Public Property fixedFeeTotalBudgetPer() As String
        Get
            Return _fixedFeeTotalBudgetPer
        End Get
        Set(ByVal value As String)
            _fixedFeeTotalBudgetPer = value
        End Set
    End Property
    Public Property fixedFeeTotalBudget() As String
        Get
            Return _fixedFeeTotalBudget
        End Get
        Set(ByVal value As String)
            _fixedFeeTotalBudget = value
        End Set
    End Property
    Public Property fixedFeeTotalPreviousPer() As String
        Get
            Return _fixedFeeTotalPreviousPer
        End Get
        Set(ByVal value As String)
            _fixedFeeTotalPreviousPer = value
        End Set
    End Property
    Public Property fixedFeeTotalPrevious() As String
        Get
            Return _fixedFeeTotalPrevious
        End Get
        Set(ByVal value As String)
            _fixedFeeTotalPrevious = value
        End Set
    End Property
    Public Property fixedFeeTotalBillPer() As String
        Get
            Return _fixedFeeTotalBillPer
        End Get
        Set(ByVal value As String)
            _fixedFeeTotalBillPer = value
        End Set
    End Property
    Public Property fixedFeeTotalBill() As String
        Get
            Return _fixedFeeTotalBill
        End Get
        Set(ByVal value As String)
            _fixedFeeTotalBill = value
        End Set
    End Property
    Public Property fixedFeeTotalRemain() As String
        Get
            Return _fixedFeeTotalRemain
        End Get
        Set(ByVal value As String)
            _fixedFeeTotalRemain = value
        End Set
    End Property
    Public Property fixedFeeTax1() As String
        Get
            Return _fixedFeeTax1
        End Get
        Set(ByVal value As String)
            _fixedFeeTax1 = value
        End Set
    End Property
    Public Property fixedFeeTax2() As String
        Get
            Return _fixedFeeTax2
        End Get
        Set(ByVal value As String)
            _fixedFeeTax2 = value
        End Set
    End Property
    ''' <summary>
    ''' No code recomputes this value from fixedFeeTotal, fixedFeeTax1 and fixedFeeTax2. It stays as
    ''' last assigned.
    ''' </summary>
    Public Property fixedFeeTotal_withTax() As String
        Get
            Return _fixedFeeTotal_withTax
        End Get
        Set(ByVal value As String)
            _fixedFeeTotal_withTax = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored DataSet by reference, so tables changed through it are changed on this
    ''' invoice too.
    ''' </summary>
    Public Property ds_fixedFees() As DataSet
        Get
            Return _ds_fixedFees
        End Get
        Set(ByVal value As DataSet)
            _ds_fixedFees = value
        End Set
    End Property

    ''' <summary>
    ''' The property returns False until it is set.
    ''' </summary>
    Public Property timeShow() As Boolean
        Get
            Return _timeShow
        End Get
        Set(ByVal value As Boolean)
            _timeShow = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns Nothing before a DataSet is assigned, not an empty DataSet.
    ''' </summary>
    Public Property ds_HourlyBasicSvc() As DataSet
        Get
            Return _ds_HourlyBasicSvc
        End Get
        Set(ByVal value As DataSet)
            _ds_HourlyBasicSvc = value
        End Set
    End Property

    Public Property hourlyBasicSvcSQLQuery() As String
        Get
            Return _hourlyBasicSvcSQLQuery
        End Get
        Set(ByVal value As String)
            _hourlyBasicSvcSQLQuery = value
        End Set
    End Property
    ''' <summary>
    ''' Setting timeTax1 or timeTax2 does not update timeTaxTotal.
    ''' </summary>
    Public Property timeTax1() As Double
        Get
            Return _timeTax1
        End Get
        Set(ByVal value As Double)
            _timeTax1 = value
        End Set
    End Property
    Public Property timeTax2() As Double
        Get
            Return _timeTax2
        End Get
        Set(ByVal value As Double)
            _timeTax2 = value
        End Set
    End Property
    Public Property timeTaxTotal() As Double
        Get
            Return _timeTaxTotal
        End Get
        Set(ByVal value As Double)
            _timeTaxTotal = value
        End Set
    End Property

    Public Property showTimeAdj() As String
        Get
            Return _showTimeAdj
        End Get
        Set(ByVal value As String)
            _showTimeAdj = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning Nothing to this Double property stores 0.
    ''' </summary>
    Public Property timeTotal() As Double
        Get
            Return _timeTotal
        End Get
        Set(ByVal value As Double)
            _timeTotal = value
        End Set
    End Property
    ''' <summary>
    ''' hourlyBasicSvcTotal is independent of timeTotal. Setting one does not change the other.
    ''' </summary>
    Public Property hourlyBasicSvcTotal() As Double
        Get
            Return _hourlyBasicSvcTotal
        End Get
        Set(ByVal value As Double)
            _hourlyBasicSvcTotal = value
        End Set
    End Property

    ''' <summary>
    ''' taxTotal is separate from clc_total_tax and from the per-rate tax totals. Each is assigned
    ''' on its own.
    ''' </summary>
    Public Property taxTotal() As Double
        Get
            Return _taxTotal
        End Get
        Set(ByVal value As Double)
            _taxTotal = value
        End Set
    End Property

#End Region


End Class
