Imports BuildersCloudData
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class ImportTemplates
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' The same session check as the other pages: a mismatch writes the expiry message and ends
        ' the response.
        If Session("ID") <> Session.SessionID Then
            'user not logged in
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' The template list is filled before the grids are bound, because the source grid reads
        ' the template selected by that fill.
        If Not IsPostBack Then
            Call fp_fillTemplateDropdown()
            Call fp_bindDestinationGrid()
            Call fp_bindSourceGrid()
        End If

        'always add the script tag to record user's activity when they view this page
        If Not IsPostBack Then gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Templates:ImportTemplates", "")


    End Sub

    Private Sub ddType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddType.SelectedIndexChanged
        ' A new type changes which templates and destination fields apply, so the template list is
        ' refilled first and the source grid is then bound to its new default selection.
        Call fp_fillTemplateDropdown()
        Call fp_bindDestinationGrid()
        Call fp_bindSourceGrid()
    End Sub

    Private Sub ddTemplate_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddTemplate.SelectedIndexChanged
        Call fp_fillControls()
        Call fp_bindSourceGrid()
    End Sub

    Private Sub btnAddTemplate_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnAddTemplate.Click
        Dim obj As New import_template
        Dim objCol As New import_source

        Dim s As String
        s = "SELECT COUNT(*) FROM [import_template];"
        ' The count covers every row in import_template, not only this client or type, and it is
        ' only used to number the default title.
        s = gf_ExecuteQueryScalar(s, CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))

        ' An empty result counts as 2, which gives the title "New Import Template_3"; with 5
        ' existing rows the title is "New Import Template_6".
        If s = "" Then s = CStr(2)

        s = "New Import Template_" & (CInt(s) + 1).ToString

        obj.import_template_id = System.Guid.NewGuid
        obj.title = s
        obj.ol_client_id = Session("gs_ol_client")
        obj.import_type_id = Guid.Parse(ddType.SelectedItem.Value)

        Call obj.Insert_import_template()


        ' Each destination field gets one blank source row, so 4 destination rows give sort orders
        ' 1 to 4. The same object is reused, with a fresh ID set on each pass.
        For i As Integer = 1 To gridDest.Rows.Count

            objCol.import_source_id = Guid.NewGuid
            objCol.sort_order = i
            objCol.ol_client_id = Session("gs_ol_client")
            objCol.import_type_id = Guid.Parse(ddType.SelectedItem.Value)
            objCol.import_template_id = obj.import_template_id
            objCol.Insert_import_source()

        Next

        ' The dropdown is rebound before the new ID is selected, so that the value exists in its
        ' list.
        Call fp_fillTemplateDropdown()

        ddTemplate.SelectedValue = obj.import_template_id.ToString
        txtTitle.Text = obj.title
        txtDescription.Text = obj.description

        Call fp_bindSourceGrid()


    End Sub

    Private Sub btnRemoveTempalte_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnRemoveTempalte.Click
        Dim obj As New import_source
        Dim objTemp As New import_template

        If ddTemplate.SelectedItem Is Nothing Then Exit Sub
        ' The template's source rows are deleted before the template itself.
        obj.Delete_import_source_by_import_template_id((Guid.Parse(ddTemplate.SelectedItem.Value())))
        objTemp.Delete_import_template(Guid.Parse(ddTemplate.SelectedItem.Value()))
        Call fp_fillTemplateDropdown()
        Call fp_fillControls()
        Call fp_bindSourceGrid()

    End Sub

    Private Sub cmdSave_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdSave.Click
        Dim obj As New import_template
        Dim s As String

        If ddTemplate.SelectedItem Is Nothing Then Exit Sub
        ' The ID is kept as text so it can be selected again after the dropdown is rebound below.
        s = ddTemplate.SelectedItem.Value

        obj.description = txtDescription.Text
        obj.title = txtTitle.Text
        ' Only title and description are set on the object before the update.
        Call obj.Update_import_template(Guid.Parse(s))

        Call fp_fillTemplateDropdown()
        ' Rebinding resets the selection to the first item, so the template that was saved is
        ' selected again.
        ddTemplate.SelectedValue = s
        txtTitle.Text = obj.title
        txtDescription.Text = obj.description

    End Sub

    Private Sub gridSource_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles gridSource.RowCommand

        If e.CommandName = "Insert" Then
            Dim obj As New import_source
            obj.import_source_id = Guid.NewGuid
            ' The new field name comes from the footer text box, and sort_order goes after the
            ' current rows, so 3 existing rows give 4.
            obj.field_name = CType(gridSource.FooterRow.Cells(2).FindControl("txtFooterDescription"), TextBox).Text
            obj.sort_order = gridSource.Rows.Count + 1
            obj.ol_client_id = Session("gs_ol_client")
            obj.import_type_id = Guid.Parse(ddType.SelectedItem.Value)
            obj.import_template_id = Guid.Parse(ddTemplate.SelectedItem.Value)
            obj.Insert_import_source()


            Call fp_bindSourceGrid()

        End If

    End Sub

    Private Sub gridSource_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridSource.RowDataBound

        If e.Row.RowType = DataControlRowType.Footer Then
            ' The footer text box's client ID is kept in ViewState so that PreRender can point
            ' btnNew at it.
            ViewState("SetFocus") = CType(e.Row.FindControl("txtFooterDescription"), TextBox).ClientID
        End If

    End Sub

    Private Sub ImportTemplates_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' Clicking btnNew focuses the footer text box in the browser, and "return false" stops the
        ' postback.
        btnNew.Attributes.Add("onclick", "javascript: document.getElementById('" & ViewState("SetFocus") & "').focus(); return false;")
    End Sub

    Private Sub gridSource_RowDeleting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewDeleteEventArgs) Handles gridSource.RowDeleting
        Dim obj As New import_source
        ' Cell 0 holds the import_source_id as text, which is parsed into the key to delete.
        obj.Delete_import_source(Guid.Parse(gridSource.Rows(e.RowIndex).Cells(0).Text))
        Call fp_bindSourceGrid()
    End Sub

    Private Sub gridSource_RowUpdating(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewUpdateEventArgs) Handles gridSource.RowUpdating
        Dim obj As New import_source

        ' Only the edited field name is sent, keyed by the row's ID in cell 0.
        obj.field_name = CType(gridSource.Rows(e.RowIndex).Cells(2).FindControl("txtfield_name"), TextBox).Text

        obj.Update_import_source(Guid.Parse(gridSource.Rows(e.RowIndex).Cells(0).Text))

    End Sub

    Private Sub btnDuplicateDestFields_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnDuplicateDestFields.Click
        Dim objSource As New import_source
        ' rows ends as the smaller grid's count minus one. With 5 source and 3 destination rows it
        ' is 2, so i runs 0 to 2. If either grid is empty it is -1 and the loop does not run.
        Dim rows As Double = gridSource.Rows.Count - 1

        If gridDest.Rows.Count - 1 < rows Then rows = (gridDest.Rows.Count - 1)

        For i As Integer = 0 To rows

            ' Rows are paired by their position in the two grids. Both grids are sorted by
            ' field_name, so the pairing follows alphabetical order, not sort_order.
            objSource.import_destination_id = Guid.Parse(gridDest.Rows(i).Cells(0).Text)
            objSource.field_name = gridDest.Rows(i).Cells(1).Text

            objSource.Update_import_source(Guid.Parse(gridSource.Rows(i).Cells(0).Text))

        Next

        Call fp_bindSourceGrid()


    End Sub

    Private Sub btnDeleteNonMatched_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnDeleteNonMatched.Click
        Dim obj As New import_source

        ' Deletes the source rows that come after the last destination row. With 3 destination and
        ' 5 source rows, x runs 4 to 5 and removes indexes 3 and 4. Nothing is removed when the
        ' source grid has no more rows than the destination grid.
        For x As Integer = gridDest.Rows.Count + 1 To gridSource.Rows.Count
            obj.Delete_import_source(Guid.Parse(gridSource.Rows(x - 1).Cells(0).Text))
        Next

        Call fp_bindSourceGrid()
    End Sub

    Protected Sub fp_bindSourceGrid()
        ' With no template selected, the grid is bound to nothing and its panel is disabled, so
        ' source rows cannot be edited.
        If ddTemplate.SelectedValue Is Nothing OrElse ddTemplate.SelectedValue = "" Then
            gridSource.DataSource = Nothing
            gridSource.DataBind()
            pnlSource.Enabled = False
            Exit Sub
        Else
            pnlSource.Enabled = True

        End If
        Dim s As String = ""
        ' The template ID is quoted with single quotes doubled. Source rows are listed by
        ' field_name, which is the order that the positional loops above depend on.
        s = "Select import_source_id, field_name FROM import_source WHERE import_template_id= '" & Replace(ddTemplate.SelectedItem.Value, "'", "''") & "' ORDER BY field_name ASC;"

        gridSource.DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), s)
        gridSource.DataBind()

    End Sub

    Private Sub fp_bindDestinationGrid()
        Dim s As String
        ' The destination fields of the selected type, by field_name. Position 0 of this grid
        ' pairs with position 0 of the source grid.
        s = "Select import_destination_id, field_name, field_type FROM import_destination WHERE import_type_id= '" & Replace(ddType.SelectedItem.Value(), "'", "''") & "'  ORDER BY field_name ASC;"

        gridDest.DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), s)
        gridDest.DataBind()

    End Sub

    Private Sub fp_fillTemplateDropdown()
        Dim s As String
        Dim dt As DataTable

        s = "Select import_template_id, title, description FROM import_template WHERE import_type_id = '" & Replace(ddType.SelectedItem.Value, "'", "''") & "';"
        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), s)

        ddTemplate.DataSource = dt
        ddTemplate.DataValueField = "import_template_id"
        ddTemplate.DataTextField = "title"
        ' After DataBind the first row is the selected one, so the text boxes below are filled
        ' from that same row.
        ddTemplate.DataBind()

        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then

            txtTitle.Text = dt.Rows(0).Item(1).ToString
            txtDescription.Text = dt.Rows(0).Item(2).ToString

        Else
            ' With no templates for this type, both text boxes are cleared.
            txtTitle.Text = ""
            txtDescription.Text = ""
        End If

    End Sub

    Private Sub fp_fillControls()
        ' With no template selected, the text boxes are cleared and the query is skipped.
        If ddTemplate.SelectedValue Is Nothing OrElse ddTemplate.SelectedValue = "" Then
            txtTitle.Text = ""
            txtDescription.Text = ""
            Exit Sub
        End If

        Dim s As String
        Dim dt As DataTable

        s = "SELECT title, description FROM import_template WHERE import_template_id = '" & Replace(ddTemplate.SelectedItem.Value, "'", "''") & "';"
        dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), s)

        ' If the template has no row, the text boxes keep their earlier values.
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then

            txtTitle.Text = dt.Rows(0).Item(0).ToString
            txtDescription.Text = dt.Rows(0).Item(1).ToString

        End If


    End Sub

End Class
