' Shows the billing label rows of the chosen category in an editable, sortable grid and saves the
' label text of the rows the user changed. Page_Load ends the response when the stored session ID
' does not match, then binds the grid on first load. Sorting and category changes both rebuild the
' query in bindGrid, which reads the sort clause kept in ViewState. Saving reads each row's hidden
' change flag and the ID in the second cell, then rebinds.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class BillingLabels
    Inherits System.Web.UI.Page


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' When the stored ID differs from the current session, Response.End stops the request
        ' here, so no binding or saving runs.
        If Not Session("ID") = Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If IsPostBack = False Then
            ' The default order is set only on first load; after that, fp_Sort keeps "orderby" in
            ' ViewState across postbacks.
            ViewState("orderby") = "display_label ASC"

            bindGrid()
        End If

        If Not IsPostBack Then
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Labels:BillingLabels", "")
        End If
    End Sub

    Protected Sub ddCategory_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddCategory.SelectedIndexChanged
        bindGrid()
    End Sub


    Private Sub gridLabels_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridLabels.ItemDataBound
        If e.Item.ItemType = ListItemType.Header Then
            ' Only the first three header cells get tooltips, so the grid needs at least three
            ' columns.
            For i As Integer = 0 To 2
                e.Item.Cells(i).ToolTip = "Sort by " & gridLabels.Columns(i).HeaderText
            Next
        End If
        If e.Item.ItemType = ListItemType.Item _
                Or e.Item.ItemType = ListItemType.AlternatingItem _
                Or e.Item.ItemType = ListItemType.SelectedItem _
                Then

            ' The change handler is attached to each data row's textbox; lnkSave_Click saves only
            ' rows whose hdnRowChanged value is "RowChanged".
            CType(e.Item.FindControl("txtLabel"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")
        End If
    End Sub

    Private Sub gridLabels_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridLabels.SortCommand
        fp_Sort(e)
    End Sub

    Private Sub fp_Sort(ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs)
        ' A repeat click flips the order, and a new field starts at ASC. Clicking paramvalue twice
        ' gives "paramvalue ASC", then "paramvalue DESC". Since fs_LastSortField starts unset, the
        ' first click on display_label still yields "display_label ASC".
        If ViewState("fs_LastSortField") = e.SortExpression.ToString Then
            ' if last sort was also by this field, then need to toggle the last order
            If ViewState("fs_LastSortOrder") = "ASC" Then
                ViewState("orderby") = e.SortExpression.ToString & " DESC"
                ViewState("fs_LastSortOrder") = "DESC"
            Else
                ViewState("orderby") = e.SortExpression.ToString & " ASC"
                ViewState("fs_LastSortOrder") = "ASC"
            End If

        Else
            ' this is a different field name - always default to ascending the first time
            ViewState("orderby") = e.SortExpression.ToString & " ASC"
            ViewState("fs_LastSortField") = e.SortExpression.ToString
            ViewState("fs_LastSortOrder") = "ASC"
        End If

        bindGrid()

    End Sub


    Protected Sub bindGrid()

        ' Single quotes in the category are doubled so the value stays inside its quoted literal.
        Dim strSQL As String = "Select [pref_bill_label_id], [paramvalue], [display_label] " & _
                               "FROM [pref_bill_label] " & _
                               "WHERE [rep_section] = '" & ddCategory.SelectedValue.Replace("'", "''") & "' "
        If ddCategory.SelectedValue = "InvoiceSlips" Then
            ' For InvoiceSlips, rows with this paramvalue are left out of the grid.
            strSQL &= " AND paramvalue <> 'internal do not display' "
        End If
        strSQL += " AND ol_client_id = " & Session("gs_ol_client") & _
                   " ORDER BY " & ViewState("orderby") & ";"

        gridLabels.DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), strSQL)

        gridLabels.DataBind()

    End Sub

    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        ' One pref_bill_label object is reused, with paramvalue overwritten for each changed row
        ' before its update.
        Dim pl As New pref_bill_label
        ''Loop through each grid row
        For i As Integer = 0 To gridLabels.Items.Count - 1
            'Check if the row has been altered.  If so only then save to database
            If String.Concat(CType(gridLabels.Items(i).FindControl("hdnRowChanged"), HiddenField).Value, "") = "RowChanged" Then
                ' Clear the RowChanged Field
                CType(gridLabels.Items(i).FindControl("hdnRowChanged"), HiddenField).Value = ""

                ' Set the Label Custom Name from Grid
                pl.paramvalue = CType(gridLabels.Items(i).FindControl("txtLabel"), TextBox).Text

                ' Read Primary Key from LabelID Hidden Field and Update record
                Dim gc_LabelID As Guid
                ' The label ID is read from the second cell's text, and a row whose text is not a
                ' valid Guid is skipped without notice.
                If Guid.TryParse(gridLabels.Items(i).Cells(1).Text, gc_LabelID) Then
                    pl.Update_pref_bill_label(gc_LabelID)
                End If
            End If
        Next

        ' Rebinding reloads the stored values and the grid's default state after the updates.
        bindGrid()

        ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
    End Sub


End Class
