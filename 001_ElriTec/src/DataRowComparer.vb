''' <summary>
''' Compares typed DataRow subclasses by passing them, cast to DataRow, to the framework's default
''' DataRowComparer, so rows match on their column values rather than object identity, for example
''' in Distinct or dictionary keys.
''' </summary>
Public NotInheritable Class DataRowComparer(Of TDataRow As DataRow)
    Implements IEqualityComparer(Of TDataRow)

    Public Overloads Function Equals(ByVal leftRow As TDataRow, ByVal rightRow As TDataRow) As Boolean _
        Implements IEqualityComparer(Of TDataRow).Equals
        Return System.Data.DataRowComparer.Default.Equals(CType(leftRow, DataRow), CType(rightRow, DataRow))
    End Function

    Public Overloads Function GetHashCode(ByVal obj As TDataRow) As Integer _
        Implements IEqualityComparer(Of TDataRow).GetHashCode
        Return System.Data.DataRowComparer.Default.GetHashCode(CType(obj, DataRow))
    End Function
End Class
