Option Explicit On

Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data

Partial Public Class Reports
    Inherits System.Web.UI.Page

    Private Function fp_SelectAddressToUse()

        Dim sSql As String = "SELECT * FROM report WHERE report_id = '" & Session("Reports_report_id").ToString() & "'"
        Dim rd As SqlDataReader
        Dim sReportName As String
        Dim oSQL As New SQLNative
        Dim strAddressTypes() As String
        Dim arayIsDefaultType() As Integer


        If Me.ViewState("CustomReportSelected") = True Then
            rd = oSQL.ExecuteSqlReader(sSql)
            rd.Read()
        End If

        If Me.ViewState("CustomReportSelected") = True Then
            sReportName = report.GetReportName(Session("Reports_Parent_report_id").ToString())
        Else
            sReportName = report.GetReportName(Session("Reports_report_id").ToString())
        End If


        Select Case sReportName

            Case ("Avery 5160"), ("Avery 5161"), ("Avery 5162"), ("Avery 5164"), ("Avery 5660"), ("Address Book"), ("Contact List")

                strAddressTypes = {"Billing", "Mailing", "Directory"}

                If Me.ViewState("CustomReportSelected") = True Then
                    Dim asplitvalues() As String = rd("mreports_param09").ToString().Split(",")
                    ReDim arayIsDefaultType(2)

                    If asplitvalues IsNot Nothing And asplitvalues.Length > 1 Then
                        If asplitvalues.Length >= 1 Then
                            arayIsDefaultType(0) = asplitvalues(0)
                        End If

                        If asplitvalues.Length >= 2 Then
                            arayIsDefaultType(1) = asplitvalues(1)
                        End If

                        If asplitvalues.Length >= 3 Then
                            arayIsDefaultType(2) = asplitvalues(2)
                        End If
                    End If
                Else
                    arayIsDefaultType = {0, 1, 0}
                End If

                fp_FillAddressToUseGrid(strAddressTypes, arayIsDefaultType, True)

            Case Else

                fp_FillAddressToUseGrid(strAddressTypes, arayIsDefaultType, False)

        End Select
        If rd IsNot Nothing Then rd.Close()

    End Function
    Private Function fp_ChangeCheckBoxlbl(Optional pShowOutstanding As String = "00000000-0000-0000-0000-000000000000")

        lblShowHide.Visible = False
        chkShowHide.Visible = False

        Select Case Session("Reports_report_id")

            Case "00000017-0000-0000-0000-000000000000"

                lblShowHide.Text = "Show Additional Services"
                lblShowHide.Visible = True
                chkShowHide.Visible = True
                chkShowHide.Checked = True

            Case "00000001-0000-0000-0000-000000000000", "00000008-0000-0000-0000-000000000000", "00000113-0000-0000-0000-000000000000", "00000114-0000-0000-0000-000000000000"

                lblShowHide.Text = "Show Outstanding Only"
                lblShowHide.Visible = True
                chkShowHide.Visible = True
                chkShowHide.Checked = True

        End Select

        Select Case pShowOutstanding
            Case "00000001-0000-0000-0000-000000000000", "00000008-0000-0000-0000-000000000000", "00000113-0000-0000-0000-000000000000", "00000114-0000-0000-0000-000000000000"

                lblShowHide.Text = "Show Outstanding Only"
                lblShowHide.Visible = True
                chkShowHide.Visible = True
                chkShowHide.Checked = True

        End Select

    End Function
    Protected Sub fp_BindCustomReports()

        Dim sSql As String


        If tvStandardReports.SelectedNode Is Nothing Then
            Exit Sub
        End If

        sSql = "SELECT report.report_id, name, output_format,foundset_size,foundset_use FROM report WHERE report.parent_id = " & "'" & tvStandardReports.SelectedNode.Value & "' "
        '---- ONLY SHOW REPORTS THAT HAVE A SQL QUERY DEFINED, DON'T SHOW THE REPORT HEADERS ------
        sSql &= "AND (SELECT (CASE WHEN sql_query IS NULL THEN NULL ELSE 'X' END) FROM report WHERE report_id=" & "'" & tvStandardReports.SelectedNode.Value & "') IS NOT NULL "


        If ddCustomReports.SelectedValue = "private" Then
            sSql &= "AND (report.flag_public IS NULL OR report.flag_public = 0) "
            sSql &= "AND report.ol_client_id = " & Session("gs_ol_client") & " AND report.user_id = '" & Session("gs_user_id") & "' "
            sSql &= "ORDER BY report.name ASC;"

        ElseIf ddCustomReports.SelectedValue = "public" Then
            sSql &= "AND report.flag_public = 1 "
            sSql &= "AND report.ol_client_id = " & Session("gs_ol_client") & " AND report.user_id IS NOT NULL "
            sSql &= "ORDER BY report.name ASC;"

        ElseIf ddCustomReports.SelectedValue = "all" Then
            sSql &= "AND report.ol_client_id = " & Session("gs_ol_client") & " "
            sSql &= "AND "
            sSql &= "((report.flag_public = 1 "
            sSql &= "AND report.user_id IS NOT NULL) "
            sSql &= "OR report.user_id = '" & Session("gs_user_id") & "') "
            sSql &= "ORDER BY report.name ASC;"
        Else
            sSql &= "AND 1=2 "
        End If

        ViewState("strCustomRptGrdSQL") = sSql

        gridCustomReports.DataSource = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), sSql)
        gridCustomReports.DataBind()

        If Me.ViewState("CustomReportSelected") = False Then
            gridCustomReports.SelectedIndex = -1
        End If

    End Sub
    Private Sub fp_PopulateRootLevel()
        Dim sSql As String
        Dim dt As DataTable
        sSql = "SELECT report_id,name,(SELECT COUNT(*) FROM report WHERE parent_id=R.report_id) childnodecount, CASE WHEN sql_query IS NULL then 1 ELSE 2 END as Heading FROM report R WHERE parent_id IS NULL AND name is not null AND ISNULL(IsCustom, 0)<>2"
        dt = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), sSql)
        fp_PopulateNodes(dt, tvStandardReports.Nodes, False)
    End Sub
    Private Sub fp_PopulateNodes(ByVal dt As DataTable, ByVal nodes As TreeNodeCollection, ByVal bIsSub As Boolean)
        Dim tb As DataRow
        Dim tn As TreeNode
        Dim sHiddenReportIDs As String

        For Each tb In dt.Rows
            tn = New TreeNode
            tn.Text = tb("name").ToString()
            tn.Value = tb("report_id").ToString()
            tn.SelectAction = TreeNodeSelectAction.SelectExpand
            If Session("Mode").ToString().ToUpper() = "HOST" Then
                sHiddenReportIDs = "00000081-0000-0000-0000-000000000000, 00000019-0000-0000-0000-000000000000, 0000000f-0000-0000-0000-000000000000"
                If sHiddenReportIDs.Contains(tn.Value) Then
                    Continue For
                End If
            End If

            If bIsSub = True AndAlso tb("IsAllowed") = 0 And tb("Heading") = 2 Then
                'dont add to the collection
            Else
                nodes.Add(tn)
                If CInt(tb("childnodecount")) > 0 And CInt(tb("Heading")) = 1 Then
                    fp_PopulateSubLevel(tn.Value, tn)
                End If
            End If
        Next
    End Sub
    Public Sub fp_SelectNode(ByVal lsValuePath As String, Optional ByVal pIsParent As Boolean = True)

        Dim tnView As TreeNode


        If pIsParent = False Then

            Dim arNode() As String = lsValuePath.Split("/")
            For i As Integer = 0 To arNode.Length - 2
                tvStandardReports.FindNode(arNode(0)).Expand()

                arNode(0) = arNode(0) & "/" & arNode(i + 1)
            Next

        End If

        tnView = tvStandardReports.FindNode(lsValuePath)
        tnView.Selected = True

    End Sub
    Private Sub fp_PopulateSubLevel(ByVal pParent_id As String, ByVal pParentNode As TreeNode)
        Dim sSql As String

        sSql = "select r.report_id, Case WHEN flag_system=0 AND IsCustom =1 THEN r.title else r.name END AS name,(SELECT COUNT(*) FROM report WHERE parent_id=R.report_id) childnodecount, CASE WHEN sql_query IS NULL then 1 ELSE 2 END as Heading, ISnull(usg.is_allowed, 0) AS IsAllowed from user_table u inner join [security_group] sg on u.security_group_id=sg.security_group_id inner join [user_security_report] usg on u.user_id=usg.user_id inner join report r on usg.report_id=r.report_id where parent_id='" & pParent_id & "' AND u.user_id= '" & System.Web.HttpContext.Current.Session("gs_user_id") & "' Order By name;"

        Dim dt As DataTable = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), sSql)
        Dim rd As DataRow

        If System.Web.HttpContext.Current.Session("Mode") = "HOST" Then
            For Each rd In dt.Select
                If rd.Item(1).ToString.ToUpper.StartsWith("LABELS AND ENVELOPES") Then
                    rd.Delete()
                End If
            Next
            dt.AcceptChanges()
        End If

        fp_PopulateNodes(dt, pParentNode.ChildNodes, True)

    End Sub

    Private Sub gridCustomReports_DeleteCommand(source As Object, e As DataGridCommandEventArgs) Handles gridCustomReports.DeleteCommand

        Dim pDeleteReportID As String
        Dim lorpt As report = New report

        pDeleteReportID = e.Item.Cells(0).Text

        'Delete this report
        lorpt.Delete_report(Guid.Parse(pDeleteReportID))

        gridCustomReports.DataSource = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), ViewState("strCustomRptGrdSQL"))
        gridCustomReports.DataBind()

        'sync report name

        Session("Reports_report_id") = tvStandardReports.SelectedNode.Value
        lblReportName.Text = report.GetReportName(Session("Reports_report_id").ToString())

    End Sub
    Private Function fp_IsSQLFliterReady()
        'list all the report ids that needs to activate SQL Filter
        Select Case Session("Reports_report_id").ToString().ToUpper()
            Case "00000105-0000-0000-0000-000000000000", "00000107-0000-0000-0000-000000000000", "00000029-0000-0000-0000-000000000000", "0000002C-0000-0000-0000-000000000000", "0000002D-0000-0000-0000-000000000000", "0000002E-0000-0000-0000-000000000000", "0000002F-0000-0000-0000-000000000000", "00000030-0000-0000-0000-000000000000", "00000079-0000-0000-0000-000000000000", "00000085-0000-0000-0000-000000000000", "00000093-0000-0000-0000-000000000000"
                Return True
            Case Else
                Return False
        End Select
    End Function
    Private Sub fp_ProjectStatus()

        Dim sReportName As String = ""
        Dim sSql As String = "SELECT mreports_param10 FROM report WHERE report_id = '" & Session("Reports_report_id").ToString() & "'"
        Dim rd As SqlDataReader
        Dim osql As SQLNative

        If Me.ViewState("CustomReportSelected") = True Then
            osql = New SQLNative
            rd = osql.ExecuteSqlReader(sSql)
            rd.Read()
        End If

        If Me.ViewState("CustomReportSelected") = True Then
            sReportName = report.GetReportName(Session("Reports_Parent_report_id").ToString())
        Else
            sReportName = report.GetReportName(Session("Reports_report_id").ToString())
        End If

        Select Case sReportName

            Case ("Accounts Receivable Report"), ("Bill Statement"), ("Billing Summary"), ("Contact Bills List"), ("Contact Transactions List"), ("Detail Bill Report"), ("Payments"), ("Retainer Report"), ("Transactions"), ("Accounts Receivable 8 Steps"), ("Accounts Receivable Detail"), ("Work In Hand"), ("Billing Analysis"), ("Cash Receipts YTD Comparison"), ("WIP with AR Aging"), ("WIP Reconciliation"), ("Credit Memo")

                If Me.ViewState("CustomReportSelected") = True Then
                    If rd.HasRows() Then
                        ddProjectStatus.SelectedIndex = rd("mreports_param10").ToString()
                    End If
                Else
                    ddProjectStatus.SelectedIndex = 0
                End If
                ddProjectStatus.Visible = True
                lblProjectStatus.Visible = True

            Case Else
                ddProjectStatus.Visible = False
                lblProjectStatus.Visible = False

        End Select
        If rd IsNot Nothing Then rd.Close()

    End Sub
    Private Sub fp_SelectGeneralDateRange()

        Dim sReportName As String = ""
        Dim sSql As String = "SELECT mreports_param11 FROM report WHERE report_id = '" & Session("Reports_report_id").ToString() & "'"
        Dim rd As SqlDataReader
        Dim osql As SQLNative

        If Me.ViewState("CustomReportSelected") = True Then
            osql = New SQLNative
            rd = osql.ExecuteSqlReader(sSql)
            rd.Read()
        End If

        If Me.ViewState("CustomReportSelected") = True Then
            sReportName = report.GetReportName(Session("Reports_Parent_report_id").ToString())
        Else
            sReportName = report.GetReportName(Session("Reports_report_id").ToString())
        End If

        Select Case sReportName

            Case ("Profitability - Accrued"), ("Profitability - Accrued With Expenses"), ("Profitability - Cash"), ("Profitability - Cash With Expenses"), ("Employee Performance"), ("WIP Reconciliation")

                If Me.ViewState("CustomReportSelected") = True AndAlso rd.HasRows AndAlso rd("mreports_param11").ToString().Contains("|") Then
                    drsstart_date_ft.FromDate = rd("mreports_param11").ToString().Split("|")(0)
                    drsstart_date_ft.ToDate = rd("mreports_param11").ToString().Split("|")(1)
                End If

                lblDateRange.Visible = True
                drsstart_date_ft.Visible = True

            Case Else
                lblDateRange.Visible = False
                drsstart_date_ft.Visible = False

        End Select
        If rd IsNot Nothing Then rd.Close()

    End Sub

    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        Call AOCulture.gf_ApplyFormat(AOCulture.Format.Date, txtASOFDate)
    End Sub
End Class
