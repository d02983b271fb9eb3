' The AJAX handlers hand data sets to the page scripts through JSONHelper.
Public Class AjaxJsonTests

    <Fact>
    Public Sub DataSetToJson_KeysEachTableByNameAndKeepsNulls()
        Dim ds As New DataSet()
        Dim t As DataTable = ds.Tables.Add("widgets")
        t.Columns.Add("name", GetType(String))
        t.Columns.Add("sort_order", GetType(Integer))
        t.Rows.Add("AR", 2)
        t.Rows.Add("Invoicing", DBNull.Value)

        Dim json = JSONHelper.DataSetToJson(ds)
        Dim rows = CType(json("widgets"), List(Of Dictionary(Of String, Object)))

        Assert.Equal(2, rows.Count)
        Assert.Equal("AR", rows(0)("name"))
        Assert.Equal(2, rows(0)("sort_order"))
        Assert.Equal(DBNull.Value, rows(1)("sort_order"))
    End Sub

End Class
