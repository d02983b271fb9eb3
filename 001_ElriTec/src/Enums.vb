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
