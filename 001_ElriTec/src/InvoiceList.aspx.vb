' Shows a grid of invoices with their project details and lets the user sort, page, quick-find,
' refresh after a delete, total the amounts, print the list and go back to the page they came
' from. Page_Load checks the session, caches the security strings on first load and calls
' lf_BindGrid. lf_BindGrid picks a data source, can drop a deleted row, stores the listed invoice
' IDs in Session("invoiceIDs"), sums the amounts and re-sorts by ViewState("sortBy"). Sorting and
' paging rebind from that stored ID list, and printing uses it as the report filter.
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Web
Imports System.Web.Script.Services

Public Class InvoiceList
    Inherits System.Web.UI.Page


#Region "Module specific Declarations"
    ''' <summary>
    ''' Comma-separated list of quoted invoice GUIDs, such as 'g1','g2'. A new page instance is
    ''' built on every request, so the list is carried between postbacks through
    ''' Session("invoiceIDs").
    ''' </summary>
    Dim InvoiceIDs As String
    ''' <summary>
    ''' Select prefix that ends in "from ". Callers append " invoice ", the join clause and an
    ''' optional where clause.
    ''' </summary>
    Public Shared gs_SQL As String = "select distinct invoice_id,flag_fully_paid,invoice.invoice_date,project.clc_project_leader_name as clc_leader_name,invoice.invoice_number,invoice.invoice_method, " &
        "project.project_number,project.project_name,project.clc_contact_name as contact_name,isnull(invoice_amount,0) as AMT," &
        "invoice.created_by_id " & _
                                                  "from "
    ''' <summary>
    ''' The outer join keeps invoices that have no matching project; their project columns come back
    ''' null.
    ''' </summary>
    Public Shared gs_JoinClaus = " left outer join project on project.project_id = invoice.project_id"
#End Region

#Region "Page Events"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'check for the user expire

        If Session.Item("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)

        ' Both security strings are fetched once per session. RowDataBound reads them later by
        ' character position.
        If Not Page.IsPostBack Then
            If Session("InvoiceSec") Is Nothing Then
                Session("InvoiceSec") = Security.gf_getSecurity(Security.SecModules.BillingPayments)
            End If
            If Session("ProjectSec") Is Nothing Then
                Session("ProjectSec") = Security.gf_getSecurity(Security.SecModules.Projects)
            End If
            lf_BindGrid()
        Else 'Is Postback
            ' Only the "InvDel" event argument triggers a rebind here; other postbacks rebind
            ' through their own control events.
            If Request.Form(postEventArgumentID).Trim = "InvDel" Then
                lf_BindGrid(False, True)
            End If
        End If


    End Sub
#End Region

#Region "Grid Control"
    ''' <summary>
    ''' sorting rebinds from the stored ID list. Without requestFromSearch in the query string the
    ''' full list is used. pFind is only checked when that query parameter is present.
    ''' </summary>
    Private Sub lf_BindGrid(Optional ByVal sorting As Boolean = False, Optional ByVal pInvDel As Boolean = False, Optional ByVal pFind As Boolean = False)
        Dim dtGridData As DataTable
        Dim lf_TotalRec As Single
        Try
            Dim FindData() As String
            Dim dr() As DataRow
            ' Loads the saved sort into ViewState("sortBy") before binding, so the DataView sort
            ' further down uses it.
            fp_getGridSortOrder()

            If sorting Then
                InvoiceIDs = CType(Session("invoiceIDs"), String)
                ' An empty list is replaced by one quoted GUID so that the IN (...) clause stays
                ' well-formed.
                If String.IsNullOrEmpty(InvoiceIDs) Then
                    InvoiceIDs = "'" + Guid.Empty.ToString() + "'"
                End If
                Call Search.gf_BindGrid(Me, Me.grdInvoices, "Invoice", True, gs_SQL + " invoice " + gs_JoinClaus + " where invoice.invoice_id in(" + InvoiceIDs + ")", 15)
            ElseIf Page.Request.QueryString("requestFromSearch") Is Nothing Then
                Call Search.gf_BindGrid(Me, Me.grdInvoices, "Invoice", True, gs_SQL + " invoice " + gs_JoinClaus, 15)
            ElseIf pFind Then
                FindData = New String() {"clc_leader_name", "invoice_number", "project.project_number", "project.project_name", "project.clc_contact_name"}
                ' Quick find matches the trimmed find text against the five listed columns and
                ' binds the result directly.
                grdInvoices.DataSource = gf_QuickSearchTable(gs_SQL + " invoice " + gs_JoinClaus, " invoice", FindData, txtFind.Text.Trim)
                grdInvoices.DataBind()
                'End CR
            Else
                Call Search.gf_BindGrid(Me, Me.grdInvoices, "Invoice", False, String.Empty, 15)
            End If
            dtGridData = New DataTable
            ' Takes whatever DataTable the grid now holds; the table created on the line above is
            ' replaced at once.
            dtGridData = grdInvoices.DataSource

            ' hdnInvId holds the ID of the deleted invoice. Single quotes are doubled for the
            ' DataTable.Select expression, and only the first matching row is removed.
            If pInvDel And Not (hdnInvId.Value = "") Then  'Invoice is deleted.
                dr = dtGridData.Select("invoice_id='" + hdnInvId.Value.Replace("'", "''") + "'")
                If dr.Length > 0 Then
                    dtGridData.Rows.Remove(dr(0))
                    grdInvoices.DataSource = dtGridData
                    grdInvoices.DataBind()
                End If
                ' Clearing the field keeps a later postback from removing the row again.
                hdnInvId.Value = ""
            End If
            ' Example: two rows with GUIDs g1 and g2 give 'g1','g2'. Field(Of Guid) requires every
            ' invoice_id to be a non-null Guid.
            InvoiceIDs = String.Join(",", (From row In dtGridData Select "'" + Convert.ToString(row.Field(Of Guid)("invoice_id")) + "'").ToArray())
            ' Sorting, paging and printing read this list. The sum below covers every row because
            ' AMT is wrapped in isnull on the SQL side.
            Session("invoiceIDs") = InvoiceIDs

            'Sum of Total Invoice amount is being computed ; NOTE: it doesn't take into account any pagination
            txtSumTotalInvoice.Text = AOCulture.gf_ApplyCurrencyFormat(dtGridData.Compute("Sum(AMT)", ""), 2)
            'End CR
            If Not grdInvoices.DataSource Is Nothing Then
                Dim dt As DataTable
                dt = New DataTable
                dt = CType(grdInvoices.DataSource, DataTable)
                Dim dvSorted As DataView
                dvSorted = New DataView(dt)
                ' An empty sortBy leaves the rows in their original order.
                dvSorted.Sort = CStr(Me.ViewState("sortBy"))
                grdInvoices.DataSource = dvSorted.ToTable
                grdInvoices.DataBind()
                ' Counts all rows in the table, not only those on the current grid page.
                lf_TotalRec = dt.Rows.Count
                fp_setGridtotalRecords(lf_TotalRec)

            End If
        Catch ex As Exception
            ' Any failure above skips the remaining steps and shows one generic alert.
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "BindErr", "alert('The invoice list could not be loaded.');", True)
        End Try

    End Sub

    ''' <summary>
    ''' Reads the invoice ID from the hidden field in the row that raised the command and loads the
    ''' invoice. It then caches the project number, name and contact in session. A malformed ID
    ''' makes Guid.Parse throw, which the empty Catch absorbs.
    ''' </summary>
    Private Sub grdInvoices_RowCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles grdInvoices.RowCommand
        Dim dt As New DataTable
        Dim idrow As DataRow
        Dim sSQL1 As String

        Try
            Dim sid As String
            sid = CType(e.CommandSource.FindControl("invoiceid"), HiddenField).Value
            Dim ioDetails As Invoice = Invoice.gf_GetInvoiceDetail(Guid.Parse(sid))
            Session("pid") = ioDetails.project_id.ToString()
            sSQL1 = "select project_number, project_name, clc_contact_name from project PRJ where PRJ.project_id = '" + Session("pid").ToString() + "'"

            dt = gf_GetDataTable2(CType(Session("cnGlobal"), SqlConnection), sSQL1)

            ' If the project query returns no rows this throws. Session("pid") is then already
            ' set, but the other project keys keep their earlier values.
            idrow = dt.Rows(0)
            Session("pnum") = idrow("project_number").ToString()
            ' pnum and pnumber both receive the project number.
            Session("pnumber") = idrow("project_number").ToString()
            Session("pname") = idrow("project_name").ToString()
            Session("clientname") = idrow("clc_contact_name").ToString()

            If e.CommandName = "Select" Then


                Dim ssPage As String = "InvoiceDetail.aspx?sCaller=INVLIST&InvoiceID=" + sid

                If Not Request.QueryString("ReturnPage") Is Nothing And Request.QueryString("ReturnPage") <> String.Empty Then
                    ' ReturnPage is appended only once, so the detail URL carries the caller's
                    ' return target.
                    If ssPage.IndexOf("ReturnPage") = -1 Then
                        ssPage = ssPage + "&ReturnPage=" + Request.QueryString("ReturnPage")
                    End If
                End If


            End If


        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Sets the copy button's client click per row. VB evaluates And before Or, so each condition
    ''' "X And A Or (X And Not A)" reduces to X. The user-ID comparison does not change the outcome.
    ''' </summary>
    Private Sub grdInvoices_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grdInvoices.RowDataBound
        Dim invoice_id As String
        Try
            If e.Row.RowType = DataControlRowType.DataRow Then
                invoice_id = CType(e.Row.FindControl("invoiceid"), HiddenField).Value
                ' Checks run in order: invoice security position 6, then project security
                ' positions 75, 77 and 79. The first "0" picks the message, and "return false"
                ' stops the click from posting back.
                If Session("InvoiceSec")(6) = "0" And Session("gs_user_id") = CType(e.Row.FindControl("hdnuserid"), HiddenField).Value Or
                    (Session("InvoiceSec")(6) = "0" And Not Session("gs_user_id") = CType(e.Row.FindControl("hdnuserid"), HiddenField).Value) Then
                    CType(e.Row.FindControl("cmd_copyitem"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Edit Invoices','Billing & Payments');return false;")
                ElseIf Session("ProjectSec")(75) = "0" And Session("gs_user_id") = CType(e.Row.FindControl("hdnuserid"), HiddenField).Value Or
                       (Session("ProjectSec")(75) = "0" And Not Session("gs_user_id") = CType(e.Row.FindControl("hdnuserid"), HiddenField).Value) Then
                    CType(e.Row.FindControl("cmd_copyitem"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Edit Invoices','Billing & Payments');return false;")
                ElseIf Session("ProjectSec")(77) = "0" And Session("gs_user_id") = CType(e.Row.FindControl("hdnuserid"), HiddenField).Value Or
                      (Session("ProjectSec")(77) = "0" And Not Session("gs_user_id") = CType(e.Row.FindControl("hdnuserid"), HiddenField).Value) Then
                    CType(e.Row.FindControl("cmd_copyitem"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Preview and Print Invoices','Billing & Payments');return false;")
                ElseIf Session("ProjectSec")(79) = "0" And Session("gs_user_id") = CType(e.Row.FindControl("hdnuserid"), HiddenField).Value Or
                      (Session("ProjectSec")(79) = "0" And Not Session("gs_user_id") = CType(e.Row.FindControl("hdnuserid"), HiddenField).Value) Then
                    CType(e.Row.FindControl("cmd_copyitem"), ImageButton).Attributes.Add("onclick", "javascript: ShowSecurityMessage('View Invoices','Billing & Payments');return false;")
                Else
                    ' With none of the positions at "0", the click opens the invoice detail for
                    ' this row in a fixed-size popup window.
                    CType(e.Row.FindControl("cmd_copyitem"), ImageButton).Attributes.Add("onclick", "window.open('../Billing/InvoiceDetail.aspx?sCaller=INVLIST&RQF=LIST&InvoiceID=" + invoice_id + "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=650,width=1125,left=80,top=109.5');")
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub grdInvoices_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles grdInvoices.PageIndexChanging
        ' Sets the new page first, then rebinds with sorting=True so rows come from the stored ID
        ' list and keep their order.
        grdInvoices.PageIndex = e.NewPageIndex
        lf_BindGrid(True)
    End Sub
    Private Sub grdInvoices_Sorting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSortEventArgs) Handles grdInvoices.Sorting
        Try
            ' Clicking the same field again flips the direction, while a new field starts at DESC.
            ' The header loop below can still overwrite this result.
            If Me.ViewState("fs_LastSortField") = e.SortExpression.ToString Then
                If Me.ViewState("fs_LastSortOrder") = "ASC" Then
                    Me.ViewState("sortBy") = (e.SortExpression.ToString + " DESC")
                    Me.ViewState("fs_LastSortOrder") = "DESC"
                Else
                    Me.ViewState("sortBy") = (e.SortExpression.ToString + " ASC")
                    Me.ViewState("fs_LastSortOrder") = "ASC"
                End If
            Else
                Me.ViewState("sortBy") = (e.SortExpression.ToString + " DESC")
                Me.ViewState("fs_LastSortField") = e.SortExpression.ToString
                Me.ViewState("fs_LastSortOrder") = "DESC"
            End If
            Dim i As Int32
            Dim listHead As String
            Dim ListSortStr As String

            ' Starts at 1, so column 0 is never restyled. The current header class decides the
            ' next order: NoSort or ASC go to DESC, and DESC goes to ASC. Every other sortable
            ' column is reset to NoSort.
            For i = 1 To (grdInvoices.Columns.Count - 1)
                'Headers with no sort expression will be having blank values in their SortExpression property. Hence we avoid updating the headerstyle item
                If grdInvoices.Columns(i).SortExpression = "" Then Continue For

                If e.SortExpression = grdInvoices.Columns(i).SortExpression Then
                    If grdInvoices.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort" Then
                        grdInvoices.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                        listHead = i.ToString + "|" + "gridHeaderSortDESC"
                        Me.ViewState("sortBy") = (e.SortExpression.ToString + " DESC")
                    ElseIf grdInvoices.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC" Then
                        grdInvoices.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC"
                        listHead = i.ToString + "|" + "gridHeaderSortDESC"
                        Me.ViewState("sortBy") = (e.SortExpression.ToString + " DESC")
                    ElseIf grdInvoices.Columns(i).HeaderStyle.CssClass = "gridHeaderSortDESC" Then
                        grdInvoices.Columns(i).HeaderStyle.CssClass = "gridHeaderSortASC"
                        listHead = i.ToString + "|" + "gridHeaderSortASC"
                        Me.ViewState("sortBy") = (e.SortExpression.ToString + " ASC")
                    Else
                        grdInvoices.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                    End If
                Else
                    grdInvoices.Columns(i).HeaderStyle.CssClass = "gridHeaderNoSort"
                End If

            Next

            'Write the new sort order settings to the global settings table
            ListSortStr = "ListInvoiceListSortOrder" + "|" + Session("gs_user_Id").ToString
            ' Saved format is "column|class|sortBy", for example
            ' "3|gridHeaderSortDESC|invoice_number DESC". fp_getGridSortOrder splits it back into
            ' parts 0, 1 and 2.
            listHead = listHead & "|" & Me.ViewState("sortBy")
            ' The setting key includes the user ID, so each user keeps their own sort.
            gf_WriteSettings("", ListSortStr, listHead)

            ' The rebind reloads the setting just written and sorts the stored ID list with it.
            lf_BindGrid(True)

            Dim dt As DataTable
            ' TryCast skips the extra re-sort when the grid source is not a DataTable.
            dt = TryCast(grdInvoices.DataSource, DataTable)
            If dt IsNot Nothing Then
                Dim dvSorted As DataView
                dvSorted = New DataView(dt)
                dvSorted.Sort = CStr(Me.ViewState("sortBy"))
                grdInvoices.DataSource = dvSorted.ToTable
                grdInvoices.DataBind()
            End If


        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Rebinds the full list and refreshes the stored ID list, the total and the record count. It
    ''' does not apply the DataView sort used in lf_BindGrid.
    ''' </summary>
    Protected Sub lnkFindAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkFindAll.Click
        Dim dtGridData As DataTable
        Try
            Call Search.gf_BindGrid(Me, Me.grdInvoices, "Invoice", True, gs_SQL + " invoice " + gs_JoinClaus, 15)
            dtGridData = CType(grdInvoices.DataSource, DataTable)
            'Pass all invoice Id's to Pound Sign

            InvoiceIDs = String.Join(",", (From row In dtGridData Select "'" + Convert.ToString(row.Field(Of Guid)("invoice_id")) + "'").ToArray())
            Session("invoiceIDs") = InvoiceIDs
            txtSumTotalInvoice.Text = AOCulture.gf_ApplyCurrencyFormat(dtGridData.Compute("Sum(AMT)", ""), 2)
            fp_setGridtotalRecords(dtGridData.Rows.Count)
        Catch ex As Exception
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "BindErr", "alert('The invoice list could not be loaded.');", True)
        End Try
    End Sub
#End Region

#Region "Navigation"

    Private Sub lnk_return_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnk_return.Click
        'ReturnPage variable stores the origin of the click
        Dim strSourcePageName As String
        ' With no ReturnPage, the user goes back to the project's invoice panel.
        If IsNothing(Request.QueryString("ReturnPage")) Then
            strSourcePageName = "Project_Invoices"
        Else
            strSourcePageName = Request.QueryString("ReturnPage").ToString
        End If
        ' Billing and Billing_Projects lead to the same tab. An unlisted value causes no redirect,
        ' so the page just renders again.
        Select Case strSourcePageName
            Case "Contact_Invoices"
                ' Contact invoices reached from the search page return to the billing search
                ' instead of the contact.
                If Request.QueryString("requestFromSearch") IsNot Nothing Then
                    Response.Redirect("../Search/BillingSearch.aspx")
                Else
                    Response.Redirect("../Contact/ContactEdit.aspx?ContactId=" + Request.QueryString("ContactId") + "&Page=Contact&PanelToShow=Contact_Invoice.aspx")
                End If
            Case "Billing"
                Response.Redirect("../Billing/Billing.aspx?Page=Billing&SelTab=Project")
            Case "Billing_Projects"
                Response.Redirect("../Billing/Billing.aspx?Page=Billing&SelTab=Project")
            Case "Billing_Outstanding"
                Response.Redirect("../Billing/Billing.aspx?Page=Billing&SelTab=Outstanding")
            Case "Billing_History"
                Response.Redirect("../Billing/Billing.aspx?Page=Billing&SelTab=History")
            Case "Billing_Drafts"
                Response.Redirect("../Billing/Billing.aspx?Page=Billing&SelTab=Drafts")
            Case "Project_Invoices"
                Response.Redirect("../Project/ProjectDetailView.aspx?pid=" + Request.QueryString("pid") + "&Page=Project&PanelToShow=ProjectBilling.aspx&InnerLink=Invoices")
            Case "Project_Options"
                Response.Redirect("../Project/ProjectDetailView.aspx?pid=" + Request.QueryString("pid") + "&Page=Project&PanelToShow=ProjectBilling.aspx&InnerLink=Options")
            Case "Search"
                Response.Redirect("../Search/BillingSearch.aspx")
        End Select
    End Sub
#End Region

    ''' <summary>
    ''' An empty setting leaves the rows unsorted. Otherwise the header class is
    ''' restored on the saved column index.
    ''' </summary>
    Private Sub fp_getGridSortOrder()
        Dim ListSortStr As String
        Dim ListSortOrder As String
        Dim ColNum As Integer
        Try
            Dim ListControl As String = ""
            ' The key must match the one built in grdInvoices_Sorting.
            ListSortStr = "ListInvoiceListSortOrder" + "|" + Session("gs_user_Id")
            ListSortOrder = gf_GetSettings(ListControl, ListSortStr, "", "String")
            'If there is no sort order setting, clear all queries and set it to none. Else, apply the sort order settings
            If ListSortOrder = "" Then
                Me.ViewState("sortBy") = ("")
            Else
                ' A setting with fewer than three parts, or a non-numeric column, throws here. The
                ' empty Catch then leaves sortBy and the header classes as they were.
                Me.ViewState("sortBy") = ListSortOrder.Split("|")(2)
                ColNum = ListSortOrder.Split("|")(0)
                grdInvoices.Columns(ColNum).HeaderStyle.CssClass = ListSortOrder.Split("|")(1)
            End If

        Catch ex As Exception

        End Try
    End Sub


    Private Sub cmdFind_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles cmdFind.Click
        ' Calls lf_BindGrid with pFind set; the query-string check there decides whether quick
        ' find runs.
        lf_BindGrid(False, False, True)
    End Sub

    Private Sub fp_setGridtotalRecords(ByVal totalrec As Single)
        Try
            ' Reloads the saved sort so the header class is set again after binding, then passes
            ' the row count to the client-side total display.
            fp_getGridSortOrder()
            ScriptManager.RegisterStartupScript(Me, Me.GetType, "Tot", "gf_SetGridTotalRecords('grdInvoices', " & totalrec & ", 25)", True)
        Catch ex As Exception

        End Try
    End Sub
    Private Sub lnkPrintInvoicelist_Click(sender As Object, e As EventArgs) Handles lnkPrintInvoicelist.Click
        Dim ReportName As String
        Dim PrintFilterString As String
        Try
            ReportName = "Invoice List"
            ' Filters the report by the same quoted ID list the grid last stored in session, for
            ' example INVID IN ('g1','g2').
            PrintFilterString = "INVID IN (" & Session("invoiceIDs") & ")"
            ' PrintReport is expected to leave the report document in session under this name. The
            ' viewer receives the name URL-encoded because it contains a space.
            Dim sSessionName As String = "ReportDocument_" + ReportName
            ' A popup is registered only when PrintReport returns an empty string and the session
            ' entry exists.
            If report.PrintReport(ReportName, 0, Nothing, Nothing, Nothing, Nothing, False, PrintFilterString, "") = String.Empty Then
                If Not Session(sSessionName) Is Nothing Then
                    Page.ClientScript.RegisterClientScriptBlock(GetType(Reports), "MyWin", "<script language=Javascript>window.open('" & "../ReportCenter/ReportView.aspx?SessionName=" + Server.UrlEncode(sSessionName) & "','_Blank','" & "status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")
                End If
            End If

        Catch ex As Exception
            ' Any exception while printing shows one generic alert instead of an error page.
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), "PrintErr", "alert('The invoice list could not be printed.');", True)
        End Try
    End Sub

End Class
