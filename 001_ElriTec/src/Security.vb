' Loads one user's privilege flags from the database into the web session and answers permission
' checks from that cached table. The constructor runs the category and code query for a user and
' stores the result as Session("dtSec"). It then caches a few derived values. gf_GetOneSecurity
' and gf_getSecurity read only that session table, so the constructor must run first in the
' session. gf_getSecurity flattens one or more categories into positional string arrays whose slot
' meanings depend on the query's sort order, while gf_GetReportsSecurity runs its own query and
' bypasses the cache.
Imports Microsoft.VisualBasic
Imports System.Web

''' <summary>
''' Holds the privilege enums whose member names are matched against the cached table, plus the
''' shared lookup functions that read it.
''' </summary>
Public Class Security
    Private ContactSec, projectSec, systemSec, documentSec, calendarSec, noteSec, projectChecklistSec As String
    Private billPaymentsSec, reportSec, teSec As String 'modules
    Private rfiSec, submittalSec, drawingSec, chartSec As String

    ''' <summary>
    ''' In each privilege enum the member names, through ToString, are the code values looked up in
    ''' the cached table, so renaming a member changes what is matched. Members are listed
    ''' alphabetically, like the query's code sort, so within a complete category block a member's
    ''' ordinal equals its slot.
    ''' </summary>
    Public Enum BillingPaymentPrivilege
        access_billing
        create_invoice
        create_nonapproved
        create_transaction
        delete_invoice
        delete_transaction
        edit_invoice
        edit_transaction
        print_invoice
        print_transaction
        view_invoice
        view_transaction
    End Enum
    ''' <summary>
    ''' Ten members, matching the ten slots the Calendar branch of gf_getSecurity allocates.
    ''' </summary>
    Public Enum CalendarPrivilege
        assign_users
        delete
        delete_all
        delete_contacts
        delete_docs
        edit
        edit_all
        show
        view
        view_all
    End Enum
    Public Enum ChartPrivilege
        edit_charts
        use_charts
    End Enum
    Public Enum ContactPrivilege
        access_invoices
        access_transactions
        delete
        delete_all
        lock
    End Enum
    Public Enum DocumentsPrivilege
        delete
        link_files
        restricted
        secure
        show
    End Enum
    Public Enum DrawingPrivilege
        assign_contacts
        assign_docs
        create
        delete
        delete_all
        delete_contacts
        delete_docs
        edit
        edit_all
        show
        view
        view_all
    End Enum
    Public Enum NotePrivilege
        assign_contacts
        assign_docs
        create
        delete
        delete_all
        delete_contacts
        delete_docs
        edit
        edit_all
        show
        view
        view_all
    End Enum
    Public Enum ProjectChecklistPrivilege
        complete
        create
        delete
        edit
        edit_team
    End Enum
    ''' <summary>
    ''' Thirty members, which fill slots 0 to 29 of the Projects array when every code has a row.
    ''' </summary>
    Public Enum ProjectPrivilege
        access_billing
        access_billing_budget
        access_billing_invoices
        access_billing_option
        access_billing_transaction
        access_general_quickview
        assign_users
        create
        create_folder
        create_job_code
        create_phase
        create_task
        delete
        delete_job_code
        delete_phase
        delete_task
        duplicate
        edit_details
        edit_job_code
        edit_job_code_rate
        edit_phase
        edit_project_number
        edit_task
        edit_team
        edit_team_rate
        publish
        reassign_contact
        view_charts
        view_notes
        view_rate
    End Enum
    Public Enum RFIPrivilege
        assign_contacts
        assign_docs
        create
        delete
        delete_all
        delete_contacts
        delete_docs
        edit
        edit_all
        show
        view
        view_all
    End Enum
    Public Enum ReportPrivilege
        edit
        export
        save
        share
        view_shared
    End Enum
    ''' <summary>
    ''' Member names double as category names in the cached table. TimeExpense, BillingPayments and
    ''' ProjectChecklists are renamed before lookup; every other member must match its category name
    ''' exactly.
    ''' </summary>
    Public Enum SecModules
        System
        Contacts
        Documents
        Calendar
        Notes
        Projects
        ProjectChecklists
        BillingPayments
        Reports
        TimeExpense
        RFIs
        Submittals
        Drawings
        Charts
        Preferances
    End Enum
    Public Enum SubmittalPrivilege
        assign_contacts
        assign_docs
        change_status
        create
        delete
        delete_all
        delete_contacts
        delete_docs
        delete_status
        edit
        edit_all
        show
        view
        view_all
    End Enum
    Public Enum SystemPrivilege
        accounting
        preferences
        support
    End Enum
    ''' <summary>
    ''' Twenty members, while the Time &amp; Expense branch allocates 25 slots, so trailing slots
    ''' stay Nothing when the table matches this enum.
    ''' </summary>
    Public Enum TimeExpensePrivilege
        change_phase_code
        delete
        delete_all
        delete_list
        edit_all
        edit_charge
        edit_cost
        edit_rate
        edit_tax
        edit_team
        mark_apply_markup
        mark_approved
        mark_billed
        mark_paid_out
        mark_reimbursable
        mark_unbilled
        no_change
        view_all
        view_hours_all
        view_values
    End Enum
    ''' <summary>
    ''' Slots of the gf_getSecurity(Projects) array that hold the Billing &amp; Payments transaction privileges
    ''' (create, edit, print and view transaction).
    ''' </summary>
    Public Enum ModProjects
        ''' <summary>
        ''' Derivation: in the Projects array the Billing &amp; Payments block starts at slot 69
        ''' (30+5+6+6+6+6+5+5). Sorted codes put create_transaction fourth (69+3=72),
        ''' edit_transaction eighth (76), print_transaction tenth (78) and view_transaction twelfth
        ''' (80). These values hold only while the earlier blocks keep their sizes.
        ''' </summary>
        Billing = 72
        Billing_Modify_Transactions = 76
        Billing_Preview_then_Print_Transactions = 78
        Billing_View_List_of_Transactions = 80
    End Enum

    ''' <summary>
    ''' The constructor replaces the ##userId## placeholder. ISNULL turns a missing flag into 0.
    ''' Sorting by category name and then code is what gives gf_getSecurity its fixed slot order.
    ''' </summary>
    Public Const fsGetSecuritySQL As String = "SELECT  SP.code,SPC.name, ISNULL(is_allowed, 0) as is_allowed " & _
                                        " FROM user_security_privilege USP" & _
                                        " INNER JOIN security_privilege SP ON  USP.security_privilege_id = SP.security_privilege_id" & _
                                        " INNER JOIN  security_privilege_category SPC ON SP.security_privilege_category_id = SPC.security_privilege_category_id" & _
                                        " WHERE user_id = '##userId##'" & _
                                        " ORDER BY SPC.name, SP.code ASC"

    ''' <summary>
    ''' Must run before any lookup in the session, because both lookup functions read
    ''' Session("dtSec"). Building a new instance replaces that cached table for the whole session.
    ''' </summary>
    Public Sub New(ByVal userId As String)
        ' Doubling single quotes keeps any quote character in the id inside the SQL string
        ' literal.
        Dim sSQL As String = fsGetSecuritySQL.Replace("##userId##", Replace(userId, "'", "''"))

        'Build Security Module Array
        HttpContext.Current.Session("dtSec") = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), sSQL)

        ' These calls read the dtSec that was just stored, so they must stay after that
        ' assignment.
        HttpContext.Current.Session("SecAccessBilling") = gf_GetOneSecurity(Security.SecModules.BillingPayments, BillingPaymentPrivilege.access_billing.ToString)
        HttpContext.Current.Session("SecAccessAccounting") = gf_GetOneSecurity(Security.SecModules.System, SystemPrivilege.accounting.ToString)

        ' These three entries are only refreshed when they already exist. If a session has not set
        ' them, the constructor leaves them unset.
        If HttpContext.Current.Session("SecContact") IsNot Nothing Then HttpContext.Current.Session("SecContact") = gf_getSecurity(Security.SecModules.Contacts)
        If HttpContext.Current.Session("ProjectSec") IsNot Nothing Then HttpContext.Current.Session("ProjectSec") = gf_getSecurity(Security.SecModules.Projects)
        If HttpContext.Current.Session("CalenderSec") IsNot Nothing Then HttpContext.Current.Session("CalenderSec") = gf_getSecurity(Security.SecModules.Calendar)
    End Sub

    ''' <summary>
    ''' Returns True only when a row exists for the module's category and exact code and its
    ''' is_allowed is nonzero. A missing row or a 0 flag gives False. Callers pass an enum member's
    ''' ToString as sCode.
    ''' </summary>
    Public Shared Function gf_GetOneSecurity(ByVal sModule As Security.SecModules, ByVal sCode As String) As Boolean
        Dim dr() As Data.DataRow
        Dim bResult As Boolean = False
        ' Three enum names are mapped to the category names stored in the database; every other
        ' module uses its enum name unchanged.
        Dim sSelectedModul As String = sModule.ToString

        'Special case
        If sSelectedModul = "TimeExpense" Then
            sSelectedModul = "Time & Expense"
        ElseIf sSelectedModul = "BillingPayments" Then
            sSelectedModul = "Billing & Payments"
        ElseIf sSelectedModul = "ProjectChecklists" Then
            sSelectedModul = "Project Tasks"
        End If

        dr = HttpContext.Current.Session("dtSec").Select("name = '" & sSelectedModul & "' AND code = '" & sCode & "'")
        ' Only the first match is used. Multiplying by -1 keeps zero at zero and any nonzero value
        ' nonzero, so CBool gives True for an allowed flag whether the column arrives as a bit or
        ' an integer.
        If dr.Length > 0 Then bResult = CBool(dr(0).Item("is_allowed") * -1)

        Return bResult

    End Function

    ''' <summary>
    ''' Returns is_allowed values as strings, and callers index by position, so slot n means
    ''' whatever row lands there. Within a category, rows come from the cached table in the query's
    ''' order (category, then code). Each block therefore lists its codes alphabetically, whatever
    ''' order the filter names them in.
    ''' </summary>
    Public Shared Function gf_getSecurity(ByVal sModule As Security.SecModules) As String()
        Dim i As Integer = 0
        Dim dr() As Data.DataRow
        Dim sAllSecStr(), sName, s, s1 As String

        sName = sModule.ToString
        'Special case
        If sName = "TimeExpense" Then
            sName = "Time & Expense"
        ElseIf sName = "BillingPayments" Then
            sName = "Billing & Payments"
        ElseIf sName = "ProjectChecklists" Then
            sName = "Project Tasks"
        End If

        If sName = "Contacts" Then
            ' Holds 50 slots (0 to 49). Trace: 5 Contacts, 2 Documents, 6 each for Notes,
            ' Drawings, Submittals and RFIs, 5 Calendar, 2 Projects and 12 Billing give 50 when
            ' every code has a row. A missing row shifts every later slot down by one, and more
            ' than 50 matches throws IndexOutOfRangeException.
            ReDim sAllSecStr(49)
            dr = HttpContext.Current.Session("dtSec").Select("name = '" & sName & "'")
            ' Takes every row of the Contacts category, however many there are; i carries on
            ' across all later blocks.
            If dr.Length > 0 Then
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(i) = dr(r).Item("is_allowed")
                    i = i + 1
                Next
            End If

            'Contact Permissions 
            dr = HttpContext.Current.Session("dtSec").Select("name = '" & Security.SecModules.Documents.ToString & "' AND (code = '" & Security.DocumentsPrivilege.delete.ToString & "' OR code = '" & Security.DocumentsPrivilege.show.ToString & "')")
            ' Only Documents delete and show are taken, and they arrive as delete then show
            ' because of the code sort.
            If dr.Length > 0 Then
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(i) = dr(r).Item("is_allowed")
                    i = i + 1
                Next
            End If

            'Notes 
            s = "code = '" & Security.NotePrivilege.create.ToString & "' OR code = '" & Security.NotePrivilege.delete.ToString & "' OR code = '" & Security.NotePrivilege.delete_all.ToString & "' OR "
            ' Six Note codes, which come out as create, delete, delete_all, show, view, view_all
            ' because of the code sort.
            s1 = s & "code = '" & Security.NotePrivilege.view.ToString & "' OR code = '" & Security.NotePrivilege.view_all.ToString & "' OR code = '" & Security.NotePrivilege.show.ToString & "'"
            dr = HttpContext.Current.Session("dtSec").Select("name = '" & Security.SecModules.Notes.ToString & "' AND (" & s1 & ")")
            If dr.Length > 0 Then
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(i) = dr(r).Item("is_allowed")
                    i = i + 1
                Next
            End If

            'Drawings 
            s = "code = '" & Security.DrawingPrivilege.create.ToString & "' OR code = '" & Security.DrawingPrivilege.delete.ToString & "' OR code = '" & Security.DrawingPrivilege.delete_all.ToString & "' OR "
            ' Drawings uses the same six codes as Notes, in the same alphabetical order.
            s1 = s & " code = '" & Security.DrawingPrivilege.view.ToString & "' OR code = '" & Security.DrawingPrivilege.view_all.ToString & "' OR code = '" & Security.DrawingPrivilege.show.ToString & "'"
            dr = HttpContext.Current.Session("dtSec").Select("name = '" & Security.SecModules.Drawings.ToString & "' AND (" & s1 & ")")
            If dr.Length > 0 Then
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(i) = dr(r).Item("is_allowed")
                    i = i + 1
                Next
            End If

            'Submittals 
            s = "code = '" & Security.SubmittalPrivilege.create.ToString & "' OR code = '" & Security.SubmittalPrivilege.delete.ToString & "' OR code = '" & Security.SubmittalPrivilege.delete_all.ToString & "' OR "
            ' Submittals adds the same six codes; change_status and delete_status are not taken
            ' here.
            s1 = s & "code = '" & Security.SubmittalPrivilege.view.ToString & "' OR code = '" & Security.SubmittalPrivilege.view_all.ToString & "' OR code = '" & Security.SubmittalPrivilege.show.ToString & "'"
            dr = HttpContext.Current.Session("dtSec").Select("name = '" & Security.SecModules.Submittals.ToString & "' AND (" & s1 & ")")
            If dr.Length > 0 Then
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(i) = dr(r).Item("is_allowed")
                    i = i + 1
                Next
            End If

            'RFIs 
            s = "code = '" & Security.RFIPrivilege.create.ToString & "' OR code = '" & Security.RFIPrivilege.delete.ToString & "' OR code = '" & Security.RFIPrivilege.delete_all.ToString & "' OR "
            ' RFIs adds the same six codes in the same order.
            s1 = s & "code = '" & Security.RFIPrivilege.view.ToString & "' OR code = '" & Security.RFIPrivilege.view_all.ToString & "' OR code = '" & Security.RFIPrivilege.show.ToString & "'"
            dr = HttpContext.Current.Session("dtSec").Select("name = '" & Security.SecModules.RFIs.ToString & "' AND (" & s1 & ")")
            If dr.Length > 0 Then
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(i) = dr(r).Item("is_allowed")
                    i = i + 1
                Next
            End If

            'Calendar 
            s = "code = '" & Security.CalendarPrivilege.delete.ToString & "' OR code = '" & Security.CalendarPrivilege.delete_all.ToString & "' OR "
            ' Calendar takes five codes: assign, edit and contact or document codes are left out.
            s1 = s & "code = '" & Security.CalendarPrivilege.view.ToString & "' OR code = '" & Security.CalendarPrivilege.view_all.ToString & "' OR code = '" & Security.CalendarPrivilege.show.ToString & "'"
            dr = HttpContext.Current.Session("dtSec").Select("name = '" & Security.SecModules.Calendar.ToString & "' AND (" & s1 & ")")
            If dr.Length > 0 Then
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(i) = dr(r).Item("is_allowed")
                    i = i + 1
                Next
            End If

            'Projects 
            s = "code = '" & Security.ProjectPrivilege.create.ToString & "' OR code = '" & Security.ProjectPrivilege.delete.ToString & "'"
            ' Only create and delete are taken from Projects, two slots.
            dr = HttpContext.Current.Session("dtSec").Select("name = '" & Security.SecModules.Projects.ToString & "' AND (" & s & ")")
            If dr.Length > 0 Then
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(i) = dr(r).Item("is_allowed")
                    i = i + 1
                Next
            End If

            'Billing & Payments 
            s = "code = '" & Security.BillingPaymentPrivilege.access_billing.ToString & "' OR code = '" & Security.BillingPaymentPrivilege.create_invoice.ToString & "' OR code = '" & Security.BillingPaymentPrivilege.create_nonapproved.ToString & "' OR "
            s = s & "code = '" & Security.BillingPaymentPrivilege.create_transaction.ToString & "' OR code = '" & Security.BillingPaymentPrivilege.delete_invoice.ToString & "' OR code = '" & Security.BillingPaymentPrivilege.delete_transaction.ToString & "' OR "
            s = s & "code = '" & Security.BillingPaymentPrivilege.edit_invoice.ToString & "' OR code = '" & Security.BillingPaymentPrivilege.edit_transaction.ToString & "' OR code = '" & Security.BillingPaymentPrivilege.print_invoice.ToString & "' OR "
            s = s & "code = '" & Security.BillingPaymentPrivilege.print_transaction.ToString & "' OR code = '" & Security.BillingPaymentPrivilege.view_invoice.ToString & "' OR code = '" & Security.BillingPaymentPrivilege.view_transaction.ToString & "'"
            dr = HttpContext.Current.Session("dtSec").Select("name = 'Billing & Payments' AND (" & s & ")")
            If dr.Length > 0 Then
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(i) = dr(r).Item("is_allowed")
                    i = i + 1
                Next
            End If

        ElseIf sName = "Time & Expense" Then
            ' Unlike the other branches, each slot holds "code;is_allowed", so callers can find a
            ' privilege by its code instead of its position. More than 25 rows throws
            ' IndexOutOfRangeException.
            ReDim sAllSecStr(24)
            dr = HttpContext.Current.Session("dtSec").Select("name = '" & sName & "'")
            If dr.Length > 0 Then
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(i) = dr(r).Item("code")
                    sAllSecStr(i) += ";" & dr(r).Item("is_allowed")
                    i = i + 1
                Next
            End If
        ElseIf sName = "Projects" Then
            ' Holds 107 slots. Block sizes are 30 Projects, 5 Documents, 6 Notes, 6 Drawings, 6
            ' Submittals, 6 RFIs, 5 Calendar, 5 Project Tasks, 12 Billing, 1 Charts and 20 Time &
            ' Expense. That fills 102 slots when every enum code has a row, and the rest stay
            ' Nothing.
            ReDim sAllSecStr(106)
            dr = HttpContext.Current.Session("dtSec").Select("name = '" & sName & "'")
            If dr.Length > 0 Then
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(i) = dr(r).Item("is_allowed")
                    i = i + 1
                Next
            End If

            ' Unlike the Contacts branch, every Documents row is taken here, not just delete and
            ' show.
            dr = HttpContext.Current.Session("dtSec").Select("name = '" & Security.SecModules.Documents.ToString & "'")
            If dr.Length > 0 Then
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(i) = dr(r).Item("is_allowed")
                    i = i + 1
                Next
            End If

            'Notes 
            s = "code = '" & Security.NotePrivilege.create.ToString & "' OR code = '" & Security.NotePrivilege.delete.ToString & "' OR code = '" & Security.NotePrivilege.delete_all.ToString & "' OR "
            s1 = s & "code = '" & Security.NotePrivilege.view.ToString & "' OR code = '" & Security.NotePrivilege.view_all.ToString & "' OR code = '" & Security.NotePrivilege.show.ToString & "'"
            dr = HttpContext.Current.Session("dtSec").Select("name = '" & Security.SecModules.Notes.ToString & "' AND (" & s1 & ")")
            If dr.Length > 0 Then
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(i) = dr(r).Item("is_allowed")
                    i = i + 1
                Next
            End If

            'Drawings 
            s = "code = '" & Security.DrawingPrivilege.create.ToString & "' OR code = '" & Security.DrawingPrivilege.delete.ToString & "' OR code = '" & Security.DrawingPrivilege.delete_all.ToString & "' OR "
            s1 = s & " code = '" & Security.DrawingPrivilege.view.ToString & "' OR code = '" & Security.DrawingPrivilege.view_all.ToString & "' OR code = '" & Security.DrawingPrivilege.show.ToString & "'"
            dr = HttpContext.Current.Session("dtSec").Select("name = '" & Security.SecModules.Drawings.ToString & "' AND (" & s1 & ")")
            If dr.Length > 0 Then
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(i) = dr(r).Item("is_allowed")
                    i = i + 1
                Next
            End If

            'Submittals 
            s = "code = '" & Security.SubmittalPrivilege.create.ToString & "' OR code = '" & Security.SubmittalPrivilege.delete.ToString & "' OR code = '" & Security.SubmittalPrivilege.delete_all.ToString & "' OR "
            s1 = s & "code = '" & Security.SubmittalPrivilege.view.ToString & "' OR code = '" & Security.SubmittalPrivilege.view_all.ToString & "' OR code = '" & Security.SubmittalPrivilege.show.ToString & "'"
            dr = HttpContext.Current.Session("dtSec").Select("name = '" & Security.SecModules.Submittals.ToString & "' AND (" & s1 & ")")
            If dr.Length > 0 Then
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(i) = dr(r).Item("is_allowed")
                    i = i + 1
                Next
            End If

            'RFIs 
            s = "code = '" & Security.RFIPrivilege.create.ToString & "' OR code = '" & Security.RFIPrivilege.delete.ToString & "' OR code = '" & Security.RFIPrivilege.delete_all.ToString & "' OR "
            s1 = s & "code = '" & Security.RFIPrivilege.view.ToString & "' OR code = '" & Security.RFIPrivilege.view_all.ToString & "' OR code = '" & Security.RFIPrivilege.show.ToString & "'"
            dr = HttpContext.Current.Session("dtSec").Select("name = '" & Security.SecModules.RFIs.ToString & "' AND (" & s1 & ")")
            If dr.Length > 0 Then
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(i) = dr(r).Item("is_allowed")
                    i = i + 1
                Next
            End If

            'Calendar 
            s = "code = '" & Security.CalendarPrivilege.delete.ToString & "' OR code = '" & Security.CalendarPrivilege.delete_all.ToString & "' OR "
            s1 = s & "code = '" & Security.CalendarPrivilege.view.ToString & "' OR code = '" & Security.CalendarPrivilege.view_all.ToString & "' OR code = '" & Security.CalendarPrivilege.show.ToString & "'"
            dr = HttpContext.Current.Session("dtSec").Select("name = '" & Security.SecModules.Calendar.ToString & "' AND (" & s1 & ")")
            If dr.Length > 0 Then
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(i) = dr(r).Item("is_allowed")
                    i = i + 1
                Next
            End If

            'Project Checklists 
            s = "code = '" & Security.ProjectChecklistPrivilege.delete.ToString & "' OR code = '" & Security.ProjectChecklistPrivilege.complete.ToString & "' OR "
            s1 = s & "code = '" & Security.ProjectChecklistPrivilege.create.ToString & "' OR code = '" & Security.ProjectChecklistPrivilege.edit.ToString & "' OR code = '" & Security.ProjectChecklistPrivilege.edit_team.ToString & "'"
            ' Project Tasks is the category name that ProjectChecklists maps to. All five
            ' ProjectChecklistPrivilege codes are named, sorted as complete, create, delete, edit,
            ' edit_team.
            dr = HttpContext.Current.Session("dtSec").Select("name = 'Project Tasks' AND (" & s1 & ")")
            If dr.Length > 0 Then
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(i) = dr(r).Item("is_allowed")
                    i = i + 1
                Next
            End If

            'Billing & Payments 
            s = "code = '" & Security.BillingPaymentPrivilege.access_billing.ToString & "' OR code = '" & Security.BillingPaymentPrivilege.create_invoice.ToString & "' OR code = '" & Security.BillingPaymentPrivilege.create_nonapproved.ToString & "' OR "
            s = s & "code = '" & Security.BillingPaymentPrivilege.create_transaction.ToString & "' OR code = '" & Security.BillingPaymentPrivilege.delete_invoice.ToString & "' OR code = '" & Security.BillingPaymentPrivilege.delete_transaction.ToString & "' OR "
            s = s & "code = '" & Security.BillingPaymentPrivilege.edit_invoice.ToString & "' OR code = '" & Security.BillingPaymentPrivilege.edit_transaction.ToString & "' OR code = '" & Security.BillingPaymentPrivilege.print_invoice.ToString & "' OR "
            s = s & "code = '" & Security.BillingPaymentPrivilege.print_transaction.ToString & "' OR code = '" & Security.BillingPaymentPrivilege.view_invoice.ToString & "' OR code = '" & Security.BillingPaymentPrivilege.view_transaction.ToString & "'"
            ' This block starts at slot 69, and the ModProjects values rely on that offset.
            dr = HttpContext.Current.Session("dtSec").Select("name = 'Billing & Payments' AND (" & s & ")")
            If dr.Length > 0 Then
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(i) = dr(r).Item("is_allowed")
                    i = i + 1
                Next
            End If


            'Charts Sec
            s1 = "code = '" & Security.ChartPrivilege.edit_charts.ToString & "'"
            ' Only edit_charts is taken; use_charts is left out, so this block is one slot.
            dr = HttpContext.Current.Session("dtSec").Select("name = '" & Security.SecModules.Charts.ToString & "' AND " & s1 & "")
            If dr.Length > 0 Then
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(i) = dr(r).Item("is_allowed")
                    i = i + 1
                Next
            End If
            'TimeExpense Sec
            dr = HttpContext.Current.Session("dtSec").Select("name = 'Time & Expense'")
            ' Time & Expense rows are appended here as plain is_allowed values, without codes.
            ' Coming last, their count cannot shift any earlier slot.
            If dr.Length > 0 Then
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(i) = dr(r).Item("is_allowed")
                    i = i + 1
                Next
            End If

        ElseIf sName = "Billing & Payments" Then
            ' 13 slots for 12 codes, so the last slot stays Nothing when the table matches the
            ' enum.
            ReDim sAllSecStr(12)
            dr = HttpContext.Current.Session("dtSec").Select("name = '" & sName & "'")
            If dr.Length > 0 Then
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(i) = dr(r).Item("is_allowed")
                    i = i + 1
                Next
            End If

        ElseIf sName = "Calendar" Then
            ' 10 slots for the 10 CalendarPrivilege codes; more rows would throw
            ' IndexOutOfRangeException.
            ReDim sAllSecStr(9)
            dr = HttpContext.Current.Session("dtSec").Select("name = '" & sName & "'")
            If dr.Length > 0 Then
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(i) = dr(r).Item("is_allowed")
                    i = i + 1
                Next
            End If
        Else
            ' For other modules the array is sized to the exact row count, with indexes in
            ' alphabetical code order.
            dr = HttpContext.Current.Session("dtSec").Select("name = '" & sName & "'")
            If dr.Length > 0 Then
                ' With no matching rows the array is never allocated and Nothing is returned, so
                ' callers must check before indexing.
                ReDim sAllSecStr(dr.Length - 1)
                For r As Integer = 0 To dr.Length - 1
                    sAllSecStr(r) = dr(r).Item("is_allowed")
                Next
            End If
        End If
        ' Pre-sized branches return an array even when nothing matched, with every slot Nothing.
        Return sAllSecStr
    End Function

    ''' <summary>
    ''' Reads report permissions directly from the database rather than the cached session table,
    ''' and returns one is_allowed string per report row.
    ''' </summary>
    Public Shared Function gf_GetReportsSecurity(ByVal userId As String) As String()
        Dim dt As Data.DataTable, sSQL As String
        ' The user id's single quotes are doubled as in the constructor. Rows are limited to
        ' ol_client_id 1, and the inner join on user_table drops rows whose user has no entry
        ' there.
        sSQL = "SELECT  R.report_id, R.code, USR.is_allowed " & _
                " FROM user_security_report USR" & _
                " INNER JOIN report R ON USR.report_id = R.report_id" & _
                " INNER JOIN user_table U ON USR.user_id = U.user_id" & _
                " WHERE USR.user_id = '" & Replace(userId, "'", "''") & "' AND USR.ol_client_id = 1" & _
                " ORDER BY USR.report_id ASC"
        ' Uses the same session connection as the constructor.
        dt = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), sSQL)

        Dim sRepSec() As String = Nothing
        ' With no rows sRepSec stays Nothing, and that is what the function returns.
        If dt.Rows.Count > 0 Then
            ReDim sRepSec(dt.Rows.Count - 1)
            For r As Integer = 0 To dt.Rows.Count - 1
                ' Slot r is the r-th report by ascending report_id, not the report_id itself, so
                ' gaps between ids leave no empty slots.
                sRepSec(r) = dt.Rows(r).Item("is_allowed")
            Next
        End If
        Return sRepSec
    End Function

End Class
