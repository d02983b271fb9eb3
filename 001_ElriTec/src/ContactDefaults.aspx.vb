Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class ContactDefaults
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Holds the id of a row just inserted by btnAddRecord_Click. While bindGrid runs, each
    ''' ItemDataBound handler compares it with cell 0 of every data row and, on a match, overwrites
    ''' it with that row's item index as a string. The caller then tells success from failure with
    ''' IsNumeric. It is a plain page field, so it starts empty on every request.
    ''' </summary>
    Private lsAddedRecord As String

#Region " Web Form Designer Generated Code "
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Session("ID") must equal the current SessionID, or the page shows the timeout message
        ' and calls Response.End. Response.End stops the rest of the load, so no grid is bound for
        ' an expired session.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        'When the page loads up On PageLoad.
        If Not IsPostBack Then
            ' Sets the starting ORDER BY for the value_lists_values queries that read
            ' ViewState("orderby"). fp_Sort replaces it later, and the value lives in ViewState,
            ' so it survives postbacks and list changes.
            ViewState("orderby") = "description ASC"
            bindGrid()
        End If

        If Not IsPostBack Then
            ' Runs only on the first request, so a page view is recorded once and not on every
            ' postback.
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Defaults:ContactDefaults", "")
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Reads DDList's selected value and chooses one of three grids. It builds that grid's query,
    ''' binds it and makes it the only visible grid. btnUpdate is shown only in the value-20 branch.
    ''' Every handler that changes data calls this method afterwards so the page shows the stored
    ''' state.
    ''' </summary>
    Protected Sub bindGrid()
        Dim sql As String

        If DDList.SelectedItem.Value = 18 Then 'Contact Communication Types
            sql = "Select  pref_communication_types.[communication_type_id],  pref_communication_types.[description],  pref_communication_types.[addflag], "
            sql = sql & " pref_communication_types.[item_image],  pref_communication_types.system_type_id"
            sql = sql & ", communications.[communication_id] AS inUse,  pref_communication_types.sort_order FROM [pref_communication_types]"
            ' The derived table has one row per communication_type_id that appears in
            ' communications, holding the largest communication_id cast to text. After the LEFT
            ' JOIN, inUse is non-null only for types that at least one communication references.
            ' Unreferenced types get NULL.
            sql = sql & " LEFT JOIN (SELECT MAX(CAST([communication_id] AS Varchar(40))) AS [communication_id], communication_type_id FROM communications GROUP BY communication_type_id) communications "
            sql = sql & " ON pref_communication_types.communication_type_id = communications.communication_type_id "
            ' Rows are ordered by sort_order and not by ViewState("orderby"), so the swap in
            ' gridCommunication_ItemCommand shows its effect on the next bind.
            sql = sql & " ORDER BY sort_order;"

            gridCommunication.DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sql)
            gridCommunication.DataBind()
            gridDefault.Visible = False
            gridCommunication.Visible = True
            gridAddress.Visible = False
            btnUpdate.Visible = False
        ElseIf DDList.SelectedItem.Value = 19 Then 'list for Contact Address Types
            sql = "Select [vl_values_id], [description], [addflag] FROM [value_lists_values] WHERE vl_id= " & DDList.SelectedItem.Value & " ORDER BY " & ViewState("orderby") & ";"
            sql = "Select [vl_values_id], [description], [addflag],sort_order FROM [value_lists_values] WHERE vl_id= " & DDList.SelectedItem.Value & " ORDER BY sort_order;"

            ' Like the communication grid, this grid is bound in sort_order order to match the
            ' up/down swap in gridAddress_ItemCommand.
            gridAddress.DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sql)
            gridAddress.DataBind()
            gridDefault.Visible = False
            gridCommunication.Visible = False
            gridAddress.Visible = True
            btnUpdate.Visible = False

        ElseIf DDList.SelectedItem.Value = 20 Then ' For Contact Titles

            'Ordering By the field using the parameter passed
            sql = "Select [vl_values_id], [description] FROM [value_lists_values] WHERE vl_id= " & DDList.SelectedItem.Value & " ORDER BY " & ViewState("orderby") & ";"

            gridDefault.DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sql)
            gridDefault.DataBind()
            gridDefault.Visible = True
            gridCommunication.Visible = False
            gridAddress.Visible = False
            ' This is the only branch that shows btnUpdate. btnUpdate_Click works on vl_id 20
            ' values.
            btnUpdate.Visible = True

        Else

            'Ordering By the field using the parameter passed
            sql = "Select [vl_values_id], [description] FROM [value_lists_values] WHERE vl_id= " & DDList.SelectedItem.Value & " ORDER BY " & ViewState("orderby") & ";"

            gridDefault.DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sql)
            gridDefault.DataBind()
            gridDefault.Visible = True
            gridCommunication.Visible = False
            gridAddress.Visible = False
            btnUpdate.Visible = False

        End If
    End Sub

    ''' <summary>
    ''' Rebinding on a list change keeps the last ViewState("orderby"), so a sort chosen on one list
    ''' carries over to the next.
    ''' </summary>
    Private Sub DDList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDList.SelectedIndexChanged
        bindGrid()
    End Sub

    Private Sub ContactDefaults_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender

    End Sub


    ''' <summary>
    ''' Cell 0 of the row holds the row's id. Guid.Parse throws a FormatException if that text is
    ''' not a GUID, and then the grid is not rebound.
    ''' </summary>
    Private Sub gridDefault_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridDefault.DeleteCommand
        Dim defaults As New value_lists_values
        defaults.Delete_value_lists_values(Guid.Parse(e.Item.Cells(0).Text))
        bindGrid()
    End Sub

    Private Sub gridDefault_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridDefault.ItemDataBound
        ' Header cells get a "Sort by <column header>" tooltip. The loop assumes the header row
        ' has one cell per grid column.
        If e.Item.ItemType = ListItemType.Header Then
            For iLoop As Integer = 0 To gridDefault.Columns.Count - 1
                Dim l_sToolTip As String = "Sort by " & gridDefault.Columns(iLoop).HeaderText
                CType(e.Item.Cells(iLoop), TableCell).ToolTip = l_sToolTip
            Next
        End If
        ' Limits the rest of the handler to data rows: Item, AlternatingItem, SelectedItem and
        ' EditItem.
        If Not (e.Item.ItemType = ListItemType.Footer Or e.Item.ItemType = ListItemType.Pager Or e.Item.ItemType = ListItemType.Header Or e.Item.ItemType = ListItemType.Separator) Then

            If DDList.SelectedIndex <> -1 Then

                ' For list value 6 the description box also gets a keypress handler that calls the
                ' client function NumericOnly. Keys are filtered in the browser only.
                If DDList.SelectedValue = 6 Then 'Gender Titles.
                    CType(e.Item.FindControl("txtDescription"), TextBox).Attributes.Add("OnKeyPress", "javascript:return NumericOnly(event);")

                End If
            End If

            ' The client fpSetRowChangedState call is attached to the description box's onchange.
            ' lnkSave_Click saves only rows whose hdnRowChanged field reads "RowChanged".
            CType(e.Item.FindControl("txtDescription"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")
            ' Concatenating with "" makes Nothing and empty both count as "no pending insert".
            If lsAddedRecord & "" <> "" Then
                If lsAddedRecord = e.Item.Cells(0).Text Then lsAddedRecord = CStr(e.Item.ItemIndex)
            End If
        End If
    End Sub
    Private Sub gridDefault_SortCommand(source As Object, e As DataGridSortCommandEventArgs) Handles gridDefault.SortCommand
        fp_Sort(e)
    End Sub

    Private Sub gridCommunication_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridCommunication.DeleteCommand
        Dim commTypes As New pref_communication_types
        commTypes.Delete_pref_communication_types(Guid.Parse(e.Item.Cells(0).Text))
        bindGrid()
    End Sub


    ''' <summary>
    ''' Swaps the sort_order of two rows. Each hidden field holds "sortorder^id". The row clicked
    ''' here goes into the Second field, with its sort order from cell 11 and its id from cell 0.
    ''' Example: First = "3^A", and the user clicks a row whose cell 11 is "5" and whose id is B.
    ''' Second becomes "5^B". Row A is written with sort_order 5 and row B with 3. Both fields are
    ''' cleared and the grid is rebound.
    ''' </summary>
    Private Sub gridCommunication_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridCommunication.ItemCommand
        If e.CommandName = "Moveupdown" Then
            If hdnCommTypesSortOrderSecond.Value = "" Then
                ' A click on a row whose sort order equals First's cancels the pending move. Both
                ' fields are cleared. Rows are matched by sort order, not id, so two rows that
                ' share a sort_order count as the same row.
                If hdnCommTypesSortOrderFirst.Value.Split("^")(0) <> e.Item.Cells(11).Text Then
                    hdnCommTypesSortOrderSecond.Value = e.Item.Cells(11).Text & "^" & e.Item.Cells(0).Text
                Else
                    hdnCommTypesSortOrderFirst.Value = ""
                    hdnCommTypesSortOrderSecond.Value = ""
                    Exit Sub
                End If
            End If
            If hdnCommTypesSortOrderSecond.Value = "" Then
                Exit Sub
            End If
            ' Identical First and Second values mean nothing to swap, so nothing is written.
            If hdnCommTypesSortOrderFirst.Value = hdnCommTypesSortOrderSecond.Value Then
                Exit Sub
            Else
                Dim strSQL As String
                ' Quotes in the values are doubled so they stay inside the SQL string literals.
                ' The first UPDATE gives the First row the Second row's sort order. The next
                ' statement does the reverse.
                strSQL = "UPDATE pref_communication_types SET sort_order = '" & hdnCommTypesSortOrderSecond.Value.Split("^")(0).Replace("'", "''") & "' WHERE communication_type_id ='" & hdnCommTypesSortOrderFirst.Value.Split("^")(1).Replace("'", "''") & "'"
                gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)

                strSQL = "UPDATE pref_communication_types SET sort_order = '" & hdnCommTypesSortOrderFirst.Value.Split("^")(0).Replace("'", "''") & "' WHERE communication_type_id = '" & hdnCommTypesSortOrderSecond.Value.Split("^")(1).Replace("'", "''") & "'"
                gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)
                ' Both fields are cleared only after both updates, so the next click starts a new
                ' pair.
                hdnCommTypesSortOrderFirst.Value = ""
                hdnCommTypesSortOrderSecond.Value = ""
                bindGrid()

            End If
        End If
    End Sub

    Private Sub gridCommunication_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridCommunication.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Then

            ' Cell 2 holds the numeric image value. An empty cell or "&nbsp;" becomes 0.
            ' Enum.GetName turns the number into a member name of Image_Type_Vale, and "__"
            ' becomes "." to form the file name. Example: the member blank_image__png gives
            ' "../images/blank_image.png".
            CType(e.Item.FindControl("imgcom"), ImageButton).ImageUrl = "../images/" & [Enum].GetName(GetType(pref_communication_types.Image_Type_Vale), CInt(If(e.Item.Cells(2).Text.Replace("&nbsp;", "") & "" = "", CObj(0), e.Item.Cells(2).Text))).Replace("__", ".")

            ' A non-blank cell 9 makes the delete image show an alert and return false, which
            ' cancels the postback. A blank cell asks for confirmation instead.
            If Not (e.Item.Cells(9).Text.Trim = "") And Not (e.Item.Cells(9).Text.Trim = "&nbsp;") Then
                CType(e.Item.FindControl("lnkDelete"), Image).Attributes.Add("onclick", "javascript: alert('Cannot delete this communication type because it is in use.'); return false;")
            Else
                CType(e.Item.FindControl("lnkDelete"), Image).Attributes.Add("onclick", "javascript: return confirm('Are you sure you want to delete this item?');")
            End If
            ' A click on cell 5 or a change to the description marks the row for saving by
            ' lnkSave_Click.
            e.Item.Cells(5).Attributes.Add("onclick", "fpSetRowChangedState(this)")
            CType(e.Item.FindControl("txtDescription"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")
            ' Same id-to-index step as in gridDefault_ItemDataBound, so btnAddRecord_Click can
            ' select the new row.
            If lsAddedRecord & "" <> "" Then
                If lsAddedRecord = e.Item.Cells(0).Text Then lsAddedRecord = CStr(e.Item.ItemIndex)
            End If
        End If
    End Sub
    Private Sub gridCommunication_SortCommand(source As Object, e As DataGridSortCommandEventArgs) Handles gridCommunication.SortCommand
        fp_Sort(e)
    End Sub

    Private Sub gridAddress_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridAddress.DeleteCommand
        Dim addresses As New value_lists_values
        addresses.Delete_value_lists_values(Guid.Parse(e.Item.Cells(0).Text))
        bindGrid()
    End Sub
    ''' <summary>
    ''' Works like gridCommunication_ItemCommand but takes the sort order from cell 2. The UPDATE
    ''' statements are also limited to the selected vl_id.
    ''' </summary>
    Private Sub gridAddress_ItemCommand(source As Object, e As DataGridCommandEventArgs) Handles gridAddress.ItemCommand
        If e.CommandName = "Moveupdown" Then
            If hdnAddressTypesSortOrderSecond.Value = "" Then
                If hdnAddressTypesSortOrderFirst.Value.Split("^")(0) <> e.Item.Cells(2).Text Then
                    hdnAddressTypesSortOrderSecond.Value = e.Item.Cells(2).Text & "^" & e.Item.Cells(0).Text
                Else
                    hdnAddressTypesSortOrderFirst.Value = ""
                    hdnAddressTypesSortOrderSecond.Value = ""
                    Exit Sub
                End If
            End If
            If hdnAddressTypesSortOrderSecond.Value = "" Then
                Exit Sub
            End If
            ' Equal hidden values mean the same row was recorded twice, so no update runs.
            If hdnAddressTypesSortOrderFirst.Value = hdnAddressTypesSortOrderSecond.Value Then
                Exit Sub
            Else
                Dim strSQL As String
                ' The two UPDATEs exchange the sort orders of the two recorded rows within the
                ' current list.
                strSQL = "UPDATE value_lists_values SET sort_order='" & hdnAddressTypesSortOrderSecond.Value.Split("^")(0).Replace("'", "''") & "' WHERE vl_id= '" & DDList.SelectedItem.Value & "' AND vl_values_id='" & hdnAddressTypesSortOrderFirst.Value.Split("^")(1).Replace("'", "''") & "'"
                gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)

                strSQL = "UPDATE value_lists_values SET sort_order='" & hdnAddressTypesSortOrderFirst.Value.Split("^")(0).Replace("'", "''") & "' WHERE vl_id= '" & DDList.SelectedItem.Value & "' AND vl_values_id='" & hdnAddressTypesSortOrderSecond.Value.Split("^")(1).Replace("'", "''") & "'"
                gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), strSQL)
                hdnAddressTypesSortOrderFirst.Value = ""
                hdnAddressTypesSortOrderSecond.Value = ""
                bindGrid()

            End If
        End If
    End Sub
    Private Sub gridAddress_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridAddress.ItemDataBound
        ' For list value 19, both the row description boxes and the footer box take at most 10
        ' characters.
        If (e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem) AndAlso DDList.SelectedItem.Value = 19 Then
            CType(e.Item.FindControl("txtDescription"), TextBox).MaxLength = 10
        End If

        If e.Item.ItemType = ListItemType.Footer Then
            ' Stores the client id of the footer description box in ViewState("SetFocus"). This
            ' happens each time the footer is bound.
            ViewState("SetFocus") = CType(e.Item.FindControl("txtFooterDescription"), TextBox).ClientID
            If (DDList.SelectedItem.Value = 19) Then
                CType(e.Item.FindControl("txtFooterDescription"), TextBox).MaxLength = 10
            End If
        End If

        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.SelectedItem Then
            ' A click on cell 2, a description change or an add-flag click marks the row as
            ' changed for lnkSave_Click.
            e.Item.Cells(2).Attributes.Add("onclick", "fpSetRowChangedState(this)")
            CType(e.Item.FindControl("txtDescription"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")
            CType(e.Item.FindControl("chkAddFlag"), CheckBox).Attributes.Add("onclick", "fpSetRowChangedState(this)")
            If lsAddedRecord & "" <> "" Then
                If lsAddedRecord = e.Item.Cells(0).Text Then lsAddedRecord = CStr(e.Item.ItemIndex)
            End If
        End If
    End Sub
    Private Sub gridAddress_SortCommand(source As Object, e As DataGridSortCommandEventArgs) Handles gridAddress.SortCommand
        fp_Sort(e)
    End Sub


    ''' <summary>
    ''' Returns the value converted with CBool. DBNull gives False, and any value CBool cannot
    ''' convert also gives False because the exception is caught. Example: True gives True, and
    ''' "abc" gives False.
    ''' </summary>
    Public Function ff_IsNull(objParam As Object) As Boolean
        Try
            If IsDBNull(objParam) Then
                ff_IsNull = False
            Else
                ff_IsNull = CBool(objParam)
            End If
        Catch ex As Exception
            ff_IsNull = False
        End Try
    End Function

    ''' <summary>
    ''' Clicking the same column again flips between ASC and DESC. A new column always starts ASC.
    ''' Example: on first load fs_LastSortField is empty, so a click on "description" gives
    ''' "description ASC", the same as the start value. A second click gives "description DESC".
    ''' bindGrid then uses the new ORDER BY.
    ''' </summary>
    Private Sub fp_Sort(e As DataGridSortCommandEventArgs)

        If ViewState("fs_LastSortField") = e.SortExpression.ToString Then

            If ViewState("fs_LastSortOrder") = "ASC" Then
                ViewState("orderby") = e.SortExpression.ToString() & " DESC"
                ViewState("fs_LastSortOrder") = "DESC"
            Else
                ViewState("orderby") = e.SortExpression.ToString() & " ASC"
                ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            ViewState("orderby") = e.SortExpression.ToString() & " ASC"
            ViewState("fs_LastSortField") = e.SortExpression.ToString()

            ViewState("fs_LastSortOrder") = "ASC"
        End If
        ' Bind the data to the Grid
        bindGrid()

    End Sub


    ''' <summary>
    ''' For every contact, finds the list-20 values that have no contact_checkbox row for that
    ''' contact and inserts them. The value-20 branch adds every missing value; the other branch
    ''' adds only those with addflag = 1. It then deletes contact_checkbox rows whose value no
    ''' longer exists in list 20. The contact id is concatenated into each query.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnUpdate.Click
        Try
            Dim contact As New Contact
            Dim sql As String = "SELECT contact_id FROM contact ORDER BY contact_id ASC"
            Dim dtContacts As DataTable
            Dim dtCheckbox As DataTable
            Dim idx As Integer
            Dim idx2 As Integer
            dtContacts = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sql)
            If dtContacts.Rows.Count > 0 Then
                For idx = 0 To dtContacts.Rows.Count - 1
                    If DDList.SelectedItem.Value = 20 Then
                        sql = "SELECT * FROM value_lists_values VLV WHERE  VLV.vl_id = 20 and vl_values_id not in(SELECT vl_values_id FROM contact_checkbox where contact_id='" & dtContacts.Rows(idx)("contact_id").ToString() & "' );"
                    Else
                        sql = "SELECT * FROM value_lists_values VLV WHERE  VLV.vl_id = 20 AND VLV.addflag = 1 and vl_values_id not in(SELECT vl_values_id FROM contact_checkbox where contact_id='" & dtContacts.Rows(idx)("contact_id").ToString() & "' );"
                    End If

                    dtCheckbox = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sql)
                    If dtCheckbox.Rows.Count > 0 Then
                        For idx2 = 0 To dtCheckbox.Rows.Count - 1
                            ' One Contact object is reused. All fields are set before each
                            ' InsertCheckBoxDtails call, so no value leaks from the previous row.
                            With contact
                                .contact_check_box_id = Guid.NewGuid()
                                .contact_id = dtContacts.Rows(idx)("contact_id")
                                .is_visible = 1
                                .ol_client_id = Session("gs_ol_client")
                                ' CInt throws if sort_order is DBNull. The exception reaches the
                                ' Catch and is rethrown.
                                .sort_order = CInt(dtCheckbox.Rows(idx2)("sort_order"))
                                .vl_values_id = dtCheckbox.Rows(idx2)("vl_values_id")
                                .InsertCheckBoxDtails()
                            End With
                        Next
                    End If
                Next
            End If


            ' The cleanup runs after all inserts, and on every click, even when no contacts exist.
            sql = "Delete from contact_checkbox where vl_values_id not in(SELECT vl_values_id FROM value_lists_values VLV WHERE  VLV.vl_id = 20 );"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), sql)

        Catch ex As Exception
            ' Throw with no argument rethrows the original exception and keeps its stack trace.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Saves only rows whose hdnRowChanged reads "RowChanged", clearing the flag first. The
    ''' value-19 and value-18 grids save the description and add flag. The default grid saves only
    ''' the description. pFromCode is True when btnAddRecord_Click calls this method, and then the
    ''' rebind is skipped.
    ''' </summary>
    Private Sub lnkSave_Click(sender As Object, e As EventArgs, Optional pFromCode As Boolean = False) Handles lnkSave.Click
        If (DDList.SelectedItem.Value = 19) Then
            Dim addressTypes As New value_lists_values
            For iloop = 0 To gridAddress.Items.Count - 1
                If CType(gridAddress.Items(iloop).FindControl("hdnRowChanged"), HiddenField).Value & "" = "RowChanged" Then
                    CType(gridAddress.Items(iloop).FindControl("hdnRowChanged"), HiddenField).Value = ""
                    addressTypes.description = CType(gridAddress.Items(iloop).FindControl("txtDescription"), TextBox).Text
                    ' CInt(True) is -1 in VB, so the product is 1 for a checked box and 0 for an
                    ' unchecked one.
                    addressTypes.addflag = -1 * CInt(CType(gridAddress.Items(iloop).FindControl("chkAddFlag"), CheckBox).Checked)
                    addressTypes.Update_value_lists_values(Guid.Parse(gridAddress.Items(iloop).Cells(0).Text))
                End If

            Next
        ElseIf DDList.SelectedItem.Value = 18 Then ' Contact Communication Types
            Dim commTypes As New pref_communication_types
            Try
                Dim sImageName As String
                For iloop = 0 To gridCommunication.Items.Count - 1
                    If CType(gridCommunication.Items(iloop).FindControl("hdnRowChanged"), HiddenField).Value & "" = "RowChanged" Then
                        CType(gridCommunication.Items(iloop).FindControl("hdnRowChanged"), HiddenField).Value = ""
                        sImageName = CType(gridCommunication.Items(iloop).FindControl("hndImageType"), HiddenField).Value
                        ' Keeps the text after the last "/". Example: "../images/blank_image.png"
                        ' becomes "blank_image.png". If there is no "/", LastIndexOf returns -1
                        ' and the whole string is kept. Dots then become "__" to match the enum
                        ' member names. Enum.Parse throws for a name that is not a member, and the
                        ' exception is rethrown.
                        sImageName = sImageName.Substring(sImageName.LastIndexOf("/") + 1, sImageName.Length - sImageName.LastIndexOf("/") - 1)
                        sImageName = sImageName.Replace(".", "__")
                        If sImageName <> "" Then
                            commTypes.item_image = CType([Enum].Parse(GetType(pref_communication_types.Image_Type_Vale), sImageName), Integer)
                        End If
                        commTypes.description = CType(gridCommunication.Items(iloop).FindControl("txtDescription"), TextBox).Text
                        commTypes.addflag = -1 * CInt(CType(gridCommunication.Items(iloop).FindControl("chkAddFlag"), CheckBox).Checked)
                        commTypes.Update_pref_communication_types(Guid.Parse(gridCommunication.Items(iloop).Cells(0).Text))
                    End If
                Next
            Catch ex As Exception
                Throw
            End Try
        Else
            Dim addressTypes As New value_lists_values
            For iloop = 0 To gridDefault.Items.Count - 1
                If CType(gridDefault.Items(iloop).FindControl("hdnRowChanged"), HiddenField).Value & "" = "RowChanged" Then
                    CType(gridDefault.Items(iloop).FindControl("hdnRowChanged"), HiddenField).Value = ""
                    addressTypes.description = CType(gridDefault.Items(iloop).FindControl("txtDescription"), TextBox).Text
                    addressTypes.Update_value_lists_values(Guid.Parse(gridDefault.Items(iloop).Cells(0).Text))
                End If

            Next
        End If
        ' When called from btnAddRecord_Click, the rebind is skipped here because that handler
        ' rebinds after its insert.
        If Not pFromCode Then
            bindGrid()
        End If
    End Sub


    Private Sub btnAddRecord_Click(sender As Object, e As ImageClickEventArgs) Handles btnAddRecord.Click
        ' Pending edits are saved first. Otherwise the rebind after the insert would replace the
        ' grid rows and drop unsaved changes.
        lnkSave_Click(lnkSave, New System.EventArgs, True)

        If DDList.SelectedItem.Value = 19 Then
            Dim addressType As New value_lists_values
            addressType.vl_values_id = Guid.NewGuid
            ' The largest sort_order is read for this vl_id where ol_client_id = 1. An empty
            ' result gives 1. Example: "4" gives 5.
            Dim sMaxSortOrder As String = "SELECT max(sort_order) FROM value_lists_values WHERE ol_client_id = 1 AND vl_id='" & DDList.SelectedItem.Value & "';"
            Dim strMaxSortOrder As String = gf_ExecuteQueryScalar(sMaxSortOrder, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
            If strMaxSortOrder = "" Then
                addressType.sort_order = 1
            Else
                addressType.sort_order = CInt(strMaxSortOrder) + 1
            End If
            addressType.description = ""
            addressType.addflag = 0
            addressType.ol_client_id = Session("gs_ol_client")
            addressType.vl_id = CInt(DDList.SelectedItem.Value)
            addressType.Insert_value_lists_values()
            ' After bindGrid, the ItemDataBound handler has replaced the new id with its row index
            ' if the row was bound. Example: the new row bound third gives "2", so row 2 is
            ' selected and its description box is focused. If no row matched, the GUID text is not
            ' numeric and row 0 is used.
            lsAddedRecord = addressType.vl_values_id.ToString
            bindGrid()
            If gridAddress.Items.Count > 0 Then
                gridAddress.SelectedIndex = If(IsNumeric(lsAddedRecord), lsAddedRecord, CObj(0))
                gridAddress.SelectedItem.FindControl("txtDescription").Focus()
            End If
            ' Cleared so a later bind on this request does not match the id again.
            lsAddedRecord = ""
        ElseIf DDList.SelectedItem.Value = 18 Then ' Contact Communication Types
            Dim communications As New pref_communication_types

            Dim imageName As String = "blank_image__png"
            communications.item_image = CType([Enum].Parse(GetType(pref_communication_types.Image_Type_Vale), imageName), Integer)
            communications.communication_type_id = Guid.NewGuid
            ' A sort_order of 0 puts the new type ahead of any type with a positive sort_order in
            ' bindGrid's ORDER BY.
            communications.sort_order = 0
            communications.description = ""
            communications.ol_client_id = Session("gs_ol_client")
            communications.addflag = 0
            communications.Insert_pref_communication_types()
            lsAddedRecord = communications.communication_type_id.ToString
            bindGrid()
            If gridCommunication.Items.Count > 0 Then
                gridCommunication.SelectedIndex = If(IsNumeric(lsAddedRecord), lsAddedRecord, CObj(0))
                gridCommunication.SelectedItem.FindControl("txtDescription").Focus()
            End If
            lsAddedRecord = ""
        Else
            Dim defaults As New value_lists_values
            defaults.vl_values_id = Guid.NewGuid
            Dim sMaxSortOrder As String
            sMaxSortOrder = "select max(isnull(sort_order,0)) from value_lists_values where vl_id=" & DDList.SelectedItem.Value
            ' Val turns an empty or NULL result into 0, so an empty list gives sort_order 1.
            ' Example: a result of "7" gives 8.
            sMaxSortOrder = Val(gf_ExecuteQueryScalar(sMaxSortOrder, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection)) & "")
            defaults.sort_order = CInt(sMaxSortOrder) + 1
            defaults.description = ""
            defaults.ol_client_id = Session("gs_ol_client")
            defaults.vl_id = CInt(DDList.SelectedItem.Value)
            defaults.Insert_value_lists_values()
            lsAddedRecord = defaults.vl_values_id.ToString
            bindGrid()
            ' The row is selected only when the grid has rows, since SelectedItem is Nothing for
            ' an empty grid.
            If gridDefault.Items.Count > 0 Then
                gridDefault.SelectedIndex = If(IsNumeric(lsAddedRecord), lsAddedRecord, CObj(0))
                gridDefault.SelectedItem.FindControl("txtDescription").Focus()
            End If
            lsAddedRecord = ""


        End If
    End Sub


End Class
