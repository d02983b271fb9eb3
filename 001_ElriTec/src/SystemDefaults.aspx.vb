' Lets users maintain the entries of a chosen value list in an editable grid and set the client's
' start-of-week day in invoice_defaults. bindGrid is the single path that reloads the grid, using
' the list picked in DropDownList1 and the sort clause kept in ViewState("orderby"). Cell 0 of
' each grid row holds the row's id, which delete and save parse as a Guid. Edits are flagged on
' the client through hdnRowChanged, and save writes only the flagged rows. Adding a row saves
' pending edits first, then inserts, rebinds and focuses the new row.
Option Explicit On

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Web
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Mail

Imports BQLockNet

Partial Public Class SystemDefaults
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the new row's id only during the add request; ItemDataBound swaps it for that row's
    ''' grid index as text, and the page instance is not kept between requests.
    ''' </summary>
    Dim lsAddedRecord As String

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        'test new page
        'on each page Should be put on top of all other
        If Session.Item("ID") <> Session.SessionID Then
            ' Stops the page for a session whose stored ID no longer matches the current one, so
            ' nothing below runs.
            Me.MaintainScrollPositionOnPostBack = False
            'clear all cache
            Call gp_DisplaySessionTimeOutMessage()
            'log out
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If


        'Register key parameters 
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        ' Runs on every request, postbacks included, so the client script always has these hidden
        ' fields.
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not IsPostBack Then
            'set default sort
            ViewState("orderby") = "description ASC"
            bindGrid()
            Dim lsSQL As Object
            lsSQL = "SELECT start_of_week_day_number FROM invoice_defaults WHERE ol_client_id = '" & Replace(CStr(Session.Item("gs_ol_client")), "'", "''") & "';"
            lsSQL = gf_ExecuteQueryScalar(lsSQL, HttpContext.Current.Session.Item("cnGlobal"))

            If lsSQL <> "" Then
                ddStartOfWeek.SelectedValue = lsSQL
            Else
                ' Falls back to 1 when the client has no invoice_defaults row or the value is
                ' empty.
                ddStartOfWeek.SelectedValue = 1
            End If
        End If
        If Not IsPostBack Then
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Defaults:SystemDefaults", "")
        End If

    End Sub
    Protected Sub bindGrid()
        Dim lsSQL As String
        ' The sort clause comes from ViewState, so a sort chosen earlier survives later rebinds
        ' after deletes, saves and list changes.
        lsSQL = "Select [vl_values_id], [description] FROM [value_lists_values] WHERE vl_id= " & DropDownList1.SelectedItem.Value & " ORDER BY " & ViewState("orderby") & ";"
        gridDefault.DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session.Item("cnGlobal"), SqlClient.SqlConnection), lsSQL)
        gridDefault.DataBind()
    End Sub

    Protected Sub DropDownList1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DropDownList1.SelectedIndexChanged

        'update the label to the drop down text
        If DropDownList1.SelectedItem.Text = "Countries" Then
            ' Only these three list names change the header; any other selection keeps the
            ' previous text.
            lblheader.Text = "Countries"
        ElseIf DropDownList1.SelectedItem.Text = "Phone Number Formats" Then
            lblheader.Text = "Format Mask"
        ElseIf DropDownList1.SelectedItem.Text = "States" Then
            lblheader.Text = "States/Province"
        End If

        'rebind the grid with the new sql to pull appropriate results
        bindGrid()
    End Sub

    Private Sub SystemDefaults_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

        'at PreRender, The controls should be in thier final state. (but not render state)

    End Sub

    Private Sub gridDefault_DeleteCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles gridDefault.DeleteCommand
        Dim lr_value_lists_values = New value_lists_values
        ' Cell 0 must hold a Guid string, or Guid.Parse throws before the delete runs.
        lr_value_lists_values.Delete_value_lists_values(Guid.Parse(e.Item.Cells(0).Text))
        bindGrid()
    End Sub
    Private Sub gridDefault_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles gridDefault.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then

            ' Client-side change marks the row's hidden field, which lnkSave_Click checks to skip
            ' rows that were not edited.
            CType(e.Item.FindControl("txtDescription"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")


            ' Concatenating with "" treats Nothing as empty, so no lookup happens on normal binds.
            If lsAddedRecord & "" <> "" Then
                'find added record

                If lsAddedRecord = e.Item.Cells(0).Text Then
                    lsAddedRecord = e.Item.ItemIndex
                End If

            End If
        End If
    End Sub

    Private Sub gridDefault_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridDefault.SortCommand

        ' Clicking the same column again flips the direction, and a new column always starts
        ' ascending. For example, description, then description, then vl_values_id gives
        ' "description ASC", "description DESC", "vl_values_id ASC".
        If ViewState("fs_LastSortField") = e.SortExpression.ToString Then
            If ViewState("fs_LastSortOrder") = "ASC" Then
                ViewState("orderby") = e.SortExpression.ToString & " DESC"
                ViewState("fs_LastSortOrder") = "DESC"
            Else
                ViewState("orderby") = e.SortExpression.ToString & " ASC"
                ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            ViewState("orderby") = e.SortExpression.ToString & " ASC"
            ViewState("fs_LastSortField") = e.SortExpression.ToString
            ViewState("fs_LastSortOrder") = "ASC"
        End If

        bindGrid()
    End Sub

    Private Sub lnkSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs, Optional ByVal pFromCode As Boolean = False) Handles lnkSave.Click
        Dim lr_value_lists_values = New value_lists_values
        Dim lr_security_group = New security_group
        Dim liInd As Integer

        ' One value_lists_values object is reused, with its description overwritten before each
        ' row's update.
        For liInd = 0 To gridDefault.Items.Count - 1
            'update only if it has been changed
            If CType(gridDefault.Items(liInd).FindControl("hdnRowChanged"), HiddenField).Value & "" = "RowChanged" Then
                ' Clears the flag so a later save in the same postback, such as the one
                ' btnAddRecord triggers, does not rewrite the row.
                CType(gridDefault.Items(liInd).FindControl("hdnRowChanged"), HiddenField).Value = ""
                lr_value_lists_values.description = CType(gridDefault.Items(liInd).FindControl("txtDescription"), TextBox).Text

                lr_value_lists_values.Update_value_lists_values(Guid.Parse(gridDefault.Items(liInd).Cells(0).Text))
            End If

        Next liInd
        If ddStartOfWeek.SelectedItem IsNot Nothing Then
            Dim lr_invoice_defaults As invoice_defaults
            lr_invoice_defaults = New invoice_defaults
            Dim lsSQL As String

            'Update default working day table, should have only one record
            lr_invoice_defaults.start_of_week_day_number = ddStartOfWeek.SelectedValue

            lsSQL = "SELECT invoice_defaults_id FROM invoice_defaults WHERE ol_client_id = '" & Replace(CStr(Session.Item("gs_ol_client")), "'", "''") & "';"
            lsSQL = gf_ExecuteQueryScalar(lsSQL, HttpContext.Current.Session.Item("cnGlobal"))
            ' Updates only an existing invoice_defaults row; when the client has none, nothing is
            ' inserted and the choice is dropped.
            If lsSQL <> "" Then
                lr_invoice_defaults.Update(Guid.Parse(lsSQL))
            End If
        End If

        ' When btnAddRecord calls this, the rebind and the success message are left to the caller.
        If Not pFromCode Then
            bindGrid()
            ScriptManager.RegisterStartupScript(Me.Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
        End If


    End Sub


    Private Sub btnAddRecord_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnAddRecord.Click
        ' Saves pending grid edits before bindGrid rebuilds the rows, since a rebind would
        ' otherwise discard them.
        lnkSave_Click(lnkSave, New System.EventArgs, True)
        Dim lr_value_lists_values = New value_lists_values
        lr_value_lists_values.vl_values_id = Guid.NewGuid
        lr_value_lists_values.sort_order = 0
        lr_value_lists_values.description = ""
        ' sort_order 0 and an empty description create a blank row for the user to fill in.
        lr_value_lists_values.ol_client_id = Session.Item("gs_ol_client")
        lr_value_lists_values.vl_id = DropDownList1.SelectedItem.Value
        lr_value_lists_values.Insert_value_lists_values()
        lsAddedRecord = lr_value_lists_values.vl_values_id.ToString
        bindGrid()

        If gridDefault.Items.Count > 0 Then
            ' If ItemDataBound found the new row, lsAddedRecord now holds its index; otherwise it
            ' still holds the Guid text, which is not numeric, so the first row is selected.
            gridDefault.SelectedIndex = If(IsNumeric(lsAddedRecord), lsAddedRecord, 0)
            gridDefault.SelectedItem.FindControl("txtDescription").Focus()
        End If
        lsAddedRecord = ""

    End Sub

End Class
