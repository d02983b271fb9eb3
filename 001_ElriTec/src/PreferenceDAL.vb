''' <summary>
''' Declares only an empty public constructor; instances hold no state and do nothing.
''' </summary>
Public Class PreferenceDAL


    Public Sub New()

    End Sub
    
End Class
