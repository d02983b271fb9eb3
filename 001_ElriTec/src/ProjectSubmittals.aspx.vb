' Edits the rows of one value list in the value_lists_values table, picked through the ddList
' dropdown and, when its value is 13, through the opt1995/opt2004 radio pair. Every action
' (switching lists, sorting, paging, adding, deleting, restoring defaults) ends in bindGrid, which
' rebuilds the query from fp_GetSelectedIndex and fp_GetOrderBy and rebinds gridSubmittals. The
' sort state lives across postbacks in the ViewState keys orderby, fs_LastSortField and
' fs_LastSortOrder. Rows edited in the browser are flagged through hdnRowChanged and written back
' by lnkSave_Click, which also stores the radio choice as flag_csi_format in preferences.
Imports System.Data
Imports System.Data.SqlClient
Public Class ProjectSubmittals
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the new row's GUID string during btnAddRecord_Click until gridSubmittals_ItemDataBound
    ''' swaps it for that row's item index; it is cleared at the end of the click.
    ''' </summary>
    Dim lsAddedRecord As String

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' When the stored session ID does not match the current session, the expiry message is
        ' written and the response ends, so nothing below runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot) : Response.End()
        End If
        ' These hidden fields are registered on every request, postbacks included, so client
        ' script always has them.
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        If Not IsPostBack Then
            ' fp_SetOption must run before bindGrid because fp_GetSelectedIndex reads opt2004 to
            ' choose the list id.
            Me.ViewState("orderby") = "description ASC"
            fp_SetOption()
            bindGrid()
        End If
    End Sub
    Private Sub ProjectRoles_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
    End Sub
    Private Sub gridSubmittals_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridSubmittals.ItemDataBound
        ' Evento que ejecuta al ligar cada renglón
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then
            ' The client handler marks the row as changed, and lnkSave_Click updates only rows
            ' whose hdnRowChanged value is "RowChanged".
            CType(e.Item.FindControl("txtDescription"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")
            CType(e.Item.FindControl("txtCode"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")
            If (lsAddedRecord & "") <> "" Then
                ' Cells(0) holds vl_values_id; on a match the GUID is replaced by the item index,
                ' for example "3", which IsNumeric in btnAddRecord_Click then accepts.
                If lsAddedRecord = e.Item.Cells(0).Text Then
                    lsAddedRecord = e.Item.ItemIndex
                End If
            End If
        End If
    End Sub
    Private Sub btnAddRecord_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnAddRecord.Click
        ' Pending edits are saved first, because the rebind below would otherwise discard them;
        ' True skips that method's own rebind and message.
        Call lnkSave_Click(lnkSave, New System.EventArgs, True)
        Dim lObjItem As New value_lists_values()
        ' Ejecuta el Procedimiento con los Valores para Insertar      
        lObjItem.vl_values_id = System.Guid.NewGuid() 'Se genera el valor Nuevo de GUID
        lObjItem.sort_order = 0
        lObjItem.description = ""
        lObjItem.code = ""
        lObjItem.ol_client_id = Session("gs_ol_client")
        lObjItem.vl_id = fp_GetSelectedIndex
        lObjItem.Insert_value_lists_values() 'Se ejecute el query que ingreso información nueva a tabla        
        lsAddedRecord = lObjItem.vl_values_id.ToString()
        bindGrid() ' Re Ligar el Grid con una vista donde aparezca el registro agregado  
        If gridSubmittals.Items.Count > 0 Then
            ' If the new row was not bound on the current page, lsAddedRecord still holds the
            ' GUID, IsNumeric fails and the first row is selected.
            gridSubmittals.SelectedIndex = If(IsNumeric(lsAddedRecord), lsAddedRecord, 0) 'Indica renglón que aparecerá seleccionado
            gridSubmittals.SelectedItem.FindControl("txtDescription").Focus()
        End If
        lsAddedRecord = "" ' Limpia Variable 
    End Sub
    Private Sub gridSubmittals_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridSubmittals.DeleteCommand
        Dim lObjItem As New value_lists_values()
        ' Cells(0) must contain the row's GUID text; Guid.Parse throws if it does not.
        lObjItem.Delete_value_lists_values(System.Guid.Parse(e.Item.Cells(0).Text))
        bindGrid() ' Re-bind grid from DB       
    End Sub
    Private Sub gridSubmittals_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridSubmittals.SortCommand
        ' Send the sort to the Internal Sort of the Grid
        fp_Sort(e)
    End Sub
    Private Sub ddList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddList.SelectedIndexChanged
        ' Only "CSI Codes" shows column 1; each list name also sets its own header text for column
        ' 2.
        If ddList.SelectedItem.Text = "CSI Codes" Then
            gridSubmittals.Columns(2).HeaderText = "Description"
            gridSubmittals.Columns(1).Visible = True
        End If
        If ddList.SelectedItem.Text = "Submittal Status" Then
            gridSubmittals.Columns(2).HeaderText = "Status"
            gridSubmittals.Columns(1).Visible = False
        End If
        If ddList.SelectedItem.Text = "Submittal Types" Then
            gridSubmittals.Columns(2).HeaderText = "Type"
            gridSubmittals.Columns(1).Visible = False
        End If
        If ddList.SelectedItem.Text = "Submitted By" Then
            gridSubmittals.Columns(2).HeaderText = "By"
            gridSubmittals.Columns(1).Visible = False
        End If
        ' Value 13 shows the pnlCSI panel and reloads the stored radio choice, so an unsaved radio
        ' change is overwritten when this list is picked again.
        If ddList.SelectedItem.Value = 13 Then
            pnlCSI.Visible = True
            Call fp_SetOption()
        Else
            pnlCSI.Visible = False
        End If
        bindGrid()
    End Sub
    Private Sub opt2004_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles opt2004.CheckedChanged
        ' CheckedChanged fires for the button being cleared as well, so only the one turning on
        ' rebinds, which avoids binding twice.
        If opt2004.Checked = True Then
            bindGrid()
        End If
    End Sub
    Private Sub opt1995_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles opt1995.CheckedChanged
        If opt1995.Checked = True Then
            bindGrid()
        End If
    End Sub
    Private Sub gridSubmittals_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridSubmittals.PageIndexChanged
        ' Cambiar página del Grid
        gridSubmittals.CurrentPageIndex = e.NewPageIndex
        ' True keeps the new page index unless the result has fewer than 100 rows.
        bindGrid(True)
    End Sub
    Protected Sub bindGrid(Optional ByVal pPageIndexChanged As Boolean = False)
        Dim lsOrderBy As String = ""
        Dim dr As DataTable
        Dim lsCount As String
        Dim lId As Integer
        'Select Index of Grid that has a droplist change
        lId = fp_GetSelectedIndex()

        ' The list id comes from fp_GetSelectedIndex, and the ORDER BY text only from
        ' fp_GetOrderBy, which accepts known columns only.
        lsOrderBy = "Select [vl_values_id], [description], code FROM [value_lists_values] WHERE vl_id= " & lId & " ORDER BY " & fp_GetOrderBy() & ";" ' Creación del Query Incluyendo el uso de SortOrder 
        lsCount = ""
        lsCount = "SELECT COUNT(*) FROM [value_lists_values] WHERE vl_id= " & lId & ";"
        lsCount = gf_ExecuteQueryScalar(lsCount, CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection)) & ""
        ' The code column is hidden here for the other lists; ddList_SelectedIndexChanged shows it
        ' again for CSI Codes.
        If ddList.SelectedItem.Text <> "CSI Codes" Then
            gridSubmittals.Columns(1).Visible = False
        End If
        dr = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), lsOrderBy)
        gridSubmittals.DataSource = dr
        ' The page index resets to 0 unless this bind comes from paging over at least 100 rows;
        ' for example, moving to page 2 of 150 rows keeps page 2, while 80 rows go back to page 0.
        If Not pPageIndexChanged Or dr.Rows.Count < 100 Then
            gridSubmittals.CurrentPageIndex = 0 ' Lleva el control de la página actual
        End If
        gridSubmittals.DataBind()
    End Sub

    Private Function fp_GetOrderBy() As String
        ' The stored value is returned only as "field ASC" or "field DESC", and only when field
        ' equals a grid column's SortExpression; "code DESC" passes if a column sorts by "code",
        ' and anything else falls back to "description ASC".
        Dim lsOrderBy As String = CStr(Me.ViewState("orderby")) & ""
        Dim liPos As Integer = lsOrderBy.LastIndexOf(" "c)
        If lsOrderBy = "description ASC" Then Return lsOrderBy
        If liPos > 0 Then
            Dim lsField As String = lsOrderBy.Substring(0, liPos)
            Dim lsDirection As String = lsOrderBy.Substring(liPos + 1)
            If lsDirection = "ASC" OrElse lsDirection = "DESC" Then
                For Each lCol As DataGridColumn In gridSubmittals.Columns
                    If (lCol.SortExpression & "") <> "" AndAlso lCol.SortExpression = lsField Then Return lsOrderBy
                Next
            End If
        End If
        Return "description ASC"
    End Function

    Private Sub fp_Sort(ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs)
        '------------------------------------------------------------------------------------
        ' Ordena el Grid.Se aplica cada vez que se da clic en el Header de una columna
        '------------------------------------------------------------------------------------
        If Me.ViewState("fs_LastSortField") = e.SortExpression.ToString Then
            If Me.ViewState("fs_LastSortOrder") = "ASC" Then 'Le damos la vuelta al Ordenamiento
                Me.ViewState("orderby") = e.SortExpression.ToString & " DESC"
                Me.ViewState("fs_LastSortOrder") = "DESC"
            Else
                Me.ViewState("orderby") = e.SortExpression.ToString & " ASC"
                Me.ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else ' Esto se ejecuta en el primer sort del Grid o cuando se cambia de columna por la cual se ordena
            Me.ViewState("orderby") = e.SortExpression.ToString & " ASC"
            Me.ViewState("fs_LastSortField") = e.SortExpression.ToString
            Me.ViewState("fs_LastSortOrder") = "ASC"
        End If
        bindGrid()
    End Sub
    Private Sub fp_SetOption()
        Dim lsCount As String = ""
        ' With no preferences row for the client, or a stored flag of "0", opt1995 is selected;
        ' any other value selects opt2004.
        lsCount = "SELECT flag_csi_format FROM preferences WHERE ol_client_id = '" & Session("gs_ol_client") & "';"
        lsCount = gf_ExecuteQueryScalar(lsCount, CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        If lsCount = "" Or lsCount = "0" Then
            opt1995.Checked = True
            opt2004.Checked = False
        Else
            opt2004.Checked = True
            opt1995.Checked = False
        End If
    End Sub
    Private Function fp_GetSelectedIndex() As Integer
        fp_GetSelectedIndex = 0
        ' Dropdown value 13 maps to list id 26 when opt2004 is checked and to 13 otherwise; every
        ' other value is used directly as the vl_id.
        If ddList.SelectedItem.Value = 13 Then
            If opt2004.Checked Then
                fp_GetSelectedIndex = 26
            Else
                fp_GetSelectedIndex = 13
            End If
        Else
            fp_GetSelectedIndex = ddList.SelectedItem.Value
        End If
    End Function
    Protected Sub btnDefaults_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDefaults.Click
        Dim lObjPrefs As New preferences
        Dim lsCount As String
        Dim lId As Integer = 0

        lId = fp_GetSelectedIndex()
        ' All rows of the current list are removed first, then gp_LoadSystemDefaults is called
        ' with the same vl_id filter.
        lsCount = "DELETE FROM value_lists_values WHERE vl_id = '" & lId & "'"
        gf_ExecuteQuery(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), lsCount)
        lObjPrefs.gp_LoadSystemDefaults("value_lists_values", "WHERE vl_id=" & lId & "")
        bindGrid()
    End Sub
    Private Sub lnkSave_Click(sender As Object, e As System.EventArgs, Optional pFromCode As Boolean = False) Handles lnkSave.Click
        Dim lObjItem As preferences
        Dim lObjLists As value_lists_values
        Dim liCont As Integer
        Dim lsStoredId As String
        lObjItem = New preferences()
        ' The radio choice is saved as flag_csi_format, 0 for opt1995 and 1 for opt2004, which
        ' fp_SetOption reads back.
        If opt1995.Checked = True Then
            lObjItem.flag_csi_format = 0
        Else
            lObjItem.flag_csi_format = 1
        End If
        lsStoredId = "SELECT pref_id FROM preferences WHERE ol_client_id = '" & Session("gs_ol_client") & "';"
        lsStoredId = gf_ExecuteQueryScalar(lsStoredId, CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        ' Each client has at most one preferences row looked up here: it is inserted with a new
        ' GUID when missing and updated by its pref_id otherwise.
        If lsStoredId = "" Then
            lObjItem.ol_client_id = Session("gs_ol_client")
            lObjItem.pref_id = System.Guid.NewGuid() 'Se genera el valor Nuevo de Guid para el pref_id
            lObjItem.Insert_preferences() 'Se ejecute el query que ingreso información nueva a tabla
        Else
            lObjItem.Update_preferences(System.Guid.Parse(lsStoredId)) ' Actualiza record
        End If
        ' One object is reused for every changed row; only description and code are set before
        ' each update by the row's GUID.
        lObjLists = New value_lists_values

        For liCont = 0 To gridSubmittals.Items.Count - 1
            If CType(gridSubmittals.Items(liCont).FindControl("hdnRowChanged"), System.Web.UI.WebControls.HiddenField).Value & "" = "RowChanged" Then
                ' The flag is cleared so the row is not saved again on a later save from the same
                ' rendered page.
                CType(gridSubmittals.Items(liCont).FindControl("hdnRowChanged"), System.Web.UI.WebControls.HiddenField).Value = ""
                lObjLists.description = (CType(gridSubmittals.Items(liCont).FindControl("txtDescription"), System.Web.UI.WebControls.TextBox)).Text
                lObjLists.code = (CType(gridSubmittals.Items(liCont).FindControl("txtCode"), System.Web.UI.WebControls.TextBox)).Text
                lObjLists.Update_value_lists_values(System.Guid.Parse(gridSubmittals.Items(liCont).Cells(0).Text))
            End If
        Next
        ' Only a user click on lnkSave rebinds and shows the confirmation; calls from
        ' btnAddRecord_Click skip both.
        If pFromCode = False Then
            bindGrid()
            'Mensaje de Actualizacion
            System.Web.UI.ScriptManager.RegisterStartupScript(Me.Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
        End If
    End Sub

End Class
