Public Class UsersDashBoardsDefault
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not IsPostBack Then
            Dim lUserID As Guid
            If Guid.TryParse(Request.QueryString("UserID"), lUserID) Then
                ViewState("user_id") = lUserID.ToString
            Else
                ViewState("user_id") = Nothing
            End If
            Dim user_name As String = "SELECT clc_user_name FROM user_table WHERE user_id ='" & fp_GuidText(ViewState("user_id")) & "';"
            user_name = gf_ExecuteQueryScalar(user_name, Session("cnGlobal"))

            lblUserName.Text = user_name
            fp_fillDefaultDropDownNExistingGrid()
            fp_Refresh()
        End If

    End Sub
    Private Shared Function fp_GuidText(pValue As Object) As String
        Dim lGuid As Guid
        If pValue IsNot Nothing AndAlso Guid.TryParse(pValue.ToString, lGuid) Then
            Return lGuid.ToString
        End If
        Return ""
    End Function
    Private Sub fp_Refresh()
        If gridExisting.Items.Count > 0 Then
            gridExisting.SelectedIndex = 0 '   Exist Dashboards grid
            fp_fillLayOutUsedDD(gridExisting.SelectedItem.Cells(4).Text)
            gridExisting_SelectedIndexChanged(Nothing, Nothing)
            ddLayoutUsed_SelectedIndexChanged(Nothing, Nothing, False)
        Else
            txtName.Text = ""
            txtDesc.Text = ""
            gridElements.DataSource = Nothing
            gridElements.DataBind()
        End If
    End Sub
    Protected Sub fp_fillDefaultDropDownNExistingGrid(Optional pGridOnly As Boolean = False)

        Dim lSQLStr_Home As String = "Select [home_id],[home_name],[home_desc],[home_master_id] FROM [home] WHERE user_id='" & fp_GuidText(ViewState("user_id")) & "';"
        ddHomeDefault.DataTextField = "home_name"
        ddHomeDefault.DataValueField = "home_id"

        Dim lDt As DataTable
        lDt = gf_GetDataTable2(Session("cnGlobal"), lSQLStr_Home)
        gridExisting.DataSource = lDt
        gridExisting.DataBind()
        If pGridOnly Then
            Return
        End If
        ddHomeDefault.DataSource = lDt
        ddHomeDefault.DataBind()

        Try
            lSQLStr_Home = "SELECT home_screen_id FROM user_table WHERE user_id ='" & fp_GuidText(ViewState("user_id")) & "';"
            lSQLStr_Home = gf_ExecuteQueryScalar(lSQLStr_Home, Session("cnGlobal"))
            If lSQLStr_Home <> "" Then
                ddHomeDefault.SelectedValue = lSQLStr_Home
            End If
        Catch ex As Exception

        End Try
    End Sub
    Protected Sub fp_fillLayOutUsedDD(pID As String)


        ' Table items associated with the presets selected
        Dim lSQLQuery = "Select description, home_master_id " & _
                        " FROM [home_master]" & _
                        " ORDER BY description ASC "

        ddLayoutUsed.DataTextField = "description"
        ddLayoutUsed.DataValueField = "home_master_id"
        ddLayoutUsed.DataSource = gf_GetDataTable2(Session("cnGlobal"), lSQLQuery)
        ddLayoutUsed.DataBind()
        ddLayoutUsed.SelectedValue = pID

        lSQLQuery = " SELECT C.chart_name + ' [' + [chart_type] + ']' AS Chart_Name, C.chart_id AS ID FROM  "
        lSQLQuery &= "chart C INNER JOIN chart_categories cc "
        lSQLQuery &= "ON C.chart_category = cc.name "
        lSQLQuery &= "WHERE 	CC.chart_category_id IN ( "
        lSQLQuery &= "SELECT ucc.chart_category_id FROM "
        lSQLQuery &= "user_chart_categories ucc "
        lSQLQuery += " WHERE ucc.ol_client_id = '" & Session("gs_ol_client") & "' AND ucc.user_id = '" & fp_GuidText(ViewState("user_id")) & "' ) AND C.user_id = '" & fp_GuidText(ViewState("user_id")) & "'"
        lSQLQuery &= "Union "
        lSQLQuery &= "SELECT HMI.description + ' [' + [item_type] + ']' AS Chart_Name, HMI.home_master_item_id AS ID "
        lSQLQuery &= "FROM home_master_items HMI "
        lSQLQuery &= "WHERE HMI.home_master_item_id IN "
        lSQLQuery &= "( SELECT hm.home_master_item_id FROM user_home_master_items hm "
        lSQLQuery += "WHERE hm.ol_client_id = '" & Session("gs_ol_client") & "' AND hm.user_id = '" & fp_GuidText(ViewState("user_id")) & "' ) "
        lSQLQuery &= "ORDER BY 1 ASC "

        Dim lDtSelectedElements As DataTable = gf_GetDataTable2(Session("cnGlobal"), lSQLQuery)

        'ddSelectedElement 
        Dim lDr As DataRow = lDtSelectedElements.NewRow
        lDr(0) = ""
        lDr(1) = Guid.Empty
        lDtSelectedElements.Rows.InsertAt(lDr, 0)
        ViewState("ddSelectedElement_dt") = lDtSelectedElements
    End Sub

    Protected Sub bindGridElements()

        If ddLayoutUsed.SelectedItem Is Nothing Then
            Exit Sub
        End If
        Dim lSQLQuery = "SELECT * FROM home_elements WHERE [home_id] = '" & fp_GuidText(gridExisting.SelectedItem.Cells(0).Text) & "' AND master_item_id ='" & fp_GuidText(ddLayoutUsed.SelectedItem.Value) & "';"
        gridElements.DataSource = gf_GetDataTable2(Session("cnGlobal"), lSQLQuery)
        gridElements.DataBind()
    End Sub

    Private Sub gridExisting_SelectedIndexChanged(sender As Object, e As EventArgs) Handles gridExisting.SelectedIndexChanged
        txtName.Text = gridExisting.SelectedItem.Cells(2).Text
        txtDesc.Text = gridExisting.SelectedItem.Cells(3).Text
        ddLayoutUsed.SelectedValue = gridExisting.SelectedItem.Cells(4).Text '4 layout columns
        ddLayoutUsed_SelectedIndexChanged(Nothing, Nothing, False)
    End Sub

    Private Sub ddLayoutUsed_SelectedIndexChanged(sender As Object, e As EventArgs, Optional pUserChanged As Boolean = True) Handles ddLayoutUsed.SelectedIndexChanged

        'Update allowed elements
        Dim lSQL = "SELECT SUM([nr_windows]) FROM [home_master_tabs] WHERE [home_master_id] = '" & fp_GuidText(ddLayoutUsed.SelectedValue) & "'"
        lSQL = gf_ExecuteQueryScalar(lSQL, Session("cnGlobal"))
        txtallowedElements.Text = lSQL
        If txtallowedElements.Text = "" Then
            txtallowedElements.Text = "0"
        End If

        'Make all other elements empty
        If pUserChanged Then
            lSQL = "SELECT * FROM home_elements WHERE home_id = '" & fp_GuidText(gridExisting.SelectedItem.Cells(0).Text) & "'"
            Dim lDt As DataTable
            lDt = gf_GetDataTable2(Session("cnGlobal"), lSQL)
            Dim lINt As Integer = CType(txtallowedElements.Text, Integer)
            Dim lHomeElements As New home_elements
            For Each lDR As Object In lDt.Rows
                If lINt <= 0 Then
                    lHomeElements.master_item_id = Guid.Empty
                    lHomeElements.element_form_id = Guid.Empty.ToString
                    lHomeElements.element_type = String.Empty
                Else
                    lHomeElements.master_item_id = Guid.Parse(ddLayoutUsed.SelectedValue)
                End If
                lINt -= 1
                lHomeElements.Update_home_elements(lDR("home_element_id"))
            Next

            'Let's update he HOME Table 
            Dim lDas As New home
            lDas.home_master_id = Guid.Parse(ddLayoutUsed.SelectedValue)
            lDas.Update_home(Guid.Parse(gridExisting.SelectedItem.Cells(0).Text))
            gridExisting.SelectedItem.Cells(4).Text = ddLayoutUsed.SelectedValue
        End If
        bindGridElements()
    End Sub

    Private Sub gridElements_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles gridElements.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or _
           e.Item.ItemType = ListItemType.AlternatingItem Or _
           e.Item.ItemType = ListItemType.SelectedItem Then
            CType(e.Item.Cells(2).FindControl("ddSelectedElement"), DropDownList).DataTextField = "Chart_Name"
            CType(e.Item.Cells(2).FindControl("ddSelectedElement"), DropDownList).DataValueField = "ID"
            CType(e.Item.Cells(2).FindControl("ddSelectedElement"), DropDownList).DataSource = ViewState("ddSelectedElement_dt")
            CType(e.Item.Cells(2).FindControl("ddSelectedElement"), DropDownList).DataBind()
            CType(e.Item.Cells(2).FindControl("ddSelectedElement"), DropDownList).SelectedValue = e.Item.Cells(1).Text

        End If
    End Sub

    Private Sub gridElements_UpdateCommand(source As Object, e As DataGridCommandEventArgs) Handles gridElements.UpdateCommand
        Dim lObj As New home_elements
        lObj.element_form_id = CType(e.Item.FindControl("ddSelectedElement"), DropDownList).SelectedItem.Value
        lObj.element_type = CType(e.Item.FindControl("hiddenElementType"), HiddenField).Value
        lObj.Update_home_elements(Guid.Parse(e.Item.Cells(0).Text))

        bindGridElements()
    End Sub

    Private Sub cmdSave_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles cmdSave.Click
        Dim lOBJ As New users
        Dim lValue = ddHomeDefault.SelectedValue & ""

        If lValue = "" Then
            Exit Sub
        End If
        lOBJ.home_screen_id = Guid.Parse(ddHomeDefault.SelectedValue)
        lOBJ.Update_users(Guid.Parse(ViewState("user_id")))

        'Now the dashboard
        If gridExisting.SelectedItem IsNot Nothing Then
            Dim lOBJH As New home
            lOBJH.home_name = txtName.Text
            lOBJH.home_desc = txtDesc.Text
            lOBJH.home_master_id = Guid.Parse(ddLayoutUsed.SelectedValue)
            lOBJH.Update_home(Guid.Parse(gridExisting.SelectedItem.Cells(0).Text))
        End If

        fp_fillDefaultDropDownNExistingGrid()
    End Sub
    Private Sub lnkSave_Click(sender As Object, e As EventArgs) Handles lnkSave.Click
        cmdSave_Click(Nothing, Nothing)
        ScriptManager.RegisterStartupScript(Page, GetType(ContactEdit), "Alert Message", "javascript: gf_DisplayUpdateAddMessage('Information saved successfully.','MID');", True)
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        If gridExisting.SelectedItem Is Nothing Then
            Exit Sub
        End If
        Dim lHome As New home
        lHome.Delete_home(Guid.Parse(gridExisting.SelectedItem.Cells(0).Text))
        Call New home_elements().Delete_home_elements_by_home_id(Guid.Parse(gridExisting.SelectedItem.Cells(0).Text))
        fp_fillDefaultDropDownNExistingGrid()
        fp_Refresh()
    End Sub

    Private Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        Dim lSQL = "SELECT home_master_id FROM home_master WHERE description = '3x2 Grid';"
        Dim ldefault_master_ID As String = gf_ExecuteQueryScalar(lSQL, Session("cnGlobal"))
        Dim lHome As New home
        lHome.home_id = Guid.NewGuid
        lHome.home_name = "Please input name"
        lHome.home_desc = "Please input description"
        lHome.user_id = Guid.Parse(ViewState("user_id"))
        lHome.ol_client_id = Session("gs_ol_client")

        If ldefault_master_ID <> "" Then
            lHome.home_master_id = Guid.Parse(ldefault_master_ID)
        End If
        Dim lNewHomeID As Guid = lHome.home_id
        lHome.Insert_home()
        lHome.home_id = lNewHomeID

        Dim lHomeElement As New home_elements
        ' insert 6 times
            lHomeElement.home_element_id = Guid.NewGuid
            lHomeElement.home_id = lHome.home_id
            If ldefault_master_ID <> "" Then
                lHomeElement.master_item_id = Guid.Parse(ldefault_master_ID)
            End If
            lHomeElement.Insert_home_elements()


            lHomeElement.home_element_id = Guid.NewGuid
            lHomeElement.home_id = lHome.home_id
            If ldefault_master_ID <> "" Then
                lHomeElement.master_item_id = Guid.Parse(ldefault_master_ID)
            End If
            lHomeElement.Insert_home_elements()

            lHomeElement.home_element_id = Guid.NewGuid
            lHomeElement.home_id = lHome.home_id
            If ldefault_master_ID <> "" Then
                lHomeElement.master_item_id = Guid.Parse(ldefault_master_ID)
            End If
            lHomeElement.Insert_home_elements()

            lHomeElement.home_element_id = Guid.NewGuid
            lHomeElement.home_id = lHome.home_id
            If ldefault_master_ID <> "" Then
                lHomeElement.master_item_id = Guid.Parse(ldefault_master_ID)
            End If
            lHomeElement.Insert_home_elements()

            lHomeElement.home_element_id = Guid.NewGuid
            lHomeElement.home_id = lHome.home_id
            If ldefault_master_ID <> "" Then
                lHomeElement.master_item_id = Guid.Parse(ldefault_master_ID)
            End If
            lHomeElement.Insert_home_elements()

            lHomeElement.home_element_id = Guid.NewGuid
            lHomeElement.home_id = lHome.home_id
            If ldefault_master_ID <> "" Then
                lHomeElement.master_item_id = Guid.Parse(ldefault_master_ID)
            End If
            lHomeElement.Insert_home_elements()

        fp_fillDefaultDropDownNExistingGrid()
        fp_Refresh()
    End Sub

  
    Private Sub btnDuplicate_Click(sender As Object, e As EventArgs) Handles btnDuplicate.Click

        If gridExisting.SelectedItem Is Nothing Then
            Exit Sub
        End If

        Dim ldt As DataTable
        Dim ldr As DataRow
        Dim lSQLSel As String = "SELECT * FROM home WHERE user_id = '" & fp_GuidText(ViewState("user_id")) & "' AND home_id = '" & fp_GuidText(gridExisting.SelectedItem.Cells(0).Text) & "'"
        ldt = gf_GetDataTable2(Session("cnGlobal"), lSQLSel)
        If ldt.Rows.Count = 0 Then
            Exit Sub
        End If
        Dim lhome As New home
        ldr = ldt.Rows(0)
        lhome.home_id = Guid.NewGuid
        If ldr("home_name") IsNot DBNull.Value Then lhome.home_name = ldr("home_name")
        If ldr("home_desc") IsNot DBNull.Value Then lhome.home_desc = ldr("home_desc")
        If ldr("ol_client_id") IsNot DBNull.Value Then lhome.ol_client_id = ldr("ol_client_id")
        lhome.user_id = Guid.Parse(ViewState("user_id"))
    If ldr("flag_system") IsNot DBNull.Value Then lhome.flag_system = ldr("flag_system")
    If ldr("home_master_formname") IsNot DBNull.Value Then lhome.home_master_formname = ldr("home_master_formname")
    If ldr("home_master_id") IsNot DBNull.Value Then lhome.home_master_id = ldr("home_master_id")
    If ldr("home_divider_location") IsNot DBNull.Value Then lhome.home_divider_location = ldr("home_divider_location")

        Dim lNewHomeID As Guid = lhome.home_id
        lhome.Insert_home()
        lhome.home_id = lNewHomeID
        'lets duplicate the items
    lSQLSel = "SELECT * FROM home_elements WHERE home_id = '" & fp_GuidText(gridExisting.SelectedItem.Cells(0).Text) & "'"
        ldt = gf_GetDataTable2(Session("cnGlobal"), lSQLSel)
        Dim lhome_element As home_elements
        For Each ldr In ldt.Rows
            lhome_element = New home_elements
            lhome_element.home_element_id = Guid.NewGuid
    If ldr("element_name") IsNot DBNull.Value Then lhome_element.element_name = ldr("element_name")
    If ldr("element_desc") IsNot DBNull.Value Then lhome_element.element_desc = ldr("element_desc")
    If ldr("element_form_name") IsNot DBNull.Value Then lhome_element.element_form_name = ldr("element_form_name")
    If ldr("element_type") IsNot DBNull.Value Then lhome_element.element_type = ldr("element_type")
    If ldr("chart_id") IsNot DBNull.Value Then lhome_element.chart_id = ldr("chart_id")
            lhome_element.home_id = lhome.home_id
    If ldr("sort_order") IsNot DBNull.Value Then lhome_element.sort_order = ldr("sort_order")
    If ldr("shuffle") IsNot DBNull.Value Then lhome_element.shuffle = ldr("shuffle")
    If ldr("element_form_id") IsNot DBNull.Value Then lhome_element.element_form_id = ldr("element_form_id")
    If ldr("master_item_id") IsNot DBNull.Value Then lhome_element.master_item_id = ldr("master_item_id")
    lhome_element.Insert_home_elements()
        Next
        fp_fillDefaultDropDownNExistingGrid()
        fp_Refresh()
    End Sub
End Class
