' Lets a user edit the entries of one value list, chosen in ddList, as rows of the gridRoles
' DataGrid: add, rename, delete, sort and page. Each change is written to the value_lists_values
' table and is followed by bindGrid, which reloads the chosen list's rows in the order kept in
' ViewState("orderby"). lnkSave_Click saves the rows edited in the browser in one pass. It touches
' only rows whose hdnRowChanged field reads RowChanged, and it refuses a description the list
' already holds. Adding a row first saves pending edits, then inserts a blank row and selects it
' through lsAddedRecord, which ItemDataBound turns from the new id into the row's index.
Option Explicit On
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.Security
Imports Microsoft.VisualBasic

Partial Public Class ProjectRoles
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Carries the new row's id from btnAddRecord_Click into the ItemDataBound events that its
    ''' bindGrid raises. ItemDataBound swaps the id for that row's item index, and the field is
    ''' emptied once the add finishes.
    ''' </summary>
    Dim lsAddedRecord As String

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' A session whose stored ID differs from the current session id is treated as expired. The
        ' timeout message is written and Response.End stops the request, so nothing below runs.
        If Session.Item("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' Registered on every request, postbacks included, so each rendered page carries these
        ' hidden fields.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not IsPostBack Then
            ' The default ordering must exist before the first bindGrid, because fp_OrderByClause
            ' builds the ORDER BY from it. Later sorts replace it in ViewState.
            ViewState("orderby") = "description ASC"
            bindGrid()
        End If

        If Not IsPostBack Then
            ' The page view is recorded on the first visit only, not on postbacks.
            gf_SaveUserPageView(Me, Security.SecModules.Preferances, "Roles:ProjectRoles", "")
        End If

    End Sub
    Private Sub ProjectRoles_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
    End Sub
    Private Sub gridRoles_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridRoles.ItemDataBound

        ' Header, footer and pager rows have no txtDescription, so only data rows are handled.
        If e.Item.ItemType = ListItemType.Item Or _
            e.Item.ItemType = ListItemType.AlternatingItem Or _
            e.Item.ItemType = ListItemType.SelectedItem Then

            ' lnkSave_Click saves only rows whose hdnRowChanged reads RowChanged, so each
            ' description box calls the client function fpSetRowChangedState when it changes.
            CType(e.Item.FindControl("txtDescription"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")

            ' When the bound row is the one just added, the id is replaced by its item index. For
            ' example, a new row bound third on the page leaves lsAddedRecord as "2".
            If (lsAddedRecord & "" <> "") AndAlso lsAddedRecord = e.Item.Cells(0).Text Then
                lsAddedRecord = e.Item.ItemIndex
            End If
        End If

    End Sub
    Private Sub btnAddRecord_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnAddRecord.Click
        ' Pending edits are saved first, with pFromCode True so that no rebind or message happens.
        ' Without this, the bindGrid below would rebuild the rows and drop the typed values.
        lnkSave_Click(lnkSave, New EventArgs, True)
        Dim obj As New value_lists_values
        ' A blank row with a fresh id is inserted into the list chosen in ddList, tagged with the
        ' session's client id.
        obj.vl_values_id = System.Guid.NewGuid()
        obj.sort_order = 0
        obj.description = ""
        obj.ol_client_id = CType(Session.Item("gs_ol_client"), Integer)
        obj.vl_id = CType(ddList.SelectedItem.Value, Integer)
        obj.Insert_value_lists_values()

        lsAddedRecord = obj.vl_values_id.ToString
        bindGrid()

        If gridRoles.Items.Count > 0 Then
            ' If the new row was bound on this page, lsAddedRecord now holds its numeric index. If
            ' not, it still holds the id, IsNumeric fails and the first row is selected.
            gridRoles.SelectedIndex = If(IsNumeric(lsAddedRecord), lsAddedRecord, 0)

            gridRoles.SelectedItem.FindControl("txtDescription").Focus()

        End If
        ' Cleared so that later binds do not match against a stale id.
        lsAddedRecord = ""
    End Sub
    Private Sub gridRoles_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridRoles.DeleteCommand
        Dim obj As New value_lists_values
        ' Cell 0 holds the row's id, and Guid.Parse throws if that text is not a GUID.
        obj.Delete_value_lists_values(Guid.Parse(e.Item.Cells(0).Text))
        bindGrid()
    End Sub
    Private Sub gridRoles_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridRoles.SortCommand
        fp_Sort(e)
    End Sub
    Private Sub ddList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddList.SelectedIndexChanged
        ' A different list may have fewer pages, so paging restarts at the first page.
        gridRoles.CurrentPageIndex = 0
        bindGrid()
    End Sub

    Protected Sub bindGrid()
        ' The list id is cast to Integer before it is joined into the SQL, so only a number
        ' reaches the query. The ORDER BY text comes from fp_OrderByClause.
        Dim sql As String = "Select [vl_values_id], [description] FROM [value_lists_values] WHERE vl_id= " & _
            CType(ddList.SelectedItem.Value, Integer).ToString & " ORDER BY " & fp_OrderByClause() & ";"
        gridRoles.DataSource = gf_GetDataTable2(CType(HttpContext.Current.Session.Item("cnGlobal"), SqlClient.SqlConnection), sql)
        gridRoles.DataBind()
    End Sub
    ''' <summary>
    ''' Turns the stored ordering into a bracketed column plus ASC or DESC. "description ASC" splits
    ''' at its last space into "description" and "ASC" and gives "[description] ASC"; "[code] desc"
    ''' gives "[code] DESC"; text with no space is taken whole with ASC. Any ] inside the name is
    ''' doubled so the name stays one bracketed identifier.
    ''' </summary>
    Private Function fp_OrderByClause() As String
        Dim lsOrderBy As String = (CStr(ViewState("orderby")) & "").Trim
        Dim lsField As String = lsOrderBy
        Dim lsDirection As String = "ASC"
        Dim liSpace As Integer = lsOrderBy.LastIndexOf(" "c)
        If liSpace > 0 Then
            lsField = lsOrderBy.Substring(0, liSpace).Trim
            If lsOrderBy.Substring(liSpace + 1).Trim.ToUpperInvariant = "DESC" Then lsDirection = "DESC"
        End If
        If lsField.StartsWith("[") AndAlso lsField.EndsWith("]") AndAlso lsField.Length >= 2 Then
            lsField = lsField.Substring(1, lsField.Length - 2)
        End If
        Return "[" & lsField.Replace("]", "]]") & "] " & lsDirection
    End Function
    Private Sub fp_Sort(ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs)

        ' Clicking the same column again flips the direction stored in fs_LastSortOrder, while a
        ' different column starts at ASC. Page_Load sets orderby but not fs_LastSortField, so the
        ' first click on description still sorts ascending.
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
    Private Sub gridRoles_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridRoles.PageIndexChanged
        gridRoles.CurrentPageIndex = e.NewPageIndex
        bindGrid()
    End Sub
    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs, Optional ByVal pFromCode As Boolean = False) Handles lnkSave.Click

        'Updates grid information
        'Update record only if user has changed at least one value on specific row
        '####################################################
        '####################################################

        Dim obj As New value_lists_values
        Dim x As Integer
        Dim lsTemp As String
        For x = 0 To gridRoles.Items.Count - 1

            'If grid row value has changed, save it to the database
            If CType(gridRoles.Items(x).FindControl("hdnRowChanged"), HiddenField).Value & "" = "RowChanged" Then
                ' The flag is cleared before the duplicate check, so a row rejected below is no
                ' longer flagged.
                CType(gridRoles.Items(x).FindControl("hdnRowChanged"), HiddenField).Value = ""

                obj.description = CType(gridRoles.Items(x).FindControl("txtDescription"), TextBox).Text.Trim
                ' Counts rows in the chosen list that already carry this trimmed description.
                ' Single quotes are doubled so the text stays inside the SQL literal.
                lsTemp = "SELECT count(description) from value_lists_values WHERE description='" & Replace(obj.description, "'", "''") & "' and vl_id = " & CType(ddList.SelectedItem.Value, Integer)
                lsTemp = gf_ExecuteQueryScalar(lsTemp, clsEvents.Connection)

                ' An empty scalar result is read as zero before CInt.
                If lsTemp = "" Then lsTemp = "0"
                ' On a duplicate, the user is alerted, the box is emptied and the sub returns.
                ' Rows after this one are not saved, and no success message is shown.
                If CInt(lsTemp) > 0 Then
                    ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "alert('Project role already exists!');", True)
                    CType(gridRoles.Items(x).FindControl("txtDescription"), TextBox).Text = ""
                    Exit Sub
                End If

                obj.Update_value_lists_values(Guid.Parse(gridRoles.Items(x).Cells(0).Text))

            End If
        Next

        ' When btnAddRecord_Click calls this with pFromCode True, that caller does its own rebind.
        If Not (pFromCode) Then
            bindGrid()
            ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
        End If

    End Sub

End Class
