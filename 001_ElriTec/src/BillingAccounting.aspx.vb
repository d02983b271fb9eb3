' Manages the account codes of the session's client, showing expense codes in an editable grid and
' "other" codes in a grid where only the code is edited, with DDList choosing which grid is
' visible. Both grids load by querying account_code filtered on the session's client id. The
' expense query also carries an in-use marker that decides whether delete is allowed. Client
' script flags each edited row in a hidden field, and lnkSave_Click writes back only the flagged
' rows of the visible grid. Adding a record saves pending edits, inserts a blank expense code,
' rebinds and selects the new row through lsAddedRecord.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports TimeLock
Imports BQTimeLock2013.AOCache

Public Class BillingAccounting
    Inherits System.Web.UI.Page


#Region "Variables"

    ''' <summary>
    ''' Holds the new record's account_code_id from btnAddRecord_Click while fp_fillExpenseGrid
    ''' rebinds. gridExpense_ItemDataBound replaces it with the matching row's ItemIndex as text. It
    ''' is not kept in view state, so it lasts only for the current request.
    ''' </summary>
    Dim lsAddedRecord As String

#End Region



#Region "Page Events"

    ''' <summary>
    ''' A session whose stored ID differs from the current SessionID is treated as expired. A
    ''' timeout message is written and Response.End stops the request, so none of the later steps
    ''' run.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Moved SESSION("ID") check first
        If Session("ID") <> Session.SessionID Then MaintainScrollPositionOnPostBack = False : mdlGlobalProcs.gp_DisplaySessionTimeOutMessage() : Response.Write(mdlGlobalDeclarations.gs_SessionExpireMessageRoot) : Response.End()

        ' Register hidden field that holds the TimeLock technology information dtring
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", mdlGlobalDeclarations.gs_ProductMode)

        ' Grids are bound only on the first load, so a postback does not rebind and replace the
        ' items whose posted text and row flags lnkSave_Click reads.
        If Not IsPostBack Then
            ' Set the decimal separator ( based on the culture of th eserver)
            hdnDecimalSeparator.Value = AOCulture.gf_getDecimalSeparator()
            ' The other grid starts hidden to match DDList index 0. lnkSave_Click uses
            ' gridExpense.Visible to decide which grid to save.
            gridOther.Visible = False
            fp_fillExpenseGrid()
            fp_fillOtherGrid()

            ' Try to Add the DateFormat and CurrencySymbol information to the page.
            AOCulture.gf_AddDateFormatAndCurrencyInfo(Me)

        End If

        ' Add page view information for reporting purposes.
        If Not IsPostBack Then
            ' Records one page view per visit; postbacks are not counted.
            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Billing:BillingAccounting", "")
        End If

    End Sub

    Private Sub BillingAccounting_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender


    End Sub

#End Region

#Region "Grid Events"

    ''' <summary>
    ''' Wires the code box of each data row to the client flag function, so lnkSave_Click can find
    ''' edited rows by their hdnRowChanged value.
    ''' </summary>
    Private Sub gridOther_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles gridOther.ItemDataBound

        If e.Item.ItemType = ListItemType.Item Or _
          e.Item.ItemType = ListItemType.AlternatingItem Or _
          e.Item.ItemType = ListItemType.SelectedItem Then
            ' Add onchange attribute for change detection
            CType(e.Item.FindControl("txtcode"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")
        End If
    End Sub

    Private Sub gridOther_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridOther.SortCommand
        ' Reloads the table, flips the stored direction, then wraps the freshly bound DataTable in
        ' a sorted DataView and rebinds. If the data source is not a DataTable, TryCast gives
        ' Nothing and the grid stays in name order.
        fp_fillOtherGrid()
        'Preserving sort direction
        If ViewState("sSortDir") IsNot Nothing AndAlso ViewState("sSortDir").ToString() = "Asc" Then
            ViewState("sSortDir") = "Desc"
        Else
            ViewState("sSortDir") = "Asc"
        End If
        'adding the dataview and sort expression to sort datagrid and bind
        Dim dt As DataTable = TryCast(gridOther.DataSource, DataTable)
        If dt IsNot Nothing Then
            Dim dv As DataView = New DataView(dt)
            ' For example, a first click on the name column finds no stored direction and sorts by
            ' "name Asc". A second click sorts by "name Desc".
            dv.Sort = e.SortExpression & " " & ViewState("sSortDir").ToString()
            gridOther.DataSource = dv
            gridOther.DataBind()
        End If

    End Sub

#End Region


#Region "Top Combobox"

    ''' <summary>
    ''' Index 0 shows the expense grid with both add buttons. Any other index shows the other grid
    ''' and hides the add buttons, since btnAddRecord_Click only creates records of type expense.
    ''' </summary>
    Private Sub DDList_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles DDList.SelectedIndexChanged

        If DDList.SelectedIndex = 0 Then
            gridOther.Visible = False
            gridExpense.Visible = True
            btnNew.Visible = True
            btnAddRecord.Visible = True
        Else
            gridOther.Visible = True
            gridExpense.Visible = False
            btnNew.Visible = False
            btnAddRecord.Visible = False
        End If

    End Sub

#End Region


#Region "Functions and Subs"


    ''' <summary>
    ''' Loads the client's expense codes sorted by name. The subquery collects the distinct
    ''' account_code_id values used in time_expense for the same client. The left join leaves IsUsed
    ''' null for codes with no such row, and gridExpense_ItemDataBound reads that to decide if
    ''' delete is allowed.
    ''' </summary>
    Public Sub fp_fillExpenseGrid()

        Dim lsSQL As String

        ' <Security>
        lsSQL = "SELECT account_code_id, name, code, default_amount, default_quantity, mark_up, emp_reimbursable, cost_rate, TE.acid AS IsUsed" & _
                " FROM account_code" & _
                " LEFT JOIN (SELECT DISTINCT account_code_id acid FROM time_expense WHERE ol_client_id = " & CInt(Session("gs_ol_client")) & ") TE" & _
                " ON account_code_id = TE.acid" & _
                " WHERE account_type = 'expense' AND ol_client_id = " & CInt(Session("gs_ol_client")) & " order by name ASC;"
        ' </Security>

        gridExpense.DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection), lsSQL)
        gridExpense.DataBind()

    End Sub

    ''' <summary>
    ''' Uses the same client filter and name order as the expense grid but returns only the id, name
    ''' and code, so these rows carry no in-use marker.
    ''' </summary>
    Public Sub fp_fillOtherGrid()

        Dim lsSQL As String

        ' <Security>
        lsSQL = "SELECT account_code_id, name, code FROM account_code WHERE account_type = 'other' AND ol_client_id = " & CInt(Session("gs_ol_client")) & " order by name ASC;"
        ' </Security>

        gridOther.DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), System.Data.SqlClient.SqlConnection), lsSQL)
        gridOther.DataBind()

    End Sub

    ''' <summary>
    ''' Turns a bound value into a Boolean. DBNull gives False, values that CBool accepts convert
    ''' normally, and a value CBool rejects, such as the text "abc", also gives False instead of
    ''' throwing.
    ''' </summary>
    Public Function ff_IsNull(ByVal objParam As Object) As Boolean

        Try
            If IsDBNull(objParam) Then Return False Else Return CBool(objParam)
        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Sub gridExpense_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles gridExpense.ItemDataBound
        Dim lsTipText As String

        ' In the header pass, each header cell gets a "Sort by" tooltip built from its column's
        ' HeaderText, except column 5, which gets fixed text.
        If e.Item.ItemType = ListItemType.Header Then
            Dim i As Integer = 0
            For i = 0 To gridExpense.Columns().Count - 1
                If i = 5 Then
                    lsTipText = "Sort by Employee Reimbursable"
                Else
                    lsTipText = "Sort by " & gridExpense.Columns(i).HeaderText
                End If
                With e.Item.Cells(i)
                    .ToolTip = lsTipText
                End With
            Next
        End If

        If e.Item.ItemType = ListItemType.Item Or _
         e.Item.ItemType = ListItemType.AlternatingItem Or _
         e.Item.ItemType = ListItemType.SelectedItem Then
            ' Add onchange attribute for change detection
            CType(e.Item.FindControl("txtname"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")
            CType(e.Item.FindControl("txtcode"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")
            CType(e.Item.FindControl("txtPrice"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")
            CType(e.Item.FindControl("txtCostRate"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")
            CType(e.Item.FindControl("txtQuantity"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")
            CType(e.Item.FindControl("chkEmpReimb"), CheckBox).Attributes.Add("onclick", "fpSetRowChangedState(this)")
            CType(e.Item.FindControl("chkMarkup"), CheckBox).Attributes.Add("onclick", "fpSetRowChangedState(this)")

            ' Concatenating with an empty string turns Nothing into "", so the match is skipped
            ' when no record was just added. When cell 0 equals the new id, the field becomes this
            ' row's index, for example "3", which btnAddRecord_Click then uses as SelectedIndex.
            If String.Concat(lsAddedRecord, "") <> "" AndAlso lsAddedRecord = e.Item.Cells(0).Text Then lsAddedRecord = CStr(e.Item.ItemIndex)


            ' Cell 11 is read as the in-use marker. A DataGrid renders a null bound value as
            ' "&nbsp;", so blank or &nbsp; means no time_expense row refers to this code and the
            ' delete may go ahead.
            If e.Item.Cells(11).Text = "" OrElse e.Item.Cells(11).Text = "&nbsp;" Then
                ' Returning the confirm result lets Cancel stop the postback, so DeleteCommand
                ' fires only when the user clicks OK.
                CType(e.Item.FindControl("lnkDelete"), ImageButton).Attributes.Add("onclick", "return confirm('Are you sure you want to delete this item?');")
            Else
                ' Returning false always cancels the click, so the browser never posts a delete
                ' for a row that is in use.
                CType(e.Item.FindControl("lnkDelete"), ImageButton).Attributes.Add("onclick", "alert('The item is in use and therefore cannot be deleted.'); return false;")
            End If
        End If

    End Sub


    ''' <summary>
    ''' Uses the same sSortDir view-state key as gridOther_SortCommand, so a sort click on either
    ''' grid flips the one stored direction.
    ''' </summary>
    Private Sub gridExpense_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridExpense.SortCommand
        fp_fillExpenseGrid()
        'Preserving sort direction
        If ViewState("sSortDir") IsNot Nothing AndAlso ViewState("sSortDir").ToString() = "Asc" Then
            ViewState("sSortDir") = "Desc"
        Else
            ViewState("sSortDir") = "Asc"
        End If
        'adding the dataview and sort expression to sort datagrid and bind
        Dim dt As DataTable = TryCast(gridExpense.DataSource, DataTable)
        If dt IsNot Nothing Then
            Dim dv As DataView = New DataView(dt)
            dv.Sort = e.SortExpression & " " & ViewState("sSortDir").ToString()
            gridExpense.DataSource = dv
            gridExpense.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Cell 0 holds the row's account_code_id as text, and Guid.Parse throws if it is not a GUID.
    ''' After the delete, the grid is rebound unsorted, in name order.
    ''' </summary>
    Private Sub gridExpense_DeleteCommand(source As Object, e As DataGridCommandEventArgs) Handles gridExpense.DeleteCommand
        Dim lo_code As New account_code()
        Dim userid As Guid = Guid.Parse(e.Item.Cells(0).Text)

        lo_code.Delete(userid)

        fp_fillExpenseGrid()
    End Sub


    ' Button to add a new record
    Private Sub btnAddRecord_Click(sender As Object, e As ImageClickEventArgs) Handles btnAddRecord.Click

        ' Save any changes
        lnkSave_Click(lnkSave, New System.EventArgs, True)

        ' lnkSave_Click has already run with pFromCode True, so unsaved edits are written before
        ' the rebind below replaces the grid items. That call skips its own rebind and success
        ' message.
        Dim vrecord As New account_code()

        ' Save new item with default values
        vrecord.account_code_id = Guid.NewGuid()
        ' The new record starts with a blank name and code, zero amounts and both flags off, as an
        ' expense code for the session's client.
        vrecord.name = ""
        vrecord.code = ""
        vrecord.default_amount = 0
        vrecord.cost_rate = 0
        vrecord.default_quantity = 0
        vrecord.emp_reimbursable = 0
        vrecord.mark_up = 0
        vrecord.account_type = "expense"
        vrecord.ol_client_id = CInt(Session("gs_ol_client"))


        vrecord.Insert()

        ' This id text is what gridExpense_ItemDataBound compares with cell 0 while
        ' fp_fillExpenseGrid rebinds.
        lsAddedRecord = vrecord.account_code_id.ToString()

        fp_fillExpenseGrid()

        ' Try to highlight the added row
        If gridExpense.Items.Count > 0 Then
            ' If the bound handler found the row, the field now holds its index. Otherwise it
            ' still holds the GUID text, IsNumeric fails, and the first row is selected.
            gridExpense.SelectedIndex = If(IsNumeric(lsAddedRecord), CInt(lsAddedRecord), 0)
            gridExpense.SelectedItem.FindControl("txtname").Focus()
        End If
        ' Cleared so that later bindings in this request don't match or select against a stale id.
        lsAddedRecord = ""

    End Sub

    ' Single save button above the grid
    Private Sub lnkSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs, Optional ByVal pFromCode As Boolean = False) Handles lnkSave.Click
        'Init local variables
        Dim index As Integer
        ' Visibility follows the DDList choice, so only the grid the user sees is saved.
        If gridExpense.Visible = True Then
            ' LOOP TO GET VALUES FROM GRIDEXPENCE
            Dim lo As New account_code()

            ' Only rows whose hidden field the client script set to RowChanged are written.
            ' Appending "" makes a Nothing value compare as empty, and the flag is reset once the
            ' row is read.
            For index = 0 To gridExpense.Items.Count - 1
                ' <changechk>
                If CType(gridExpense.Items(index).FindControl("hdnRowChanged"), HiddenField).Value & "" = "RowChanged" Then
                    ' Reset the changeStateFlag
                    CType(gridExpense.Items(index).FindControl("hdnRowChanged"), HiddenField).Value = ""

                    lo.name = CType(gridExpense.Items(index).FindControl("txtName"), TextBox).Text
                    lo.code = CType(gridExpense.Items(index).FindControl("txtCode"), TextBox).Text
                    If Not String.IsNullOrEmpty(CType(gridExpense.Items(index).FindControl("txtPrice"), TextBox).Text) Then
                        lo.default_amount = Convert.ToDouble(AOCulture.gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(CType(gridExpense.Items(index).FindControl("txtPrice"), TextBox).Text))
                    Else
                        lo.default_amount = 0
                    End If
                    If Not String.IsNullOrEmpty(CType(gridExpense.Items(index).FindControl("txtCostRate"), TextBox).Text) Then
                        lo.cost_rate = Convert.ToDouble(AOCulture.gf_ConvertAOCurrencyFormatedValueToSystemDecimalValue(CType(gridExpense.Items(index).FindControl("txtCostRate"), TextBox).Text))
                    Else
                        lo.cost_rate = 0
                    End If
                    ' A quantity that IsNumeric rejects is saved as 0. Numeric text is assigned
                    ' directly and converted implicitly to the field's type.
                    If IsNumeric(CType(gridExpense.Items(index).FindControl("txtQuantity"), TextBox).Text) Then
                        lo.default_quantity = CType(gridExpense.Items(index).FindControl("txtQuantity"), TextBox).Text
                    Else
                        lo.default_quantity = 0
                    End If
                    ' In Visual Basic, CType(True, Integer) is -1, so Math.Abs stores 1 for
                    ' checked and 0 for unchecked.
                    lo.emp_reimbursable = Math.Abs(CType(CType(gridExpense.Items(index).FindControl("chkEmpReimb"), CheckBox).Checked, Integer))
                    lo.mark_up = Math.Abs(CType(CType(gridExpense.Items(index).FindControl("chkMarkup"), CheckBox).Checked, Integer))


                    ' Update DB
                    lo.Update(Guid.Parse(gridExpense.Items(index).Cells(0).Text))
                End If
                ' </changechk>
            Next
            ' only refresh grid if not from code
            If pFromCode = False Then
                ' Rebinding shows the saved values. When called from btnAddRecord_Click it is
                ' skipped, because that handler rebinds after its insert.
                fp_fillExpenseGrid()
            End If
        Else
            Dim lo2 As New account_code
            ' LOOP GRIDOTHER
            For index = 0 To gridOther.Items.Count - 1
                ' <changechk>
                If CType(gridOther.Items(index).FindControl("hdnRowChanged"), HiddenField).Value & "" = "RowChanged" Then
                    ' Reset the changeStateFlag
                    CType(gridOther.Items(index).FindControl("hdnRowChanged"), HiddenField).Value = ""

                    ' Only the code is read here, matching the one box that
                    ' gridOther_ItemDataBound wires for change detection.
                    lo2.code = CType(gridOther.Items(index).FindControl("txtcode"), TextBox).Text
                    ' Update DB
                    lo2.Update(Guid.Parse(gridOther.Items(index).Cells(0).Text))
                    ' </changechk>
                End If
            Next
        End If

        ' only display information message if not called from code
        If pFromCode = False Then
            ' The success message appears only for a direct click on lnkSave, not when
            ' btnAddRecord_Click saves first.
            ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
        End If

    End Sub

#End Region

End Class
