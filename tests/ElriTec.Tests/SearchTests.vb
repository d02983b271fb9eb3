' The search forms and result lists (Search.vb, SearchedResultSet, the ListForms' queries and quick find) on a new
' company file (CompanyDatabase): a form is its pnlmain panel with the fields inside, named after the columns.
Public Class SearchTests
    Implements IClassFixture(Of CompanyDatabase)

    Private ReadOnly f_Db As CompanyDatabase

    Public Sub New(ByVal pDb As CompanyDatabase)
        f_Db = pDb
        f_Db.NewSession(CompanyDatabase.AdminID)
        fp_Execute("IF NOT EXISTS (SELECT 1 FROM note WHERE note_id = '5e000001-0000-0000-0000-000000000000') BEGIN " &
            "INSERT INTO project (project_id, project_number, project_name, ol_client_id) VALUES ('5e00b001-0000-0000-0000-000000000000', N'S-101', N'Harbor Offices', 1), ('5e00b002-0000-0000-0000-000000000000', N'S-102', N'Lakeside Gym', 1); " &
            "INSERT INTO note (note_id, note_comment, clc_contact_name, create_date, created_by_id, ol_client_id) VALUES ('5e000001-0000-0000-0000-000000000000', N'Roof leak reported', N'Harbor Holdings', GETDATE(), '" & CompanyDatabase.AdminID & "', 1), ('5e000002-0000-0000-0000-000000000000', N'Gym floor finish chosen', N'Lakeside Board', GETDATE(), '" & CompanyDatabase.AdminID & "', 1); " &
            "INSERT INTO note_project (note_project_id, note_id, project_id, ol_client_id) VALUES ('5e00c001-0000-0000-0000-000000000000', '5e000001-0000-0000-0000-000000000000', '5e00b001-0000-0000-0000-000000000000', 1), ('5e00c002-0000-0000-0000-000000000000', '5e000002-0000-0000-0000-000000000000', '5e00b002-0000-0000-0000-000000000000', 1); " &
            "INSERT INTO rfi (rfi_id, description, created_by_id, ol_client_id) VALUES ('5e00d001-0000-0000-0000-000000000000', N'Window sill detail', '" & CompanyDatabase.AdminID & "', 1), ('5e00d002-0000-0000-0000-000000000000', N'Bleacher anchors', '" & CompanyDatabase.AdminID & "', 1); " &
            "INSERT INTO rfi_project (rfi_project_id, rfi_id, project_id, ol_client_id) VALUES ('5e00e001-0000-0000-0000-000000000000', '5e00d001-0000-0000-0000-000000000000', '5e00b001-0000-0000-0000-000000000000', 1), ('5e00e002-0000-0000-0000-000000000000', '5e00d002-0000-0000-0000-000000000000', '5e00b002-0000-0000-0000-000000000000', 1); " &
            "INSERT INTO rfi_contact (rfi_contact_id, rfi_id, contact_id, ol_client_id) VALUES ('5e00f001-0000-0000-0000-000000000000', '5e00d002-0000-0000-0000-000000000000', '5e00a001-0000-0000-0000-000000000000', 1) END")
    End Sub

    Private Sub fp_Execute(ByVal pSQL As String)
        Using lo_Cmd As New SqlClient.SqlCommand(pSQL, f_Db.Connection)
            lo_Cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' A search form: pnlmain with one panel of fields; each pair is (field ID, typed value), "table:" before the ID
    ' gives the field its tablename attribute as the forms' PreRender does.
    ' A search page ends by transferring to its list, which needs a hosted application: the search is done by then.
    Private Sub fp_SearchThenTransfer(ByVal pSearch As Reflection.MethodInfo, ByVal pPage As Web.UI.Page, ByVal pSearchType As String)
        Try
            pSearch.Invoke(pPage, {pSearchType})
        Catch ex As Reflection.TargetInvocationException When ex.InnerException.StackTrace.Contains("HttpServerUtility.Transfer")
        End Try
    End Sub

    Private Function fp_Form(ByVal ParamArray pFields() As String) As Web.UI.Page
        ' Mono's Page constructor reads the web configuration, which needs a hosted application: the form runs the
        ' control part of it only, and finds the request (and its session) through HttpContext.Current as a page does.
        Dim lo_Page As Web.UI.Page = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(Web.UI.Page)), Web.UI.Page)
        GetType(Web.UI.Control).GetConstructor(Type.EmptyTypes).Invoke(lo_Page, Nothing)
        Dim lo_Main As New Web.UI.WebControls.Panel With {.ID = "pnlmain"}
        Dim lo_Fields As New Web.UI.WebControls.Panel With {.ID = "panelSearch"}
        For li As Integer = 0 To pFields.Length - 1 Step 2
            Dim ls_Id As String = pFields(li), ls_Table As String = ""
            If ls_Id.Contains(":") Then ls_Table = ls_Id.Split(":"c)(0) : ls_Id = ls_Id.Split(":"c)(1)
            If ls_Id.StartsWith("hdn") Then
                lo_Fields.Controls.Add(New Web.UI.WebControls.HiddenField With {.ID = ls_Id, .Value = pFields(li + 1)})
            Else
                Dim lo_Text As New Web.UI.WebControls.TextBox With {.ID = ls_Id, .Text = pFields(li + 1)}
                If ls_Table <> "" Then lo_Text.Attributes.Add("tablename", ls_Table)
                lo_Fields.Controls.Add(lo_Text)
            End If
        Next
        lo_Main.Controls.Add(lo_Fields)
        lo_Page.Controls.Add(lo_Main)
        Return lo_Page
    End Function

    ' NotesSearch's call: the notes list's query, its joins and the relations it already holds.
    Private Function fp_SearchNotes(ByVal pForm As Web.UI.Page, Optional ByRef pQuery As String = "") As DataTable
        Dim lo_Search As New Search
        lo_Search.ListOfRelation.AddRange({"user_table", "note_project", "project", "pref_note_type"})
        Return lo_Search.SearchResultSet(pForm, NotesList.gs_SQL, "note", NotesList.gs_JoinClaus, "", pQuery, "", "")
    End Function

    <Fact>
    Public Sub NotesSearch_ByNoteText_ListsOnlyThatNote()
        Dim ls_Query As String = ""
        Dim lo_Hits As DataTable = fp_SearchNotes(fp_Form("txtnote_comment", "roof"), ls_Query)

        Assert.Contains("note.note_comment like N'%roof%'", ls_Query)
        Assert.Equal({"Roof leak reported"}, lo_Hits.AsEnumerable().Select(Function(r) r("note_comment").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub NotesSearch_ByProjectName_UsesTheProjectJoin()
        Dim lo_Hits As DataTable = fp_SearchNotes(fp_Form("project:txtproject_name_ft", "lakeside"))

        Assert.Equal({"Gym floor finish chosen"}, lo_Hits.AsEnumerable().Select(Function(r) r("note_comment").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub Search_MatchingNothing_GivesAnEmptyList()
        Dim lo_Hits As DataTable = fp_SearchNotes(fp_Form("txtnote_comment", "no such note"))

        Assert.NotNull(lo_Hits)
        Assert.Equal(0, lo_Hits.Rows.Count)
    End Sub

    ' Text with an apostrophe is searched whole: "owner's punch" does not shrink to "owner'".
    <Fact>
    Public Sub NotesSearch_TextWithAnApostrophe_MatchesTheWholeText()
        fp_Execute("IF NOT EXISTS (SELECT 1 FROM note WHERE note_id = '5e000003-0000-0000-0000-000000000000') " &
            "INSERT INTO note (note_id, note_comment, create_date, created_by_id, ol_client_id) VALUES ('5e000003-0000-0000-0000-000000000000', N'Owner''s punch list', GETDATE(), '" & CompanyDatabase.AdminID & "', 1), ('5e000004-0000-0000-0000-000000000000', N'Owner''s fee letter', GETDATE(), '" & CompanyDatabase.AdminID & "', 1)")
        Dim lo_Hits As DataTable = fp_SearchNotes(fp_Form("txtnote_comment", "owner's punch"))

        Assert.Equal({"Owner's punch list"}, lo_Hits.AsEnumerable().Select(Function(r) r("note_comment").ToString()).ToArray())
    End Sub

    ' Documents search: narrowing (Reduce) by what every found document matches leaves an empty list.
    <Fact>
    Public Sub DocumentsSearch_ReducedByWhatEveryRowMatches_ListsNothing()
        fp_Execute("INSERT INTO document (document_id, title, created_by_id, document_status, ol_client_id) VALUES ('" & Guid.NewGuid.ToString & "', N'Ridge vent A', '" & CompanyDatabase.AdminID & "', 'active', 1), ('" & Guid.NewGuid.ToString & "', N'Ridge vent B', '" & CompanyDatabase.AdminID & "', 'active', 1);")
        Dim lo_Page As DocumentsSearch = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(DocumentsSearch)), DocumentsSearch)
        GetType(Web.UI.Control).GetConstructor(Type.EmptyTypes).Invoke(lo_Page, Nothing)
        GetType(Web.UI.Page).GetField("_request", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(lo_Page, Web.HttpContext.Current.Request)
        Dim lo_Form As Web.UI.Page = fp_Form("txttitle", "ridge vent", "txtcreate_date", "", "txtmodify_date", "", "txtcontact_name_ft", "")
        For Each ls_Id As String In {"txtcreate_date", "txtmodify_date", "txtcontact_name_ft"}
            GetType(DocumentsSearch).GetProperty(ls_Id, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(lo_Page, lo_Form.FindControl("pnlmain").FindControl(ls_Id))
        Next
        lo_Page.Controls.Add(lo_Form.FindControl("pnlmain"))
        Dim lo_Search As Reflection.MethodInfo = GetType(DocumentsSearch).GetMethod("fp_SearchDocuments", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)

        fp_SearchThenTransfer(lo_Search, lo_Page, "NEW")
        Assert.Equal(2, Search.SearchedDataTable.Rows.Count)
        fp_SearchThenTransfer(lo_Search, lo_Page, "REDUCE")

        Assert.Equal(0, Search.SearchedDataTable.Rows.Count)
    End Sub

    <Fact>
    Public Sub RFISearch_ByPickedContact_SearchesTheHiddenFieldsId()
        ' The contact box shows a name; the pick list put the contact's id into hdncontact_id_ft.
        Dim lo_Form = fp_Form("rfi_contact:txtcontact_id_ft", "Stone Engineering", "hdncontact_id_ft", "5e00a001-0000-0000-0000-000000000000")
        CType(lo_Form.FindControl("pnlmain").FindControl("txtcontact_id_ft"), Web.UI.WebControls.TextBox).Attributes.Add("HiddenField", "hdncontact_id_ft")
        Dim lo_Search As New Search
        lo_Search.ListOfRelation.AddRange({"rfi_project", "project"})

        Dim lo_Hits As DataTable = lo_Search.SearchResultSet(lo_Form, RFIList.gs_SQL, "rfi", RFIList.gs_JoinClaus, "", "")

        Assert.Equal({"Bleacher anchors"}, lo_Hits.AsEnumerable().Select(Function(r) r("description").ToString()).ToArray())
        Assert.Equal("Stone Engineering", lo_Search.PageControlsWithHiddenFields("txtcontact_id_ft"))
    End Sub

    <Fact>
    Public Sub NotesList_FromSearch_ShowsTheSearchedRows()
        Dim lo_Form = fp_Form("txtnote_comment", "gym")
        fp_SearchNotes(lo_Form)
        Dim lo_Grid As New Web.UI.WebControls.GridView

        Search.gf_BindGrid(lo_Form, lo_Grid, "Note", False, String.Empty, 15)

        Assert.Equal(1, lo_Grid.Rows.Count)
        Assert.Equal("Gym floor finish chosen", CType(lo_Grid.DataSource, DataTable).Rows(0)("note_comment"))
    End Sub

    <Fact>
    Public Sub InvoiceList_FromTheDraftsList_ShowsTheDrafts()
        fp_Execute("IF NOT EXISTS (SELECT 1 FROM invoice WHERE invoice_id = '5e009001-0000-0000-0000-000000000000') " &
            "INSERT INTO invoice (invoice_id, invoice_number, project_id, flag_draft, invoice_amount, ol_client_id) VALUES ('5e009001-0000-0000-0000-000000000000', N'<1>', '5e00b001-0000-0000-0000-000000000000', 1, 450, 1)")
        ' Billing_Drafts' List names the rows' table and hands the rows on; the invoice list then binds them.
        Web.HttpContext.Current.Handler = fp_Form()
        Search.currentTable = "invoice"
        Search.SearchedDataTable = gf_GetDataTable2(f_Db.Connection, InvoiceList.gs_SQL + " invoice " + InvoiceList.gs_JoinClaus + " WHERE invoice.flag_draft = 1")
        Dim lo_Grid As New Web.UI.WebControls.GridView

        Search.gf_BindGrid(fp_Form(), lo_Grid, "Invoice", False, String.Empty, 15)

        Assert.Equal(1, lo_Grid.Rows.Count)
        Assert.Equal("Harbor Offices", CType(lo_Grid.DataSource, DataTable).Rows(0)("project_name"))
    End Sub

    <Fact>
    Public Sub QuickFind_OnTheNotesList_KeepsTheRowsWithTheText()
        Dim lo_Rows As DataTable = gf_QuickSearchTable(NotesList.gs_SQL & " Note " & NotesList.gs_JoinClaus, " Note", {"project.project_number", "project.project_name"}, "harbor")

        Assert.Equal({"Roof leak reported"}, lo_Rows.AsEnumerable().Select(Function(r) r("note_comment").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub SlipSearch_ChargeStatusAndApproval_BecomeTheirCodes()
        Dim lo_Search As New Search

        Assert.Equal("time_expense.charge_status_id=0", lo_Search.lf_GetWhareClausValue("charge_status_id", "No Charge", "time_expense", "", "", "txtcharge_status_id"))
        Assert.Equal("(time_expense.flag_approved=0 or flag_approved=1 or flag_approved is null)", lo_Search.lf_GetWhareClausValue("flag_approved", "01", "time_expense", "", "", "rdoflag_approved"))
        Assert.Equal("time_expense.hours = N'4'", lo_Search.lf_GetWhareClausValue("hours", "4", "time_expense", "", "exect", "txthours"))
    End Sub

End Class
