' Turns ADO.NET tables into nested dictionaries. Each row becomes a map from column name to cell
' value, the rows are gathered into a list, and that list is stored under the table's name. This
' is done for one table or for every table of a data set, and both public methods use the private
' row converter.
Imports System.Collections.Generic
Imports System.Data

Public Class JSONHelper

    Private Shared Function DataRowsToDictionary(ByVal table As DataTable) As List(Of Dictionary(Of String, Object))

        Dim rows As New List(Of Dictionary(Of String, Object))()

        For Each row As DataRow In table.Rows

            Dim col As New Dictionary(Of String, Object)()

            For i As Integer = 0 To table.Columns.Count - 1
                ' Cells are copied as they are, so a DBNull cell stays DBNull rather than becoming
                ' Nothing.
                col.Add(table.Columns(i).ColumnName, row(i))
            Next

            rows.Add(col)
        Next

        Return rows

    End Function

    Public Shared Function DataTableToJson(ByVal table As DataTable) As Dictionary(Of String, Object)

        Dim row As New Dictionary(Of String, Object)()
        row.Add(table.TableName, DataRowsToDictionary(table))
        Return row

    End Function

    Public Shared Function DataSetToJson(ByVal data As DataSet) As Dictionary(Of String, Object)

        Dim table As New Dictionary(Of String, Object)()

        For Each tbl As DataTable In data.Tables
            table.Add(tbl.TableName, DataRowsToDictionary(tbl))
        Next

        Return table

    End Function

End Class
