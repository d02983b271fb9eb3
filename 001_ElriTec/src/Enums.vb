''' <summary>
''' gf_setProjectInfo gives New objects different handling from Old, Dirty and Deleted ones.
''' </summary>
Public Enum BoState
    [New] = 0
    Old = 1
    Dirty = 2
    Deleted = 3
End Enum

Public Enum TransactionType
    Payment = 0
    Credit = 1
    Refund = 2
    Retainer = 3
    Overpayment = 4
End Enum

Public Enum UserSync
    contact = 0
    [event] = 1
    email = 2
End Enum

' time_expense.slip_type_id
Public Enum SlipType
    Time = 1
    Expense = 2
End Enum

' time_expense.rate_type_id: 1 bills hours x rate, 2 bills the rate as a flat amount.
Public Enum RateTypes
    Standard_Rate = 1
    Custom_Rate = 2
End Enum

' invoice/project_bill.expense_markup_by, as expense_markup_use_percent: 0 percentage (kept as a fraction), 1 flat.
Public Enum Expense_markup_by_Options As Short
    Percentage = 0
    Flat = 1
End Enum

' How a change to a repeating event applies.
Public Enum _EnumEditMode As Short
    All = 0
    Current = 1
End Enum

' Slots of the Security.gf_getSecurity(Projects) array (Session("ProjectSec")) and of the RFIs array (Session("RFISec")).
Public Enum FormSecurity
    Rfi10_Access = 10
    Rfi11_Access = 11
    Project56_See = 56
End Enum

' Slots of the Security.gf_getSecurity(Submittals) array: view and view_all.
Public Enum SecFields
    ViewingAccess = 12
    SeeOthers = 13
End Enum

' Slots of the Security.gf_getSecurity(Projects) array.
Public Enum SecDef
    ProjectOptions = 3
End Enum
