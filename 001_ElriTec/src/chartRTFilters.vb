''' <summary>
''' The saved filter of one dashboard chart, as ChartFilters.LoadFilterData reads it. The lists
''' stay Nothing until a value is added, so callers add an IN (...) condition only for a list that
''' has entries. chargeStatus and reimbStatus hold ChargeCats and ReimbCats values.
''' </summary>
Public Class chartRTFilters

    Public Enum ChargeCats
        All = 0
        Charge = 1
        NoCharge = 2
    End Enum

    Public Enum ReimbCats
        All = 0
        Reimbursable = 1
        NonReimbursable = 2
    End Enum

    Public Property hasFilters As Boolean
    Public Property fromDate As String
    Public Property toDate As String
    Public Property excludeCurrMonth As Boolean
    Public Property activeProjects As Boolean
    Public Property chargeStatus As Integer
    Public Property reimbStatus As Integer
    Public Property principal As String
    Public Property department As String
    Public Property listUsers As List(Of String)
    Public Property listPrincipal As List(Of String)
    Public Property listDepartment As List(Of String)

End Class
