''' <summary>
''' Turns rows of a search result into the items of an SQL "IN (...)" list of their id column
''' sColumnName, for dt.AsEnumerable().Select(AddressOf ...): ids that are not numbers are quoted.
''' </summary>
Public Class FoundSetIds

    Public Property sColumnName As String

    Public Function event_ID(ByVal pRow As DataRow) As String
        Return lf_Item(pRow)
    End Function

    Public Function document_ID(ByVal pRow As DataRow) As String
        Return lf_Item(pRow)
    End Function

    Public Function submittal_id(ByVal pRow As DataRow) As String
        Return lf_Item(pRow)
    End Function

    Public Function nrfi_id(ByVal pRow As DataRow) As String
        Return lf_Item(pRow)
    End Function

    Public Function note_id(ByVal pRow As DataRow) As String
        Return lf_Item(pRow)
    End Function

    Public Function tPrimaryIDColumn(ByVal pRow As DataRow) As String
        Return lf_Item(pRow)
    End Function

    Private Function lf_Item(ByVal pRow As DataRow) As String
        Dim lsValue As String = pRow(sColumnName).ToString
        If IsNumeric(lsValue) Then Return lsValue
        Return "'" & lsValue.Replace("'", "''") & "'"
    End Function

End Class
