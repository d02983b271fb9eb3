' Turns a user's sort and address selections into ordering and condition text for the current
' report, and decides whether the selected report is allowed in the licensed edition.
' fp_CreateSortBy takes a comma-terminated list of display labels and maps each one to a column
' code. It then passes the rejoined codes to fp_ActualOrderBy, which expands them into a full
' ordering with tie-break keys. Both methods find the report by the name that report.GetReportName
' returns for the session item "Reports_report_id". fp_CreateAddressToUse builds an OR-joined flag
' condition from a similar list. fp_EditionCheck reads the tvStandardReports selection and
' TimeLockRegLic.gs_ProdFlavorFullName.
Imports Root.Reports
Imports System.Drawing.Image
Imports System.IO
Imports System.Drawing
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Web
Imports CrystalDecisions.Shared

Partial Public Class Reports
    Inherits System.Web.UI.Page

#Region "Added Methods"

    ''' <summary>
    ''' Expands one sort code into the full comma-separated ordering for the current report, adding
    ''' tie-break columns such as a project name or a date. The result is the empty string when the
    ''' report name or the code has no entry. Except for the slip-report branches, each branch
    ''' matches one exact code, so a string holding several codes yields empty there. With no As
    ''' clause, the function returns Object.
    ''' </summary>
    Private Function fp_ActualOrderBy(ByVal selectedSort As String)
        Dim strSortword As String = ""
        Dim SortBy As String = ""

        ' Reports are identified by name, so every Case label below must match the text
        ' GetReportName returns exactly. The session item must be set, because calling ToString on
        ' Nothing throws.
        strSortword = report.GetReportName(Session.Item("Reports_report_id").ToString)

        Select Case strSortword
            Case "Accounts Receivable Report", "Accounts Receivable 8 Steps", "Accounts Receivable Detail"
                Select Case selectedSort
                    Case "PROJNO"
                        SortBy = "PROJNO"
                    Case "PROJNAME"
                        SortBy = "PROJNAME"
                    Case "PROJTYPE"
                        ' Secondary keys break ties. For example, PROJTYPE orders by type and then
                        ' alphabetically by project name within each type.
                        SortBy = "PROJTYPE, PROJNAME"
                    Case "PRINCLAST"
                        SortBy = "PRINCLAST, PRINCFIRST, PROJNAME"
                    Case "CLIENTLAST"
                        SortBy = "CLIENTLAST, CLIENTFIRST, PROJNAME"
                    Case "LEADER"
                        SortBy = "LEADER, PROJNAME"
                End Select
            ' Uses the same codes as the receivable branch, except that CONLAST stands where
            ' CLIENTLAST does there.
            Case "Billing Summary", "Project Billing Summary"
                Select Case selectedSort
                    Case "PROJNO"
                        SortBy = "PROJNO"
                    Case "PROJNAME"
                        SortBy = "PROJNAME"
                    Case "PROJTYPE"
                        SortBy = "PROJTYPE, PROJNAME"
                    Case "PRINCLAST"
                        SortBy = "PRINCLAST, PRINCFIRST, PROJNAME"
                    Case "CONLAST"
                        SortBy = "CONLAST, CONFIRST, PROJNAME"
                    Case "LEADER"
                        SortBy = "LEADER, PROJNAME"
                End Select
            ' Every result here starts with PROJNO. "Date" only orders invoices by date within
            ' each project, not across all rows.
            Case "Detail Bill Report", "Payments"
                Select Case selectedSort
                    Case "None"
                        SortBy = "PROJNO"
                    Case "Date"
                        SortBy = "PROJNO, INVDATE ASC"
                End Select
            Case "Transactions"
                Select Case selectedSort
                    Case "None"
                        SortBy = "PROJNO"
                    Case "Date"
                        SortBy = "PROJNO, TRANDATE ASC"
                End Select
            Case "Retainer Report"
                Select Case selectedSort
                    Case "PRINCIPAL"
                        SortBy = "PRINCIPAL, CONLAST, CONFIRST, TRANDATE"
                    Case "LEADER"
                        SortBy = "LEADER, CONLAST, CONFIRST, TRANDATE"
                End Select
            Case "Note List"
                Select Case selectedSort
                    Case "CONLAST"
                        SortBy = "CONLAST, CONFIRST, PROJNAME, NOTEDATE DESC "
                    Case "PROJNO"
                        SortBy = "PROJNO, CONLAST, CONFIRST, NOTEDATE DESC"
                    Case "PROJNAME"
                        SortBy = "PROJNAME, CONLAST, CONFIRST, NOTEDATE DESC"
                    Case "NOTETYPE"
                        SortBy = "NOTETYPE, PROJNAME, CONLAST, CONFIRST, NOTEDATE DESC"
                End Select
            ' PHASESORT as the last key keeps each project's phases in their own order beneath the
            ' project.
            Case "Budget Hours", "Budget vs Actual", "Budgeted vs Invoiced"
                Select Case selectedSort
                    Case "PRINCLAST"
                        SortBy = "PRINCLAST, PRINCFIRST, PROJNAME, PHASESORT"
                    Case "PROJTYPE"
                        SortBy = "PROJTYPE, PROJNAME, PHASESORT"
                    Case "LEADER"
                        SortBy = "LEADER, PROJNAME, PHASESORT"
                End Select
            ' Profitability reports break ties on PROJNO rather than on the project name.
            Case "Profitability - Accrued", "Profitability - Cash", "Profitability - Accrued With Expenses", "Profitability - Cash With Expenses"
                Select Case selectedSort
                    Case "PRINCLAST"
                        SortBy = "PRINCLAST, PRINCFIRST, PROJNO"
                    Case "PROJTYPE"
                        SortBy = "PROJTYPE, PROJNO"
                    Case "LEADER"
                        SortBy = "LEADER, PROJNO"
                End Select
            Case "Email List"
                Select Case selectedSort
                    Case "LNAME"
                        SortBy = "LNAME, FNAME, PROJNO, E_DATE DESC"
                    Case "PROJNO"
                        SortBy = "PROJNO, E_DATE DESC"
                    Case "PROJNAME"
                        SortBy = "PROJNAME, E_DATE DESC"
                    Case "E_FROM"
                        SortBy = "E_FROM, E_DATE DESC"
                    Case "E_DATE"
                        ' Sorts newest first with no other key.
                        SortBy = "E_DATE DESC"
                End Select
            Case "Project List"
                Select Case selectedSort
                    Case "PROJNO"
                        SortBy = "PROJNO"
                    Case "PROJNAME"
                        SortBy = "PROJNAME"
                    Case "PROJTYPE"
                        SortBy = "PROJTYPE, PROJNO"
                    Case "PRINCLAST"
                        SortBy = "PRINCLAST, PROJNO"
                    ' The LEADERFIRST code, which fp_CreateSortBy produces from the "Leader"
                    ' label, actually orders by leader last name and then first name.
                    Case "LEADERFIRST"
                        SortBy = "LEADERLAST, LEADERFIRST, PROJNO"
                    Case "CONLAST"
                        SortBy = "CONLAST, CONFIRST, PROJNO"
                End Select
            Case "Project List with Phases & Codes"
                Select Case selectedSort
                    Case "PROJNO"
                        SortBy = "PROJNO, PHASEID"
                    Case "PROJNAME"
                        SortBy = "PROJNAME, PHASEID"
                    Case "PROJTYPE"
                        SortBy = "PROJTYPE, PROJNO, PHASEID"
                    Case "PRINCNAME"
                        SortBy = "PRINCNAME, PROJNO, PHASEID"
                    Case "LEADERNAME"
                        SortBy = "LEADERNAME, PROJNO, PHASEID"
                    Case "CLIENTNAME" 'case for Client.Name
                        SortBy = "CLIENTNAME, PROJNO, PHASEID"
                End Select
            Case "Submittal List"
                Select Case selectedSort
                    Case "PROJNO"
                        SortBy = "PROJNO, SDATE"
                    Case "PROJNAME"
                        SortBy = "PROJNAME, SDATE"
                    Case "LEADER"
                        SortBy = "LEADER, SDATE"
                    Case "RESPLAST"
                        SortBy = "RESPLAST, RESPFIRST, SDATE"
                    Case "CONLAST"
                        SortBy = "CONLAST, CONFIRST, SDATE"
                End Select
            ' Slip-style reports accept any code and use it verbatim as the first key. For
            ' example, the "Employee" label yields "EMPLAST, EMPFIRST", which becomes "EMPLAST,
            ' EMPFIRST, SLIPTYPE, SERVICETYPE, SLIPDATE". Several joined codes also survive here.
            Case "Expense Card Report", "Periodic Totals", "Slip Report", "Slip Report with Cost", "Time Card Profitability Report", "Time Card Report", "Slip Report with Notes"
                SortBy = selectedSort & ", SLIPTYPE, SERVICETYPE, SLIPDATE"
            ' Works like the branch above but groups by project name first, so the chosen key
            ' orders slips within each project.
            Case "Project Slip Report"
                SortBy = "PROJNAME, " & selectedSort & ", SLIPTYPE, SERVICETYPE, SLIPDATE"
            Case "Contact List"
                Select Case selectedSort
                    Case "COMPANY"
                        ' Contact-list orderings end with TABNO, while the label reports further
                        ' down end with ADDRNO.
                        SortBy = "Company, CONLAST, CONFIRST, TABNO"
                    Case "CONNAME"
                        SortBy = "CONLAST, CONFIRST, COMPANY, TABNO"
                    Case "CONCITY"
                        SortBy = "CONCITY, CONLAST, CONFIRST, Company, TABNO"
                    Case "CONSTATE"
                        SortBy = "CONSTATE, CONLAST, CONFIRST, COMPANY, TABNO"
                    Case "CONZIP"
                        SortBy = "CONZIP,  CONLAST, CONFIRST, COMPANY,  TABNO"
                End Select
            Case "Address Book"
                Select Case selectedSort
                    Case "COMPANY"
                        SortBy = "Company, CONLAST, CONFIRST, TABNO"
                    Case "CONFIRST"
                        SortBy = "CONFIRST, CONLAST, COMPANY, TABNO"
                    Case "CONLAST"
                        SortBy = "CONLAST, CONFIRST, COMPANY, TABNO"
                End Select
            Case "Avery 5160", "Avery 5161", "Avery 5162", "Avery 5164", "Avery 5960"
                Select Case selectedSort
                    Case "COMPANY"
                        SortBy = "Company, CONLAST, CONFIRST, ADDRNO"
                    ' CONNAME and CONLAST give the same ordering, so either code from
                    ' fp_CreateSortBy works for label reports.
                    Case "CONNAME", "CONLAST"
                        SortBy = "CONLAST, CONFIRST, COMPANY, ADDRNO"
                    Case "CONCITY"
                        SortBy = "CONCITY, CONLAST, CONFIRST, Company, ADDRNO"
                    Case "CONSTATE"
                        SortBy = "CONSTATE, CONLAST, CONFIRST, COMPANY, ADDRNO"
                    Case "CONZIP"
                        SortBy = "CONZIP,  CONLAST, CONFIRST, COMPANY,  ADDRNO"
                End Select
            Case "Document Thumbnails (3 column)", "Document Thumbnails (2 column)", "Document Thumbnails (1 column)", "Document List", "Document List"
                Select Case selectedSort
                    Case "PROJNO"
                        SortBy = "PROJNO, DOCDATE DESC"
                    Case "PROJNAME"
                        SortBy = "PROJNAME, DOCDATE DESC"
                    Case "CONLAST"
                        SortBy = "CONLAST, CONFIRST, DOCDATE DESC"
                End Select
            Case "Contact Transactions List"
                Select Case selectedSort
                    Case "CONLAST"
                        ' For this list the contact code sorts by LNAME and FNAME instead of
                        ' CONLAST.
                        SortBy = "LNAME, FNAME, PROJNO,TRANDATE, INVNO"
                    Case "PROJNO"
                        SortBy = "PROJNO, TRANDATE, INVNO"
                    Case "PROJNAME"
                        SortBy = "PROJNAME, TRANDATE, INVNO"
                End Select
            Case "Contact Bills List"
                Select Case selectedSort
                    Case "CONLAST"
                        SortBy = "LNAME, FNAME, INVDATE"
                    Case "PROJNO"
                        SortBy = "PROJNO, INVDATE"
                    Case "PROJNAME"
                        SortBy = "PROJNAME ,INVDATE"
                End Select
        End Select

        ' When no branch matched, this is "" rather than Nothing.
        Return SortBy
    End Function

    ''' <summary>
    ''' Converts the user's comma-terminated list of sort labels into column codes and passes the
    ''' rejoined list to fp_ActualOrderBy for expansion. For Project List, "Project Name," becomes
    ''' "Project Name", maps to PROJNAME, and expands to "PROJNAME".
    ''' </summary>
    Private Function fp_CreateSortBy(ByVal OrderBy As String)
        Dim strArr() As String
        Dim SortBy As String = ""

        Dim strSortword As String = ""

        strSortword = report.GetReportName(Session.Item("Reports_report_id").ToString)

        ' Drops the final character, which is expected to be the trailing comma. An empty input
        ' makes Remove(-1, 1) throw.
        OrderBy = OrderBy.Remove((OrderBy.Length() - 1), 1).ToString
        strArr = Split(OrderBy, ",")

        For intCount As Integer = 0 To strArr.Count() - 1
            ' Matching ignores case but not surrounding spaces, so entries must be separated by
            ' bare commas. Labels that are not recognised pass through unchanged.
            Select Case strArr(intCount).ToUpper
                Case "COMPANY NAME"
                    strArr(intCount) = "COMPANY"
                Case "CONTACT NAME"
                    strArr(intCount) = "CONNAME"
                Case "CITY"
                    strArr(intCount) = "CONCITY"
                Case "STATE"
                    strArr(intCount) = "CONSTATE"
                Case "ZIP"
                    strArr(intCount) = "CONZIP"
                ' The same "Client" label maps to a different code for each report, so that it
                ' matches the branch fp_ActualOrderBy has for that report.
                Case "CLIENT"
                    Select Case strSortword.ToUpper
                        Case "ACCOUNTS RECEIVABLE REPORT", "ACCOUNTS RECEIVABLE DETAIL", "ACCOUNTS RECEIVABLE 8 STEPS"
                            strArr(intCount) = "CLIENTLAST"
                        Case "CONTACT BILLS LIST", "CONTACT TRANSACTIONS LIST", "EMAIL LIST"
                            strArr(intCount) = "LNAME"
                        Case "PROJECT LIST WITH PHASES & CODES"
                            strArr(intCount) = "CLIENTNAME"
                        Case Else
                            strArr(intCount) = "CONLAST"
                    End Select
                Case "PROJECT NO", "NUMBER"
                    strArr(intCount) = "PROJNO"
                Case "PROJECT NAME"
                    strArr(intCount) = "PROJNAME"
                Case "NOTE TYPE"
                    strArr(intCount) = "NOTETYPE"
                Case "PROJECT TYPE"
                    strArr(intCount) = "PROJTYPE"
                ' Retainer Report keeps PRINCIPAL, matching its own branch in fp_ActualOrderBy.
                ' The phases list gets PRINCNAME, and every other report gets PRINCLAST.
                Case "PRINCIPAL"
                    Select Case strSortword.ToUpper
                        Case "RETAINER REPORT"
                            strArr(intCount) = "PRINCIPAL"
                        Case "PROJECT LIST WITH PHASES & CODES"
                            strArr(intCount) = "PRINCNAME"
                        Case Else
                            strArr(intCount) = "PRINCLAST"
                    End Select
                Case "PROJECT LEADER"
                    Select Case strSortword.ToUpper
                        Case "PROJECT LIST WITH PHASES & CODES"
                            strArr(intCount) = "LEADERNAME"
                        Case Else
                            strArr(intCount) = "LEADER"
                    End Select
                Case "ROLE"
                    strArr(intCount) = "EMPROLE"
                Case "EMPLOYEE"
                    ' One label becomes two columns here, and the comma inside this value stays in
                    ' the joined result.
                    strArr(intCount) = "EMPLAST, EMPFIRST"
                Case "PHASE"
                    strArr(intCount) = "PHASE"
                Case "JOB CODE"
                    strArr(intCount) = "JOBCODE"
                Case "FROM"     'Email List Report
                    strArr(intCount) = "E_FROM"
                Case "DATE RECEIVED"    'Email List Report
                    strArr(intCount) = "E_DATE"
                ' "Leader" becomes LEADERFIRST, which Project List expands to leader last name and
                ' then first name.
                Case "LEADER"
                    strArr(intCount) = "LEADERFIRST"
                Case "SERVICE TYPE"
                    strArr(intCount) = "SERVICETYPE"
                Case "RESPONSIBLE"      'Submittal List
                    strArr(intCount) = "RESPLAST"
                Case "FIRST NAME"
                    strArr(intCount) = "CONFIRST"
                Case "LAST NAME"
                    strArr(intCount) = "CONLAST"
                Case "CONTACT"
                    strArr(intCount) = "CONLAST"
            End Select
        Next

        ' Rejoins the entries with commas and then trims the last comma, so a single label yields
        ' just its code.
        For intCount As Integer = 0 To strArr.Count() - 1
            SortBy = SortBy & strArr(intCount) & ","
        Next

        SortBy = SortBy.Remove((SortBy.Length() - 1), 1).ToString

        ' The whole joined string is passed to fp_ActualOrderBy as one sort code.
        SortBy = fp_ActualOrderBy(SortBy)

        Return SortBy
    End Function

    ''' <summary>
    ''' Turns a comma-terminated list of address types into a condition joined by OR. For example,
    ''' "Billing,Mailing," becomes "BILLING =1 OR MAILING =1". The variable named SortBy holds this
    ''' condition, not an ordering.
    ''' </summary>
    Private Function fp_CreateAddressToUse(ByVal AddressToUse As String)
        Dim strArr() As String
        Dim SortBy As String = ""

        ' Strips the trailing comma, so the input must be non-empty.
        AddressToUse = AddressToUse.Remove((AddressToUse.Length() - 1), 1).ToString

        strArr = AddressToUse.Split(",")

        For intCount As Integer = 0 To strArr.Count() - 1
            ' Entries that are not recognised are kept as written and appear in the condition
            ' unchanged.
            Select Case strArr(intCount).ToUpper
                Case "BILLING"
                    strArr(intCount) = "BILLING =1"
                Case "MAILING"
                    strArr(intCount) = "MAILING =1"
                Case "DIRECTORY"
                    strArr(intCount) = "DIRECTORY =1"
            End Select
        Next

        For intCount As Integer = 0 To strArr.Count() - 1
            SortBy = SortBy & strArr(intCount) & " OR "
        Next

        ' Removes the final " OR ", which is four characters including both spaces.
        SortBy = SortBy.Remove((SortBy.Length() - 4), 4).ToString

        Return SortBy

    End Function

    ''' <summary>
    ''' Returns True after queueing a browser alert when the selected standard report is not offered
    ''' in the current edition. It returns False when the report may run. With no As clause, the
    ''' result is a boxed Boolean.
    ''' </summary>
    Private Function fp_EditionCheck()

        ' The node value is searched for inside a literal list of ids, which makes this a
        ' substring test rather than an exact comparison. Reports in this list are blocked for
        ' both the BASIC and PROFESSIONAL editions.
        If "00000025-0000-0000-0000-000000000000 , 00000026-0000-0000-0000-000000000000,00000027-0000-0000-0000-000000000000".Contains(tvStandardReports.SelectedNode.Value) Then
            If TimeLockRegLic.gs_ProdFlavorFullName.ToUpper = "BASIC" Or TimeLockRegLic.gs_ProdFlavorFullName.ToUpper = "PROFESSIONAL" Then
                ' RegisterClientScriptBlock keeps only the first block for a given type and key,
                ' so at most one alert goes out per request. The argument passed to
                ' js_FlavourAlert differs between the branches: 2 here and 1 below.
                Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), "reportNotAvailable", "<script language=Javascript>  js_FlavourAlert(2); </script>")
                Return True

            End If
        ElseIf "00000112-0000-0000-0000-000000000000".Contains(tvStandardReports.SelectedNode.Value) Then
            ' This report is blocked only in the BASIC edition.
            If TimeLockRegLic.gs_ProdFlavorFullName.ToUpper = "BASIC" Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(ContactEdit), "reportNotAvailable", "<script language=Javascript>  js_FlavourAlert(1); </script>")
                Return True
            End If
        End If

        ' Reached when no id matched or when the edition allows the report.
        Return False
    End Function

#End Region

End Class
