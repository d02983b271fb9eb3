Imports System.IO
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports BQTimeLock2014Net

Partial Public Class ProjectGeneral
    Inherits System.Web.UI.Page

    Private Sub fp_AccruedCalculations()
        Dim vl_dblNetAccured, vl_dblCostToDate, vl_dblTotalAccuredProfit, vl_dblProfitability As Double
        Dim vl_strSql As String
        Dim vl_dt As DataTable
        Dim vl_blankProfit As Boolean = False

        ' Net To Date + Markup
        vl_strSql = "SELECT SUM(ISNULL(invoice_amount,0)) - SUM(ISNULL(tax_amount1, 0))- SUM(ISNULL(tax_amount2, 0)) As NetAccurued from invoice WHERE project_id = '" & Session("pid") & "'"
        vl_dt = New DataTable()
        vl_dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), vl_strSql)
        If (vl_dt.Rows.Count > 0) AndAlso (vl_dt.Rows(0)("NetAccurued") IsNot DBNull.Value) Then
            vl_dblNetAccured = vl_dt.Rows(0)("NetAccurued")
        Else
            vl_dblNetAccured = 0
        End If


        'Total Cost To Date
        vl_strSql = "select SUM(ISNULL(ISNULL(cost_rate, 0) * ISNULL(hours, 0), 0)) from time_expense WHERE project_id = '" & Session("pid") & "' AND UPPER(completion_image) NOT LIKE '%INCOMPLETE%'"
        vl_dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), vl_strSql)
        If (vl_dt.Rows.Count > 0) AndAlso (vl_dt.Rows(0)(0) IsNot DBNull.Value) Then
            vl_dblCostToDate = vl_dt.Rows(0)(0)
        Else
            vl_dblCostToDate = 0
        End If

        'Total Accured Profit
        vl_dblTotalAccuredProfit = vl_dblNetAccured - vl_dblCostToDate
        Dim vl_Sign
        If vl_dblTotalAccuredProfit < 0 Then
            vl_Sign = -1
        Else
            vl_Sign = 1
        End If

        'Profitability
        If vl_dblNetAccured = 0 Then
            vl_blankProfit = True
        Else
            If vl_blankProfit = False Then
                vl_dblProfitability = 1 - (vl_dblCostToDate / vl_dblNetAccured)
                If Not Double.IsNaN(vl_dblProfitability) AndAlso Not Double.IsInfinity(vl_dblProfitability) Then
                    vl_Sign = 1
                Else
                    vl_dblProfitability = 0
                    vl_blankProfit = False
                End If

            End If
        End If

        txtTotalCostToDate.Text = Math.Round(vl_dblCostToDate, 2)
        txtNetBillPlusMarkup.Text = Math.Round(vl_dblNetAccured, 2)
        txtTotalAccuredProfit.Text = Math.Round(vl_dblTotalAccuredProfit, 2)
        txtProfitability.Text = Math.Round(vl_dblProfitability * 100, 2)
        txtProfitability.Text &= "%"

    End Sub
    Private Sub fp_CashCalculations()

        Dim vl_dblNetAccured, vl_dblCostToDate, vl_dblTotalAccuredProfit, vl_dblProfitability, vl_dblProfitabilityValue As Double
        Dim vl_strSql As String
        Dim vl_dt As DataTable
        Dim vl_RetainerTaxAmount As Decimal
        Dim vl_blankProfit As Boolean

        vl_strSql = "SELECT SUM(ISNULL(ISNULL(cost_rate, 0) * ISNULL(hours, 0), 0)) from time_expense WHERE project_id = '" & Session("pid") & "' AND UPPER(completion_image) NOT LIKE '%INCOMPLETE%'"
        vl_dt = New DataTable()
        vl_dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), vl_strSql)
        If (vl_dt.Rows.Count > 0) AndAlso (vl_dt.Rows(0)(0) IsNot DBNull.Value) Then
            vl_dblCostToDate = vl_dt.Rows(0)(0)
        Else
            vl_dblCostToDate = 0
        End If

        vl_strSql = " SELECT SUM ( ROUND( CASE WHEN T.trans_type = 'Payment' THEN T.amount WHEN T.trans_type = 'Overpayment' THEN T.amount WHEN T.trans_type = 'Refund' THEN T.amount * -1 WHEN T.trans_type = 'Retainer' AND T1.flag_payment_from_retainer = 1  AND (t.flag_retainer_refund IS NULL OR t.flag_retainer_refund = 0) THEN T.amount ELSE NULL END ,2)) AS 'Payment' " & _
                    "FROM  [transaction_items] T LEFT JOIN [transaction_table] t1 ON t.trans_id = t1.trans_id WHERE T.project_id = '" & Session("pid").ToString & "' AND T.ol_client_id = 1 ;"


        vl_dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), vl_strSql)


        ' Net To Date + Markup
        vl_strSql = "SELECT  SUM(ISNULL(tax_amount1, 0))+ SUM(ISNULL(tax_amount2, 0)) As NetAccurued from invoice WHERE project_id = '" & Session("pid") & "'"
        vl_RetainerTaxAmount = Contact.ParseScalarDecimal(gf_ExecuteQueryScalar(vl_strSql, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection)) & "")
        If (vl_dt.Rows.Count > 0) AndAlso (vl_dt.Rows(0)(0) IsNot DBNull.Value) Then
            vl_dblNetAccured = vl_dt.Rows(0)(0)
        Else
            vl_dblNetAccured = 0
        End If

        Dim vl_Sign As Double

        If vl_dblNetAccured < 0 Then
            vl_Sign = -1
        Else
            vl_Sign = 1
        End If


        vl_dblTotalAccuredProfit = vl_dblNetAccured - vl_dblCostToDate - CDbl(vl_RetainerTaxAmount)
        If vl_dblNetAccured = 0 OrElse vl_dblNetAccured - CDbl(vl_RetainerTaxAmount) = 0 Then
            vl_dblProfitability = 1
            vl_blankProfit = True
        Else
            vl_dblProfitability = vl_dblCostToDate / (vl_dblNetAccured - (vl_RetainerTaxAmount))
        End If

        vl_dblProfitability = 1 - vl_dblProfitability


        If vl_blankProfit = False Then
            vl_dblProfitabilityValue = vl_dblProfitability
            vl_dblProfitability *= vl_Sign

        Else
            vl_dblProfitabilityValue = 0
            vl_blankProfit = False
        End If

        txtTotalCostToDate.Text = Math.Round(vl_dblCostToDate, 2)
        txtNetBillPlusMarkup.Text = Math.Round(vl_dblNetAccured, 2)
        txtTotalAccuredProfit.Text = Math.Round(vl_dblTotalAccuredProfit, 2)
        txtProfitability.Text = Math.Round(vl_dblProfitability * 100, 2)
        txtProfitability.Text &= "%"

    End Sub

    Protected Sub radioAccured_CheckedChanged(sender As Object, e As EventArgs) Handles radioAccured.CheckedChanged, radioCash.CheckedChanged

        refresh()


    End Sub

    Protected Sub lnkSaveMisc_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkSaveMisc.Click

        fp_SaveMisc()

    End Sub

    Protected Sub gridTeam_ItemCommand(source As Object, e As DataGridCommandEventArgs) Handles gridTeam.ItemCommand
        Try
            If e.CommandName = "Update" Then

                Dim vl_ProjectMember As New Project_member()
                vl_ProjectMember.project_member_id = Guid.Parse(e.Item.Cells(0).Text)
                Dim vl_useForProposal As CheckBox = DirectCast(e.Item.FindControl("chkFlagUse"), CheckBox)
                If vl_useForProposal.Checked = True Then
                    vl_ProjectMember.flag_use_for_proposal = 1
                Else
                    vl_ProjectMember.flag_use_for_proposal = 0
                End If
                vl_ProjectMember.Update_project_member(Guid.Parse(e.Item.Cells(0).Text))
                fp_bindPublications()
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub fp_project_docs()
        Try
            Dim sUNCPath As String
            Dim vl_strPath As String = ""

            'Code to Pick the Document Settings from The Document Def Table
            vl_strPath = Document.get_DocumentPath(Session("pid"), 0)
            Dim objNode As New TreeNode("Project Documents")
            tvProjectStructure.Nodes.Add(objNode)

            sUNCPath = vl_strPath
            If Directory.Exists(TimeLockRegLic.ff_LocalPath(sUNCPath)) Then

                FillChildNodes(sUNCPath, objNode, "ProjectDocs")
                tvProjectStructure.Nodes(0).Expand()


            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub FillChildNodes(ByVal pPath As String, ByVal node As TreeNode, Optional ByVal TreeViewName As String = "")
        Try
            Dim objDirInfo As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(pPath))

            For Each objSubDirInfo As DirectoryInfo In objDirInfo.GetDirectories
                Dim objSubNode As New TreeNode(objSubDirInfo.Name)

                If (objSubNode.Text.ToUpper = "EMAILATTACHMENTS") Or (objSubNode.Text = "_Temp") Or (objSubNode.Text = "Expense_Receipts") Then
                    Continue For
                End If

                objSubNode.Text = objSubDirInfo.Name
                objSubNode.Value = "folder^^" & objSubDirInfo.FullName & "^" & objSubDirInfo.Name & "^" & objSubDirInfo.CreationTime & "^0"

                node.ChildNodes.Add(objSubNode)

                FillChildNodes(pPath & "\" & objSubDirInfo.Name, objSubNode, TreeViewName)
                If TreeViewName = "" Then
                    fill_SubChildNodes(objSubDirInfo.FullName, objSubNode)
                End If

            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Sub fill_SubChildNodes(ByVal pPath As String, ByVal node As TreeNode)

        Dim objDirInfo As New DirectoryInfo(TimeLockRegLic.ff_LocalPath(pPath))
        Dim objSubNode As TreeNode

        For Each objFileInfo As FileInfo In objDirInfo.GetFiles

            objSubNode = New TreeNode(objFileInfo.Name)
            objSubNode.Text = objFileInfo.Name

            objSubNode.Value = "file^" & objFileInfo.Extension & "^" & objFileInfo.FullName & "^" & objFileInfo.Name & "^" & objFileInfo.CreationTime & "^" & objFileInfo.Length

            node.ChildNodes.Add(objSubNode)

        Next
    End Sub


    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOk.Click

        Try
            Dim vl_documentPath As String

            Dim vl_project_id As String
            Dim vl_project_Misc_id As String
            Dim vl_strSql As String
            Dim vl_sql As String

            vl_project_id = Session("pid").ToString

            If Not (tvProjectStructure.SelectedNode Is Nothing) Then
                vl_documentPath = hdnNodePath.Value.Replace("\", "")
                vl_documentPath = vl_documentPath.Replace("*|*", "\")
                vl_documentPath = Server.UrlDecode(vl_documentPath).Replace("'", "''")
            Else
                Exit Sub
            End If

            vl_strSql = "SELECT project_misc.project_misc_id FROM project_misc WHERE project_misc.project_id = '" & vl_project_id & "' ORDER BY project_misc.project_misc_id ASC"
            vl_project_Misc_id = gf_ExecuteQueryScalar(vl_strSql, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

            vl_sql = "SELECT document_id FROM document WHERE file_unc_path ='" & vl_documentPath & "'"
            vl_documentPath = gf_ExecuteQueryScalar(vl_sql, CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))

            If vl_project_Misc_id <> "" Then
                Dim objProjectMisc As New project_misc(vl_project_Misc_id)
                objProjectMisc.project_misc_id = Guid.Parse(vl_project_Misc_id)
                objProjectMisc.photo_folder_id = Guid.Parse(vl_documentPath)

                objProjectMisc.Update_project_misc(Guid.Parse(vl_project_Misc_id))

            Else

                Dim vl_ProjMiscId As Guid = Guid.NewGuid
                Dim objNewProjectMisc As New project_misc(vl_ProjMiscId.ToString)
                objNewProjectMisc.project_id = Guid.Parse(vl_project_id)
                objNewProjectMisc.photo_folder_id = Guid.Parse(vl_documentPath)
                objNewProjectMisc.ol_client_id = 1

                objNewProjectMisc.Insert_project_misc()

            End If

            ViewState("ProectPhotoId") = vl_documentPath
            fp_FillProjectPhotoGrid(vl_documentPath)

        Catch ex As Exception

        End Try

    End Sub


    Private Sub fp_FillProjectPhotoGrid(ByVal documentId As String)
        Try

            Dim vl_dt As DataTable
            Dim vl_str As String
            Dim vl_project_id As String


            vl_project_id = Session("pid").ToString
            vl_str = "SELECT  d.document_id , d.clc_file_type_icon, d.title as 'Title', d.description,file_unc_path,"
            vl_str = vl_str & "d.clc_file_type ,isNull(d.flag_use,0) as flag_use "
            vl_str = vl_str & "FROM document d,document_project b "
            vl_str = vl_str & "WHERE d.document_id = b.document_id  and b.project_id = '" & vl_project_id & "' "
            vl_str = vl_str & "and d.document_status = 'active' and d.is_folder is null AND d.clc_file_type='Image' "
            If Not Session("Mode") = "HOST" Then
                vl_str = vl_str & "AND d.parent_id is not null AND d.parent_id='" & documentId & "' ;"
            End If

            vl_dt = New DataTable()
            vl_dt = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlConnection), vl_str)
            gridProjectPhoto.DataSource = vl_dt
            gridProjectPhoto.DataBind()

        Catch ex As Exception

        End Try

    End Sub
    Private Sub gridProjectPhoto_ItemCommand(source As Object, e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles gridProjectPhoto.ItemCommand
        If e.CommandName = "Update" Then
            Dim objDoc As New Document()
            objDoc.document_id = Guid.Parse(e.Item.Cells(0).Text)
            Dim vl_useDoc As CheckBox = DirectCast(e.Item.FindControl("chkFlagUse"), CheckBox)

            objDoc.flag_use = -1 * vl_useDoc.Checked
            objDoc.Update_document(objDoc.document_id)


        End If

    End Sub

    Private Sub gridProjectPhoto_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles gridProjectPhoto.ItemDataBound

        If Not (e.Item.ItemType = ListItemType.Footer Or e.Item.ItemType = ListItemType.Header) Then
            Dim vl_str_Document_Summary_id As String
            vl_str_Document_Summary_id = e.Item.Cells(0).Text

            hdnDocumentId.Value = e.Item.Cells(0).Text & "^" & Server.UrlDecode(e.Item.Cells(2).Text.Replace("\", "/"))
            hdnDocumentId.Value = HttpUtility.UrlEncode(hdnDocumentId.Value)

            Try
                If Session("Mode") = "HOST" Then
                    DirectCast(e.Item.FindControl("lnkEditDoc"), Image).Attributes.Add("onclick", "javascript: __doPostBack('" & "downloadphoto" & "', '" & HttpUtility.JavaScriptStringEncode(Server.UrlDecode(e.Item.Cells(2).Text.Replace("\", "/"))) & "')")
                    DirectCast(e.Item.FindControl("lnkEditDoc"), Image).ToolTip = "download photo"
                    DirectCast(e.Item.FindControl("cmd_deleteDoc"), Image).Attributes.Add("onclick", "javascript:BtnCallType('" & hdnDocumentId.Value & "');return false;")
                Else

                    DirectCast(e.Item.FindControl("lnkEditDoc"), Image).Attributes.Add("onclick", "window.open('ProjectDocumentInfoView.aspx?docId=" & vl_str_Document_Summary_id & "','newwin','toolbar=no,menubar=no,scrollbars=no,statusbar=no,resizable:no,height=600,width=1080,left=80,top=50');")
                    If Session("DocSec")(0) = "0" Then
                        DirectCast(e.Item.FindControl("cmd_deleteDoc"), Image).Attributes.Add("onclick", "javascript: ShowSecurityMessage('Delete', 'Document');return false;")
                    Else
                        DirectCast(e.Item.FindControl("cmd_deleteDoc"), Image).Attributes.Add("onclick", "javascript:BtnCallType('" & hdnDocumentId.Value & "');return false;")
                    End If
                End If
            Catch ex As Exception
                DirectCast(e.Item.FindControl("cmd_deleteDoc"), Image).Attributes.Add("onclick", "javascript:BtnCallType('" & hdnDocumentId.Value & "');return false;")
            End Try

        End If

    End Sub
    Private Sub gridBasicServices_RowDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridBasicServices.RowDataBound
        If e.Row.DataItem Is Nothing Then Exit Sub
        Dim vl_DataItem As Object = e.Row.DataItem
        If ((vl_DataItem("node_has_children") & "") = "1") Then
            Dim gridrow As GridView = e.Row.FindControl("gridBasicServices1")
            gridrow.DataSource = ff_GridSource(True, "parent_id = '" & e.Row.DataItem("project_phase_id").ToString & "'")
            gridrow.DataBind()
        End If
    End Sub


    Public Function TruncateString(strText As String, truncteove As Integer) As String


        If strText.Length > truncteove Then
            Dim shortText As String = strText.Substring(0, truncteove - 3) & " ..."

            Return shortText
        Else
            Return strText

        End If



    End Function

    Public Sub gridBasicServicesN_RowBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs)
        If e.Row.DataItem Is Nothing Then Exit Sub
        Dim strGridName As String = (CType(sender, GridView)).ID
        Dim strChildGridNumber As String = strGridName.Substring(strGridName.Length - 1, 1)
        strGridName = strGridName.Replace(strChildGridNumber, strChildGridNumber + 1)
        If ((e.Row.DataItem("node_has_children") & "") = "1") Then
            Dim gridrow As GridView = e.Row.FindControl(strGridName)
            gridrow.DataSource = ff_GridSource(True, "parent_id = '" & e.Row.DataItem("project_phase_id").ToString & "'")
            gridrow.DataBind()

        End If

    End Sub
    Private Sub gridAdditionalServices_RowDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gridAdditionalServices.RowDataBound
        If e.Row.DataItem Is Nothing Then Exit Sub
        Dim vl_DataItem As Object = e.Row.DataItem
        If ((vl_DataItem("node_has_children") & "") = "1") Then
            Dim gridrow As GridView = e.Row.FindControl("gridAdditionalServices1")
            gridrow.DataSource = ff_GridSource(False, "parent_id = '" & e.Row.DataItem("project_job_code_id").ToString & "'")
            gridrow.DataBind()
        End If
    End Sub


    Public Sub gridAddlServicesN_RowBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs)
        If e.Row.DataItem Is Nothing Then Exit Sub
        Dim strGridName As String = (CType(sender, GridView)).ID
        Dim strChildGridNumber As String = strGridName.Substring(strGridName.Length - 1, 1)
        strGridName = strGridName.Replace(strChildGridNumber, strChildGridNumber + 1)
        If ((e.Row.DataItem("node_has_children") & "") = "1") Then
            Dim gridrow As GridView = e.Row.FindControl(strGridName)
            gridrow.DataSource = ff_GridSource(False, "parent_id = '" & e.Row.DataItem("project_job_code_id").ToString & "'")
            gridrow.DataBind()


        End If

    End Sub
    Private Sub fp_ActiveInactiveContacts(ByVal Type As String)
        Try
            Dim vl_arrContactId() As String
            Dim vl_ProjectContact As New project_contact
            Dim vl_statusFlag As Integer
            Dim vl_counter As Integer

            If Type = "Active" Then
                vl_statusFlag = 1
            ElseIf Type = "InActive" Then
                vl_statusFlag = 0
            End If

            vl_arrContactId = hdnActiveInactive.Value.Split(CChar("^"))
            For vl_counter = 0 To vl_arrContactId.Length - 1
                If (vl_arrContactId(vl_counter) <> "") Then
                    vl_ProjectContact.is_active = vl_statusFlag
                    vl_ProjectContact.project_contact_id = Guid.Parse(vl_arrContactId(vl_counter))
                    vl_ProjectContact.Update_project_contact(vl_ProjectContact.project_contact_id)
                End If
            Next
            If (vl_arrContactId.Length <= 1) And (vl_arrContactId(0) = "") Then

            Else
                fb_bindGridContact()

            End If
        Catch ex As Exception

        End Try
    End Sub

    Protected Sub btnActive_Click(sender As Object, e As EventArgs) Handles btnActive.Click
        fp_ActiveInactiveContacts("Active")
    End Sub

    Protected Sub btniInactive_Click(sender As Object, e As EventArgs) Handles btniInactive.Click
        fp_ActiveInactiveContacts("InActive")
    End Sub

End Class
