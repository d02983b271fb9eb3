''' <summary>
''' Holds one record of invoice default settings as private fields, each exposed through a get/set
''' property that stores and returns the value unchanged. It has no constructor logic, validation or
''' cross-field rules, so any combination of values can be assigned in any order. Nullable fields
''' let a caller tell a setting that was never assigned apart from one set to zero.
''' </summary>
Public Class InvoiceDefault
    ''' <summary>
    ''' Not nullable, so a new instance holds the Guid default until the property is set.
    ''' </summary>
    Private _Invoice_defaults_id As Guid
    ''' <summary>
    ''' A plain Integer, so an unset instance reads as 0 rather than as missing.
    ''' </summary>
    Private _Ol_client_id As Integer
    ''' <summary>
    ''' String fields start as Nothing, not as an empty string, until assigned.
    ''' </summary>
    Private _Invoice_number As String
    ''' <summary>
    ''' Unassigned Nullable fields have HasValue False; reading .Value on them throws
    ''' InvalidOperationException, so callers should test HasValue or use GetValueOrDefault.
    ''' </summary>
    Private _Payment_terms_days As Nullable(Of Integer)
    Private _Slips_require_approval As Nullable(Of Integer)
    Private _Timer_round_to_minutes As Nullable(Of Integer)
    Private _Expense_markup_use_percent As Nullable(Of Integer)
    ''' <summary>
    ''' Double, unlike the Integer field above; this class never reads the two together, so whatever
    ''' the markup means is left to the code that uses it.
    ''' </summary>
    Private _Expense_markup As Nullable(Of Double)
    Private _Start_of_week_day_number As Nullable(Of Integer)
    ''' <summary>
    ''' The stored text is kept exactly as given; nothing here parses or checks it.
    ''' </summary>
    Private _Billing_period_timespan As String
    Private _Invoice_output_method As String
    ''' <summary>
    ''' This and the next field are independent strings; neither is chosen or filled from the other.
    ''' </summary>
    Private _Invoices_path_pc As String
    Private _Invoices_path_mac As String
    ''' <summary>
    ''' Flag-style settings are Nullable(Of Integer), not Boolean, so any integer is accepted; 2 or
    ''' -1 are stored as readily as 0 or 1.
    ''' </summary>
    Private _Flag_show_header_footer As Nullable(Of Integer)
    Private _Invoice_balance_due As Nullable(Of Integer)
    Private _Flag_inv_incmplt_slips_time As Nullable(Of Integer)
    Private _Flag_inv_incmplt_slips_expense As Nullable(Of Integer)
    Private _Interest_terms_days As Nullable(Of Integer)
    ''' <summary>
    ''' Nothing here enforces a 0 to 100 range, so 150.0 is stored unchanged.
    ''' </summary>
    Private _Billing_eff_target_prcnt As Nullable(Of Double)
    Private _Invoice_report As Nullable(Of Integer)
    ''' <summary>
    ''' Nullable Guid, so an unset value is distinct from any real identifier.
    ''' </summary>
    Private _Pref_invoice_output As Nullable(Of Guid)

    ''' <summary>
    ''' Every property in this class follows this pattern: Get returns the field and Set overwrites
    ''' it with no side effects or change notification.
    ''' </summary>
    Public Property Invoice_defaults_id() As Guid
        Get
            Return _Invoice_defaults_id
        End Get
        Set(ByVal val As Guid)
            _Invoice_defaults_id = val
        End Set

    End Property

    ''' <summary>
    ''' Setting this property always replaces the value; there is no way to mark it unset again.
    ''' </summary>
    Public Property Ol_client_id() As Integer
        Get
            Return _Ol_client_id
        End Get
        Set(ByVal val As Integer)
            _Ol_client_id = val
        End Set
    End Property

    Public Property Invoice_number() As String
        Get
            Return _Invoice_number
        End Get
        Set(ByVal val As String)
            _Invoice_number = val
        End Set
    End Property

    ''' <summary>
    ''' Assigning Nothing clears the value, so HasValue becomes False again; 30 is kept as 30 with
    ''' no check against negatives.
    ''' </summary>
    Public Property Payment_terms_days() As Nullable(Of Integer)
        Get
            Return _Payment_terms_days
        End Get
        Set(ByVal val As Nullable(Of Integer))
            _Payment_terms_days = val
        End Set
    End Property

    Public Property Slips_require_approval() As Nullable(Of Integer)
        Get
            Return _Slips_require_approval
        End Get
        Set(ByVal val As Nullable(Of Integer))
            _Slips_require_approval = val
        End Set
    End Property

    Public Property Timer_round_to_minutes() As Nullable(Of Integer)
        Get
            Return _Timer_round_to_minutes
        End Get
        Set(ByVal val As Nullable(Of Integer))
            _Timer_round_to_minutes = val
        End Set
    End Property

    Public Property Expense_markup_use_percent() As Nullable(Of Integer)
        Get
            Return _Expense_markup_use_percent
        End Get
        Set(ByVal val As Nullable(Of Integer))
            _Expense_markup_use_percent = val
        End Set
    End Property

    ''' <summary>
    ''' A value such as 0.15 or 15.0 is stored as given; the setter applies no scaling or rounding.
    ''' </summary>
    Public Property Expense_markup() As Nullable(Of Double)
        Get
            Return _Expense_markup
        End Get
        Set(ByVal val As Nullable(Of Double))
            _Expense_markup = val
        End Set
    End Property

    ''' <summary>
    ''' Any integer is accepted; nothing maps it onto a weekday range.
    ''' </summary>
    Public Property Start_of_week_day_number() As Nullable(Of Integer)
        Get
            Return _Start_of_week_day_number
        End Get
        Set(ByVal val As Nullable(Of Integer))
            _Start_of_week_day_number = val
        End Set
    End Property

    Public Property Billing_period_timespan() As String
        Get
            Return _Billing_period_timespan
        End Get
        Set(ByVal val As String)
            _Billing_period_timespan = val
        End Set
    End Property

    Public Property Invoice_output_method() As String
        Get
            Return _Invoice_output_method
        End Get
        Set(ByVal val As String)
            _Invoice_output_method = val
        End Set
    End Property

    Public Property Invoices_path_pc() As String
        Get
            Return _Invoices_path_pc
        End Get
        Set(ByVal val As String)
            _Invoices_path_pc = val
        End Set
    End Property

    Public Property Invoices_path_mac() As String
        Get
            Return _Invoices_path_mac
        End Get
        Set(ByVal val As String)
            _Invoices_path_mac = val
        End Set
    End Property

    ''' <summary>
    ''' Setting Nothing here differs from setting 0: the first leaves HasValue False, the second
    ''' stores a value of 0.
    ''' </summary>
    Public Property Flag_show_header_footer() As Nullable(Of Integer)
        Get
            Return _Flag_show_header_footer
        End Get
        Set(ByVal val As Nullable(Of Integer))
            _Flag_show_header_footer = val
        End Set
    End Property


    Public Property Invoice_balance_due() As Nullable(Of Integer)
        Get
            Return _Invoice_balance_due
        End Get
        Set(ByVal val As Nullable(Of Integer))
            _Invoice_balance_due = val
        End Set
    End Property


    Public Property Flag_inv_incmplt_slips_time() As Nullable(Of Integer)
        Get
            Return _Flag_inv_incmplt_slips_time
        End Get
        Set(ByVal val As Nullable(Of Integer))
            _Flag_inv_incmplt_slips_time = val
        End Set
    End Property


    Public Property Flag_inv_incmplt_slips_expense() As Nullable(Of Integer)
        Get
            Return _Flag_inv_incmplt_slips_expense
        End Get
        Set(ByVal val As Nullable(Of Integer))
            _Flag_inv_incmplt_slips_expense = val
        End Set
    End Property

    Public Property Interest_terms_days() As Nullable(Of Integer)
        Get
            Return _Interest_terms_days
        End Get
        Set(ByVal val As Nullable(Of Integer))
            _Interest_terms_days = val
        End Set
    End Property

    ''' <summary>
    ''' Double storage means a value such as 0.1 may not be represented exactly in binary.
    ''' </summary>
    Public Property Billing_eff_target_prcnt() As Nullable(Of Double)
        Get
            Return _Billing_eff_target_prcnt
        End Get
        Set(ByVal val As Nullable(Of Double))
            _Billing_eff_target_prcnt = val
        End Set
    End Property

    Public Property Invoice_report() As Nullable(Of Integer)
        Get
            Return _Invoice_report
        End Get
        Set(ByVal val As Nullable(Of Integer))
            _Invoice_report = val
        End Set
    End Property

    ''' <summary>
    ''' Accepts Nothing to clear the preference.
    ''' </summary>
    Public Property Pref_invoice_output() As Nullable(Of Guid)
        Get
            Return _Pref_invoice_output
        End Get
        Set(ByVal val As Nullable(Of Guid))
            _Pref_invoice_output = val
        End Set
    End Property




End Class
