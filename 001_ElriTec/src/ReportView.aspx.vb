' Shows Crystal Reports documents held in session state, either in the page's viewer or by
' redirecting the browser to an exported PDF, RTF or CSV file under ReportExport. Page_Load checks
' the session, sets toolbar options from the Reports security entry, and picks the document by
' caller and ViewOption. It then registers the document through fp_AddSessionArray, which appends
' it to the session list ReportObjects and writes its index into lblReportIndex. Navigate and
' refresh postbacks read that index back in fp_ReLinkReport to reattach the same document, and a
' request carrying IsClosing closes that slot. InitCrystalViewer loads an invoice template found
' by GetCorrectPath and sets its record selection formula.
Imports BQTimeLock2014Net.TimeLock
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports System.IO


Partial Public Class ReportView
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "
    Protected Sub CrystalReportViewer1_DataBinding(ByVal sender As Object, ByVal e As System.EventArgs) Handles CrystalReportViewer1.DataBinding

    End Sub
    ''' <summary>
    ''' Paging postbacks reassign the viewer's source from the session list, using the index
    ''' recorded in lblReportIndex when the report was first registered.
    ''' </summary>
    Private Sub CrystalReportViewer1_Navigate(ByVal source As Object, ByVal e As CrystalDecisions.Web.NavigateEventArgs) Handles CrystalReportViewer1.Navigate
        fp_ReLinkReport()
    End Sub
    ''' <summary>
    ''' Refresh needs the same reattachment as paging, so it also goes through fp_ReLinkReport.
    ''' </summary>
    Private Sub CrystalReportViewer1_ReportRefresh(ByVal source As Object, ByVal e As CrystalDecisions.Web.ViewerEventArgs) Handles CrystalReportViewer1.ReportRefresh
        fp_ReLinkReport()
    End Sub
#End Region

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' A mismatch between the stored ID and the current session ID counts as an expired
        ' session; Response.End stops the page here, so nothing below runs for it.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessageRoot)
            Response.End()
        End If
        JS.RegisterHiddenField("hdnFlavor", gs_ProdFlavorFullName)
        JS.RegisterHiddenField("hdnMode", gs_ProductMode)
        ' Only this caller builds its report on this page; InitCrystalViewer stores it under
        ' crReportDocument, which the later branches fall back to.
        If Session("CalledFrom") = ("Billing/InvReview.aspx") Then
            InitCrystalViewer()
        End If

        ' A request with IsClosing comes from a popup being closed: it closes the window on the
        ' client and frees the report at the index given in ID.
        If Request.QueryString("IsClosing") IsNot Nothing Then
            ' ''Write script to close the Pop Window
            Try
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ReportView), "ExpWinScript", "<script language=Javascript> window.close();</script>")
                Dim reportIndex As String = Request("ID")
                Dim obj As New ReportDocument
                Dim tmpAl As New ArrayList
                tmpAl = Session("ReportObjects")
                ' The index must match a slot written by fp_AddSessionArray; a missing list, a
                ' non-numeric ID or an index out of range throws and lands in the Catch.
                obj = tmpAl(CInt(reportIndex))
                If obj IsNot Nothing Then
                    obj.Close()
                    obj.Dispose()
                End If
                ' The slot is set to Nothing rather than removed, so the indices held by other
                ' open windows still point at their own reports.
                tmpAl(CInt(reportIndex)) = Nothing
                Session("ReportObjects") = tmpAl
                ' The viewer is disposed on both the success path and the failure path.
                CrystalReportViewer1.Dispose()
            Catch
                CrystalReportViewer1.Dispose()
            End Try

        Else
            CrystalReportViewer1.DisplayToolbar = True
            CrystalReportViewer1.HasPrintButton = True
            ' The security lookup runs once per session and its result is cached under ReportSec.
            If Session("ReportSec") Is Nothing Then
                Session("ReportSec") = ElriTec.Security.gf_getSecurity(Security.SecModules.Reports)
            End If
            ' Only the value "1" in the second element turns the export button on; any other value
            ' hides it.
            Select Case Session("ReportSec")(1)
                Case "1"
                    CrystalReportViewer1.HasExportButton = True
                Case Else
                    CrystalReportViewer1.HasExportButton = False
            End Select

            CrystalReportViewer1.HasDrillUpButton = True
            CrystalReportViewer1.HasDrilldownTabs = True
            CrystalReportViewer1.HasRefreshButton = True
            CrystalReportViewer1.HasSearchButton = True
            CrystalReportViewer1.HasGotoPageButton = True
            CrystalReportViewer1.HasPageNavigationButtons = True
            CrystalReportViewer1.HasZoomFactorList = True
            CrystalReportViewer1.DisplayStatusbar = True
            CrystalReportViewer1.EnableDrillDown = True
            CrystalReportViewer1.Zoom(100)
            CrystalReportViewer1.ToolPanelView = CrystalDecisions.Web.ToolPanelViewType.None

            Dim tmpurl As String = ""
            Dim name As String
            Dim reportFileName As String
            Dim InvoiceNO As String
            Dim SessionName As String
            If Session("CalledFrom") = "Invoices" Then
                ' Only a numeric SessionName is accepted as a suffix: "3" gives the key
                ' InvoicePDF3, while a missing or non-numeric value gives the key InvoicePDF.
                If Request.QueryString("SessionName") IsNot Nothing AndAlso IsNumeric(Request.QueryString("SessionName")) Then

                    SessionName = Request.QueryString("SessionName")
                Else
                    SessionName = ""
                End If
                If Session("IR_InvNum") IsNot Nothing Then
                    ' Angle brackets are stripped because the invoice number becomes part of the
                    ' export file name.
                    InvoiceNO = System.Web.HttpContext.Current.Session("IR_InvNum").ToString.Replace("<", "")
                    InvoiceNO = InvoiceNO.Replace(">", "")
                End If

                Select Case Session("ViewOption")
                    Case "PDF"
                        Response.Clear()
                        Response.ContentType = "Application/pdf"
                        If System.Web.HttpContext.Current.Session("InvoicePDF" & SessionName) IsNot Nothing Then
                            name = Path.GetFileName(CType(Session("InvoicePDF" & SessionName), CrystalDecisions.CrystalReports.Engine.ReportDocument).FilePath) 'GET FILENAME
                            ' The custom-folder branch and the other branch register the report
                            ' and build the URL in the same way.
                            If CType(Session("InvoicePDF" & SessionName), CrystalDecisions.CrystalReports.Engine.ReportDocument).FilePath.Contains("\Reports\Custom\") Then
                                ' The report is registered before the redirect so that its index
                                ' is recorded while the document is still in session.
                                If Session("currentReport") IsNot Nothing Then
                                    fp_AddSessionArray("currentReport")
                                ElseIf Session("crReportDocument") IsNot Nothing Then
                                    fp_AddSessionArray("crReportDocument")
                                End If
                                ' For a report file named Invoice A.rpc and invoice 1001, the URL
                                ' is ../ReportExport/Invoice A_1001.pdf, or
                                ' ../ReportExport/7/Invoice A_1001.pdf in HOST mode when DBID is
                                ' 7.
                                If System.Web.HttpContext.Current.Session("Mode") = "HOST" Then tmpurl = "../ReportExport/" & System.Web.HttpContext.Current.Session("DBID") & "/" & name.Replace(".rpc", "_" & InvoiceNO & ".pdf") Else tmpurl = "../ReportExport/" & name.Replace(".rpc", "_" & InvoiceNO & ".pdf")
                                ' Response.Redirect ends the response, so on this path the
                                ' Session.Remove after the Select never runs.
                                Response.Redirect(tmpurl)
                            Else
                                If Session("currentReport") IsNot Nothing Then
                                    fp_AddSessionArray("currentReport")
                                ElseIf Session("crReportDocument") IsNot Nothing Then
                                    fp_AddSessionArray("crReportDocument")
                                End If
                                If System.Web.HttpContext.Current.Session("Mode") = "HOST" Then tmpurl = "../ReportExport/" & System.Web.HttpContext.Current.Session("DBID") & "/" & name.Replace(".rpc", "_" & InvoiceNO & ".pdf") Else tmpurl = "../ReportExport/" & name.Replace(".rpc", "_" & InvoiceNO & ".pdf")
                                Response.Redirect(tmpurl)
                            End If
                        End If

                    Case "RTF"
                        Response.Clear()
                        Response.ContentType = "Application/rtf"
                        If System.Web.HttpContext.Current.Session("InvoicePDF" & SessionName) IsNot Nothing Then
                            reportFileName = Path.GetFileName(CType(Session("InvoicePDF" & SessionName), CrystalDecisions.CrystalReports.Engine.ReportDocument).FilePath)
                            If CType(Session("InvoicePDF" & SessionName), CrystalDecisions.CrystalReports.Engine.ReportDocument).FilePath.Contains("\Reports\Custom\") Then
                                If Session("currentReport") IsNot Nothing Then
                                    fp_AddSessionArray("currentReport")
                                ElseIf Session("crReportDocument") IsNot Nothing Then
                                    fp_AddSessionArray("crReportDocument")
                                End If
                                If System.Web.HttpContext.Current.Session("Mode") = "HOST" Then tmpurl = "../ReportExport/" & System.Web.HttpContext.Current.Session("DBID") & "/" & reportFileName.Replace(".rpc", "_" & InvoiceNO & ".rtf") Else tmpurl = "../ReportExport/" & reportFileName.Replace(".rpc", "_" & InvoiceNO & ".rtf")
                                Response.Redirect(tmpurl)
                            Else
                                If Session("currentReport") IsNot Nothing Then
                                    fp_AddSessionArray("currentReport")
                                ElseIf Session("crReportDocument") IsNot Nothing Then
                                    fp_AddSessionArray("crReportDocument")
                                End If
                                If System.Web.HttpContext.Current.Session("Mode") = "HOST" Then tmpurl = "../ReportExport/" & System.Web.HttpContext.Current.Session("DBID") & "/" & reportFileName.Replace(".rpc", "_" & InvoiceNO & ".rtf") Else tmpurl = "../ReportExport/" & reportFileName.Replace(".rpc", "_" & InvoiceNO & ".rtf")
                                Response.Redirect(tmpurl)
                            End If
                        End If

                    ' With no prepared invoice document, the viewer falls back to the one
                    ' InvoReview-style loading left in crReportDocument; otherwise the invoice
                    ' document also becomes currentReport for the checks below.
                    Case Else
                        If (CType(Session("InvoicePDF" & SessionName), CrystalDecisions.CrystalReports.Engine.ReportDocument) Is Nothing) Then
                            CrystalReportViewer1.ReportSource = CType(System.Web.HttpContext.Current.Session("crReportDocument"), CrystalDecisions.CrystalReports.Engine.ReportDocument)
                        Else
                            CrystalReportViewer1.ReportSource = CType(System.Web.HttpContext.Current.Session("InvoicePDF" & SessionName), CrystalDecisions.CrystalReports.Engine.ReportDocument)
                            Session("currentReport") = Session("InvoicePDF" & SessionName)
                        End If

                End Select
                ' The per-request invoice key is removed so that a later request cannot pick up
                ' the same document again.
                Session.Remove("InvoicePDF" & SessionName)


            Else
                ' Outside the invoice flow, the raw SessionName query value is itself the session
                ' key holding the ReportDocument.
                Select Case (Session("ViewOption"))
                    Case "PDF"
                        Response.Clear()
                        Response.ContentType = "Application/pdf"
                        name = Path.GetFileName(CType(Session(Request.QueryString("SessionName")), CrystalDecisions.CrystalReports.Engine.ReportDocument).FilePath) 'GET FILENAME
                        If CType(Session(Request.QueryString("SessionName")), CrystalDecisions.CrystalReports.Engine.ReportDocument).FilePath.Contains("\Reports\Custom\") Then
                            If Session("currentReport") IsNot Nothing Then
                                fp_AddSessionArray("currentReport")
                            ElseIf Session("crReportDocument") IsNot Nothing Then
                                fp_AddSessionArray("crReportDocument")
                            End If
                            ' Non-invoice exports replace .rpt with the user ID: Sales.rpt for
                            ' user 42 becomes ../ReportExport/Sales_42.pdf, with the DBID folder
                            ' inserted in HOST mode.
                            If System.Web.HttpContext.Current.Session("Mode") = "HOST" Then tmpurl = "../ReportExport/" & System.Web.HttpContext.Current.Session("DBID") & "/" & name.Replace(".rpt", "_" & System.Web.HttpContext.Current.Session("gs_user_id") & ".pdf") Else tmpurl = "../ReportExport/" & name.Replace(".rpt", "_" & System.Web.HttpContext.Current.Session("gs_user_id") & ".pdf")
                            Response.Redirect(tmpurl)
                        Else
                            If Session("currentReport") IsNot Nothing Then
                                fp_AddSessionArray("currentReport")
                            ElseIf Session("crReportDocument") IsNot Nothing Then
                                fp_AddSessionArray("crReportDocument")
                            End If
                            If System.Web.HttpContext.Current.Session("Mode") = "HOST" Then tmpurl = "../ReportExport/" & System.Web.HttpContext.Current.Session("DBID") & "/" & name.Replace(".rpt", "_" & System.Web.HttpContext.Current.Session("gs_user_id") & ".pdf") Else tmpurl = "../ReportExport/" & name.Replace(".rpt", "_" & System.Web.HttpContext.Current.Session("gs_user_id") & ".pdf")
                            Response.Redirect(tmpurl)
                        End If

                    Case "VIEWER"
                        ' VIEWER shows the document in place without registering it here;
                        ' registration happens in the first-load block below only when
                        ' currentReport or crReportDocument is set.
                        CrystalReportViewer1.ReportSource = CType(Session(Request.QueryString("SessionName")), CrystalDecisions.CrystalReports.Engine.ReportDocument)
                    Case "RTF"
                        Response.Clear()
                        Response.ContentType = "Application/rtf"
                        reportFileName = Path.GetFileName(CType(Session(Request.QueryString("SessionName")), CrystalDecisions.CrystalReports.Engine.ReportDocument).FilePath)
                        If CType(Session(Request.QueryString("SessionName")), CrystalDecisions.CrystalReports.Engine.ReportDocument).FilePath.Contains("\Reports\Custom\") Then
                            If Session("currentReport") IsNot Nothing Then
                                fp_AddSessionArray("currentReport")
                            ElseIf Session("crReportDocument") IsNot Nothing Then
                                fp_AddSessionArray("crReportDocument")
                            End If
                            If System.Web.HttpContext.Current.Session("Mode") = "HOST" Then tmpurl = "../ReportExport/" & System.Web.HttpContext.Current.Session("DBID") & "/" & reportFileName.Replace(".rpt", "_" & System.Web.HttpContext.Current.Session("gs_user_id") & ".rtf") Else tmpurl = "../ReportExport/" & reportFileName.Replace(".rpt", "_" & System.Web.HttpContext.Current.Session("gs_user_id") & ".rtf")
                            Response.Redirect(tmpurl)
                        Else
                            If Session("currentReport") IsNot Nothing Then
                                fp_AddSessionArray("currentReport")
                            ElseIf Session("crReportDocument") IsNot Nothing Then
                                fp_AddSessionArray("crReportDocument")
                            End If
                            If System.Web.HttpContext.Current.Session("Mode") = "HOST" Then tmpurl = "../ReportExport/" & System.Web.HttpContext.Current.Session("DBID") & "/" & reportFileName.Replace(".rpt", "_" & System.Web.HttpContext.Current.Session("gs_user_id") & ".rtf") Else tmpurl = "../ReportExport/" & reportFileName.Replace(".rpt", "_" & System.Web.HttpContext.Current.Session("gs_user_id") & ".rtf")
                            Response.Redirect(tmpurl)
                        End If


                    ' EXPORT follows the same pattern as PDF and RTF, but the target file ends in
                    ' .csv.
                    Case "EXPORT"

                        Response.Clear()
                        Response.ContentType = "Application/xls"

                        reportFileName = Path.GetFileName(CType(Session(Request.QueryString("SessionName")), CrystalDecisions.CrystalReports.Engine.ReportDocument).FilePath)
                        If CType(Session(Request.QueryString("SessionName")), CrystalDecisions.CrystalReports.Engine.ReportDocument).FilePath.Contains("\Reports\Custom\") Then

                            If Session("currentReport") IsNot Nothing Then
                                fp_AddSessionArray("currentReport")
                            ElseIf Session("crReportDocument") IsNot Nothing Then
                                fp_AddSessionArray("crReportDocument")
                            End If
                            If System.Web.HttpContext.Current.Session("Mode") = "HOST" Then tmpurl = "../ReportExport/" & System.Web.HttpContext.Current.Session("DBID") & "/" & reportFileName.Replace(".rpt", "_" & System.Web.HttpContext.Current.Session("gs_user_id") & ".csv") Else tmpurl = "../ReportExport/" & reportFileName.Replace(".rpt", "_" & System.Web.HttpContext.Current.Session("gs_user_id") & ".csv")
                            Response.Redirect(tmpurl)
                        Else
                            If Session("currentReport") IsNot Nothing Then
                                fp_AddSessionArray("currentReport")
                            ElseIf Session("crReportDocument") IsNot Nothing Then
                                fp_AddSessionArray("crReportDocument")
                            End If
                            If System.Web.HttpContext.Current.Session("Mode") = "HOST" Then tmpurl = "../ReportExport/" & System.Web.HttpContext.Current.Session("DBID") & "/" & reportFileName.Replace(".rpt", "_" & System.Web.HttpContext.Current.Session("gs_user_id") & ".csv") Else tmpurl = "../ReportExport/" & reportFileName.Replace(".rpt", "_" & System.Web.HttpContext.Current.Session("gs_user_id") & ".csv")
                            Response.Redirect(tmpurl)
                        End If

                End Select
            End If
            ' A current report whose ReportSource is Nothing can no longer be rendered, so the
            ' page alerts the user, disposes the viewer and stops.
            If Session("currentReport") IsNot Nothing AndAlso CType(System.Web.HttpContext.Current.Session("currentReport"), ReportDocument).ReportSource Is Nothing Then
                Dim msg As String = ("This Page has lost the report connection." & "Please enable downloads in your browser\'s security settings and try again.")
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ReportView), "InfoAlert", "<script language=Javascript> alert('" & msg & "');</script>")
                CrystalReportViewer1.Dispose()
                Exit Sub
            Else
                ' Registration happens only on the first load; postbacks reuse the index already
                ' in lblReportIndex, so the same document is not appended again.
                If Not Page.IsPostBack Then
                    If Session("currentReport") IsNot Nothing Then
                        fp_AddSessionArray("currentReport")
                    ElseIf Session("crReportDocument") IsNot Nothing Then
                        fp_AddSessionArray("crReportDocument")
                    End If
                End If
            End If

        End If


    End Sub
    ''' <summary>
    ''' Returns False if the template fails to load or any later step throws, and True once the
    ''' report is stored in crReportDocument and bound to the viewer.
    ''' </summary>
    Private Function InitCrystalViewer() As Boolean
        Try
            Dim oReport As New ReportDocument
            Dim oTables As New TableLogOnInfos
            Dim oTable As New TableLogOnInfo
            Dim oInfo As New ConnectionInfo
            Dim SQL_project_string As String
            Dim SQL_string As String

            ' For these callers the file name comes from Report_Name; for any other caller,
            ' s_FileName must already hold a value, or the ToLower call below throws.
            If Session("CalledFrom") = "Billing\InvReview.aspx" Or Session("CalledFrom") = "Billing\BReview.aspx" Then
                Session("s_FileName") = Session("Report_Name")
            End If

            Dim ReportType As String = Session("s_FileName")
            Try
                ' Only the name "stipulated sum", in any letter case, selects the Stipulated Sum
                ' template; every other value loads Invoice A.rpt. A path that is not found comes
                ' back as String.Empty and makes Load fail.
                If Session("s_FileName").ToString.ToLower = "stipulated sum" Then
                    Session("s_FileName") = GetCorrectPath(Request.PhysicalApplicationPath, "\Stipulated Sum.rpt")
                Else
                    Session("s_FileName") = GetCorrectPath(Request.PhysicalApplicationPath, "\Invoice A.rpt")
                End If
                oReport.Load(Session("s_FileName"))
            Catch ex As Exception
                Return False
            End Try

            Dim msExcludedTables As String = ""
            mdlReports.Use_in_proc_RAS(oReport, msExcludedTables)


            If Session("CalledFrom") = "Billing/InvReview.aspx" Then
                Session("TempCalledFrom") = "Billing/InvReview.aspx"

                SQL_string = oReport.RecordSelectionFormula.Trim
                ' For the InvReview caller the filter keeps one invoice, for example
                ' {invoice.invoice_number}='1001'.
                SQL_project_string = "{invoice.invoice_number}='" & Session("IR_InvNum") & "'"

            ElseIf Session("CalledFrom") = "Billing\BR.aspx" Then
                SQL_string = oReport.RecordSelectionFormula.Trim
                If Session("BR_TEDProjectID") IsNot Nothing Then
                    ' One trailing comma is trimmed, so "12,15," becomes "12,15" and the filter
                    ' reads {Project.ProjectID} IN[12,15].
                    If Session("BR_TEDProjectID").ToString.EndsWith(",") Then
                        Session("BR_TEDProjectID") = Session("BR_TEDProjectID").ToString.Substring(0, Session("BR_TEDProjectID").ToString.Length - 1)
                    End If
                    SQL_project_string = "{Project.ProjectID} IN[" & Session("BR_TEDProjectID") & "]"
                End If
            Else
                ' For other callers SQL_project_string stays Nothing, which VB string comparison
                ' treats as equal to "".
                SQL_string = oReport.RecordSelectionFormula.ToString
            End If


            ' When both formulas exist, both are wrapped in parentheses, but only the project
            ' filter is assigned, so it replaces the report's own formula.
            If SQL_string <> "" And SQL_project_string <> "" Then


                If SQL_string <> "" Then
                    SQL_string = SQL_string.Trim
                    If Not SQL_string.StartsWith("(") Then
                        SQL_string = "(" & SQL_string & ")"
                    End If
                End If
                If SQL_project_string <> "" Then
                    SQL_project_string = SQL_project_string.Trim
                    If Not SQL_project_string.StartsWith("(") Then
                        SQL_project_string = "(" & SQL_project_string & ")"
                    End If
                End If
                oReport.RecordSelectionFormula = SQL_project_string
            End If

            ' With only the report's own formula, it is wrapped and written back unchanged in
            ' meaning, for example {a}=1 becomes ({a}=1).
            If SQL_string <> "" And SQL_project_string = "" Then

                If SQL_string <> "" Then
                    SQL_string = SQL_string.Trim
                    If Not SQL_string.StartsWith("(") Then
                        SQL_string = "(" & SQL_string & ")"
                    End If
                End If
                oReport.RecordSelectionFormula = SQL_string
            End If
            ' With only a project filter, it alone becomes the formula; when both are empty the
            ' report keeps its loaded formula.
            If SQL_string = "" And SQL_project_string <> "" Then

                If SQL_project_string <> "" Then
                    SQL_project_string = SQL_project_string.Trim
                    If Not SQL_project_string.StartsWith("(") Then
                        SQL_project_string = "(" & SQL_project_string & ")"
                    End If
                End If
                oReport.RecordSelectionFormula = SQL_project_string
            End If

            ' Storing the report under crReportDocument lets Page_Load register it in the session
            ' list and use it as the viewer fallback.
            Session("crReportDocument") = oReport
            CrystalReportViewer1.EnableViewState = True
            CrystalReportViewer1.ReportSource = oReport

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Searches only the immediate subfolders of RootDir, in the order GetDirectories returns them,
    ''' and returns the first folder path plus FileName that exists; RootDir itself is not checked.
    ''' FileName must start with a backslash to form a valid path. The result is String.Empty when
    ''' RootDir is missing or no subfolder has the file.
    ''' </summary>
    Private Function GetCorrectPath(ByVal RootDir As String, ByVal FileName As String) As String
        Dim sFile As String = ""
        If Directory.Exists(RootDir) Then
            Dim s As String
            Dim bExists As Boolean = False

            Dim arr As String() = Directory.GetDirectories(RootDir)
            For Each s In arr

                sFile = s + FileName
                bExists = File.Exists(sFile)

                If bExists = True Then
                    Exit For
                End If
            Next

            If bExists = True Then
                Return sFile
            Else
                Return String.Empty
            End If
        Else
            Return String.Empty
        End If
    End Function
    ''' <summary>
    ''' Appends the document stored under the given session key to ReportObjects and records its
    ''' position in lblReportIndex, which fp_ReLinkReport and the closing request later use as the
    ''' lookup index. The list only grows, so existing indices stay stable.
    ''' </summary>
    Private Sub fp_AddSessionArray(ByRef pSession As String)
        Dim al As ArrayList
        Dim i As Integer
        Dim reportCount As Integer
        Dim reportIndex As Integer
        If Session("ReportObjects") IsNot Nothing Then
            al = Session("ReportObjects")
        Else
            al = New ArrayList
        End If
        'Gets the count of No of Objects
        For i = 0 To al.Count - 1
            If al(i) IsNot Nothing Then
                reportCount = reportCount + 1
            End If
        Next

        ' When exactly ten live documents exist, the five oldest are freed first: with live
        ' entries at indices 0 to 9, slots 0 to 4 become Nothing and the new document goes to
        ' index 10.
        If reportCount = 10 Then
            fp_RemoveSessionArray(al, 5)
        End If

        reportIndex = al.Count
        ' A key holding no document still adds a Nothing slot and records its index.
        al.Add(CType(Session(pSession), CrystalDecisions.CrystalReports.Engine.ReportDocument))
        lblReportIndex.Text = reportIndex
        reportIndex = reportIndex + 1
        Session("ReportObjects") = al
    End Sub
    ''' <summary>
    ''' Closes and disposes the first pLimit non-Nothing entries in index order and sets their slots
    ''' to Nothing, leaving the list length unchanged. Because pLimit is decremented ByRef, the loop
    ''' still walks the whole list but stops acting once it reaches zero.
    ''' </summary>
    Private Sub fp_RemoveSessionArray(ByRef sArray As ArrayList, ByRef pLimit As Integer)
        Dim i As Integer
        For i = 0 To sArray.Count - 1
            If pLimit <> 0 Then
                Dim obj As New ReportDocument
                obj = sArray(i)
                If obj IsNot Nothing Then
                    obj.Close()
                    obj.Dispose()
                    sArray(i) = Nothing
                    pLimit = pLimit - 1
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Reattaches the report recorded for this page before the viewer handles a postback. Any
    ''' failure, such as a missing list, an empty label or an index out of range, is swallowed, and
    ''' the viewer is left without a source.
    ''' </summary>
    Protected Sub fp_ReLinkReport()
        Try
            Dim reportIndex As String
            reportIndex = lblReportIndex.Text
            Dim obj As New ReportDocument
            Dim tmpAl As New ArrayList
            tmpAl = Session("ReportObjects")
            obj = tmpAl(CInt(reportIndex))
            CrystalReportViewer1.ReportSource = obj
            ' A freed slot, for example one cleared when the ten-document limit was reached,
            ' yields Nothing and triggers the expiry alert.
            If CrystalReportViewer1.ReportSource Is Nothing Then
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(ReportView), "Alert Message", "<script language=Javascript> alert('Your session was expired. Please reopen your Report/Invoice.' ); </script>")
            End If
        Catch
        End Try
    End Sub
End Class
