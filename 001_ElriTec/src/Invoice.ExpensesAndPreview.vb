Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Web
Imports Infragistics.WebUI.UltraWebGrid
Imports System.IO
Imports System.Web.UI
Imports BQTimeLock2014Net.DocumentSecurity
Imports System.Linq
Imports CrystalDecisions.Shared

Partial Public Class Invoice


    Private Shared Function applyExpMarkup(ByRef objInv As Invoice)
        Dim expenseMarkup_amount_per_item As Decimal
        Dim expenseMarkup_total As Decimal = 0
        Dim tbl As New DataTable
        Dim qry As String
        Dim cnLocal As SqlClient.SqlConnection
        Dim obj As SQLNative = New SQLNative
        qry = "SELECT time_expense_id, flag_markup, invoiced_amount FROM time_expense WHERE time_expense_id IN(" & objInv.expenseSQLQuery & ")"
        cnLocal = HttpContext.Current.Session.Item("cnGlobal")
        tbl = gf_GetDataTable2(cnLocal, qry)
        If Not tbl Is Nothing Then
            For i As Integer = 0 To (tbl.Rows.Count - 1)
                '=== added Flag_markup
                If objInv.expense_markup_by = Expense_markup_by_Options.Percentage And tbl.Rows(i)("flag_markup") & "" = "1" Then ' this condition is newly inserted so this code is no more compatible with the previous version of the software
                    expenseMarkup_amount_per_item = (tbl.Rows(i)("invoiced_amount") * objInv.expenseMarkup)
                ElseIf objInv.expense_markup_by = Expense_markup_by_Options.Flat And tbl.Rows(i)("flag_markup") & "" = "1" And tbl.Rows(i)("invoiced_amount") & "" <> "0" Then
                    expenseMarkup_amount_per_item = objInv.expenseMarkup
                Else
                    expenseMarkup_amount_per_item = 0
                End If
                expenseMarkup_total = expenseMarkup_total + expenseMarkup_amount_per_item


                qry = "UPDATE time_expense SET markup = " & expenseMarkup_amount_per_item & " WHERE time_expense_id = '" & tbl.Rows(i).Item("time_expense_id").ToString & "'"
                obj.ExecuteSql(qry, False)
            Next

        End If

        objInv.expense_markup_amount = Convert.ToDouble(expenseMarkup_total)

        Return True
    End Function

    Private Shared Function applyTax_expense(ByRef objInv As Invoice)
        Dim tbl As New DataTable
        Dim qry As String
        Dim cnLocal As SqlClient.SqlConnection
        Dim tax1 As Double
        Dim tax2 As Double
        Dim tax1_total As Double
        Dim tax2_total As Double

        qry = "SELECT  time_expense_id, isnull(invoiced_amount,0) as invoiced_amount, slip_type_id, isnull(tax1,0) as tax1, isnull(tax2,0) as tax2, isnull(markup,0) as markup FROM time_expense WHERE time_expense_id IN(" & objInv.expenseSQLQuery & ")"
        cnLocal = HttpContext.Current.Session.Item("cnGlobal")
        tbl = gf_GetDataTable2(cnLocal, qry)
        If Not tbl Is Nothing Then
            For i As Integer = 0 To (tbl.Rows.Count - 1)
                applyTax(tbl.Rows(i), objInv)
                tax1 = objInv.tax1
                tax2 = objInv.tax2
                tax1_total = tax1_total + tax1
                tax2_total = tax2_total + tax2
            Next
        End If


        objInv.expenseTax1 = tax1_total
        objInv.expenseTax2 = tax2_total
        objInv.expenseTaxTotal = tax1_total + tax2_total

        Return True
    End Function


    Private Shared Function getTotal_expense(ByRef objInv As Invoice)
        Dim obj As New SQLNative
        Dim tbl As New DataTable
        Dim qry As String
        Dim cnLocal As SqlClient.SqlConnection
        Dim expenseTotal As Decimal
        qry = "SELECT time_expense_id, ISNULL(invoiced_amount,0) As invoiced_amount, ISNULL(markup,0) As markup FROM time_expense WHERE time_expense_id IN(" & objInv.expenseSQLQuery & ")"
        cnLocal = HttpContext.Current.Session.Item("cnGlobal")
        tbl = gf_GetDataTable2(cnLocal, qry)
        If Not tbl Is Nothing Then
            For i As Integer = 0 To (tbl.Rows.Count - 1)
                qry = "UPDATE time_expense SET invoiced_amount = "
                tbl.Rows(i).Item("invoiced_amount") += tbl.Rows(i).Item("markup")
                expenseTotal += tbl.Rows(i).Item("invoiced_amount")
                If tbl.Rows(i).Item("markup") IsNot DBNull.Value Then
                    qry += tbl.Rows(i).Item("invoiced_amount").ToString
                    qry += " WHERE time_expense_id = '" & tbl.Rows(i).Item("time_expense_id").ToString & "'"
                    obj.ExecuteSql(qry, False)
                End If
            Next
        End If
        objInv.expenseTotal = Convert.ToDouble(expenseTotal)
        objInv.expenseTotal_withTax = objInv.expenseTotal + objInv.expenseTaxTotal
        Return True
    End Function



    Public Shared Function gf_PreviewInvoice(ByVal pInvNo As String) As Boolean
        ' Desc     : Called from PDF/RTF/Report icons from list 
        Dim rptObj As New report
        Dim tbl As DataTable = New DataTable
        Dim currentPage As System.Web.UI.Page = New System.Web.UI.Page
        Dim strQry As String
        currentPage = HttpContext.Current.Handler

        HttpContext.Current.Session("Temp_InvNum") = pInvNo
        HttpContext.Current.Session("IR_InvNum") = pInvNo
        HttpContext.Current.Session("ViewOption") = "VIEWER"
        HttpContext.Current.Session("CalledFrom") = "Invoices"

        ''get legacy values

        Dim legacyFileName As String
        strQry = "select invoice_filename, is_legacy_invoice, project_number,flag_finalized,flag_draft from invoice WHERE "
        strQry = strQry & "invoice_number='" & Replace(pInvNo, "'", "''") & "'"
        Dim versionLegacy As String
        tbl = gf_GetDataTable2(CType(HttpContext.Current.Session.Item("cnGlobal"), SqlClient.SqlConnection), strQry)

        If Not (tbl Is Nothing) AndAlso tbl.Rows.Count <> 0 Then

            versionLegacy = tbl.Rows(0)("is_legacy_invoice").ToString()
            If versionLegacy = "1" Then
                legacyFileName = tbl.Rows(0)("invoice_filename").ToString()
                Dim fullpathname As String
                If tbl.Rows(0)("flag_finalized").ToString = "1" Then
                    fullpathname = "\Finalized\" & tbl.Rows(0)("project_number").ToString & "\"
                End If

                If tbl.Rows(0)("flag_draft").ToString = "1" Then
                    fullpathname = "\Drafts\"
                End If
                strQry = "SELECT invoices_path_pc, invoices_path_mac FROM invoice_defaults"
                tbl = gf_GetDataTable2(CType(HttpContext.Current.Session.Item("cnGlobal"), SqlClient.SqlConnection), strQry)
                If Not tbl Is Nothing AndAlso tbl.Rows.Count > 0 Then
                    Dim subFolder As String = fullpathname
                    fullpathname = tbl.Rows(0).Item("invoices_path_pc").ToString & fullpathname & legacyFileName
                    If fullpathname <> "" Then
                        Dim obj As New FileInfo(fullpathname)

                        If (obj.Exists) Then
                            legacyFileName = fullpathname
                        Else
                            fullpathname = tbl.Rows(0).Item("invoices_path_mac").ToString.Replace("/", "\") & If(String.IsNullOrEmpty(subFolder), "\", subFolder) & legacyFileName
                            obj = New FileInfo(fullpathname)
                            If obj.Exists Then
                                legacyFileName = fullpathname
                            Else

                                legacyFileName = ""
                            End If
                        End If

                    End If
                    If legacyFileName <> "" Then
                        Document.gf_DownloadFile(currentPage, legacyFileName, "")
                        Return True
                    End If
                End If
            End If

        End If

        strQry = "select PB.invoice_output, file_name, is_invoice, flag_include_statement, P.project_number, P.project_id, " & _
                 "(SELECT TOP 1 [file_name] FROM pref_document_template WHERE ol_client_id = " & HttpContext.Current.Session.Item("gs_ol_client") & " AND (is_invoice = 1 OR is_invoice = 2) AND ISNULL([is_system_folder],0) <> 1) As alt_file_name from " & _
                 "invoice_options PB LEFT JOIN pref_document_template PDT " & _
                 "ON PB.invoice_report=PDT.pref_document_template_id INNER JOIN project P ON PB.project_id=P.project_id " & _
                 "where PB.project_id=(select top(1) project_id from invoice where invoice_number='" & Replace(pInvNo, "'", "''") & "') " & _
                 "AND PB.invoice_id = (SELECT invoice_id FROM invoice WHERE invoice_number = '" & Replace(pInvNo, "'", "''") & "')"

        tbl = gf_GetDataTable2(HttpContext.Current.Session.Item("cnGlobal"), strQry)
        If tbl Is Nothing OrElse tbl.Rows.Count = 0 Then
            Return False
        End If

        If tbl.Rows(0).Item("invoice_output").ToString = "" Then
            ' Else Set the default report based on TYPE Invoice
            strQry = "SELECT TOP 1 pref_document_template_id FROM pref_document_template WHERE ol_client_id = " & HttpContext.Current.Session.Item("gs_ol_client") & " AND (is_invoice = 1) AND ISNULL([is_system_folder],0) <> 1"
            Dim invoiceReportID As String = gf_ExecuteQueryScalar(strQry, CType(HttpContext.Current.Session.Item("cnGlobal"), SqlClient.SqlConnection))
            If invoiceReportID <> "" Then
                strQry = "UPDATE project_bill SET invoice_report = '" & invoiceReportID & "' WHERE project_id = '" & tbl.Rows(0).Item("project_id").ToString & "'"
                gf_ExecuteQuery(CType(HttpContext.Current.Session.Item("cnGlobal"), SqlConnection), strQry)
            End If
        End If
        'CONVERT THE InvoiceOUTPUT TYPE 
        Dim strTemp As String = tbl.Rows(0).Item("invoice_output").ToString

        If IsNumeric(strTemp) Then
            If strTemp = "0" Then
                rptObj.sViewOption = "PDF"
                HttpContext.Current.Session.Item("ViewOption") = "PDF"
            ElseIf strTemp = "1" Then
                rptObj.sViewOption = "RTF"
                HttpContext.Current.Session.Item("ViewOption") = "RTF"
            Else
                rptObj.sViewOption = "VIEWER"
                HttpContext.Current.Session.Item("ViewOption") = "VIEWER"
            End If
        End If
        '#######START MULTIPLE INVOICE#################
        strTemp = tbl.Rows(0).Item("is_invoice").ToString
        HttpContext.Current.Session("isCustomInvoice") = False
        ' added to configure reports format
        HttpContext.Current.Session.Item("isCustomReport") = "False"
        If strTemp = "2" Then 'custom invoice
            If HttpContext.Current.Session("Mode") = "HOST" Then
                HttpContext.Current.Session("isCustomInvoice") = True
                rptObj.ReportPath = HttpContext.Current.Session.Item("UPLOADPATH") + HttpContext.Current.Session.Item("DBID") + "\" + "Custom Reports\" & tbl.Rows(0).Item("file_name").ToString & ".rpc"
            Else
                rptObj.ReportPath = "..\Reports\Custom\" & tbl.Rows(0).Item("file_name").ToString & ".rpc"
            End If
        Else
            Dim strFileType As String
            Dim strFileName As String
            Try
                Dim _type As Byte = 0
                If tbl.Rows(0).Item("file_name").ToString.ToUpper.Contains(".RTF") Then
                    _type = 1
                ElseIf tbl.Rows(0).Item("file_name").ToString.ToUpper.Contains(".RPC") Then
                    _type = 2
                End If

                If _type <> 0 Then
                    strFileType = tbl.Rows(0).Item("file_name").ToString.ToUpper
                    If _type = 1 Then
                        strFileName = ".RTF"
                    ElseIf _type = 2 Then
                        strFileName = ".RPC"
                    End If

                    gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "update pref_document_template set file_name=REPLACE(upper(file_name),'" & strFileName & "','') where UPPER(file_name) ='" & strFileType.Replace("'", "''") & "'")
                    tbl.Rows(0).Item("file_name") = strFileType.Replace(strFileName, "")
                End If
            Catch ex As Exception

            End Try
            'end RTF
            If tbl.Rows(0).Item("file_name").ToString = String.Empty Then
                rptObj.ReportPath = "..\Reports\" + tbl.Rows(0).Item("alt_file_name").ToString + ".rpc"
            Else
                rptObj.ReportPath = "..\Reports\" & tbl.Rows(0).Item("file_name").ToString & ".rpc"
            End If
        End If

        HttpContext.Current.Session("CalledFrom") = "Invoices"
        Try
            rptObj.Load_report(Nothing, 0, Nothing, Nothing, False, Nothing, True, "", "")
        Catch ex As Exception
            Alert.Show(ex.Message)
            HttpContext.Current.Session("AbortTemplateLoad") = True
            Return False
        End Try
        '#######END MULTIPLE INVOICE#################

        HttpContext.Current.Session.Item("InvoicePDF") = rptObj.RptDoc_view_report
        ' Invoice Statement
        'If includeinvoicestatment flags is set
        strTemp = tbl.Rows(0)("flag_include_statement") & ""
        If strTemp = "1" Then
            'get invoice statement file name
            Dim strStmtName As String = "Invoice Statement"
            Dim nKeyCode As String = 0
            Dim strWhereClause As String = "{Report_DataTable.PROJNO}=" & Chr(34) & tbl.Rows(0).Item("project_number").ToString & Chr(34) & " And {Report_DataTable.INVNO} <> " & Chr(34) & pInvNo & Chr(34)
            Dim strSessionName As String = "ReportDocument_" & strStmtName
            currentPage = New System.Web.UI.Page
            currentPage = HttpContext.Current.Handler
            If report.PrintReport(strStmtName, CType(nKeyCode, Short), strWhereClause, Nothing, Nothing, Nothing, False, "", "") = String.Empty Then
                HttpContext.Current.Session("CalledFrom") = "Invoices"
                HttpContext.Current.Session.Item("ViewOption") = rptObj.sViewOption
                If Not HttpContext.Current.Session(strSessionName) Is Nothing Then

                    Dim rptParametersStmt As String = "CalledFrom=REPORTS^"
                    rptParametersStmt += "ViewOption=VIEWER"

                    Dim rptUrl As String = "../ReportCenter/ReportView.aspx?SessionName=" & System.Web.HttpUtility.UrlEncode(strSessionName) & "*Test2*status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1*width=900"
                    currentPage.ClientScript.RegisterClientScriptBlock(GetType(ProjectOptions), "MyWin2", "<script language='javascript'> CallMultipileReports('" & rptUrl & "','" & rptParametersStmt & "',1);</script>")
                End If
            End If
        End If

        Return True
    End Function

    Public Shared Function gf_BulkPreviewInvoice(ByVal pInvNo() As String) As Boolean
        ' Desc     : Called from PDF/RTF/Report icons from list 
        Dim rptObj As New report
        Dim tbl As DataTable = New DataTable
        Dim currentPage As System.Web.UI.Page = New System.Web.UI.Page
        Dim colFilteredRows() As DataRow
        Dim rw As DataRow
        Dim colRW() As DataRow
        Dim rptCtr As Integer
        Dim sqlWhere As String
        currentPage = HttpContext.Current.Handler

        HttpContext.Current.Session("ViewOption") = "VIEWER"
        HttpContext.Current.Session("CalledFrom") = "Invoices"


        rptObj.sViewOption = "VIEWER"
        HttpContext.Current.Session("ViewOption") = "VIEWER"


        Dim strQry As String


        Dim i As Integer

        For i = 0 To pInvNo.Length - 1


            If pInvNo(i) Is Nothing Then
                Continue For
            Else
                sqlWhere = sqlWhere & "'" & Replace(pInvNo(i), "'", "''") & "',"
            End If
        Next

        If String.IsNullOrEmpty(sqlWhere) Then
            Return False
        End If
        sqlWhere = sqlWhere.Substring(0, sqlWhere.Length - 1)
        strQry = "SELECT DISTINCT invoice_report, file_name, is_invoice, 1 As RowSel from invoice_options PB INNER JOIN pref_document_template PDT ON PB.invoice_report = PDT.pref_document_template_id"
        tbl = gf_GetDataTable2(HttpContext.Current.Session.Item("cnGlobal"), strQry)
        If tbl Is Nothing OrElse tbl.Rows.Count = 0 Then
            Return False
        End If
        colFilteredRows = tbl.Select("RowSel=1")


        strQry = "SELECT invoice_report, flag_include_statement, invoice_number FROM invoice_options PB INNER JOIN invoice I ON PB.invoice_id = I.invoice_id WHERE I.invoice_number IN (" & sqlWhere & ")"

        tbl = gf_GetDataTable2(HttpContext.Current.Session.Item("cnGlobal"), strQry)
        If tbl Is Nothing OrElse tbl.Rows.Count = 0 Then
            Return False
        End If


        Dim strTemp As String
        Dim strInvNos As String


        For Each rw In colFilteredRows
            colRW = tbl.Select("invoice_report = '" & rw.Item("invoice_report").ToString & "'")

            strInvNos = ""
            For Each rw2 As DataRow In colRW
                If strInvNos <> String.Empty Then strInvNos = strInvNos & " OR "
                strInvNos = strInvNos & "{invoice.invoice_number}=" & Chr(34) & rw2.Item("invoice_number") & Chr(34)
            Next

            If strInvNos = String.Empty Then
                Continue For
            End If


            strTemp = rw.Item("is_invoice").ToString
            If strTemp = "2" Then
                rptObj.ReportPath = "..\Reports\Custom\" & rw.Item("file_name").ToString & ".rpc"
            Else
                rptObj.ReportPath = "..\Reports\" & rw.Item("file_name").ToString & ".rpc"
            End If

            rptObj.Load_report(strInvNos, 0, Nothing, Nothing, False, Nothing, True, "", "")
            '#######END MULTIPLE INVOICE#################

            rptCtr = rptCtr + 1
            HttpContext.Current.Session.Item("InvoicePDF" & rptCtr) = rptObj.RptDoc_view_report

            'Print REPORT
            currentPage.ClientScript.RegisterClientScriptBlock(GetType(ProjectBugdets), "MyWin" & rptCtr, "<script language=Javascript>window.open('../ReportCenter/Reportview.aspx?SessionName=" & rptCtr & "','" & "Test" & rptCtr & "','status=0,top=20,left=70,toolbar=0,height=800,scrollbars=1,resizable=1, width=900');</script>")

        Next
        Return True
    End Function

    Public Enum Action As Integer
        Deleted = 0
        Finalized = 1
    End Enum
End Class
