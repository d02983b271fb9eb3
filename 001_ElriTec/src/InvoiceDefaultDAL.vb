''' <summary>
''' Has no members besides a private constructor, so no code outside the class can create an
''' instance.
''' </summary>
Public Class InvoiceDefaultDAL

    Private Sub New()
    End Sub

End Class
