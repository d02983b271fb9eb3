' Lets a user edit the entries of the value list chosen in ddList, each with a code and a
' description, as rows of the gridSF330 DataGrid. Adding, deleting, sorting, paging and changing
' the list each end in bindGrid. bindGrid counts the list's rows for VirtualItemCount and reloads
' them in the order kept in ViewState("orderby"). lnkSave_Click writes back only rows whose
' hdnRowChanged field reads RowChanged. Adding a row first saves pending edits, inserts a blank
' row and selects it through lsAddedRecord, which ItemDataBound turns from the new id into that
' row's index.
Option Explicit On
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.Security
Imports Microsoft.VisualBasic


Partial Public Class ProjectSF330
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the new row's id during btnAddRecord_Click's rebind, until ItemDataBound replaces it
    ''' with the row's index. It is emptied when the add ends.
    ''' </summary>
    Dim lsAddedRecord As String

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' When the stored ID does not match the current session id, the timeout message is written
        ' and Response.End ends the request before any binding.
        If Session.Item("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not IsPostBack Then
            ' fp_OrderByClause reads this ordering, so it has to be stored before the first
            ' bindGrid.
            ViewState("orderby") = "description ASC"

            bindGrid()
        End If
    End Sub
    Private Sub ProjectRoles_PreRender(sender As Object, e As System.EventArgs) Handles Me.PreRender
    End Sub
    Private Sub gridSF330_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridSF330.ItemDataBound

        If e.Item.ItemType = ListItemType.Item Or _
            e.Item.ItemType = ListItemType.AlternatingItem Or _
            e.Item.ItemType = ListItemType.SelectedItem Then

            ' Both editable boxes flag the row on change, because lnkSave_Click only writes rows
            ' whose hdnRowChanged reads RowChanged.
            CType(e.Item.FindControl("txtDescription"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")
            CType(e.Item.FindControl("txtCode"), TextBox).Attributes.Add("onchange", "fpSetRowChangedState(this)")

            ' When the row just added is bound, its index replaces the id. For example, the fifth
            ' row on the page sets lsAddedRecord to "4".
            If (lsAddedRecord & "" <> "") AndAlso lsAddedRecord = e.Item.Cells(0).Text Then
                lsAddedRecord = e.Item.ItemIndex
            End If
        End If

    End Sub
    Private Sub btnAddRecord_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnAddRecord.Click
        ' Edits typed so far are saved without a rebind or message (pFromCode True), since the
        ' bindGrid below rebuilds every row.
        lnkSave_Click(lnkSave, New EventArgs, True)
        Dim obj As New value_lists_values
        obj.vl_values_id = System.Guid.NewGuid()
        obj.sort_order = 0
        obj.description = ""
        obj.code = ""
        obj.ol_client_id = CType(Session.Item("gs_ol_client"), Integer)
        obj.vl_id = CType(ddList.SelectedItem.Value, Integer)
        obj.Insert_value_lists_values()
        lsAddedRecord = obj.vl_values_id.ToString
        bindGrid()
        If gridSF330.Items.Count > 0 Then
            ' A numeric lsAddedRecord is the new row's index on this page. An id left unmatched is
            ' not numeric, so the first row is selected instead.
            gridSF330.SelectedIndex = If(IsNumeric(lsAddedRecord), lsAddedRecord, 0)
            gridSF330.SelectedItem.FindControl("txtDescription").Focus()

        End If

        ' Reset so that later binds do not compare rows against this id.
        lsAddedRecord = ""
    End Sub
    Private Sub gridSF330_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridSF330.DeleteCommand
        Dim obj As New value_lists_values
        ' The row's id is read from cell 0, and Guid.Parse throws on text that is not a GUID.
        obj.Delete_value_lists_values(Guid.Parse(e.Item.Cells(0).Text))
        bindGrid()
    End Sub
    Private Sub gridSF330_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles gridSF330.SortCommand
        fp_Sort(e)
    End Sub
    Private Sub gridSF330_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridSF330.PageIndexChanged
        gridSF330.CurrentPageIndex = e.NewPageIndex
        bindGrid()

    End Sub
    Private Sub ddList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddList.SelectedIndexChanged
        ' Paging restarts at page one, because the newly chosen list may not reach the current
        ' page.
        gridSF330.CurrentPageIndex = 0
        bindGrid()
    End Sub

    Protected Sub bindGrid()
        Dim strSql As String = ""

        ' Casting the list id to Integer means only a number is joined into the SQL. The ordering
        ' comes from fp_OrderByClause.
        strSql = "Select [vl_values_id], code, [description] FROM [value_lists_values] WHERE vl_id= " & CType(ddList.SelectedItem.Value, Integer).ToString & _
            " ORDER BY " & fp_OrderByClause() & ";"

        Dim strTotalCount As String = ""
        strTotalCount = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM [value_lists_values] WHERE vl_id= " & CType(ddList.SelectedItem.Value, Integer).ToString & ";", CType(HttpContext.Current.Session.Item("cnGlobal"), SqlClient.SqlConnection)) & ""

        ' An empty or "0" count sets VirtualItemCount to 0, and a count of "37" sets it to 37.
        ' DataGrid uses this value for paging only when custom paging is on.
        If strTotalCount <> "" And strTotalCount <> "0" Then
            gridSF330.VirtualItemCount = CType(strTotalCount, Integer)
        Else
            gridSF330.VirtualItemCount = 0
        End If

        ' The current page index is handed to gf_GetDataTable along with the query.
        gridSF330.DataSource = gf_GetDataTable(CType(HttpContext.Current.Session.Item("cnGlobal"), SqlClient.SqlConnection), strSql, gridSF330.CurrentPageIndex, 10000, 10000, False)
        gridSF330.DataBind()

    End Sub
    ''' <summary>
    ''' Builds "[column] ASC" or "[column] DESC" from the stored ordering, split at its last space.
    ''' "code desc" gives "[code] DESC", and a value with no space keeps ASC. Outer brackets are
    ''' stripped and any inner ] is doubled, so the result is a single bracketed name.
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

        ' A repeat click on the stored field toggles ASC and DESC, and a new field starts at ASC
        ' and becomes the stored field.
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
    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs, Optional ByVal pFromCode As Boolean = False) Handles lnkSave.Click

        'Updates grid information
        'Update record only if user has changed at least one value on specific row
        '####################################################
        '####################################################

        Dim obj As New value_lists_values
        Dim x As Integer
        For x = 0 To gridSF330.Items.Count - 1

            'If grid row value has changed, save it to the database
            If CType(gridSF330.Items(x).FindControl("hdnRowChanged"), HiddenField).Value & "" = "RowChanged" Then
                ' The flag is cleared as the row is taken, so a later save skips it unless it
                ' changes again.
                CType(gridSF330.Items(x).FindControl("hdnRowChanged"), HiddenField).Value = ""

                ' Description and code are saved exactly as typed, with no trimming and no
                ' duplicate check.
                obj.description = CType(gridSF330.Items(x).FindControl("txtDescription"), TextBox).Text
                obj.code = CType(gridSF330.Items(x).FindControl("txtCode"), TextBox).Text

                ' One obj serves every changed row, with both fields reset on each pass before the
                ' update keyed by cell 0's id.
                obj.Update_value_lists_values(Guid.Parse(gridSF330.Items(x).Cells(0).Text))

            End If
        Next
        ' When called from btnAddRecord_Click, the rebind and message are skipped, because that
        ' caller rebinds after inserting.
        If Not (pFromCode) Then
            bindGrid()
            ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
        End If


    End Sub

End Class
