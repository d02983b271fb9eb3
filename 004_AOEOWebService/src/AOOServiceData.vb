' The data classes of the IAOOService contract: plain classes, so the JSON holds their public
' properties by name. Ids are GUID text, dates "yyyy-MM-dd" (with " HH:mm:ss" for modify dates).

''' <summary>ValidateUser's answer: the token for the other operations, or why there is none.</summary>
Public Class ValidateUser
    Public Property IsValid As Boolean
    Public Property Message As String = ""
    Public Property TokenID As String = ""
    Public Property EmployeeID As String = ""
    Public Property EmployeeName As String = ""
    Public Property Initials As String = ""
    Public Property CompanyName As String = ""
End Class

''' <summary>The outcome of one saved row or one call: ID is the record it concerns, Value a result text.</summary>
Public Class ReturnStatus
    Public Property ID As String = ""
    Public Property Status As Boolean
    Public Property Message As String = ""
    Public Property Value As String = ""
End Class

Public Class ProjectData
    Public Property ProjectID As String = ""
    Public Property ProjectNumber As String = ""
    Public Property ProjectName As String = ""
    Public Property Status As String = ""
    Public Property UseTasksForTime As Integer
    Public Property ModifyDate As String = ""
End Class

Public Class ProjectPhasesData
    Public Property PhaseID As String = ""
    Public Property ProjectID As String = ""
    Public Property ParentID As String = ""
    Public Property PhaseName As String = ""
    Public Property SortOrder As Integer
    Public Property ModifyDate As String = ""
End Class

''' <summary>A job code (activity) of a project, with the phase it is joined to when asked by phase.</summary>
Public Class ProjectJobCodeData
    Public Property JobCodeID As String = ""
    Public Property ProjectID As String = ""
    Public Property PhaseID As String = ""
    Public Property ParentID As String = ""
    Public Property JobCodeName As String = ""
    Public Property BillRate As Double
    Public Property ModifyDate As String = ""
End Class

Public Class ProjectTasksData
    Public Property TaskID As String = ""
    Public Property ProjectID As String = ""
    Public Property PhaseID As String = ""
    Public Property TaskName As String = ""
    Public Property Status As String = ""
    Public Property PercentComplete As Double
    Public Property ModifyDate As String = ""
End Class

Public Class EmployeeData
    Public Property EmployeeID As String = ""
    Public Property EmployeeName As String = ""
    Public Property Initials As String = ""
    Public Property IsActive As Integer
    Public Property ModifyDate As String = ""
End Class

''' <summary>An expense type (account_code of type Expense) that expense entries are booked to.</summary>
Public Class ExpenseData
    Public Property ExpenseID As String = ""
    Public Property Code As String = ""
    Public Property Name As String = ""
    Public Property CostRate As Double
    Public Property DefaultAmount As Double
    Public Property DefaultQuantity As Integer
    Public Property MarkUp As Integer
    Public Property Reimbursable As Integer
    Public Property ModifyDate As String = ""
End Class

''' <summary>A time slip (time_expense, slip_type_id 1).</summary>
Public Class TimeEntryData
    Public Property TimeEntryID As String = ""
    Public Property EmployeeID As String = ""
    Public Property ProjectID As String = ""
    Public Property ProjectName As String = ""
    Public Property PhaseID As String = ""
    Public Property JobCodeID As String = ""
    Public Property TaskID As String = ""
    Public Property SlipDate As String = ""
    Public Property Hours As Double
    Public Property BillRate As Double
    Public Property Total As Double
    Public Property Description As String = ""
    Public Property Notes As String = ""
    Public Property Approved As Integer
    Public Property ModifyDate As String = ""
End Class

''' <summary>An expense slip (time_expense, slip_type_id 2).</summary>
Public Class ExpenseLogData
    Public Property ExpenseEntryID As String = ""
    Public Property EmployeeID As String = ""
    Public Property ProjectID As String = ""
    Public Property ProjectName As String = ""
    Public Property PhaseID As String = ""
    Public Property ExpenseID As String = ""
    Public Property SlipDate As String = ""
    Public Property Quantity As Double
    Public Property Amount As Double
    Public Property Total As Double
    Public Property Description As String = ""
    Public Property Notes As String = ""
    Public Property Reimbursable As Integer
    Public Property ReceiptAttached As String = ""
    Public Property Approved As Integer
    Public Property ModifyDate As String = ""
End Class

''' <summary>A time entry to save; an empty or unknown TimeEntryID adds a slip, a known one updates it.</summary>
Public Class SaveTimeEntry
    Public Property TimeEntryID As String = ""
    Public Property ProjectID As String = ""
    Public Property PhaseID As String = ""
    Public Property JobCodeID As String = ""
    Public Property TaskID As String = ""
    Public Property SlipDate As String = ""
    Public Property Hours As Double
    Public Property Description As String = ""
    Public Property Notes As String = ""
End Class

''' <summary>An expense entry to save; Total is Quantity × Amount.</summary>
Public Class SaveExpenseEntry
    Public Property ExpenseEntryID As String = ""
    Public Property ProjectID As String = ""
    Public Property PhaseID As String = ""
    Public Property ExpenseID As String = ""
    Public Property SlipDate As String = ""
    Public Property Quantity As Double
    Public Property Amount As Double
    Public Property Description As String = ""
    Public Property Notes As String = ""
    Public Property Reimbursable As Integer
End Class

''' <summary>A sign-up for a hosted account.</summary>
Public Class AccountData
    Public Property CompanyName As String = ""
    Public Property FirstName As String = ""
    Public Property LastName As String = ""
    Public Property Email As String = ""
    Public Property Password As String = ""
    Public Property Phone As String = ""
    Public Property PlanID As String = ""
End Class

''' <summary>A file uploaded for a time or expense entry (EntryType = its slip type, 1 time, 2 expense).</summary>
Public Class LinkedFile
    Public Property LinkedFileID As String = ""
    Public Property LinkedRecordID As String = ""
    Public Property FileName As String = ""
    Public Property EntryType As Integer
    Public Property FileSize As Long
    Public Property CreateDate As String = ""
End Class

''' <summary>An approval step for an entry: Approved 1 approves it, 0 takes the approval back.</summary>
Public Class WorkFlowData
    Public Property EntryID As String = ""
    Public Property Approved As Integer
    Public Property Comments As String = ""
End Class

Namespace AOEOOHostWebServices

    ''' <summary>
    ''' The company database an account works on (the host service's DBConnect/GetConnection
    ''' answer). The service keeps one per token.
    ''' </summary>
    Partial Public Class AOEOConnection
        Public Property ServerName As String = ""
        Public Property DatabaseName As String = ""
        Public Property UserID As String = ""
        Public Property Password As String = ""
        Public Property UseWinAuth As Boolean
    End Class

End Namespace
