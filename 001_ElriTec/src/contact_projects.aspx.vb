Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls


''' <summary>
''' Lists the projects linked to the session's contact, filters them by category and status, links a
''' project chosen by number or name, and unlinks a project through a posted "delete" event. On the
''' first request Page_Load loads the user's saved sort into ViewState("OrderBy"), binds the grid,
''' then fills the drop-downs. Every later change goes through fp_getprojectdetails, which rebuilds
''' the query from the current filter selections and that ViewState sort. Session keys ContactId,
''' gs_ol_client and SecContact drive every query and permission check. The sort must be loaded
''' before the first bind, because the query appends it as its ORDER BY.
''' </summary>
Public Class contact_projects
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shared scratch text for every query method; each method overwrites it before use, so no
    ''' value carries from one call to the next.
    ''' </summary>
    Dim ls_SQL As String = ""
    Dim data_set As New DataSet
    ''' <summary>
    ''' Recreated at the start of each query method rather than kept for the page's lifetime.
    ''' </summary>
    Private sqlnative As SQLNative
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        ' When the stored ID differs from the current session, the time-out message is written and
        ' Response.End stops the request, so nothing below runs.
        If Session("ID") <> Session.SessionID Then
            Me.MaintainScrollPositionOnPostBack = False

            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If

        ' Registered on every request, postbacks included, so the client script always finds these
        ' hidden fields.
        JS.RegisterHiddenField("hdnFlavor", TimeLockRegLic.gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        If Not IsPostBack Then
            ' Position 36 of SecContact decides whether the create flag is set; any value other
            ' than "1" gives False.
            If Session("SecContact")(36).ToString = "1" Then
                Me.hdnCanCreatePro.Value = True
            Else
                Me.hdnCanCreatePro.Value = False
            End If
            ' Order matters: the saved sort must reach ViewState("OrderBy") before
            ' fp_getprojectdetails appends it to the query.
            fp_getGridSortOrder()

            fp_getprojectdetails()

            fp_populatefilterdropdowns()

            AOCulture.gf_SaveUserPageView(Me, Security.SecModules.Contacts, "Contact_Projects", Session("Contactid"))
        Else
            ' Delete arrives as a custom postback whose event target is "delete" and whose
            ' argument is the project id; concatenating with "" turns a missing argument into
            ' empty, so the branch is skipped. Without "1" at SecContact position 37 the request
            ' is silently ignored.
            If (Request.Form(postEventSourceID).Trim = "delete" And String.Concat(Request.Form(postEventArgumentID), "") <> String.Empty) Then
                If Session("SecContact")(37).ToString = "1" Then
                    gridproject_DeleteCommand(Request.Form(postEventArgumentID))
                End If
            End If
        End If
        ' ListItem attributes are not kept in view state, so the Title tooltips are added again on
        ' each request. This happens only while the selected value is not the blank first entry.
        If Not ddprjname.Text Is Nothing AndAlso ddprjname.Text <> "" Then
            For Each item As ListItem In ddprjname.Items
                item.Attributes.Add("Title", item.Text)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Reads the distinct projects linked to the contact through project_contact for the session's
    ''' client. Index 0 of each filter list is the blank entry, so only SelectedIndex &gt; 0 adds a
    ''' condition. Quotes in the filter text are doubled before being embedded.
    ''' </summary>
    Private Sub fp_getprojectdetails()
        Dim ds_contactproject As DataTable
        Try

            sqlnative = New SQLNative

            ' Because of the Or, the block runs whenever ContactId is not Nothing, even if it is
            ' empty; only a missing key skips binding and leaves the grid as it was.
            If Not Session("ContactId") Is Nothing Or Session("ContactId") & "" <> "" Then
                ls_SQL = " SELECT DISTINCT PJ.project_id,PJ.project_number,PJ.project_name,pj.status,PJ.project_type_display as clc_category,PJ.project_leader_id,PJ.principle_id,PJ.clc_project_type_name " & _
                  "  from project PJ inner join project_contact pc on pc.project_id = PJ.project_id AND PJ.project_id IN (SELECT DISTINCT(pc.project_id) FROM project_contact pc  WHERE pc.contact_id = '" & Session("ContactId").ToString & "'  AND PJ.ol_client_id =" & Session("gs_ol_client").ToString & ")"
                If DDcategory.SelectedIndex > 0 Then
                    ls_SQL = ls_SQL & " AND pj.project_type_display='" & DDcategory.SelectedItem.Text.ToString.Replace("'", "''") & "'"
                End If
                If DDproj_status.SelectedIndex > 0 Then
                    ls_SQL = ls_SQL & " AND pj.status ='" & DDproj_status.SelectedItem.Text.ToString.Replace("'", "''") & "'"
                End If


                ' Holds text such as "project_name" or "project_name DESC", set by
                ' fp_getGridSortOrder or gridproject_SortCommand.
                If Me.ViewState("OrderBy") IsNot Nothing Then
                    ls_SQL += " ORDER BY  " & Me.ViewState("OrderBy") & ""
                End If

                ds_contactproject = sqlnative.ExecuteSqlDatatable(ls_SQL)
                gridproject.DataSource = ds_contactproject
                gridproject.DataBind()
            End If

        Catch ex As Exception

            ' On any failure, a grid past its first page steps back one page and rebinds with its
            ' current DataSource. For example, if removing the only row on the last page leaves
            ' CurrentPageIndex beyond the page count, the binding error lands here.
            If gridproject.CurrentPageIndex > 0 Then
                gridproject.CurrentPageIndex = gridproject.CurrentPageIndex - 1
                gridproject.DataBind()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Both ids are parsed as Guids, so a malformed value throws FormatException before anything is
    ''' deleted. Only the grid is refreshed afterwards; the filter lists keep their items.
    ''' </summary>
    Private Sub gridproject_DeleteCommand(ByVal pid As String)
        Dim obj As New project_contact
        obj.Delete_project_contact(Guid.Parse(pid), Guid.Parse(Session("ContactId")))
        fp_getprojectdetails()
    End Sub
    ''' <summary>
    ''' Category and status options come only from projects already linked to the contact. The
    ''' number and name lists hold every Active project of the client. A blank entry is inserted at
    ''' index 0 so that SelectedIndex &gt; 0 means a real filter. A query that returns no rows
    ''' leaves that list's previous items in place.
    ''' </summary>
    Private Sub fp_populatefilterdropdowns()
        Dim ds_Category As DataTable
        sqlnative = New SQLNative
        If Not Session("ContactId") Is Nothing Or Session("ContactId") & "" <> "" Then

            ls_SQL = " SELECT DISTINCT P.project_type_display  as clc_category FROM project P inner join project_contact pc on pc.project_id = p.project_id" & _
                     "	WHERE pc.contact_id ='" & Session("ContactId").ToString & "'  AND P.ol_client_id =" & Session("gs_ol_client").ToString & " ORDER BY P.project_type_display ASC "

            ds_Category = sqlnative.ExecuteSqlDatatable(ls_SQL)
            If ds_Category.Rows.Count > 0 Then
                DDcategory.DataSource = ds_Category
                DDcategory.DataTextField = ds_Category.Columns("clc_category").ToString()
                DDcategory.DataValueField = ds_Category.Columns("clc_category").ToString()
                DDcategory.DataBind()
                DDcategory.Items.Insert("0", "")
                ls_SQL = String.Empty
                ds_Category = Nothing
            End If

            ls_SQL = " select DISTINCT PJ.status  from project PJ inner join project_contact pc on pc.project_id = PJ.project_id " & _
                   " where PC.contact_id ='" & Session("ContactId").ToString & "' AND PJ.ol_client_id =" & Session("gs_ol_client").ToString & " ORDER BY PJ.status ASC "
            ds_Category = sqlnative.ExecuteSqlDatatable(ls_SQL)
            If ds_Category.Rows.Count > 0 Then
                DDproj_status.DataSource = ds_Category
                DDproj_status.DataTextField = ds_Category.Columns("status").ToString()
                DDproj_status.DataValueField = ds_Category.Columns("status").ToString()
                DDproj_status.DataBind()
                DDproj_status.Items.Insert("0", "")
                ls_SQL = String.Empty
                ds_Category = Nothing
            End If

            ls_SQL = " select DISTINCT P.project_name, P.project_number,P.project_id from project P " & _
                          " where P.ol_client_id=" & Session("gs_ol_client").ToString & "  AND P.status ='Active' " & _
                         "  ORDER BY P.project_name ASC "

            ds_Category = sqlnative.ExecuteSqlDatatable(ls_SQL)

            If ds_Category.Rows.Count > 0 Then
                ' A DataTable binds through its DefaultView, so this sort applies to ddprjno.
                ' Re-sorting before ddprjname binds gives the name list its own order; each
                ' DataBind copies the items immediately.
                ds_Category.DefaultView.Sort = "project_number"
                ddprjno.DataSource = ds_Category

                ddprjno.DataTextField = ds_Category.Columns("project_number").ToString()
                ' Both lists use project_id as the value, so the two selection handlers can mirror
                ' a choice from one list into the other.
                ddprjno.DataValueField = ds_Category.Columns("project_id").ToString()
                ddprjno.DataBind()
                ddprjno.Items.Insert("0", "")

                ds_Category.DefaultView.Sort = "project_name"
                ddprjname.DataSource = ds_Category
                ddprjname.DataTextField = ds_Category.Columns("project_name").ToString()
                ddprjname.DataValueField = ds_Category.Columns("project_id").ToString()
                ddprjname.DataBind()
                ddprjname.Items.Insert("0", "")

                ls_SQL = String.Empty
                ds_Category = Nothing
            End If
        End If
    End Sub
    Private Sub DDcategory_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDcategory.SelectedIndexChanged

        fp_getprojectdetails()
    End Sub
    Private Sub ddprjno_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddprjno.SelectedIndexChanged
        ' Setting SelectedValue throws if the value is absent. Both lists come from the same table
        ' and both carry the blank entry, so every value has a match.
        ddprjname.SelectedValue = ddprjno.SelectedItem.Value
        fp_getprojectdetails()
        If Not ddprjname.SelectedItem Is Nothing Then
            ddprjname.ToolTip = ddprjname.SelectedItem.Text
        End If
    End Sub
    Private Sub DDproj_status_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDproj_status.SelectedIndexChanged

        fp_getprojectdetails()
    End Sub
    Private Sub ddprjname_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddprjname.SelectedIndexChanged
        ddprjno.SelectedValue = ddprjname.SelectedItem.Value

        fp_getprojectdetails()
        If Not ddprjno.SelectedItem Is Nothing Then
            ddprjno.ToolTip = ddprjno.SelectedItem.Text
        End If
    End Sub
    ''' <summary>
    ''' A blank selection exits. An existing link shows an alert. Otherwise a new project_contact
    ''' row is inserted with a fresh Guid and is_active 1, then the grid and filter lists are
    ''' rebuilt.
    ''' </summary>
    Protected Sub cmd_addProject_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmd_addProject.Click
        If Not ddprjno.SelectedItem Is Nothing Then
            If ddprjno.SelectedItem.Value.Trim = "" Then
                Exit Sub
            End If
            'check if this contact already have this Project assign ,if its Not then add 
            Dim val As String
            val = "SELECT COUNT(project_id) FROM project_contact WHERE contact_id='" & Guid.Parse(Session("ContactId")).ToString & "' AND project_id='" & Guid.Parse(ddprjno.SelectedItem.Value).ToString & "'"
            val = gf_ExecuteQueryScalar(val, CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
            ' val is a String here; the comparison with 0 converts it to a number, so "0" passes
            ' and any other count raises the alert.
            If val <> 0 Then
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "alertme", "alert('This contact has already been added to the selected project')", True)
                Exit Sub
            End If

            Dim obj As New project_contact
            With obj
                .project_contact_id = Guid.NewGuid()
                .is_active = 1
                .contact_id = Guid.Parse(Session("ContactId"))
                .project_number = ddprjno.SelectedItem.Text
                .project_id = Guid.Parse(ddprjno.SelectedItem.Value)
                ' A client id outside the Short range (-32768 to 32767) raises OverflowException
                ' before the insert.
                .ol_client_id = CType(Session("gs_ol_client").ToString, Short)
                .Insert_project_contact()
                fp_getprojectdetails()
            End With
            ' Refilled so that a newly linked project's category and status appear as filter
            ' options.
            fp_populatefilterdropdowns()
        End If

    End Sub
    ''' <summary>
    ''' Skips header, footer and pager rows. In each data row, cells 7 and 8 arrive holding user
    ''' ids; each is replaced by the matching contact_name, cut to 15 and 14 characters. This takes
    ''' one lookup query per non-empty cell.
    ''' </summary>
    Private Sub gridproject_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles gridproject.ItemDataBound
        Dim sqlQuery As String = ""
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.EditItem Or e.Item.ItemType = ListItemType.SelectedItem Or e.Item.ItemType = ListItemType.AlternatingItem Then

            If String.Concat(e.Item.Cells(7).Text, "") <> "" Then
                sqlQuery = "SELECT contact_name from contact where user_id = '" & e.Item.Cells(7).Text.Replace("'", "''") & "'"
                e.Item.Cells(7).Text = TypeHelper.TruncateString(gf_ExecuteQueryScalar(sqlQuery, CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection)), 15, True)
            End If


            If String.Concat(e.Item.Cells(8).Text, "") <> "" Then
                sqlQuery = "SELECT contact_name from contact where user_id = '" & e.Item.Cells(8).Text.Replace("'", "''") & "'"
                e.Item.Cells(8).Text = TypeHelper.TruncateString(gf_ExecuteQueryScalar(sqlQuery, CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection)), 14, True)
            End If

            e.Item.Attributes.Add("onmouseover", "javascript:this.style.cursor='pointer';")

            ' The same SecContact position 37 flag decides the client click: fp_Delete posts the
            ' delete, while ShowSecurityMessage returns false, which cancels the postback.
            If Session("SecContact")(37).ToString = "1" Then
                DirectCast(e.Item.FindControl("cmdDelete"), ImageButton).Attributes.Add("onclick", "javascript: fp_Delete(this)")
            Else
                DirectCast(e.Item.FindControl("cmdDelete"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete','Projects'); return false;")
            End If
        End If

    End Sub
    Private Sub gridproject_PageIndexChanged(ByVal [source] As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridproject.PageIndexChanged

        ' The new page index must be set before rebinding, or the same page is shown again.
        gridproject.CurrentPageIndex = e.NewPageIndex

        fp_getprojectdetails()
    End Sub
    Protected Sub gridproject_SortCommand(ByVal source As Object, ByVal e As DataGridSortCommandEventArgs) Handles gridproject.SortCommand

        ' A repeat click on the same field flips ASC and DESC, and a new field starts at DESC. The
        ' column loop below can overwrite this result.
        If Me.ViewState("fs_LastSortField") = e.SortExpression.ToString Then
            If Me.ViewState("fs_LastSortOrder") = "ASC" Then
                Me.ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
                Me.ViewState("fs_LastSortOrder") = "DESC"
            Else
                Me.ViewState("OrderBy") = e.SortExpression.ToString & " ASC"
                Me.ViewState("fs_LastSortOrder") = "ASC"
            End If
        Else
            Me.ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
            Me.ViewState("fs_LastSortField") = e.SortExpression.ToString
            Me.ViewState("fs_LastSortOrder") = "DESC"
        End If

        Dim li_Col As Integer
        Dim ls_ColInfo As String
        ' Starts at column 1, so column 0's header is never touched. The matching column's CSS
        ' cycles from NoSort or ASC to DESC and from DESC to ASC, and that class decides the final
        ' direction. For example, if the project_name header shows gridHeaderSortDESC, a click
        ' gives "project_name ASC" whatever the first block chose. Other sortable columns reset to
        ' NoSort.
        For li_Col = 1 To Me.gridproject.Columns.Count - 1
            If Me.gridproject.Columns(li_Col).SortExpression <> "" Then
                If (e.SortExpression = Me.gridproject.Columns(li_Col).SortExpression) Then
                    If Me.gridproject.Columns(li_Col).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                        Me.gridproject.Columns(li_Col).HeaderStyle.CssClass = "gridHeaderSortDESC"
                        ls_ColInfo = CStr(li_Col) & "|" & "gridHeaderSortDESC"
                        Me.ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
                    ElseIf Me.gridproject.Columns(li_Col).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                        Me.gridproject.Columns(li_Col).HeaderStyle.CssClass = "gridHeaderSortDESC"
                        ls_ColInfo = CStr(li_Col) & "|" & "gridHeaderSortDESC"
                        Me.ViewState("OrderBy") = e.SortExpression.ToString & " DESC"
                    ElseIf Me.gridproject.Columns(li_Col).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                        Me.gridproject.Columns(li_Col).HeaderStyle.CssClass = "gridHeaderSortASC"
                        ls_ColInfo = CStr(li_Col) & "|" & "gridHeaderSortASC"
                        Me.ViewState("OrderBy") = e.SortExpression.ToString & " ASC"
                    Else
                        Me.gridproject.Columns(li_Col).HeaderStyle.CssClass = "gridHeaderNoSort"
                    End If
                Else
                    Me.gridproject.Columns(li_Col).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If
            End If
        Next li_Col

        ' Saved per user as "column|cssClass|orderBy", e.g. "2|gridHeaderSortDESC|project_name
        ' DESC". If no column matched, ls_ColInfo is Nothing and the saved value starts with "|".
        Dim ls_KeySettings As String = "ContactProjectSortOrder|" & Session("gs_user_Id").ToString
        Dim ls_KeyValue As String = ls_ColInfo & "|" & Me.ViewState("OrderBy")
        gf_WriteSettings("", ls_KeySettings, ls_KeyValue)

        ' Rebinds only while ViewState has no griddatasource entry.
        If Me.ViewState("griddatasource") Is Nothing Then
            fp_getprojectdetails()
        End If

    End Sub
    ''' <summary>
    ''' Restores the saved "column|cssClass|orderBy" setting, or falls back to "project_name" when
    ''' none exists. Any exception is swallowed, so whatever was assigned before it stands. For
    ''' "|x|status DESC", OrderBy becomes "status DESC", then CInt("") throws and the header CSS
    ''' stays unchanged.
    ''' </summary>
    Private Sub fp_getGridSortOrder()
        Dim ls_CurrentSortSetting As String
        Dim li_ColIndex As Integer
        Try
            Dim ls_UserName As String = ""
            Dim ls_KeySetting As String = "ContactProjectSortOrder|" + Session("gs_user_Id")

            ls_CurrentSortSetting = gf_GetSettings(ls_UserName, ls_KeySetting, "", "String")


            If ls_CurrentSortSetting = "" Then
                Me.ViewState("OrderBy") = "project_name"
            Else
                Me.ViewState("OrderBy") = ls_CurrentSortSetting.Split("|")(2)


                li_ColIndex = CInt(ls_CurrentSortSetting.Split("|")(0))
                Me.gridproject.Columns(li_ColIndex).HeaderStyle.CssClass = ls_CurrentSortSetting.Split("|")(1)
            End If

        Catch ex As Exception

        End Try

    End Sub
End Class
