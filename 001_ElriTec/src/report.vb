Imports System.IO
Imports System.Web

Public Class report


    ''' <summary>
    ''' Chosen output mode. Load_report exports to disk only for "PDF", "RTF" and "EXPORT" (CSV).
    ''' Any other value, such as the "VIEWER" that PrintReport sets, skips the export step and
    ''' leaves the loaded document only in session for a viewer page.
    ''' </summary>
    Private _sViewOption As String
    Property sViewOption() As String
        Get
            Return _sViewOption
        End Get
        Set(ByVal value As String)
            _sViewOption = value
        End Set
    End Property

    ''' <summary>
    ''' Rows the report is bound to through SetDataSource. Load_report uses them only for reports,
    ''' not invoices; invoice templates read their own tables through the logon info applied to
    ''' them. PrintReport fills this view from table 0 of the report's SQL result, with an optional
    ''' row filter and sort already applied.
    ''' </summary>
    Private _dsViewReport As DataView
    Property dsViewReport() As DataView
        Get
            Return _dsViewReport
        End Get
        Set(ByVal value As DataView)
            _dsViewReport = value
        End Set
    End Property

    ''' <summary>
    ''' Written into a SHOWDETAIL formula field as its unquoted string form ("True" or "False"), so
    ''' the template receives a Boolean literal rather than a quoted string.
    ''' </summary>
    Private _Type As Boolean
    Property [Type]() As Boolean
        Get
            Return _Type
        End Get
        Set(ByVal value As Boolean)
            _Type = value
        End Set
    End Property

    ''' <summary>
    ''' Written unquoted into an EMPPAGEBREAK formula field, the same way as [Type], so the template
    ''' gets a Boolean literal.
    ''' </summary>
    Private _PageBreak As Boolean
    Property PageBreak() As Boolean
        Get
            Return _PageBreak
        End Get
        Set(ByVal value As Boolean)
            _PageBreak = value
        End Set
    End Property

    ''' <summary>
    ''' Copied, wrapped in double quotes, into a SHOWTOTALS formula field. When it is unset
    ''' (Nothing), the template receives an empty string literal "".
    ''' </summary>
    Private _Totals As String
    Property Totals() As String
        Get
            Return _Totals
        End Get
        Set(ByVal value As String)
            _Totals = value
        End Set
    End Property

    ''' <summary>
    ''' Template location. Normally this is a virtual path that Load_report maps with
    ''' Server.MapPath. In HOST mode with session isCustomReport or isCustomInvoice set, it is used
    ''' unchanged as a physical path. The export file name and its folder are both derived from this
    ''' value.
    ''' </summary>
    Private _ReportPath As String
    Property ReportPath() As String
        Get
            Return _ReportPath
        End Get
        Set(ByVal value As String)
            _ReportPath = value
        End Set
    End Property

    Private _ShowHideAdditional As Boolean
    Property ShowHideAdditional() As Boolean
        Get
            Return _ShowHideAdditional
        End Get
        Set(ByVal value As Boolean)
            _ShowHideAdditional = value
        End Set
    End Property

    ''' <summary>
    ''' Document built by the most recent Load_report. Each call replaces it with a new
    ''' ReportDocument. The same instance is also stored in session under crReportDocument and
    ''' currentReport, and PrintReport stores it under a per-report key.
    ''' </summary>
    Private _RptDoc_view_report As CrystalDecisions.CrystalReports.Engine.ReportDocument
    Property RptDoc_view_report() As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Get
            Return _RptDoc_view_report
        End Get
        Set(ByVal value As CrystalDecisions.CrystalReports.Engine.ReportDocument)
            _RptDoc_view_report = value
        End Set
    End Property

    ''' <summary>
    ''' This field and the next five string fields are copied, wrapped in double quotes, into
    ''' formula fields EMPLOYEEORROLE, SERVICETYPE, PROJECTNAMEORNO, SHOWPHASE, SHOWJOBCODE and
    ''' SHOWEXPENSETYPE, in that order. A field left as Nothing reaches the template as an empty
    ''' string literal.
    ''' </summary>
    Private _EmployeeORRoleGroup As String
    Property EmployeeORRoleGroup() As String
        Get
            Return _EmployeeORRoleGroup
        End Get
        Set(ByVal value As String)
            _EmployeeORRoleGroup = value
        End Set
    End Property

    Private _ServiceTypeGroup As String
    Property ServiceTypeGroup() As String
        Get
            Return _ServiceTypeGroup
        End Get
        Set(ByVal value As String)
            _ServiceTypeGroup = value
        End Set
    End Property

    Private _ProjectNameORNumberGroup As String
    Property ProjectNameORNumberGroup() As String
        Get
            Return _ProjectNameORNumberGroup
        End Get
        Set(ByVal value As String)
            _ProjectNameORNumberGroup = value
        End Set
    End Property

    Private _PhaseGroup As String
    Property PhaseGroup() As String
        Get
            Return _PhaseGroup
        End Get
        Set(ByVal value As String)
            _PhaseGroup = value
        End Set
    End Property

    Private _JobCodeGroup As String
    Property JobCodeGroup() As String
        Get
            Return _JobCodeGroup
        End Get
        Set(ByVal value As String)
            _JobCodeGroup = value
        End Set
    End Property

    Private _ExpenseTypeGroup As String
    Property ExpenseTypeGroup() As String
        Get
            Return _ExpenseTypeGroup
        End Get
        Set(ByVal value As String)
            _ExpenseTypeGroup = value
        End Set
    End Property

    ''' <summary>
    ''' Loads the template at ReportPath, attaches data or logon info, applies the record and group
    ''' selection, paper size and formula values, then exports according to sViewOption. It returns
    ''' False and sets session AbortTemplateLoad when the template file is missing, and String.Empty
    ''' otherwise. ls_SelectionFormula and li_FormulaCount are ByRef, so the caller gets back the
    ''' combined selection formula and the template's total formula field count. ls_GroupBy feeds
    ''' PROJECTSORTTYPE, pCurrentTableName feeds REPORTFILTERS, and pGroupSelection is ANDed into
    ''' the group selection formula.
    ''' </summary>
    Function Load_report(ByRef ls_SelectionFormula As String, ByRef li_FormulaCount As Short, _
                            ByRef ls_formulaName() As String, ByRef ls_formulaValue() As String, _
                            ByRef lb_AppendFormula As Boolean, ByVal ls_GroupBy As String, _
                            Optional ByVal pIsInvoice As Boolean = False, _
                            Optional ByRef pCurrentTableName As String = "", _
                            Optional ByRef pGroupSelection As String = "")

        Dim ReportFile As String
        ' The same HOST plus custom report/invoice test recurs for the file check, the load and
        ' the export routing, and all of them must agree. In that mode ReportPath is already a
        ' physical path, and mapping it again would point elsewhere. Slashes are turned into
        ' backslashes so the "\Reports\" replacements at export time can match.
        If (HttpContext.Current.Session("Mode") = "HOST") AndAlso ((HttpContext.Current.Session("isCustomReport") = True) Or (HttpContext.Current.Session("isCustomInvoice") = True)) Then
            ReportFile = ReportPath
        Else
            ReportFile = HttpContext.Current.Server.MapPath(ReportPath).Replace("/", "\")
        End If
        Dim tableLogonInfos As CrystalDecisions.Shared.TableLogOnInfos = New CrystalDecisions.Shared.TableLogOnInfos()
        Dim lo_tableLogonInfo As CrystalDecisions.Shared.TableLogOnInfo = New CrystalDecisions.Shared.TableLogOnInfo()
        Dim lo_connectionInfo As CrystalDecisions.Shared.ConnectionInfo = New CrystalDecisions.Shared.ConnectionInfo()
        Dim ls_formula As String = ""
        ' A fresh document on every call, so no selection, formula or logon from a previous load
        ' carries over into this one.
        _RptDoc_view_report = New CrystalDecisions.CrystalReports.Engine.ReportDocument()

        ' Checked before Load, so a missing template gives the user an alert and an early False
        ' instead of an engine exception. The AbortTemplateLoad session flag lets the calling page
        ' stop its own follow-up work.
        Dim miReport As New System.IO.FileInfo(If((HttpContext.Current.Session("Mode") = "HOST") AndAlso ((HttpContext.Current.Session("isCustomReport") = True) Or (HttpContext.Current.Session("isCustomInvoice") = True)), ReportPath, HttpContext.Current.Server.MapPath(ReportPath)))
        If Not miReport.Exists Then
            Alert.Show("Selected Report/Invoice Template does not exist.\nPlease make sure the file exists and then try again.")
            HttpContext.Current.Session("AbortTemplateLoad") = True
            Return False
        End If
        If (HttpContext.Current.Session("Mode") = "HOST") AndAlso ((HttpContext.Current.Session("isCustomReport") = True) Or (HttpContext.Current.Session("isCustomInvoice") = True)) Then
            RptDoc_view_report.Load(ReportPath)
        Else
            RptDoc_view_report.Load(HttpContext.Current.Server.MapPath(ReportPath))
        End If

        ' Only reports are bound to the in-memory DataView. An invoice template keeps its own
        ' database tables and gets its rows through the logon info and the invoice-number
        ' selection formula applied further down.
        If Not pIsInvoice Then
            _RptDoc_view_report.SetDataSource(dsViewReport)
            'Check If report cannot be printed cos has no tables
            If _RptDoc_view_report.Database.Tables.Count = 0 Then
                ' The alert is informational only. Execution continues, and the document is still
                ' stored in session and exported.
                Alert.Show("This Report cannot be previewed as it has no tables.")
            End If
        End If
        '=============================
        Dim tableLogonInfos21 As CrystalDecisions.Shared.TableLogOnInfos = New CrystalDecisions.Shared.TableLogOnInfos()

        Dim lo_tableLogonInfo21 As CrystalDecisions.Shared.TableLogOnInfo = New CrystalDecisions.Shared.TableLogOnInfo()

        Dim lo_connectionInfo21 As CrystalDecisions.Shared.ConnectionInfo = New CrystalDecisions.Shared.ConnectionInfo()

        ' One logon info, built from the session's server name, catalog and credentials, is reused
        ' for every table of the main report and of every subreport, so all of them point at the
        ' database of the current session.
        lo_tableLogonInfo21.ConnectionInfo.ServerName = HttpContext.Current.Session("gs_ServerName")
        lo_tableLogonInfo21.ConnectionInfo.DatabaseName = HttpContext.Current.Session("gs_InitialCatalog")
        If HttpContext.Current.Session("UseWinAuth") = 0 Then
            lo_tableLogonInfo21.ConnectionInfo.UserID = "admin"
            lo_tableLogonInfo21.ConnectionInfo.Password = "admin"
        Else
            lo_tableLogonInfo21.ConnectionInfo.UserID = HttpContext.Current.Session("gs_saUID")
            lo_tableLogonInfo21.ConnectionInfo.Password = HttpContext.Current.Session("gs_saPWD")
        End If
        '=============================
        lo_tableLogonInfo21.ConnectionInfo.UserID = HttpContext.Current.Session("gs_saUID")
        lo_tableLogonInfo21.ConnectionInfo.Password = HttpContext.Current.Session("gs_saPWD")

        'APPLY THE CONNECTION INFO TO SUBREPORTS 
        Dim rptSub_lr_Invoice_report As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim rptTables As CrystalDecisions.CrystalReports.Engine.Tables
        Dim sec As CrystalDecisions.CrystalReports.Engine.Section
        Dim sub_count As CrystalDecisions.CrystalReports.Engine.SubreportObject

        ' Invoice path: set the record selection, point every main table at the session database,
        ' and tag the session so later pages know the document came from the invoice screen.
        If pIsInvoice Then
            Dim ls_RecordSelectionFormula As String
            ' A caller-supplied formula wins. Otherwise the invoice number held in session
            ' IR_InvNum is quoted into a string comparison; for example, IR_InvNum 1001 gives
            ' {invoice.invoice_number}='1001'.
            If ls_SelectionFormula <> Nothing AndAlso ls_SelectionFormula <> String.Empty Then
                ls_RecordSelectionFormula = ls_SelectionFormula
            Else
                ls_RecordSelectionFormula = "{invoice.invoice_number}='" & HttpContext.Current.Session("IR_InvNum") & "'"
            End If
            _RptDoc_view_report.RecordSelectionFormula = ls_RecordSelectionFormula
            ' For invoices, logon info goes to every main table unconditionally. The report branch
            ' below does this only when a selection formula is passed.
            For i = 0 To (_RptDoc_view_report.Database.Tables.Count - 1)
                _RptDoc_view_report.Database.Tables(i).ApplyLogOnInfo(lo_tableLogonInfo21)
            Next
            ' The crReportDocument and CalledFrom session keys let later pages fetch this document
            ' and tell an invoice load apart from a report load.
            HttpContext.Current.Session("crReportDocument") = _RptDoc_view_report
            HttpContext.Current.Session("CalledFrom") = "Invoices"

        Else
            Dim ls_current_selection As String = ""
            Dim ls_new_selection As String = ""


            'Apply Record Selection Formula (To do filtering in the report based on search fields
            'Update Selection Formula
            'Apply the new selection formula if the user has found the project
            'And there is no record selection formula, else append
            If ls_SelectionFormula <> "" Then

                ' With append on, the template's own record selection formula is kept and ANDed
                ' after the caller's. For example, caller text {project.status}='A' and template
                ' text {project.active}=1 combine to {project.status}='A' AND ({project.active}=1
                ' ). Line feeds, carriage returns and null characters are stripped from the
                ' template formula before it is wrapped in parentheses.
                If lb_AppendFormula = True Then
                    'this if we want to append the formula to the existing one.
                    ls_new_selection = ""
                    ls_current_selection = _RptDoc_view_report.DataDefinition.RecordSelectionFormula
                    ls_current_selection = Trim(ls_current_selection) & ""
                    If ls_current_selection <> " " Then
                        ls_new_selection = ls_current_selection & ""

                        ls_new_selection = ls_new_selection.Replace(vbLf, "")
                        ls_new_selection = ls_new_selection.Replace(vbCr, "")
                        ls_new_selection = ls_new_selection.Replace(vbNullChar, "")
                    End If

                    If Not (Trim(ls_new_selection) = "") And Not (Trim(ls_new_selection) = vbNullChar) Then
                        If Len(ls_SelectionFormula) > 0 Then
                            ls_SelectionFormula = ls_SelectionFormula & " AND (" & ls_new_selection & " )"
                        Else
                            ls_SelectionFormula = ls_new_selection
                        End If
                    End If
                End If

                ' This whole block runs only when a selection formula was passed. With an empty
                ' one, the main report's tables get no logon info here and the template's stored
                ' record selection stays in force.
                For i = 0 To (_RptDoc_view_report.Database.Tables.Count - 1)
                    _RptDoc_view_report.Database.Tables(i).ApplyLogOnInfo(lo_tableLogonInfo21)
                Next

                ' The combined text is written to the document here, and the caller also sees it
                ' afterwards through the ByRef parameter.
                _RptDoc_view_report.DataDefinition.RecordSelectionFormula = ls_SelectionFormula
            End If
            '==============================
            HttpContext.Current.Session("crReportDocument") = _RptDoc_view_report
            HttpContext.Current.Session("CalledFrom") = "Reports"
        End If
        ' The group filter is appended with AND rather than replacing the template's own, so both
        ' must hold. A template group formula A with pGroupSelection B becomes "A AND B"; an empty
        ' template formula simply takes B.
        If pGroupSelection <> "" Then
            If (_RptDoc_view_report.DataDefinition.GroupSelectionFormula <> "") Then
                _RptDoc_view_report.DataDefinition.GroupSelectionFormula &= " AND " & pGroupSelection
            Else
                _RptDoc_view_report.DataDefinition.GroupSelectionFormula = pGroupSelection
            End If
        End If

        'Added For Time and Expense Sub Reports
        Dim ReportCount As Integer

        ' Walks every object of every section. Each subreport found is opened by its name and its
        ' tables receive the same logon info. Subreports keep their own database definitions, so
        ' the main-table loops above do not reach them.
        For ReportCount = 0 To _RptDoc_view_report.ReportDefinition.Sections.Count - 1
            For SubReportObj = 0 To _RptDoc_view_report.ReportDefinition.Sections(ReportCount).ReportObjects.Count - 1
                sec = _RptDoc_view_report.ReportDefinition.Sections(ReportCount)
                If sec.ReportObjects(SubReportObj).Kind = CrystalDecisions.Shared.ReportObjectKind.SubreportObject Then
                    sub_count = CType(sec.ReportObjects(SubReportObj), CrystalDecisions.CrystalReports.Engine.SubreportObject)
                    rptSub_lr_Invoice_report = sub_count.OpenSubreport(sub_count.SubreportName)
                    rptTables = rptSub_lr_Invoice_report.Database.Tables

                    For i = 0 To (rptSub_lr_Invoice_report.Database.Tables.Count - 1)
                        rptSub_lr_Invoice_report.Database.Tables(i).ApplyLogOnInfo(lo_tableLogonInfo21)
                    Next

                End If
                sec = Nothing
            Next
        Next

        'Paper Size
        Dim ls_paperType As String = "Letter"
        Dim paperSize As CrystalDecisions.Shared.PageMargins
        ' Reads the printer preference. Only the value "A4" changes anything, and then only for
        ' templates whose paper size is Letter; other templates keep their designed paper.
        ls_paperType = gf_ExecuteQueryScalar("SELECT TOP 1 [standard_paper] FROM [preferences_printer]", HttpContext.Current.Session("cnGlobal"))
        If ls_paperType = "A4" Then
            ' Failures while switching the paper size are skipped, and the report carries on with
            ' whatever settings were already applied.
            On Error Resume Next
            If _RptDoc_view_report.PrintOptions.PaperSize = Global.CrystalDecisions.Shared.PaperSize.PaperLetter Then
                _RptDoc_view_report.PrintOptions.PaperSize = Global.CrystalDecisions.Shared.PaperSize.PaperA4
                paperSize = New CrystalDecisions.Shared.PageMargins
                ' Portrait halves the left and right margins and landscape doubles them, while top
                ' and bottom margins are copied unchanged. For example, a left margin of 720
                ' becomes 360 in portrait or 1440 in landscape.
                If _RptDoc_view_report.PrintOptions.PaperOrientation = CrystalDecisions.Shared.PaperOrientation.Portrait Then
                    paperSize.bottomMargin = _RptDoc_view_report.PrintOptions.PageMargins.bottomMargin
                    paperSize.leftMargin = _RptDoc_view_report.PrintOptions.PageMargins.leftMargin / 2
                    paperSize.rightMargin = _RptDoc_view_report.PrintOptions.PageMargins.rightMargin / 2
                    paperSize.topMargin = _RptDoc_view_report.PrintOptions.PageMargins.topMargin

                Else
                    paperSize.bottomMargin = _RptDoc_view_report.PrintOptions.PageMargins.bottomMargin
                    paperSize.leftMargin = _RptDoc_view_report.PrintOptions.PageMargins.leftMargin * 2
                    paperSize.rightMargin = _RptDoc_view_report.PrintOptions.PageMargins.rightMargin * 2
                    paperSize.topMargin = _RptDoc_view_report.PrintOptions.PageMargins.topMargin
                End If
                ' The new margin set takes effect only through ApplyPageMargins; filling the local
                ' PageMargins value alone changes nothing on the document.
                _RptDoc_view_report.PrintOptions.ApplyPageMargins(paperSize)
            End If
        End If


        ' Caller pairs are applied first, by name, for the first li_FormulaCount entries of the
        ' two arrays. A name the template lacks is skipped by Resume Next. The built-in names in
        ' the loop below are assigned afterwards, so they override any caller value with the same
        ' name.
        If li_FormulaCount > 0 Then

            For ll_Count = 0 To li_FormulaCount - 1

                On Error Resume Next
                _RptDoc_view_report.DataDefinition.FormulaFields(ls_formulaName(ll_Count)).Text = ls_formulaValue(ll_Count)

            Next
        End If
        ' From here until On Error GoTo 0 before VerifyDatabase, every failing statement is
        ' skipped silently and execution continues with the next one. A formula whose lookup or
        ' assignment fails therefore keeps the template's own text, and no error reaches the
        ' caller.
        On Error Resume Next
        Dim aoCult As AOCulture
        ' Fetched once and shared by the four currency formulas: symbol position, symbol, decimal
        ' separator and group separator.
        aoCult = AOCulture.gf_GetAoCulture()

        ' Reuses the ByRef count. From here on it holds the template's own formula field count,
        ' and that is the value the caller receives back.
        li_FormulaCount = _RptDoc_view_report.DataDefinition.FormulaFields.Count

        Dim ls_formulaNameLocal As String
        For ll_Count = 0 To li_FormulaCount - 1

            ls_formulaNameLocal = _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Name

            ' Names are matched case-insensitively by upper-casing. A template gets values only
            ' for the formula fields it declares, and names not listed here are left untouched.
            ' Most values are wrapped in double quotes so the formula text becomes a string
            ' literal; the Boolean flags are written unquoted.
            Select Case UCase(ls_formulaNameLocal)

                Case "CURRENTDATE"

                    On Error Resume Next
                    ' Prefers the client date saved in session, formatted with the application's
                    ' date format. Without it, the server's current date and time is used. Either
                    ' way the template receives a quoted string, not a date value.
                    Dim dtDate As String = If(HttpContext.Current.Session("ClientDate") IsNot Nothing, AOCulture.ApplyFormat(HttpContext.Current.Session("ClientDate").Date, AOCulture.Format.AODate), Date.Now)
                    _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & dtDate & """"

                Case "SHOWDETAIL"

                    On Error Resume Next
                    Dim ls_showDetail As String = _Type
                    _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = ls_showDetail

                Case "GETFIRSTDAY"


                    On Error Resume Next
                    Dim ls_querystring As String
                    Dim ls_getFirstDay As String

                    ' The stored start-of-week number uses 1 for Sunday through 7 for Saturday,
                    ' and any other value falls back to Sunday. For example, a stored 2 yields the
                    ' formula text "Monday".
                    ls_querystring = "select start_of_week_day_number from invoice_defaults"
                    ls_getFirstDay = gf_ExecuteQueryScalar(ls_querystring, HttpContext.Current.Session("cnGlobal"))

                    Select Case ls_getFirstDay
                        Case 1
                            ls_getFirstDay = "Sunday"
                        Case 2
                            ls_getFirstDay = "Monday"
                        Case 3
                            ls_getFirstDay = "Tuesday"
                        Case 4
                            ls_getFirstDay = "Wednesday"
                        Case 5
                            ls_getFirstDay = "Thursday"
                        Case 6
                            ls_getFirstDay = "Friday"
                        Case 7
                            ls_getFirstDay = "Saturday"
                        Case Else
                            ls_getFirstDay = "Sunday"


                    End Select

                    _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_getFirstDay & """"

                Case "EMPPAGEBREAK"

                    On Error Resume Next
                    Dim ls_pageBreak As String = _PageBreak
                    _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = ls_pageBreak

                Case "SHOWTOTALS"

                    On Error Resume Next
                    Dim ls_showTotals As String = _Totals
                    _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_showTotals & """"

                Case "PROJECTSORTTYPE"

                    On Error Resume Next
                    ' PrintReport passes Nothing as ls_GroupBy, so on that route this formula
                    ' becomes the empty string literal "".
                    Dim ls_projectSortType As String = ls_GroupBy
                    _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_projectSortType & """"

                Case "EMPLOYEEORROLE"

                    On Error Resume Next
                    Dim ls_employeeOrRole As String = _EmployeeORRoleGroup
                    _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_employeeOrRole & """"
                Case "SERVICETYPE"

                    On Error Resume Next
                    Dim ls_serviceType As String = _ServiceTypeGroup
                    _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_serviceType & """"

                Case "PROJECTNAMEORNO"

                    On Error Resume Next
                    Dim ls_projectNameOrNo As String = _ProjectNameORNumberGroup
                    _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_projectNameOrNo & """"
                Case "SHOWPHASE"

                    On Error Resume Next
                    Dim ls_showPhase As String = _PhaseGroup
                    _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_showPhase & """"
                Case "SHOWJOBCODE"

                    On Error Resume Next
                    Dim ls_showJobCode As String = _JobCodeGroup
                    _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_showJobCode & """"
                Case "SHOWEXPENSETYPE"

                    On Error Resume Next
                    Dim ls_showExpenseType As String = _ExpenseTypeGroup
                    _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_showExpenseType & """"
                Case "STANDARDFOOTER"

                    On Error Resume Next
                    Dim ls_standardFooter As String
                    ' Fixed footer text whose leading product word is replaced by gs_ProductMode,
                    ' so the footer follows that global setting. The invoice footer below does the
                    ' same.
                    ls_standardFooter = "ElriTec Standard Report Copyright © 2013 BRINOMEX Software, Inc."
                    ls_standardFooter = ls_standardFooter.Replace("ElriTec", gs_ProductMode)
                    _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_standardFooter & """"

                Case "STANDARDINVFOOTER"

                    On Error Resume Next
                    Dim ls_standardFooter As String
                    ls_standardFooter = "ElriTec Standard Invoice Copyright © 2013 BRINOMEX Software, Inc."
                    ls_standardFooter = ls_standardFooter.Replace("ElriTec", gs_ProductMode)
                    _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_standardFooter & """"

                Case "LBL_TAX1"

                    On Error Resume Next
                    Dim ls_sqlStmt As String
                    Dim ls_taxLabelText1 As String

                    ' Unlike the LBL_ cases further down, the two tax labels are written even when
                    ' the lookup returns an empty value.
                    ls_sqlStmt = "select tax_label1 from tax"
                    ls_taxLabelText1 = gf_ExecuteQueryScalar(ls_sqlStmt, HttpContext.Current.Session("cnGlobal"))
                    _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_taxLabelText1 & """"

                Case "LBL_TAX2"

                    On Error Resume Next
                    Dim ls_sqlStmt As String
                    Dim ls_taxLabelText As String

                    ls_sqlStmt = "select tax_label2 from tax"
                    ls_taxLabelText = gf_ExecuteQueryScalar(ls_sqlStmt, HttpContext.Current.Session("cnGlobal"))
                    _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_taxLabelText & """"

                Case "SYMBOLPOSITION"
                    'Symbol Position
                    On Error Resume Next

                    Dim ls_AOSymbPos As String
                    ' The culture's symbol position is passed as the text of its ToString form,
                    ' quoted, for the template to compare against.
                    ls_AOSymbPos = aoCult.AOCultSymbPos.ToString
                    _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_AOSymbPos & """"

                Case "SYMBOLCHAR"
                    'Symbol Char
                    On Error Resume Next

                    Dim ls_AOCultCurrencySymbol As String
                    ls_AOCultCurrencySymbol = aoCult.AOCultInfo.NumberFormat.CurrencySymbol
                    _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_AOCultCurrencySymbol & """"

                Case "DECIMALCHAR"
                    'Decimal Char
                    On Error Resume Next

                    Dim ls_AOCultCurrencyDecimalSeparator As String
                    ls_AOCultCurrencyDecimalSeparator = aoCult.AOCultInfo.NumberFormat.CurrencyDecimalSeparator
                    _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_AOCultCurrencyDecimalSeparator & """"

                Case "SEPARATORCHAR"
                    'Separator Char
                    On Error Resume Next

                    Dim ls_AOCultCurrencyGroupSeparator As String
                    ls_AOCultCurrencyGroupSeparator = aoCult.AOCultInfo.NumberFormat.CurrencyGroupSeparator
                    _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_AOCultCurrencyGroupSeparator & """"

                Case "LOGGEDUSERID"

                    On Error Resume Next
                    Dim ls_loggedUserID As String
                    ls_loggedUserID = HttpContext.Current.Session("gs_user_id")
                    _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_loggedUserID & """"

                Case "REPORTFILTERS"

                    On Error Resume Next
                    ' The caption of the current search criteria is built by
                    ' fp_DisplayReportFilters. When pCurrentTableName is empty, the formula gets
                    ' an empty string.
                    _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & fp_DisplayReportFilters(pCurrentTableName) & """"

                Case "LBL_BILLINGSUMMARY"
                    '=== Billing Summary
                    On Error Resume Next


                    ' Each LBL_ case looks up a user-editable caption through
                    ' fp_GetPrefCustomLabel and writes it only when it is non-empty. A missing or
                    ' failed lookup returns Nothing, which VB compares equal to "", so the
                    ' template's built-in caption stays.
                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("BillingSummary")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_INVOICED"
                    '=== Invoiced
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Invoiced")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_TOTALS"
                    '=== Totals
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Totals")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_TOTALINVOICED"
                    '=== Total Invoiced
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("TotalInvoiced")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"
                Case "LBL_BUDGET"
                    '=== Budget
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Budget")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_INVOICEDAMOUNT"
                    '=== Invoiced Amount
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("InvoicedAmount")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_HOURS"
                    '=== Hours
                    On Error Resume Next


                    ' The second argument limits the lookup to one report section. The same
                    ' display label can carry different captions in different sections, for
                    ' example Hours here versus elsewhere.
                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Hours", "InvoiceSlips")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_FIXEDFEE"
                    '=== Fixed Fee 
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("FixedFee")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_TIME&MATERIALS"
                    '=== Time And Materials
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Time&Materials")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_REMAINING"
                    '=== Remaining
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Remaining", "InvoiceMatrix")
                    ' Scoped to the InvoiceMatrix section, so a matrix "Remaining" caption can
                    ' differ from the statement's Remaining caption used further down.
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_INVOICENO"
                    '=== Invoice No:
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("InvoiceNo", "InvoiceHeaderA")
                    ' Header A captions (InvoiceNo, Date, BALANCEDUE) are looked up with section
                    ' InvoiceHeaderA. Header B has its own rows, read by LBL_INVOICENUMBER and
                    ' LBL_BALANCEDUE_HDR_B.
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"
                Case "LBL_REIMBURSABLEEXPENSES"
                    '=== Reimbursable expenses
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("ReimbursableExpenses")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"
                Case "LBL_BASICSERVICES"
                    '=== BasicServices
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("BasicServices")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_ADDITIONALSERVICES"
                    '=== Additional Services
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("AdditionalServices")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"
                Case "LBL_PROJECTINVOICEMETHODTOTAL"
                    '=== Project Invoice Method Total
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Project Invoice Method Total")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_INVOICEMESSAGE"
                    '=== Invoice Message
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("InvoiceMessage")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_PAGE"
                    '=== Page
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Page")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_CONTINUED"
                    '=== Continued
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Continued")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_INDENTADDRESSLABEL(BLANKFORNOINDENT)"
                    '=== IndentAddressLabel(Blankfornoindent)
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("IndentAddressLabel(Blankfornoindent)")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_DATE"
                    '=== Date
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Date", "InvoiceHeaderA")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_INVOICE"
                    '=== INVOICE
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Invoice")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_PROJECTNAME"
                    '=== ProjectName
                    On Error Resume Next
                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("ProjectName")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_PROJECTNO"
                    '=== ProjectNo
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("ProjectNo")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"
                Case "LBL_PLEASEREMITBY"
                    '=== PleaseRemitBy
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("PleaseRemitBy")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_PAYMENTTERMS"
                    '=== PAYMENTTERMS
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("PAYMENTTERMS")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_SHOWPROJECTBALANCE"
                    '=== ShowProjectBalance
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("ShowProjectBalance")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_DAYS"

                    On Error Resume Next
                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("days")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_BILLTO"
                    'TO
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("BILLTO")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_PROJECTDESCRIPTION"
                    '=== ProjectDescription
                    On Error Resume Next
                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("ProjectDescription")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"
                Case "LBL_INVOICENUMBER"
                    '=== Invoice Number
                    On Error Resume Next


                    ' Section InvoiceHeaderB keeps this caption apart from the unsectioned
                    ' "InvoiceNumber" lookup and from the statement's InvoiceOutstanding variant.
                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("INVOICENUMBER", "InvoiceHeaderB")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_INVOICEDATE"
                    '=== Invoice Date
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("INVOICEDATE")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_PAYMENTDUEDATE"
                    '=== Payment Due Date
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("PAYMENTDUEDATE")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_OURPROJECTNO"
                    '=== Our Project No:
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("OurProjectNo")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_BALANCEDUE"
                    '=== BALANCE DUE:
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("BALANCEDUE", "InvoiceHeaderA")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_SHOWINVOICETOTAL"
                    '=== ShowInvoiceTotal:
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("ShowInvoiceTotal")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_BALANCEDUE_HDR_B"
                    '=== BALANCE DUE:
                    On Error Resume Next

                    ' Same display label as LBL_BALANCEDUE but read from section InvoiceHeaderB,
                    ' so the two header layouts can show different wording.
                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("BALANCEDUE", "InvoiceHeaderB")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"
                    'lbl % 
                Case "LBL_%"
                    '=== % 
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("%")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_FEESUMMARY"
                    '=== % FEESUMMARY
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("FeeSummary")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_PREVIOUSLYINVOICED"
                    '=== PreviouslyInvoiced
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("PreviouslyInvoiced")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_CURRENTINVOICE"
                    '=== CurrentInvoice
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("CurrentInvoice")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_REMAINING"
                    '=== Remaining
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Remaining")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_PROJECTPHASE"
                    '=== ProjectPhase
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("ProjectPhase")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_STIPULATED"
                    '=== Stipulated
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Stipulated")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_%PHASECOMPLETED"
                    '=== %phasecompleted
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("%phasecompleted")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_AMOUNTBILLED"
                    '=== Amountbilled
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Amountbilled")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_%COMPLETECURRENTINV"
                    '=== %completecurrentinv
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("%completecurrentinv")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_VALUEOFCOMPLETED"
                    '=== Valueofcompleted
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Valueofcompleted")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_AMOUNTREMAINING"
                    '=== Amount remaining
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Amount remaining")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_TOTALS"
                    '=== Totals
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Totals")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_DESCRIPTION"
                    '=== Description
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Description")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_CONTRACTAMOUNT"
                    '=== ContractAmount
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("ContractAmount")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_INDENT"
                    '=== Indent
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Indent")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_PRIORAMOUNT"
                    '=== PriorAmount
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("PriorAmount")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_CURRENTAMOUNT"
                    '=== CurrentAmount
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("CurrentAmount")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_INVOICENUMBER"
                    '=== InvoiceNumber
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("InvoiceNumber")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_INVOICEDATE"
                    '=== InvoiceDate
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("InvoiceDate")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_INVOICEAMOUNT"
                    '=== InvoiceAmount
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("InvoiceAmount")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_PAID"
                    '=== Paid
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Paid")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_REMAINING"
                    '=== Remaining
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Remaining")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_HRS"
                    '=== Hrs
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Hrs")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_QTY"
                    '=== Qty
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Qty")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_RATE"
                    '=== Rate
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Rate")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_AMOUNT"
                    '=== Amount
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Amount")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_EXTENSION"
                    '=== Extension
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Extension")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_INVOICESUBTOTAL"
                    '=== InvoiceSubTotal
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("InvoiceSubTotal")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_TOTAL"
                    '=== Total
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Total")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_DATE_SLIPS"
                    '=== Date
                    On Error Resume Next

                    ' The slips list has its own Date caption (section InvoiceSlips), separate
                    ' from the header date under LBL_DATE.
                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Date", "InvoiceSlips")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_DESCRIPTION"
                    '=== Description
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Description")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_EMPLOYEE"
                    '=== Employee
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Employee")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"
                Case "LBL_EMP"
                    '=== Emp
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Emp")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"
                Case "LBL_PHASE"
                    '=== Phase
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Phase")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_TYPE"
                    '=== Type
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Type")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_EXPENSETYPE"
                    '=== ExpenseType
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("ExpenseType")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_PROJECTROLE"
                    '=== ProjectRole
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("ProjectRole")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_NOCHARGE"
                    '=== NoCharge
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("NoCharge")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_FEES"
                    '=== Fees
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Fees")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_HOURLYFEES"
                    '=== Hourly Fees
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("HourlyFees")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_SERVICESTOTAL"
                    '=== ServicesTotal
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("ServicesTotal")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_EXPENSESTOTAL"
                    '=== ExpensesTotal
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("ExpensesTotal")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_SUBTOTAL"
                    '=== SubTotal
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("SubTotal")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_INVOICETOTAL"
                    '=== InvoiceTotal
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("InvoiceTotal")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_PREVIOUSBALANCE"
                    '=== PreviousBalance
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("PreviousBalance")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_PAYMENTSRECEIVED"
                    '=== PaymentsReceived
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("PaymentsReceived")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_ACCOUNTBALANCE"
                    '=== AccountBalance
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("AccountBalance")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_PAYMENTSFROMRETAINER"
                    '=== PaymentsFromRetainer
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("PaymentsFromRetainer")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_PAYMENTSTORETAINER"
                    '=== PaymentsToRetainer
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("PaymentsToRetainer")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_REFUNDAMOUNT"
                    '=== RefundAmount
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("RefundAmount")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_RETAINERBALANCE"
                    '=== RetainerBalance
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("RetainerBalance")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_ADJUSTMENT"
                    '=== Adjustment 
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Adjustment")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_CREDITPAYMENT"
                    '=== CreditPayment
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("CreditPayment")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_INTEREST"
                    '=== Interest
                    On Error Resume Next
                    Dim ls_PaymentTerms As String
                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Interest")
                    If ls_ReportLbl <> "" Then
                        ' The caption may contain the placeholder <<PaymentTerms>>. The
                        ' placeholder is replaced with the current invoice's payment-terms
                        ' description before the caption is written, and a caption without it is
                        ' written as stored.
                        If ls_ReportLbl.Contains("<<PaymentTerms>>") Then
                            ' Reads the description of the invoice's payment terms through the
                            ' value-list join. The session invoice number has its single quotes
                            ' doubled before it is embedded. For example, caption "Interest after
                            ' <<PaymentTerms>>" with terms "Net 30" becomes "Interest after Net
                            ' 30".
                            Dim ls_Query As String = "SELECT [description], *  FROM [invoice] I  INNER JOIN [value_lists_values] vlv ON I.payment_terms=vlv.vl_values_id WHERE I.invoice_number= '" & Replace(CStr(HttpContext.Current.Session("IR_InvNum")), "'", "''") & "'"
                            ls_PaymentTerms = gf_ExecuteQueryScalar(ls_Query, HttpContext.Current.Session("cnGlobal"))
                            ls_ReportLbl = ls_ReportLbl.Replace("<<PaymentTerms>>", ls_PaymentTerms)
                        End If
                        _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"
                    End If
                Case "LBL_REFUNDFROMRETAINER"
                    '=== RefundfromRetainer
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("RefundfromRetainer")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"
                Case "LBL_/HR"
                    '=== /hr
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("/hr")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"
                Case "LBL_INVOICEOUTSTANDING_STATEMENT"
                    '=== OutstandingInvoices
                    On Error Resume Next

                    ' The _STATEMENT cases all read section InvoiceOutstanding, so an
                    ' outstanding-invoices statement can use captions different from the plain
                    ' invoice labels of the same name.
                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("OutstandingInvoices", "InvoiceOutstanding")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_INVOICENUMBER_STATEMENT"
                    '=== InvoiceNumber
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("InvoiceNumber", "InvoiceOutstanding")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_INVOICEDATE_STATEMENT"
                    '=== InvoiceDate
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("InvoiceDate", "InvoiceOutstanding")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_INVOICEAMOUNT_STATEMENT"
                    '=== InvoiceAmount
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("InvoiceAmount", "InvoiceOutstanding")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_PAID_STATEMENT"
                    '=== Paid
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Paid", "InvoiceOutstanding")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_REMAINING_STATEMENT"
                    '=== Remaining
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Remaining", "InvoiceOutstanding")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"

                Case "LBL_CODE"
                    '=== Code
                    On Error Resume Next

                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("Code", "InvoiceSlips")
                    ' Slip column caption from section InvoiceSlips.
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"
                Case "LBL_REMIT_BY"
                    '=== PleaseRemitBy
                    On Error Resume Next


                    Dim ls_ReportLbl As String = fp_GetPrefCustomLabel("PleaseRemitBy")
                    If ls_ReportLbl <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_ReportLbl & """"
                ' Comes from the user's locale preference rather than the bill-label table, so
                ' templates can format dates to match; an empty preference leaves the template's
                ' own text.
                Case "LBL_DATE_FORMAT"
                    On Error Resume Next
                    Dim ls_DateFormat As String = pref_User_functions.gf_GetPreferenceLocaleValue("date_format")
                    If ls_DateFormat <> "" Then _RptDoc_view_report.DataDefinition.FormulaFields(ll_Count).Text = """" & ls_DateFormat & """"
            End Select
        Next

        ' Error trapping is restored here, so a failure in VerifyDatabase, in creating folders or
        ' in exporting now propagates to the caller instead of being skipped.
        On Error GoTo 0
        ' Runs only after every logon, selection and formula has been set, so the check sees the
        ' final configuration of the document.
        _RptDoc_view_report.VerifyDatabase()

        'create the export folder next to the reports folder
        Dim oLen As Integer = InStr(HttpContext.Current.Server.MapPath(ReportPath).Replace("/", "\"), "\Reports\")
        If Not IO.Directory.Exists(HttpContext.Current.Server.MapPath(ReportPath).Remove(oLen) & "ReportExport") Then
            IO.Directory.CreateDirectory(HttpContext.Current.Server.MapPath(ReportPath).Remove(oLen) & "ReportExport")
        End If

        Dim dirReportExport As DirectoryInfo = New DirectoryInfo(HttpContext.Current.Server.MapPath(ReportPath).Remove(oLen) & "ReportExport")

        ' In HOST mode each database gets its own export subfolder, ..\ReportExport\<DBID>, so
        ' files from different databases do not collide.
        If HttpContext.Current.Session("Mode") = "HOST" Then
            If Not IO.Directory.Exists(HttpContext.Current.Server.MapPath("..\ReportExport\") & HttpContext.Current.Session("DBID")) Then
                IO.Directory.CreateDirectory(HttpContext.Current.Server.MapPath("..\ReportExport\") & HttpContext.Current.Session("DBID"))
            End If
        End If

        Dim iStartPos As Integer

        ' The invoice number, with angle brackets removed, names the export for .rpc templates;
        ' .rpt templates are named after the user id instead.
        Dim ls_filter As String = Convert.ToString(HttpContext.Current.Session("IR_InvNum")).Replace("<", "")
        ls_filter = ls_filter.Replace(">", "")
        Select Case sViewOption
            ' File naming: for user id 42, ...\Reports\Timesheet.rpt becomes
            ' ...\Reports\Timesheet_42.pdf and is then moved to ...\ReportExport\Timesheet_42.pdf.
            ' Because the file name is per user or per invoice, one user's export replaces their
            ' previous one rather than another user's.
            Case "PDF"
                ReportFile = ReportFile.Replace(".rpt", "_" & HttpContext.Current.Session("gs_user_id") & ".pdf")
                ReportFile = ReportFile.Replace(".rpc", "_" & ls_filter & ".pdf")
                ' Folder routing, tried in order: templates under \Reports\Custom\ go to
                ' \ReportExport\, HOST custom templates under \Custom Reports\ go to the
                ' per-database folder, other HOST templates go to \ReportExport\<DBID>\, and
                ' everything else goes to \ReportExport\.
                If ReportFile.Contains("\Reports\Custom\") Then
                    ReportFile = ReportFile.Replace("\Reports\Custom\", "\ReportExport\")
                ElseIf ReportFile.Contains("\Custom Reports\") AndAlso HttpContext.Current.Session("Mode") = "HOST" AndAlso ((HttpContext.Current.Session("isCustomReport") = True) Or (HttpContext.Current.Session("isCustomInvoice") = True)) Then
                    ' Everything before the last backslash of ReportPath is the template's folder.
                    ' That folder is swapped for ..\ReportExport\<DBID> in both the permission
                    ' target and the output file, so the export lands beside the other files of
                    ' that database.
                    iStartPos = ReportPath.LastIndexOf("\")
                    If Not IO.Directory.Exists(HttpContext.Current.Server.MapPath("..\ReportExport\") & HttpContext.Current.Session("DBID")) Then
                        IO.Directory.CreateDirectory(HttpContext.Current.Server.MapPath("..\ReportExport\") & HttpContext.Current.Session("DBID"))
                    End If
                    Dim ReportFolder As String = ReportPath.Remove(iStartPos)
                    dirReportExport = New DirectoryInfo(ReportPath.Replace(ReportFolder, HttpContext.Current.Server.MapPath("..\ReportExport\") & HttpContext.Current.Session("DBID")))
                    ReportFile = ReportFile.Replace(ReportFolder, HttpContext.Current.Server.MapPath("..\ReportExport\") & HttpContext.Current.Session("DBID"))
                ElseIf HttpContext.Current.Session("Mode") = "HOST" Then
                    ReportFile = ReportFile.Replace("\Reports\", "\ReportExport\" & HttpContext.Current.Session("DBID") & "\")
                Else
                    ReportFile = ReportFile.Replace("\Reports\", "\ReportExport\")
                End If
                ReportFile = TimeLockRegLic.ff_LocalPath(ReportFile)

                'delete any old report with same name
                gp_ApplyFolderPermission(dirReportExport)
                gp_ApplyFolderFilePermission(ReportFile)
                On Error Resume Next
                If File.Exists(ReportFile) Then
                    File.Delete(ReportFile)
                End If

                On Error GoTo 0
                _RptDoc_view_report.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.PortableDocFormat, ReportFile)
            ' Same naming and routing as PDF, but with an .rtf extension. In the HOST custom
            ' branch this case ensures that ..\ReportExport\ exists, not the per-database
            ' subfolder.
            Case "RTF"
                ReportFile = ReportFile.Replace(".rpt", "_" & HttpContext.Current.Session("gs_user_id") & ".rtf")
                ReportFile = ReportFile.Replace(".rpc", "_" & ls_filter & ".rtf")
                If ReportFile.Contains("\Reports\Custom\") Then
                    ReportFile = ReportFile.Replace("\Reports\Custom\", "\ReportExport\")
                ElseIf ReportFile.Contains("\Custom Reports\") AndAlso HttpContext.Current.Session("Mode") = "HOST" AndAlso ((HttpContext.Current.Session("isCustomReport") = True) Or (HttpContext.Current.Session("isCustomInvoice") = True)) Then

                    iStartPos = ReportPath.LastIndexOf("\")
                    If Not IO.Directory.Exists(HttpContext.Current.Server.MapPath("..\ReportExport\")) Then
                        IO.Directory.CreateDirectory(HttpContext.Current.Server.MapPath("..\ReportExport\"))
                    End If
                    Dim ReportFolder As String = ReportPath.Remove(iStartPos)
                    dirReportExport = New DirectoryInfo(ReportPath.Replace(ReportFolder, HttpContext.Current.Server.MapPath("..\ReportExport\") & HttpContext.Current.Session("DBID")))
                    ReportFile = ReportFile.Replace(ReportFolder, HttpContext.Current.Server.MapPath("..\ReportExport\") & HttpContext.Current.Session("DBID"))
                ElseIf HttpContext.Current.Session("Mode") = "HOST" Then
                    ReportFile = ReportFile.Replace("\Reports\", "\ReportExport\" & HttpContext.Current.Session("DBID") & "\")
                Else
                    ReportFile = ReportFile.Replace("\Reports\", "\ReportExport\")
                End If
                ReportFile = TimeLockRegLic.ff_LocalPath(ReportFile)

                'delete any old report with same name
                gp_ApplyFolderPermission(dirReportExport)
                gp_ApplyFolderFilePermission(ReportFile)
                On Error Resume Next
                If File.Exists(ReportFile) Then
                    File.Delete(ReportFile)
                End If

                On Error GoTo 0
                _RptDoc_view_report.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.RichText, ReportFile)
            ' Same naming and routing, but with a .csv extension; the export uses explicitly built
            ' options instead of ExportToDisk.
            Case "EXPORT"
                ReportFile = ReportFile.Replace(".rpt", "_" & HttpContext.Current.Session("gs_user_id") & ".csv")
                ReportFile = ReportFile.Replace(".rpc", "_" & ls_filter & ".csv")
                If ReportFile.Contains("\Reports\Custom\") Then
                    ReportFile = ReportFile.Replace("\Reports\Custom\", "\ReportExport\")
                ElseIf ReportFile.Contains("\Custom Reports\") AndAlso HttpContext.Current.Session("Mode") = "HOST" AndAlso ((HttpContext.Current.Session("isCustomReport") = True) Or (HttpContext.Current.Session("isCustomInvoice") = True)) Then

                    iStartPos = ReportPath.LastIndexOf("\")
                    If Not IO.Directory.Exists(HttpContext.Current.Server.MapPath("..\ReportExport\")) Then
                        IO.Directory.CreateDirectory(HttpContext.Current.Server.MapPath("..\ReportExport\"))
                    End If
                    Dim ReportFolder As String = ReportPath.Remove(iStartPos)
                    dirReportExport = New DirectoryInfo(ReportPath.Replace(ReportFolder, HttpContext.Current.Server.MapPath("..\ReportExport\") & HttpContext.Current.Session("DBID")))
                    ReportFile = ReportFile.Replace(ReportFolder, HttpContext.Current.Server.MapPath("..\ReportExport\") & HttpContext.Current.Session("DBID"))
                ElseIf HttpContext.Current.Session("Mode") = "HOST" Then
                    ReportFile = ReportFile.Replace("\Reports\", "\ReportExport\" & HttpContext.Current.Session("DBID") & "\")
                Else
                    ReportFile = ReportFile.Replace("\Reports\", "\ReportExport\")
                End If
                ReportFile = TimeLockRegLic.ff_LocalPath(ReportFile)


                ' The options name the derived ReportFile as a disk destination with the
                ' character-separated format, and Export then writes exactly that file.
                Dim CrExportOptions As CrystalDecisions.Shared.ExportOptions
                Dim CrDiskFileDestinationOptions As CrystalDecisions.Shared.DiskFileDestinationOptions
                CrExportOptions = New CrystalDecisions.Shared.ExportOptions()
                CrDiskFileDestinationOptions = CrystalDecisions.Shared.ExportOptions.CreateDiskFileDestinationOptions()
                CrExportOptions.FormatOptions = CrystalDecisions.Shared.CsvExportSectionsOption.ExportIsolated
                CrExportOptions.ExportFormatType = CrystalDecisions.Shared.ExportFormatType.CharacterSeparatedValues
                CrExportOptions.ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
                CrDiskFileDestinationOptions.DiskFileName = ReportFile
                CrExportOptions.ExportDestinationOptions = CrDiskFileDestinationOptions

                'delete any old report with same name
                gp_ApplyFolderPermission(dirReportExport)
                gp_ApplyFolderFilePermission(ReportFile)
                On Error Resume Next
                If File.Exists(ReportFile) Then
                    File.Delete(ReportFile)
                End If
                On Error GoTo 0
                _RptDoc_view_report.Export(CrExportOptions)
        End Select

        'Store report instance in session
        HttpContext.Current.Session("currentReport") = _RptDoc_view_report
        Return String.Empty

    End Function
    ''' <summary>
    ''' Returns the paramvalue caption for a display label, matched against the stored display_label
    ''' with its spaces removed; for example, the stored "Billing Summary" matches "BillingSummary".
    ''' A non-empty pSectionName also restricts rep_section. Any exception is swallowed and Nothing
    ''' is returned, which callers treat as "no custom caption".
    ''' </summary>
    Private Function fp_GetPrefCustomLabel(ByRef pDisplayLabel As String, Optional ByRef pSectionName As String = "") As String
        Dim ls_label As String
        Dim ls_query As String
        Try
            If pSectionName <> "" Then
                ls_query = "SELECT [paramvalue] FROM [pref_bill_label] WHERE REPLACE([display_label],' ','') = '" & pDisplayLabel & "' AND rep_section='" & pSectionName & "';"
            Else
                ls_query = "SELECT [paramvalue] FROM [pref_bill_label] WHERE REPLACE([display_label],' ','') = '" & pDisplayLabel & "';"
            End If

            ls_label = gf_ExecuteQueryScalar(ls_query, HttpContext.Current.Session("cnGlobal"))
        Catch ex As Exception

        End Try
        Return ls_label
    End Function

    ''' <summary>
    ''' Builds a Crystal formula string from the caption of the active search. The parameter only
    ''' switches the feature on; the session key is chosen by the shared Search.currentTable. The
    ''' result is meant to be wrapped in double quotes by the caller.
    ''' </summary>
    Private Function fp_DisplayReportFilters(Optional ByVal pCurrentTableName As String = "") As String
        If pCurrentTableName = "" Then
            Return ""
        End If
        Dim ls_Caption As String = Nothing
        ' Each searchable table keeps its saved search control under its own session key, and that
        ' saved control is handed to gf_GetSearchControlCaption.
        Select Case Search.currentTable
            Case "contact"
                ls_Caption = Search.gf_GetSearchControlCaption(Search.currentTable, HttpContext.Current.Session("ContactSearchFindControl"))
            Case "note"
                ls_Caption = Search.gf_GetSearchControlCaption(Search.currentTable, HttpContext.Current.Session("NotesSearchFindControl"))
            Case "time_expense"
                ls_Caption = Search.gf_GetSearchControlCaption(Search.currentTable, HttpContext.Current.Session("TimeSearchFindControl"))
            Case "Project"
                ls_Caption = Search.gf_GetSearchControlCaption(Search.currentTable, HttpContext.Current.Session("ProjectSearchFindControl"))
            Case "submittal"
                ls_Caption = Search.gf_GetSearchControlCaption(Search.currentTable, HttpContext.Current.Session("SubmittalsSearchFindControl"))
            Case "Invoice"
                ls_Caption = Search.gf_GetSearchControlCaption(Search.currentTable, HttpContext.Current.Session("BillingSearchControl"))
            Case "transaction_table"
                ls_Caption = Search.gf_GetSearchControlCaption(Search.currentTable, HttpContext.Current.Session("TransactionSearchFindControl"))
            Case "Document"
                ls_Caption = Search.gf_GetSearchControlCaption(Search.currentTable, HttpContext.Current.Session("DocumentSearchControl"))
            Case "event"
                ls_Caption = Search.gf_GetSearchControlCaption(Search.currentTable, HttpContext.Current.Session("CalendarSearchFindControl"))
            Case "project_task"
                ls_Caption = Search.gf_GetSearchControlCaption(Search.currentTable, HttpContext.Current.Session("TaskSearchFindControl"))
            Case "rfi"
                ls_Caption = Search.gf_GetSearchControlCaption(Search.currentTable, HttpContext.Current.Session("RFISearchFindControl"))
            Case "DRAWING"
                ls_Caption = Search.gf_GetSearchControlCaption(Search.currentTable, HttpContext.Current.Session("DrawingSearchFindControl"))
        End Select
        ' Field markers become readable words, "|." becomes a colon and "|~" becomes a
        ' close-quote, newline, reopen-quote sequence. For example, Status|.Open|~Type|.A turns
        ' into Status: Open" + chr(10) + "Type: A once the caller adds the outer quotes.
        ls_Caption = ls_Caption.Replace("ToDate", " To ")
        ls_Caption = ls_Caption.Replace("FromDate", " From ")

        ls_Caption = ls_Caption.Replace("|.", ": ")
        ls_Caption = ls_Caption.Replace("|~", """ + chr(10) + """)

        ' Drops the final 15 characters of the converted caption before the heading is prefixed.
        ls_Caption = ls_Caption.Remove(ls_Caption.Length - 15)
        ' The heading ends its own string literal, so the caller's outer quotes produce "Search
        ' Criteria:" + Chr(10) + "<criteria>", a heading line followed by the criteria.
        ls_Caption = "Search Criteria:"" + Chr(10) + """ & ls_Caption


        Return ls_Caption
    End Function


    ''' <summary>
    ''' Looks up the report row by name and builds its SQL, using either the day-of-week override or
    ''' parameter substitution, then the optional extra WHERE text. It runs the query into session
    ''' ReportDS, wraps table 0 in a filtered and sorted DataView, and hands that to Load_report
    ''' with the caller's selection and formulas. It returns "" on success, a message when no report
    ''' row exists, or the exception message when the query fails.
    ''' </summary>
    Public Shared Function PrintReport(ByVal pReportName As String, ByVal pFormulaCount As Short, _
                                      ByVal pReportSelection As String, ByVal ls_WhereClause As String, _
                                      ByRef ls_formulaName() As String, ByRef ls_formulaValue() As String, _
                                      ByRef lb_AppendFormula As Boolean, Optional ByRef ls_rowFilter As String = "", _
                                      Optional ByRef ls_sortField As String = "") As String

        Dim rpt As New report
        Dim dvReportData As DataView
        Dim ws_reportPath As String
        Dim ws_reportID As Guid
        Dim ws_reportIDChar As String
        Dim ls_reportName As String
        Dim ls_reportRow As DataRow = Nothing
        Dim dtReport As DataTable
        Dim ls_sql As String
        Dim ls_querystring As String
        Dim ls_DOW As String
        Dim ls_ReportSQLQuery As String
        Dim dsReportData As DataSet
        Dim sa As SQLNative

        ls_reportName = pReportName
        dvReportData = Nothing
        ' The report id is resolved from the name first, and the row is then read by that id.
        ws_reportID = GetReportID(ls_reportName)
        ws_reportIDChar = ws_reportID.ToString

        ls_sql = "SELECT * FROM report WHERE report_id = '" & ws_reportIDChar & "';"

        dtReport = gf_GetDataTable2(CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection), ls_sql)
        If Not dtReport Is Nothing Then
            If dtReport.Rows.Count > 0 Then
                ls_reportRow = dtReport.Rows(0)
                ' The template path comes from the row's name column; for example, name Timesheet
                ' gives ../Reports/Timesheet.rpt.
                ws_reportPath = "../Reports/" & ls_reportRow.Item("name") & ".rpt"
            End If

        End If
        If ls_reportRow Is Nothing Then
            Return "Selected report does not exist."
        End If
        ' For the two reports listed in fp_OverrideDayOfWeek, the query is prefixed with SET
        ' DATEFIRST and no parameter substitution happens.
        If fp_OverrideDayOfWeek(ws_reportIDChar) = True Then
            ls_querystring = "select start_of_week_day_number from invoice_defaults"
            ls_DOW = gf_ExecuteQueryScalar(ls_querystring, HttpContext.Current.Session("cnGlobal"))

            ' Converts the stored 1=Sunday numbering to SQL Server's DATEFIRST numbering, where 7
            ' is Sunday and 1 is Monday. A stored 2 (Monday) becomes SET DATEFIRST 1, and unknown
            ' values become 7.
            Select Case ls_DOW
                Case 1
                    ls_DOW = 7
                Case 2
                    ls_DOW = 1
                Case 3
                    ls_DOW = 2
                Case 4
                    ls_DOW = 3
                Case 5
                    ls_DOW = 4
                Case 6
                    ls_DOW = 5
                Case 7
                    ls_DOW = 6
                Case Else
                    ls_DOW = 7

            End Select
            ls_ReportSQLQuery = "SET DATEFIRST " & ls_DOW & "; " & ls_reportRow.Item("sql_query")
        Else
            ' All other reports get their placeholders filled from the formula values.
            ls_ReportSQLQuery = fp_ReplaceSQLParameters(ls_reportRow.Item("sql_query"), ws_reportIDChar, ls_formulaValue)
        End If
        ' The extra text is spliced in directly after the last WHERE keyword, found
        ' case-insensitively, so it must carry its own spacing and connector. For example, "SELECT
        ' * FROM p WHERE a=1" with " b=2 AND" becomes "SELECT * FROM p WHERE b=2 AND a=1". An
        ' empty string passes the Nothing test and inserts nothing.
        If Not IsNothing(ls_WhereClause) Then
            If Not String.IsNullOrEmpty(ls_ReportSQLQuery) Then
                ls_ReportSQLQuery = ls_ReportSQLQuery.ToString.Insert(ls_ReportSQLQuery.LastIndexOf("WHERE", StringComparison.OrdinalIgnoreCase) + 5, ls_WhereClause)
            End If
        End If
        rpt.ReportPath = ws_reportPath
        ' A preference decides between exporting straight to PDF and leaving the document for the
        ' viewer.
        If CDbl(gf_GetSettings("Preferences", "PrintInlineReport", 0, "String")) = True Then
            rpt.sViewOption = "PDF"
        Else
            rpt.sViewOption = "VIEWER"
        End If
        HttpContext.Current.Session("ViewOption") = rpt.sViewOption 'make it global so that it can be retrieved when confirm msg 'sends' are selected
        Dim ex As Exception

        'Set Recordsource for the report
        Try
            ' The query runs through a new SQLNative into a DataSet named ReportDS, and that
            ' DataSet is also kept in session for later pages.
            sa = New SQLNative
            dsReportData = New DataSet
            dsReportData = sa.ExecuteSqlDataSet(ls_ReportSQLQuery, "ReportDS")
            sa = Nothing
            HttpContext.Current.Session("ReportDS") = dsReportData
        Catch ex
            PrintReport = ex.Message
            Exit Function

        End Try
        ' The template must exist at the mapped virtual path. Table 0 of the result is then
        ' filtered with ls_rowFilter, using DataView RowFilter syntax, and sorted by ls_sortField
        ' when these are non-empty.
        If IO.File.Exists(HttpContext.Current.Server.MapPath(ws_reportPath)) Then
            dvReportData = New DataView(dsReportData.Tables(0))
            If ls_rowFilter <> "" Then
                dvReportData.RowFilter = ls_rowFilter
            End If
            If ls_sortField <> "" Then
                dvReportData.Sort = ls_sortField
            End If

            rpt.dsViewReport = dvReportData

            ' Nothing is passed for ls_GroupBy, so a PROJECTSORTTYPE formula gets an empty string.
            ' pFormulaCount is a ByVal copy, so the template field count written back by
            ' Load_report does not reach this method's caller.
            rpt.Load_report(pReportSelection, pFormulaCount, ls_formulaName, ls_formulaValue, lb_AppendFormula, Nothing)
            ' The session key combines a fixed prefix with the report name, so several loaded
            ' reports can be kept in session side by side.
            Dim basedOnTable As String = "ReportDocument_" & pReportName
            HttpContext.Current.Session(basedOnTable) = rpt.RptDoc_view_report
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' True only for the two fixed report ids compared below. PrintReport uses it to prepend SET
    ''' DATEFIRST and skip parameter substitution for those reports.
    ''' </summary>
    Shared Function fp_OverrideDayOfWeek(ByRef ReportID As String)
        If ReportID = "00000095-0000-0000-0000-000000000000" Or ReportID = "00000096-0000-0000-0000-000000000000" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Fills SQL placeholders for specific reports from the formula value array. Other reports get
    ''' their query back unchanged.
    ''' </summary>
    Shared Function fp_ReplaceSQLParameters(ByVal ls_ReportSQLQuery As String, ByVal ls_ReportID As String, ByVal ls_formulaValue() As String)
        Dim ls_reportParentID As String
        ' When the session names a parent report, its id is also tested, so child reports of the
        ' date-range reports receive the same @FromDate/@ToDate substitution.
        If HttpContext.Current.Session("Reports_Parent_report_id") IsNot Nothing Then
            ls_reportParentID = HttpContext.Current.Session("Reports_Parent_report_id").ToString
        Else
            ls_reportParentID = ls_ReportID
        End If

        If ls_ReportID = "00000028-0000-0000-0000-000000000000" Or ls_ReportID = "00000092-0000-0000-0000-000000000000" Or _
           ls_reportParentID = "00000028-0000-0000-0000-000000000000" Or ls_reportParentID = "00000092-0000-0000-0000-000000000000" Then
            ' Formula values 3 and 4 hold the range. Double quotes are stripped, the text is
            ' normalized by gf_GetUniversalSQLDateFormat, and the result is wrapped in single
            ' quotes. The array must therefore have at least five entries for these reports.
            ls_ReportSQLQuery = ls_ReportSQLQuery.Replace("@FromDate", "'" + gf_GetUniversalSQLDateFormat(ls_formulaValue(3).Replace("""", "")) + "'").Replace("@ToDate", "'" + gf_GetUniversalSQLDateFormat(ls_formulaValue(4).Replace("""", "")) + "'")
        ElseIf ls_ReportID = "00000119-0000-0000-0000-000000000000" Then
            ' Formula value 0 is embedded as a quoted literal with its single quotes doubled; for
            ' example, O'Neil becomes 'O''Neil'.
            ls_ReportSQLQuery = ls_ReportSQLQuery.Replace("@PROJID", "'" + ls_formulaValue(0).ToString.Replace("'", "''") + "'")
            ls_formulaValue = Nothing
        End If
        Return ls_ReportSQLQuery
    End Function
    ''' <summary>
    ''' Parses with the current culture and rebuilds the value as year-month-day without zero
    ''' padding, so month 3 gives a one-digit part. Text that cannot be parsed is returned unchanged
    ''' and reaches the SQL as typed.
    ''' </summary>
    Shared Function gf_GetUniversalSQLDateFormat(ByVal ls_Date As String)
        Dim dtTempDate As DateTime
        If DateTime.TryParse(ls_Date, dtTempDate) Then
            Return dtTempDate.Year & "-" & dtTempDate.Month & "-" & dtTempDate.Day
        Else
            Return ls_Date
        End If
    End Function


    ''' <summary>
    ''' Resets all row-mirror members so that Insert_report and Update_report, which write only
    ''' members that are set, start with nothing marked as set.
    ''' </summary>
    Public Sub New()

        '==== added for prepare_insert/update_sql functionality
        fpSetVariableToNothing()

    End Sub

    ' =========================================================================
    ' * Added for prepare_insert/update_sql functionality
    '
    Private _ol_client_id As Nullable(Of Integer)
    ''' <summary>
    ''' Integer properties over Nullable fields: the setter always gives the field a value, and that
    ''' value is what makes Insert_report and Update_report write the column. The same pattern holds
    ''' for every Nullable-backed property below.
    ''' </summary>
    Public Property ol_client_id() As Integer
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As Integer)
            _ol_client_id = value
        End Set
    End Property

    Private _report_id As Guid
    ''' <summary>
    ''' Guid members count as unset while they equal a default-initialized Guid. Insert_report and
    ''' Update_report skip them in that state, and the same holds for user_id, parent_id, tab_id and
    ''' report_file_join_id.
    ''' </summary>
    Public Property report_id() As Guid
        Get
            Return _report_id
        End Get
        Set(ByVal value As Guid)
            _report_id = value
        End Set
    End Property

    Private _name As String
    ''' <summary>
    ''' Matches the report table's name column, which PrintReport uses to build the template file
    ''' name and GetReportID uses to find rows.
    ''' </summary>
    Public Property name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Private _description As String
    Public Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property

    Private _sort_order As Nullable(Of Integer)
    Public Property sort_order() As Integer
        Get
            Return _sort_order
        End Get
        Set(ByVal value As Integer)
            _sort_order = value
        End Set
    End Property

    Private _code As String
    Public Property code() As String
        Get
            Return _code
        End Get
        Set(ByVal value As String)
            _code = value
        End Set
    End Property

    Private _user_id As Guid
    Public Property user_id() As Guid
        Get
            Return _user_id
        End Get
        Set(ByVal value As Guid)
            _user_id = value
        End Set
    End Property

    Private _report_type As String
    Public Property report_type() As String
        Get
            Return _report_type
        End Get
        Set(ByVal value As String)
            _report_type = value
        End Set
    End Property

    Private _flag_default As Nullable(Of Integer)
    Public Property flag_default() As Integer
        Get
            Return _flag_default
        End Get
        Set(ByVal value As Integer)
            _flag_default = value
        End Set
    End Property

    Private _query_select As String
    Public Property query_select() As String
        Get
            Return _query_select
        End Get
        Set(ByVal value As String)
            _query_select = value
        End Set
    End Property

    Private _query_from As String
    Public Property query_from() As String
        Get
            Return _query_from
        End Get
        Set(ByVal value As String)
            _query_from = value
        End Set
    End Property

    Private _query_where As String
    Public Property query_where() As String
        Get
            Return _query_where
        End Get
        Set(ByVal value As String)
            _query_where = value
        End Set
    End Property

    Private _query_order As String
    Public Property query_order() As String
        Get
            Return _query_order
        End Get
        Set(ByVal value As String)
            _query_order = value
        End Set
    End Property

    Private _parent_id As Guid
    ''' <summary>
    ''' Child rows point at a category row through this column, and fp_IsCategory counts the rows
    ''' whose parent_id equals a given id.
    ''' </summary>
    Public Property parent_id() As Guid
        Get
            Return _parent_id
        End Get
        Set(ByVal value As Guid)
            _parent_id = value
        End Set
    End Property

    Private _query_order_display As String
    Public Property query_order_display() As String
        Get
            Return _query_order_display
        End Get
        Set(ByVal value As String)
            _query_order_display = value
        End Set
    End Property

    Private _base_table_name As String
    Public Property base_table_name() As String
        Get
            Return _base_table_name
        End Get
        Set(ByVal value As String)
            _base_table_name = value
        End Set
    End Property

    Private _flag_system As Nullable(Of Integer)
    ''' <summary>
    ''' Together with IsCustom, this decides in GetReportName whether title or name is returned.
    ''' </summary>
    Public Property flag_system() As Integer
        Get
            Return _flag_system
        End Get
        Set(ByVal value As Integer)
            _flag_system = value
        End Set
    End Property

    Private _output_format As String
    Public Property output_format() As String
        Get
            Return _output_format
        End Get
        Set(ByVal value As String)
            _output_format = value
        End Set
    End Property

    Private _preview_image As String
    Public Property preview_image() As String
        Get
            Return _preview_image
        End Get
        Set(ByVal value As String)
            _preview_image = value
        End Set
    End Property

    Private _report_category_id As String
    Public Property report_category_id() As String
        Get
            Return _report_category_id
        End Get
        Set(ByVal value As String)
            _report_category_id = value
        End Set
    End Property

    Private _header_path As String
    Public Property header_path() As String
        Get
            Return _header_path
        End Get
        Set(ByVal value As String)
            _header_path = value
        End Set
    End Property

    Private _footer_path As String
    Public Property footer_path() As String
        Get
            Return _footer_path
        End Get
        Set(ByVal value As String)
            _footer_path = value
        End Set
    End Property

    Private _title As String
    Public Property title() As String
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            _title = value
        End Set
    End Property

    Private _sql_query As String
    ''' <summary>
    ''' Matches the column PrintReport runs as the report's data query. fp_IsCategory treats a row
    ''' with a name, no sql_query and at least one child as a category.
    ''' </summary>
    Public Property sql_query() As String
        Get
            Return _sql_query
        End Get
        Set(ByVal value As String)
            _sql_query = value
        End Set
    End Property

    Private _tab_id As Guid
    Public Property tab_id() As Guid
        Get
            Return _tab_id
        End Get
        Set(ByVal value As Guid)
            _tab_id = value
        End Set
    End Property

    Private _tab_msg As String
    Public Property tab_msg() As String
        Get
            Return _tab_msg
        End Get
        Set(ByVal value As String)
            _tab_msg = value
        End Set
    End Property

    Private _mreports_param01 As String
    Public Property mreports_param01() As String
        Get
            Return _mreports_param01
        End Get
        Set(ByVal value As String)
            _mreports_param01 = value
        End Set
    End Property

    Private _mreports_param02 As String
    Public Property mreports_param02() As String
        Get
            Return _mreports_param02
        End Get
        Set(ByVal value As String)
            _mreports_param02 = value
        End Set
    End Property

    Private _mreports_param03 As String
    Public Property mreports_param03() As String
        Get
            Return _mreports_param03
        End Get
        Set(ByVal value As String)
            _mreports_param03 = value
        End Set
    End Property

    Private _mreports_param04 As String
    Public Property mreports_param04() As String
        Get
            Return _mreports_param04
        End Get
        Set(ByVal value As String)
            _mreports_param04 = value
        End Set
    End Property

    Private _mreports_param05 As String
    Public Property mreports_param05() As String
        Get
            Return _mreports_param05
        End Get
        Set(ByVal value As String)
            _mreports_param05 = value
        End Set
    End Property

    Private _mreports_param06 As String
    Public Property mreports_param06() As String
        Get
            Return _mreports_param06
        End Get
        Set(ByVal value As String)
            _mreports_param06 = value
        End Set
    End Property

    Private _mreports_param07 As String
    Public Property mreports_param07() As String
        Get
            Return _mreports_param07
        End Get
        Set(ByVal value As String)
            _mreports_param07 = value
        End Set
    End Property

    Private _mreports_param08 As String
    Public Property mreports_param08() As String
        Get
            Return _mreports_param08
        End Get
        Set(ByVal value As String)
            _mreports_param08 = value
        End Set
    End Property

    Private _mreports_param09 As String
    Public Property mreports_param09() As String
        Get
            Return _mreports_param09
        End Get
        Set(ByVal value As String)
            _mreports_param09 = value
        End Set
    End Property

    Private _embedded_eval As String
    Public Property embedded_eval() As String
        Get
            Return _embedded_eval
        End Get
        Set(ByVal value As String)
            _embedded_eval = value
        End Set
    End Property

    Private _find_array_nrelements As Nullable(Of Integer)
    Public Property find_array_nrelements() As Integer
        Get
            Return _find_array_nrelements
        End Get
        Set(ByVal value As Integer)
            _find_array_nrelements = value
        End Set
    End Property

    Private _find_array_nrrecords As Nullable(Of Integer)
    Public Property find_array_nrrecords() As Integer
        Get
            Return _find_array_nrrecords
        End Get
        Set(ByVal value As Integer)
            _find_array_nrrecords = value
        End Set
    End Property

    Private _foundset_size As Nullable(Of Integer)
    Public Property foundset_size() As Integer
        Get
            Return _foundset_size
        End Get
        Set(ByVal value As Integer)
            _foundset_size = value
        End Set
    End Property

    Private _foundset_pks As String
    Public Property foundset_pks() As String
        Get
            Return _foundset_pks
        End Get
        Set(ByVal value As String)
            _foundset_pks = value
        End Set
    End Property

    Private _foundset_use As Nullable(Of Integer)
    Public Property foundset_use() As Integer
        Get
            Return _foundset_use
        End Get
        Set(ByVal value As Integer)
            _foundset_use = value
        End Set
    End Property

    Private _report_file_join_id As Guid
    Public Property report_file_join_id() As Guid
        Get
            Return _report_file_join_id
        End Get
        Set(ByVal value As Guid)
            _report_file_join_id = value
        End Set
    End Property

    Private _flag_public As Nullable(Of Integer)
    Public Property flag_public() As Integer
        Get
            Return _flag_public
        End Get
        Set(ByVal value As Integer)
            _flag_public = value
        End Set
    End Property

    Private _find_array As String
    Public Property find_array() As String
        Get
            Return _find_array
        End Get
        Set(ByVal value As String)
            _find_array = value
        End Set
    End Property

    Private _find_array_dataproviders As String
    Public Property find_array_dataproviders() As String
        Get
            Return _find_array_dataproviders
        End Get
        Set(ByVal value As String)
            _find_array_dataproviders = value
        End Set
    End Property

    Private _shuffle As Nullable(Of Integer)
    Public Property shuffle() As Integer
        Get
            Return _shuffle
        End Get
        Set(ByVal value As Integer)
            _shuffle = value
        End Set
    End Property

    Private _flag_active As Nullable(Of Integer)
    Public Property flag_active() As Integer
        Get
            Return _flag_active
        End Get
        Set(ByVal value As Integer)
            _flag_active = value
        End Set
    End Property

    Private _IsCustom As Nullable(Of Integer)
    Public Property IsCustom() As Integer
        Get
            Return _IsCustom
        End Get
        Set(ByVal value As Integer)
            _IsCustom = value
        End Set
    End Property

    Private _mreports_param10 As String
    Public Property mreports_param10() As String
        Get
            Return _mreports_param10
        End Get
        Set(ByVal value As String)
            _mreports_param10 = value
        End Set
    End Property

    Private _mreports_param11 As String
    Public Property mreports_param11() As String
        Get
            Return _mreports_param11
        End Get
        Set(ByVal value As String)
            _mreports_param11 = value
        End Set
    End Property

    ''' <summary>
    ''' Clears every row-mirror member plus the data view, template path and document. For Nullable
    ''' fields, Nothing means HasValue is false; for Guid fields it means the default Guid;
    ''' Insert_report and Update_report read both as unset. The view option, the Boolean flags and
    ''' the group fields are not reset here.
    ''' </summary>
    Private Sub fpSetVariableToNothing()
        _ol_client_id = Nothing
        _report_id = Nothing
        _name = Nothing
        _description = Nothing
        _sort_order = Nothing
        _code = Nothing
        _user_id = Nothing
        _report_type = Nothing
        _flag_default = Nothing
        _query_select = Nothing
        _query_from = Nothing
        _query_where = Nothing
        _query_order = Nothing
        _parent_id = Nothing
        _query_order_display = Nothing
        _base_table_name = Nothing
        _flag_system = Nothing
        _output_format = Nothing
        _preview_image = Nothing
        _report_category_id = Nothing
        _header_path = Nothing
        _footer_path = Nothing
        _title = Nothing
        _sql_query = Nothing
        _tab_id = Nothing
        _tab_msg = Nothing
        _mreports_param01 = Nothing
        _mreports_param02 = Nothing
        _mreports_param03 = Nothing
        _mreports_param04 = Nothing
        _mreports_param05 = Nothing
        _mreports_param06 = Nothing
        _mreports_param07 = Nothing
        _mreports_param08 = Nothing
        _mreports_param09 = Nothing
        _embedded_eval = Nothing
        _find_array_nrelements = Nothing
        _find_array_nrrecords = Nothing
        _foundset_size = Nothing
        _foundset_pks = Nothing
        _foundset_use = Nothing
        _report_file_join_id = Nothing
        _flag_public = Nothing
        _find_array = Nothing
        _find_array_dataproviders = Nothing
        _shuffle = Nothing
        _flag_active = Nothing
        _IsCustom = Nothing
        _mreports_param10 = Nothing
        _mreports_param11 = Nothing
        _dsViewReport = Nothing
        _ReportPath = Nothing
        _RptDoc_view_report = Nothing

    End Sub

    ''' <summary>
    ''' Adapter, dataset and command builder are rebuilt on each Insert_report or Update_report call
    ''' and kept as fields only until the next call.
    ''' </summary>
    Private _da_report As SqlClient.SqlDataAdapter
    Private _ds_report As DataSet
    Private _cmdBuilder As SqlClient.SqlCommandBuilder

    ''' <summary>
    ''' Adds one report row holding only the members that are set, and leaves the other columns
    ''' unassigned in the new row. It returns True when Update completes; database errors surface as
    ''' exceptions.
    ''' </summary>
    Public Function Insert_report() As Boolean
        ' WHERE 1=2 returns no rows but gives the dataset the table's full schema, which NewRow
        ' and the command builder both need.
        _da_report = New SqlClient.SqlDataAdapter("SELECT * FROM report WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        _ds_report = New DataSet()
        _da_report.Fill(_ds_report)
        ' The builder derives the INSERT and UPDATE commands from the SELECT, so the adapter's
        ' Update can write the row without hand-written SQL.
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_report)

        Dim mydatarow As DataRow
        Dim guidTemp As Guid

        mydatarow = _ds_report.Tables(0).NewRow
        mydatarow.BeginEdit()

        ' Each member is written only when set: Nullable fields when HasValue is true, strings
        ' when not Nothing, and Guids when different from the default value held by guidTemp.
        If _ol_client_id.HasValue Then mydatarow("ol_client_id") = _ol_client_id
        If _report_id <> guidTemp Then mydatarow("report_id") = _report_id
        If _name IsNot Nothing Then mydatarow("name") = _name
        If _description IsNot Nothing Then mydatarow("description") = _description
        If _sort_order.HasValue Then mydatarow("sort_order") = _sort_order
        If _code IsNot Nothing Then mydatarow("code") = _code
        If _user_id <> guidTemp Then mydatarow("user_id") = _user_id
        If _report_type IsNot Nothing Then mydatarow("report_type") = _report_type
        If _flag_default.HasValue Then mydatarow("flag_default") = _flag_default
        If _query_select IsNot Nothing Then mydatarow("query_select") = _query_select
        If _query_from IsNot Nothing Then mydatarow("query_from") = _query_from
        If _query_where IsNot Nothing Then mydatarow("query_where") = _query_where
        If _query_order IsNot Nothing Then mydatarow("query_order") = _query_order
        If _parent_id <> guidTemp Then mydatarow("parent_id") = _parent_id
        If _query_order_display IsNot Nothing Then mydatarow("query_order_display") = _query_order_display
        If _base_table_name IsNot Nothing Then mydatarow("base_table_name") = _base_table_name
        If _flag_system.HasValue Then mydatarow("flag_system") = _flag_system
        If _output_format IsNot Nothing Then mydatarow("output_format") = _output_format
        If _preview_image IsNot Nothing Then mydatarow("preview_image") = _preview_image
        If _report_category_id IsNot Nothing Then mydatarow("report_category_id") = _report_category_id
        If _header_path IsNot Nothing Then mydatarow("header_path") = _header_path
        If _footer_path IsNot Nothing Then mydatarow("footer_path") = _footer_path
        If _title IsNot Nothing Then mydatarow("title") = _title
        If _sql_query IsNot Nothing Then mydatarow("sql_query") = _sql_query
        If _tab_id <> guidTemp Then mydatarow("tab_id") = _tab_id
        If _tab_msg IsNot Nothing Then mydatarow("tab_msg") = _tab_msg
        If _mreports_param01 IsNot Nothing Then mydatarow("mreports_param01") = _mreports_param01
        If _mreports_param02 IsNot Nothing Then mydatarow("mreports_param02") = _mreports_param02
        If _mreports_param03 IsNot Nothing Then mydatarow("mreports_param03") = _mreports_param03
        If _mreports_param04 IsNot Nothing Then mydatarow("mreports_param04") = _mreports_param04
        If _mreports_param05 IsNot Nothing Then mydatarow("mreports_param05") = _mreports_param05
        If _mreports_param06 IsNot Nothing Then mydatarow("mreports_param06") = _mreports_param06
        If _mreports_param07 IsNot Nothing Then mydatarow("mreports_param07") = _mreports_param07
        If _mreports_param08 IsNot Nothing Then mydatarow("mreports_param08") = _mreports_param08
        If _mreports_param09 IsNot Nothing Then mydatarow("mreports_param09") = _mreports_param09
        If _embedded_eval IsNot Nothing Then mydatarow("embedded_eval") = _embedded_eval
        If _find_array_nrelements.HasValue Then mydatarow("find_array_nrelements") = _find_array_nrelements
        If _find_array_nrrecords.HasValue Then mydatarow("find_array_nrrecords") = _find_array_nrrecords
        If _foundset_size.HasValue Then mydatarow("foundset_size") = _foundset_size
        If _foundset_pks IsNot Nothing Then mydatarow("foundset_pks") = _foundset_pks
        If _foundset_use.HasValue Then mydatarow("foundset_use") = _foundset_use
        If _report_file_join_id <> guidTemp Then mydatarow("report_file_join_id") = _report_file_join_id
        If _flag_public.HasValue Then mydatarow("flag_public") = _flag_public
        If _find_array IsNot Nothing Then mydatarow("find_array") = _find_array
        If _find_array_dataproviders IsNot Nothing Then mydatarow("find_array_dataproviders") = _find_array_dataproviders
        If _shuffle.HasValue Then mydatarow("shuffle") = _shuffle
        If _flag_active.HasValue Then mydatarow("flag_active") = _flag_active
        If _IsCustom.HasValue Then mydatarow("IsCustom") = _IsCustom
        If _mreports_param10 IsNot Nothing Then mydatarow("mreports_param10") = _mreports_param10
        If _mreports_param11 IsNot Nothing Then mydatarow("mreports_param11") = _mreports_param11

        mydatarow.EndEdit()
        ' The row becomes an added row in the table, and Update sends it as a single INSERT.
        _ds_report.Tables(0).Rows.Add(mydatarow)
        _da_report.Update(_ds_report)
        Return True
    End Function

    ''' <summary>
    ''' Rewrites the stored row with the given id using only the members that are set. It returns
    ''' False when no such row exists and True after Update.
    ''' </summary>
    Public Function Update_report(ByVal p_id As Guid) As Boolean
        _da_report = New SqlClient.SqlDataAdapter("SELECT * FROM report WHERE report_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlClient.SqlConnection))
        _ds_report = New DataSet()
        _da_report.Fill(_ds_report)
        _cmdBuilder = New SqlClient.SqlCommandBuilder(_da_report)

        Dim mydatarow As DataRow
        Dim guidTemp As Guid

        ' An unknown id changes nothing and is reported only through the False return.
        If _ds_report.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        mydatarow = _ds_report.Tables(0).Rows(0)
        mydatarow.BeginEdit()

        ' Members that are set overwrite the fetched values, and everything else keeps what is
        ' stored. A column therefore can't be cleared to NULL through this method, since Nothing
        ' means "unchanged".
        If _ol_client_id.HasValue Then mydatarow("ol_client_id") = _ol_client_id
        If _report_id <> guidTemp Then mydatarow("report_id") = _report_id
        If _name IsNot Nothing Then mydatarow("name") = _name
        If _description IsNot Nothing Then mydatarow("description") = _description
        If _sort_order.HasValue Then mydatarow("sort_order") = _sort_order
        If _code IsNot Nothing Then mydatarow("code") = _code
        If _user_id <> guidTemp Then mydatarow("user_id") = _user_id
        If _report_type IsNot Nothing Then mydatarow("report_type") = _report_type
        If _flag_default.HasValue Then mydatarow("flag_default") = _flag_default
        If _query_select IsNot Nothing Then mydatarow("query_select") = _query_select
        If _query_from IsNot Nothing Then mydatarow("query_from") = _query_from
        If _query_where IsNot Nothing Then mydatarow("query_where") = _query_where
        If _query_order IsNot Nothing Then mydatarow("query_order") = _query_order
        If _parent_id <> guidTemp Then mydatarow("parent_id") = _parent_id
        If _query_order_display IsNot Nothing Then mydatarow("query_order_display") = _query_order_display
        If _base_table_name IsNot Nothing Then mydatarow("base_table_name") = _base_table_name
        If _flag_system.HasValue Then mydatarow("flag_system") = _flag_system
        If _output_format IsNot Nothing Then mydatarow("output_format") = _output_format
        If _preview_image IsNot Nothing Then mydatarow("preview_image") = _preview_image
        If _report_category_id IsNot Nothing Then mydatarow("report_category_id") = _report_category_id
        If _header_path IsNot Nothing Then mydatarow("header_path") = _header_path
        If _footer_path IsNot Nothing Then mydatarow("footer_path") = _footer_path
        If _title IsNot Nothing Then mydatarow("title") = _title
        If _sql_query IsNot Nothing Then mydatarow("sql_query") = _sql_query
        If _tab_id <> guidTemp Then mydatarow("tab_id") = _tab_id
        If _tab_msg IsNot Nothing Then mydatarow("tab_msg") = _tab_msg
        If _mreports_param01 IsNot Nothing Then mydatarow("mreports_param01") = _mreports_param01
        If _mreports_param02 IsNot Nothing Then mydatarow("mreports_param02") = _mreports_param02
        If _mreports_param03 IsNot Nothing Then mydatarow("mreports_param03") = _mreports_param03
        If _mreports_param04 IsNot Nothing Then mydatarow("mreports_param04") = _mreports_param04
        If _mreports_param05 IsNot Nothing Then mydatarow("mreports_param05") = _mreports_param05
        If _mreports_param06 IsNot Nothing Then mydatarow("mreports_param06") = _mreports_param06
        If _mreports_param07 IsNot Nothing Then mydatarow("mreports_param07") = _mreports_param07
        If _mreports_param08 IsNot Nothing Then mydatarow("mreports_param08") = _mreports_param08
        If _mreports_param09 IsNot Nothing Then mydatarow("mreports_param09") = _mreports_param09
        If _embedded_eval IsNot Nothing Then mydatarow("embedded_eval") = _embedded_eval
        If _find_array_nrelements.HasValue Then mydatarow("find_array_nrelements") = _find_array_nrelements
        If _find_array_nrrecords.HasValue Then mydatarow("find_array_nrrecords") = _find_array_nrrecords
        If _foundset_size.HasValue Then mydatarow("foundset_size") = _foundset_size
        If _foundset_pks IsNot Nothing Then mydatarow("foundset_pks") = _foundset_pks
        If _foundset_use.HasValue Then mydatarow("foundset_use") = _foundset_use
        If _report_file_join_id <> guidTemp Then mydatarow("report_file_join_id") = _report_file_join_id
        If _flag_public.HasValue Then mydatarow("flag_public") = _flag_public
        If _find_array IsNot Nothing Then mydatarow("find_array") = _find_array
        If _find_array_dataproviders IsNot Nothing Then mydatarow("find_array_dataproviders") = _find_array_dataproviders
        If _shuffle.HasValue Then mydatarow("shuffle") = _shuffle
        If _flag_active.HasValue Then mydatarow("flag_active") = _flag_active
        If _IsCustom.HasValue Then mydatarow("IsCustom") = _IsCustom
        If _mreports_param10 IsNot Nothing Then mydatarow("mreports_param10") = _mreports_param10
        If _mreports_param11 IsNot Nothing Then mydatarow("mreports_param11") = _mreports_param11

        mydatarow.EndEdit()

        ' Only the columns changed above are sent, through the UPDATE that the command builder
        ' generated from the fetched row.
        _da_report.Update(_ds_report)
        Return True
    End Function

    ''' <summary>
    ''' Deletes by id and returns True when ExecuteSql reports a non-zero result.
    ''' </summary>
    Public Function Delete_report(ByVal p_id As Guid) As Boolean

        Dim ls_sql As String = "DELETE FROM report WHERE report_id = '" & p_id.ToString & "';"
        Dim sa As New SQLNative

        Return sa.ExecuteSql(ls_sql, False) <> 0
    End Function
    ''' <summary>
    ''' Custom reports (flag_system 0 and IsCustom 1) are shown by their title and all others by
    ''' their name. Single quotes in the id are doubled before embedding.
    ''' </summary>
    Public Shared Function GetReportName(ByVal rpID As String) As String
        Dim sa As New SQLNative
        Dim ls_sql As String = "select Case WHEN flag_system=0 AND IsCustom =1 THEN title else name END AS name from report where report_id='" & Replace(rpID, "'", "''") & "';"
        Return sa.ExecuteScalar(ls_sql)
    End Function
    ''' <summary>
    ''' Returns the id of the row whose name matches exactly, with single quotes doubled before
    ''' embedding. The first value ExecuteScalar returns is used.
    ''' </summary>
    Public Shared Function GetReportID(ByVal ReportName As String) As Guid
        Dim sa As New SQLNative
        Dim ls_sql As String = "select report_id from report where name='" & Replace(ReportName, "'", "''") & "';"
        Dim result As Object = sa.ExecuteScalar(ls_sql)
        Dim ws_rptID As Guid

        ' With no matching row, the untouched default Guid is returned, and PrintReport then finds
        ' no report row.
        If result Is Nothing Then
            Return ws_rptID
        End If

        ' The scalar is read as text and parsed into a Guid.
        Return New Guid(CStr(result))
    End Function
    '++IsCategory function determines whether a report row is actually a 'reference' to other rows.
    Public Shared Function fp_IsCategory(ByVal pRptID As String) As Boolean
        '++determines if a report record is actually a 'reference' to other report records.
        Dim ls_sql As String
        Dim ll_count As String

        ' A row counts as a category when it has a name, has no sql_query, and at least one other
        ' row names it as parent_id; the count is therefore 0 or 1 for the given id.
        ls_sql = "SELECT count(report_id) FROM report R WHERE (name is not null) AND sql_query IS NULL AND"
        ls_sql = ls_sql & "(SELECT COUNT(*) FROM report WHERE parent_id=R.report_id) > 0 AND report_id = '" & Replace(pRptID, "'", "''") & "';"
        ll_count = gf_ExecuteQueryScalar(ls_sql, HttpContext.Current.Session("cnGlobal"))

        ' A non-numeric or missing result is treated as zero, so the method answers False instead
        ' of failing.
        If Not IsNumeric(ll_count) Then ll_count = 0
        If CDbl(ll_count) > 0 Then
            Return True
        Else
            Return False
        End If

    End Function
End Class
