' The AJAX handlers hand data sets to the page scripts through JSONHelper, and take the Mac sync's MER texts.
Public Class AjaxJsonTests
    Implements IClassFixture(Of CompanyDatabase)

    Private ReadOnly f_Db As CompanyDatabase

    Public Sub New(ByVal pDb As CompanyDatabase)
        f_Db = pDb
    End Sub

    ' One AOAjax.ashx request in the current session; gives what the handler wrote.
    Private Function fp_Ajax(ByVal pQuery As String) As String
        Dim lo_Out As New IO.StringWriter()
        Dim lo_Context As New Web.HttpContext(New Web.HttpRequest("AOAjax.ashx", "http://127.0.0.1/Main/AOAjax.ashx", pQuery), New Web.HttpResponse(lo_Out))
        Web.SessionState.SessionStateUtility.AddHttpSessionStateToContext(lo_Context, Web.SessionState.SessionStateUtility.GetHttpSessionStateFromContext(Web.HttpContext.Current))
        Web.HttpContext.Current = lo_Context
        Call New AOAjax().ProcessRequest(lo_Context)
        Return lo_Out.ToString()
    End Function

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

    ' A MER text read back gives its header once, then each record.
    <Fact>
    Public Sub ReadMERFile_GivesTheHeaderOnceThenTheRecords()
        Dim lo_Read = GetType(AOAjax).GetMethod("fp_ReadMERFile", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim lo_Rows = CType(lo_Read.Invoke(New AOAjax(), {"ID,Subject|^|""7"",""Site visit"""}), Collections.ArrayList)
        Assert.Equal(New Object() {"ID,Subject", """7"",""Site visit"""}, lo_Rows.ToArray())
    End Sub

    ' An event that the Mac sync sends with an attachment (behind the licence gate: the Admin user's session
    ' opened by gp_OpenUserSession) gets the attachment as its document, under the file name sent.
    <Fact>
    Public Sub EventSync_AttachmentIsKeptAsTheEventsDocument()
        f_Db.NewSession(CompanyDatabase.AdminID)
        Dim ls_Row As String = String.Join("|<|", {"0", "MAC-E-7", "", "", "", "", "plan.pdf", "plan.pdf", "", "Site visit", "03/16/2026 9:00:00 AM", "03/16/2026 11:00:00 AM", "", "", "0", ""})
        fp_Ajax("CustomCall=FinalizeAOSync&Type=Events&SyncApp=Apple&MERFileString=" & Web.HttpUtility.UrlEncode("h|^|" & ls_Row))
        Assert.Equal("plan.pdf", gf_ExecuteQueryScalar("SELECT D.file_name FROM document D INNER JOIN event_document ED ON ED.document_id = D.document_id " & _
            "INNER JOIN user_sync_event U ON U.event_id = ED.event_id WHERE U.sync_id_apple = 'MAC-E-7';", f_Db.Connection))
    End Sub

End Class
