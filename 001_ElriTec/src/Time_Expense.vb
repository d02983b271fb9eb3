' Loads, edits and saves time and expense slips, which are rows of the time_expense table. Each
' instance carries one slip's columns as properties, and CreateUpdateTimeExpense writes the
' columns named in ParamList. The shared gf_Update drives bulk edits. It fills a DataSet with the
' slips whose ids sit in the session, changes each row according to an UpdateType, saves all rows
' with one adapter Update, and then recalculates actual hours for every phase it touched. Moving
' slips to another project runs through the checkFor… helpers, which find a phase, job code, task,
' task type or membership in the target project by name, or copy it there. SetTotals,
' updateBillRate and isSlipComplete hold the rules for rates, totals and the completion image,
' which also serves as the slip's status.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Text
Imports System.Web.UI
Imports System.Web
Public Class Time_Expense
    ''' <summary>
    ''' Primary key of the slip; it is the WHERE key for updates, deletes and the detail query, and
    ''' the first column of the plain insert path in CreateUpdateTimeExpense.
    ''' </summary>
    Dim _time_expense_id As Guid
    Dim _ol_client_id As Int32
    Dim _modified_by_id As Guid
    Dim _created_by_id As Guid
    Dim _user_id As Guid
    Dim _phase_id As Guid
    Dim _slip_date As Date
    ''' <summary>
    ''' The shared helpers test this for 1 and 2: 1 takes hourly or job-code rates and gets a total
    ''' from hours, while 2 uses an account code rate and is the only type the reimbursable and
    ''' paid-out updates change.
    ''' </summary>
    Dim _slip_type_id As Int32
    Dim _role_id As Guid
    Dim _hours As Double
    ''' <summary>
    ''' SetTotals reads this: 1 makes total = hours × bill_rate, 2 makes total = bill_rate, and any
    ''' other value leaves total unchanged.
    ''' </summary>
    Dim _rate_type_id As Int32
    ''' <summary>
    ''' gf_Update gives -1 special handling: BILL, APPROVE and UNAPPROVE skip such slips, and
    ''' CHARGESTATUS shows an already finished slip as on hold when set to -1. Unapproving a slip
    ''' whose value is 0 shows it as no-charge.
    ''' </summary>
    Dim _charge_status_id As Int32
    Dim _description As String
    Dim _notes As String
    ''' <summary>
    ''' tax1 and tax2 are fractions multiplied by total in SetTotals, so 0.1 adds ten percent;
    ''' tax_method decides whether one, both or neither apply.
    ''' </summary>
    Dim _tax1 As Double
    Dim _tax2 As Double
    Dim _tax_type_id As Int32
    ''' <summary>
    ''' Nullable, unlike start_datetime and end_datetime, so an unset time can be told apart from a
    ''' real one.
    ''' </summary>
    Dim _start_time As Nullable(Of Date)
    Dim _end_time As Nullable(Of Date)
    Dim _flag_markup As Int32
    Dim _markup As Double
    ''' <summary>
    ''' Declared without a type, so this and the next field hold Object; the Int32 properties
    ''' convert on read and write.
    ''' </summary>
    Dim _flag_reimbursable
    Dim _flag_employee_reimbursable
    Dim _task_id As Guid
    Dim _task_percent_complete
    Dim _project_id As Guid
    Dim _job_code_id As Guid
    Dim _create_date As Date
    Dim _modify_date As Date
    ''' <summary>
    ''' Stores a relative image path that gf_Update also reads as the slip's status, for example
    ''' billed, draft, complete, approved, no charge, hold or incomplete, by substring match.
    ''' </summary>
    Dim _completion_image As String
    Dim _bill_rate As Double
    Dim _total As Double
    Dim _total_with_tax As Double
    Dim _account_code_id As Guid
    ''' <summary>
    ''' Set to 1 by an APPROVE update and cleared by UNAPPROVE or by an on-hold charge status;
    ''' UNBILL reads it to choose between the approved and complete image.
    ''' </summary>
    Dim _flag_approved As Int32
    Dim _approved_by_id As Guid
    Dim _approved_date As Date
    Dim _cost_rate As Double
    ''' <summary>
    ''' The clc_ fields are stored on the slip row; the detail queries also fill several of them by
    ''' aliasing joined project, phase, job code, task, user and invoice columns.
    ''' </summary>
    Dim _clc_project_principle As Int32
    Dim _clc_project_status As String
    Dim _clc_project_type As Int32
    Dim _clc_project_name As String
    Dim _clc_project_number As String
    Dim _clc_invoice_number As String
    Dim _invoice_id As Guid
    Dim _clc_project_requires_approval As Int32
    Dim _clc_total As Double
    Dim _clc_slip_code As String
    Dim _flag_tax1 As Int32
    Dim _flag_tax2 As Int32
    Dim _clc_time_hours As Double
    Dim _clc_time_total As Double
    Dim _clc_exp_total As Double
    Dim _clc_display_phasename As String
    Dim _clc_display_jobcodename As String
    Dim _clc_display_taskname As String
    Dim _clc_completion_image As String
    ''' <summary>
    ''' SetTotals treats an empty value as "no_tax"; any value other than NO_TAX applies tax1, and
    ''' TWO_RATES applies tax2 as well, compared without regard to case.
    ''' </summary>
    Dim _tax_method As String
    Dim _clc_display_user_name As String
    Dim _clc_display_role_name As String
    Dim _clc_display_slip_value As String
    Dim _flag_receipt As Int32
    Dim _document_id As Guid
    Dim _clc_display_receipt_attached As String
    Dim _flag_employee_paid_out As Int32
    Dim _clc_exp_qty As Double
    Dim _invoiced_amount As Double
    Dim _employee_role As String
    Dim _qblinkid As String
    ''' <summary>
    ''' Time-of-day text fields kept alongside the Date fields; they are saved as NText.
    ''' </summary>
    Dim _end_time_entry As String
    Dim _start_time_entry As String
    Dim _start_datetime As Date
    Dim _end_datetime As Date
    ''' <summary>
    ''' Phase the slip was in before an edit; in CreateUpdateTimeExpense's Finally block, when set
    ''' and different from phase_id, that phase's actual hours are recalculated too, so hours leave
    ''' the old phase.
    ''' </summary>
    Dim _old_phase_id As Guid
    ''' <summary>
    ''' Column names to write in CreateUpdateTimeExpense; matching is by exact string, so each entry
    ''' must equal the column and property name.
    ''' </summary>
    Dim _ParamList As Collections.ArrayList
    ''' <summary>
    ''' New after construction, and Old once the slip is loaded by gf_GetUserLastTESlip or saved by
    ''' CreateUpdateTimeExpense's parameter-list path.
    ''' </summary>
    Dim _State As BoState
    Dim _ApprovedBy_Initials As String
    Public Property State As BoState
        Get
            Return _State
        End Get
        Set(value As BoState)
            _State = value
        End Set
    End Property
    ''' <summary>
    ''' Total time_expense Records
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property TotalSlips As Double
        Get
            Try
                ' Counts every row of time_expense on the session's shared connection; the scalar
                ' is parsed as Decimal and then widened to Double, and any failure, such as no
                ' session connection or an unparsable result, yields 0.
                Return CDbl(Decimal.Parse(mdlData.gf_ExecuteQueryScalar("select count(*) from time_expense", DirectCast(HttpContext.Current.Session("cnGlobal"), SqlConnection))))
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Holds project, phase and job code ids as three strings.
    ''' </summary>
    Public Structure TEPrjPhCollecton
        Dim projectIDs As String
        Dim phaseIDs As String
        Dim jobcodeIDs As String
    End Structure
    ''' <summary>
    ''' update type values
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum UpdateType
        ' Project Id
        PROJECT = 0
        PHASE = 1
        JOBCODE = 2
        BOTHPHJB = 3
        ''' <summary>
        ''' BILL and UNBILL are the only update types that still process slips whose image marks
        ''' them billed or draft; gf_Update skips such slips for every other type.
        ''' </summary>
        BILL = 4
        UNBILL = 5
        APPROVE = 6
        UNAPPROVE = 7
        BILLRATE = 8
        COSTRATE = 9
        CHARGESTATUS = 10
        REIMBURSABLE = 11
        NONREIMBURSABLE = 12
        EMP_REIMBURSABLE = 13
        EMP_NONRREIMBURSABLE = 14
        EMP_PAIDOUT = 15
        EMP_NOTPAIDOUT = 16
        APPLYMARKUP = 17
        REMOVEMARKUP = 18
    End Enum
    ''' <summary>
    ''' Replacement values for gf_Update. PROJECT reads NewProjectID; PHASE reads NewPhaseID and
    ''' NewPhaseName; JOBCODE reads the job code pair; BOTHPHJB reads both pairs; BILL reads NewID
    ''' and NewValue as invoice id and number; CHARGESTATUS and COSTRATE read NewValue;
    ''' updateBillRate reads NewValue as an account code id.
    ''' </summary>
    Public Structure UpdateParamValue
        Dim NewProjectID As Guid
        Dim NewPhaseID As Guid
        Dim NewJobCodeID As Guid
        Dim NewPhaseName As String
        Dim NewJobCodeName As String
        Dim NewID As Guid
        Dim NewValue As String
    End Structure
    Public Property time_expense_id() As Guid
        Get
            Return _time_expense_id
        End Get
        Set(ByVal Value As Guid)
            _time_expense_id = Value
        End Set
    End Property
    Public Property ol_client_id() As Int32
        Get
            Return _ol_client_id
        End Get
        Set(ByVal Value As Int32)
            _ol_client_id = Value
        End Set
    End Property
    Public Property modified_by_id() As Guid
        Get
            Return _modified_by_id
        End Get
        Set(ByVal Value As Guid)
            _modified_by_id = Value
        End Set
    End Property
    Public Property created_by_id() As Guid
        Get
            Return _created_by_id
        End Get
        Set(ByVal Value As Guid)
            _created_by_id = Value
        End Set
    End Property
    Public Property user_id() As Guid
        Get
            Return _user_id
        End Get
        Set(ByVal Value As Guid)
            _user_id = Value
        End Set
    End Property
    Public Property phase_id() As Guid
        Get
            Return _phase_id
        End Get
        Set(ByVal Value As Guid)
            _phase_id = Value
        End Set
    End Property
    Public Property slip_date() As Date
        Get
            Return _slip_date
        End Get
        Set(ByVal Value As Date)
            _slip_date = Value
        End Set
    End Property
    Public Property role_id() As Guid
        Get
            Return _role_id
        End Get
        Set(ByVal Value As Guid)
            _role_id = Value
        End Set
    End Property
    Public Property hours() As Double
        Get
            Return _hours
        End Get
        Set(ByVal Value As Double)
            _hours = Value
        End Set
    End Property
    Public Property slip_type_id() As Int32
        Get
            Return _slip_type_id
        End Get
        Set(ByVal Value As Int32)
            _slip_type_id = Value
        End Set
    End Property
    Public Property charge_status_id() As Int32
        Get
            Return _charge_status_id
        End Get
        Set(ByVal Value As Int32)
            _charge_status_id = Value
        End Set
    End Property
    Public Property description() As String
        Get
            ' The getter trims to 480 characters while the field keeps the full text; a
            ' 500-character description reads back as its first 480, so saves that go through the
            ' getter store at most 480. Nothing stays Nothing.
            If Not _description Is Nothing Then
                If _description.Length <= 480 Then

                    Return _description
                Else
                    Return _description.Substring(0, 480)
                End If
            End If
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property
    Public Property notes() As String
        Get
            ' Same 480-character cut on read as description; the stored field is left untouched.
            If Not _notes Is Nothing Then
                If _notes.Length <= 480 Then

                    Return _notes
                Else
                    Return _notes.Substring(0, 480)
                End If
            End If
            Return _notes
        End Get
        Set(ByVal Value As String)
            _notes = Value
        End Set
    End Property
    Public Property tax1() As Double
        Get
            Return _tax1
        End Get
        Set(ByVal Value As Double)
            _tax1 = Value
        End Set
    End Property
    Public Property clc_slip_code() As String
        Get
            Return _clc_slip_code
        End Get
        Set(ByVal Value As String)
            _clc_slip_code = Value
        End Set
    End Property
    Public Property tax2() As Double
        Get
            Return _tax2
        End Get
        Set(ByVal Value As Double)
            _tax2 = Value
        End Set
    End Property
    Public Property tax_type_id() As Int32
        Get
            Return _tax_type_id
        End Get
        Set(ByVal Value As Int32)
            _tax_type_id = Value
        End Set
    End Property
    Public Property start_time() As Nullable(Of Date)
        Get
            Return _start_time
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _start_time = Value
        End Set
    End Property
    Public Property end_time() As Nullable(Of Date)
        Get
            Return _end_time
        End Get
        Set(ByVal Value As Nullable(Of Date))
            _end_time = Value
        End Set
    End Property
    Public Property flag_markup() As Int32
        Get
            Return _flag_markup
        End Get
        Set(ByVal Value As Int32)
            _flag_markup = Value
        End Set
    End Property
    Public Property markup() As Double
        Get
            Return _markup
        End Get
        Set(ByVal Value As Double)
            _markup = Value
        End Set
    End Property
    ''' <summary>
    ''' Backed by an Object field, so the value is converted to Int32 on every get and set.
    ''' </summary>
    Public Property flag_reimbursable() As Int32
        Get
            Return _flag_reimbursable
        End Get
        Set(ByVal Value As Int32)
            _flag_reimbursable = Value
        End Set
    End Property
    Public Property flag_employee_reimbursable() As Int32
        Get
            Return _flag_employee_reimbursable
        End Get
        Set(ByVal Value As Int32)
            _flag_employee_reimbursable = Value
        End Set
    End Property
    Public Property task_id() As Guid
        Get
            Return _task_id
        End Get
        Set(ByVal Value As Guid)
            _task_id = Value
        End Set
    End Property
    ''' <summary>
    ''' Also backed by an untyped field, converted to Double here.
    ''' </summary>
    Public Property task_percent_complete() As Double
        Get
            Return _task_percent_complete
        End Get
        Set(ByVal Value As Double)
            _task_percent_complete = Value
        End Set
    End Property
    Public Property project_id() As Guid
        Get
            Return _project_id
        End Get
        Set(ByVal Value As Guid)
            _project_id = Value
        End Set
    End Property
    Public Property job_code_id() As Guid
        Get
            Return _job_code_id
        End Get
        Set(ByVal Value As Guid)
            _job_code_id = Value
        End Set
    End Property
    Public Property create_date() As Date
        Get
            Return _create_date
        End Get
        Set(ByVal Value As Date)
            _create_date = Value
        End Set
    End Property
    Public Property modify_date() As Date
        Get
            Return _modify_date
        End Get
        Set(ByVal Value As Date)
            _modify_date = Value
        End Set
    End Property
    Public Property completion_image() As String
        Get
            Return _completion_image
        End Get
        Set(ByVal Value As String)
            _completion_image = Value
        End Set
    End Property
    Public Property bill_rate() As Double
        Get
            Return _bill_rate
        End Get
        Set(ByVal Value As Double)
            _bill_rate = Value
        End Set
    End Property
    Public Property total() As Double
        Get
            Return _total
        End Get
        Set(ByVal Value As Double)
            _total = Value
        End Set
    End Property
    Public Property total_with_tax() As Double
        Get
            Return _total_with_tax
        End Get
        Set(ByVal Value As Double)
            _total_with_tax = Value
        End Set
    End Property
    Public Property account_code_id() As Guid
        Get
            Return _account_code_id
        End Get
        Set(ByVal Value As Guid)
            _account_code_id = Value
        End Set
    End Property
    Public Property flag_approved() As Int32
        Get
            Return _flag_approved
        End Get
        Set(ByVal Value As Int32)
            _flag_approved = Value
        End Set
    End Property
    Public Property approved_by_id() As Guid
        Get
            Return _approved_by_id
        End Get
        Set(ByVal Value As Guid)
            _approved_by_id = Value
        End Set
    End Property
    Public Property approved_date() As Date
        Get
            Return _approved_date
        End Get
        Set(ByVal Value As Date)
            _approved_date = Value
        End Set
    End Property
    Public Property cost_rate() As Double
        Get
            Return _cost_rate
        End Get
        Set(ByVal Value As Double)
            _cost_rate = Value
        End Set
    End Property
    Public Property clc_project_principle() As Int32
        Get
            Return _clc_project_principle
        End Get
        Set(ByVal Value As Int32)
            _clc_project_principle = Value
        End Set
    End Property
    Public Property clc_project_status() As String
        Get
            Return _clc_project_status
        End Get
        Set(ByVal Value As String)
            _clc_project_status = Value
        End Set
    End Property
    Public Property clc_project_type() As Int32
        Get
            Return _clc_project_type
        End Get
        Set(ByVal Value As Int32)
            _clc_project_type = Value
        End Set
    End Property
    Public Property clc_project_name() As String
        Get
            Return _clc_project_name
        End Get
        Set(ByVal Value As String)
            _clc_project_name = Value
        End Set
    End Property
    Public Property clc_project_number() As String
        Get
            Return _clc_project_number
        End Get
        Set(ByVal Value As String)
            _clc_project_number = Value
        End Set
    End Property
    Public Property clc_invoice_number() As String
        Get
            Return _clc_invoice_number
        End Get
        Set(ByVal Value As String)
            _clc_invoice_number = Value
        End Set
    End Property
    Public Property invoice_id() As Guid
        Get
            Return _invoice_id
        End Get
        Set(ByVal Value As Guid)
            _invoice_id = Value
        End Set
    End Property
    Public Property clc_project_requires_approval() As Int32
        Get
            Return _clc_project_requires_approval
        End Get
        Set(ByVal Value As Int32)
            _clc_project_requires_approval = Value
        End Set
    End Property
    Public Property clc_total() As Double
        Get
            Return _clc_total
        End Get
        Set(ByVal Value As Double)
            _clc_total = Value
        End Set
    End Property
    Public Property flag_tax1() As Int32
        Get
            Return _flag_tax1
        End Get
        Set(ByVal Value As Int32)
            _flag_tax1 = Value
        End Set
    End Property
    Public Property flag_tax2() As Int32
        Get
            Return _flag_tax2
        End Get
        Set(ByVal Value As Int32)
            _flag_tax2 = Value
        End Set
    End Property
    Public Property clc_time_hours() As Double
        Get
            Return _clc_time_hours
        End Get
        Set(ByVal Value As Double)
            _clc_time_hours = Value
        End Set
    End Property
    Public Property clc_time_total() As Double
        Get
            Return _clc_time_total
        End Get
        Set(ByVal Value As Double)
            _clc_time_total = Value
        End Set
    End Property
    Public Property clc_exp_total() As Double
        Get
            Return _clc_exp_total
        End Get
        Set(ByVal Value As Double)
            _clc_exp_total = Value
        End Set
    End Property
    Public Property clc_display_phasename() As String
        Get
            Return _clc_display_phasename
        End Get
        Set(ByVal Value As String)
            _clc_display_phasename = Value
        End Set
    End Property
    Public Property clc_display_jobcodename() As String
        Get
            Return _clc_display_jobcodename
        End Get
        Set(ByVal Value As String)
            _clc_display_jobcodename = Value
        End Set
    End Property
    Public Property clc_display_taskname() As String
        Get
            Return _clc_display_taskname
        End Get
        Set(ByVal Value As String)
            _clc_display_taskname = Value
        End Set
    End Property
    Public Property clc_completion_image() As String
        Get
            Return _clc_completion_image
        End Get
        Set(ByVal Value As String)
            _clc_completion_image = Value
        End Set
    End Property
    Public Property tax_method() As String
        Get
            Return _tax_method
        End Get
        Set(ByVal Value As String)
            _tax_method = Value
        End Set
    End Property
    Public Property clc_display_user_name() As String
        Get
            Return _clc_display_user_name
        End Get
        Set(ByVal Value As String)
            _clc_display_user_name = Value
        End Set
    End Property
    Public Property clc_display_role_name() As String
        Get
            Return _clc_display_role_name
        End Get
        Set(ByVal Value As String)
            _clc_display_role_name = Value
        End Set
    End Property
    Public Property clc_display_slip_value() As String
        Get
            Return _clc_display_slip_value
        End Get
        Set(ByVal Value As String)
            _clc_display_slip_value = Value
        End Set
    End Property
    Public Property flag_receipt() As Int32
        Get
            Return _flag_receipt
        End Get
        Set(ByVal Value As Int32)
            _flag_receipt = Value
        End Set
    End Property
    Public Property document_id() As Guid
        Get
            Return _document_id
        End Get
        Set(ByVal Value As Guid)
            _document_id = Value
        End Set
    End Property
    Public Property clc_display_receipt_attached() As String
        Get
            Return _clc_display_receipt_attached
        End Get
        Set(ByVal Value As String)
            _clc_display_receipt_attached = Value
        End Set
    End Property
    Public Property flag_employee_paid_out() As Int32
        Get
            Return _flag_employee_paid_out
        End Get
        Set(ByVal Value As Int32)
            _flag_employee_paid_out = Value
        End Set
    End Property
    Public Property clc_exp_qty() As Double
        Get
            Return _clc_exp_qty
        End Get
        Set(ByVal Value As Double)
            _clc_exp_qty = Value
        End Set
    End Property
    Public Property invoiced_amount() As Double
        Get
            Return _invoiced_amount
        End Get
        Set(ByVal Value As Double)
            _invoiced_amount = Value
        End Set
    End Property
    Public Property employee_role() As String
        Get
            Return _employee_role
        End Get
        Set(ByVal Value As String)
            _employee_role = Value
        End Set
    End Property
    Public Property qblinkid() As String
        Get
            Return _qblinkid
        End Get
        Set(ByVal Value As String)
            _qblinkid = Value
        End Set
    End Property
    Public Property end_time_entry() As String
        Get
            Return _end_time_entry
        End Get
        Set(ByVal Value As String)
            _end_time_entry = Value
        End Set
    End Property
    Public Property start_time_entry() As String
        Get
            Return _start_time_entry
        End Get
        Set(ByVal Value As String)
            _start_time_entry = Value
        End Set
    End Property
    Public Property start_datetime() As Date
        Get
            Return _start_datetime
        End Get
        Set(ByVal Value As Date)
            _start_datetime = Value
        End Set
    End Property
    Public Property end_datetime() As Date
        Get
            Return _end_datetime
        End Get
        Set(ByVal Value As Date)
            _end_datetime = Value
        End Set
    End Property
    Public Property rate_type_id() As Int32
        Get
            Return _rate_type_id
        End Get
        Set(ByVal Value As Int32)
            _rate_type_id = Value
        End Set
    End Property
    ''' <summary>
    ''' Set by callers before CreateUpdateTimeExpense when a slip changes phase, so the old phase's
    ''' hours can be refreshed afterward.
    ''' </summary>
    Public Property old_phase_id() As Guid
        Get
            Return Me._old_phase_id
        End Get
        Set(ByVal Value As Guid)
            Me._old_phase_id = Value
        End Set
    End Property
    ''' <summary>
    ''' Holds the column names to write. Update mode joins its distinct entries into the column
    ''' list, and the plain insert path tests each column against it.
    ''' </summary>
    Public Property ParamList() As Collections.ArrayList
        Get
            Return _ParamList
        End Get
        Set(ByVal value As Collections.ArrayList)
            _ParamList = value
        End Set
    End Property
    Public Property ApprovedBy_Initials As String
        Get
            Return _ApprovedBy_Initials
        End Get
        Set(value As String)
            _ApprovedBy_Initials = value
        End Set
    End Property
    ''' <summary>
    ''' Get Record from time_expense With Respect to slip ID
    ''' </summary>
    ''' <param name="_slipID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetTimeExpenseDetail(_slipID As Guid) As DataTable

        ' Opens a connection of its own from SQLNative's connection string and hands it to the
        ' three-argument overload with no transaction; the Using block closes it once the table
        ' has been filled and returned.
        Dim oSql As New SQLNative
        Using cn As New SqlConnection(oSql.ConnectionString)
            'check if connection opened; open if not
            If cn.State <> ConnectionState.Open Then
                cn.Open()
            End If
            Return gf_GetTimeExpenseDetail(_slipID, cn, Nothing)
        End Using

    End Function


    ''' <summary>
    ''' Get remaining hours for phase and slip type id
    ''' </summary>
    ''' <param name="phaseid"></param>
    ''' <param name="sliptypeid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetHoursRemaining(phaseid As Guid, sliptypeid As Short) As DataTable
        'create instance of SqlNative
        Dim oSql As New SQLNative
        'create instance of connection
        Using cn As New SqlConnection(oSql.ConnectionString)
            'check if connection opened; open if not
            If cn.State <> ConnectionState.Open Then
                ' Same pattern as gf_GetTimeExpenseDetail: own connection, no transaction, closed
                ' on leaving Using.
                cn.Open()
            End If
            Return gf_GetHoursRemaining(phaseid, sliptypeid, cn, Nothing)
        End Using
    End Function

    ' Initialize Class Properties
    Sub New()
        ' Marks a fresh object as not yet saved; loaders switch it to Old.
        State = BoState.New
    End Sub
    ''' <summary>
    ''' Update Projectslip using single command for Project/Invoice
    ''' </summary>
    ''' <param name="sender">Page Object</param>
    ''' <param name="updatType">Type of Update</param>
    ''' <param name="params">Replacement Values</param>
    ''' <param name="sSenderSQL">if passing custom SQL</param>
    ''' <param name="executeUpdateSQLDirect">By pass data Table and Process SQL Only</param>
    ''' <remarks></remarks>
    Public Shared Sub gf_Update(ByVal sender As UI.Page, ByVal updatType As UpdateType, ByVal params As UpdateParamValue, Optional sSenderSQL As String = "", Optional ByVal executeUpdateSQLDirect As Boolean = False)
        ' A charge-status change needs the edit_charge_status right; without it the whole call
        ' returns before any slip is read.
        If updatType = UpdateType.CHARGESTATUS Then
            If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "edit_charge_status") = False Then Exit Sub
        End If
        Dim strSQL As String = String.Empty
        ' The session value is spliced unchanged into IN(...), so it must already be a
        ' comma-separated list of quoted ids, such as 'id1','id2'.
        Dim sSlipsList As String = sender.Session("SLISPIDLIST").ToString
        Dim ProjectRateSQL As String
        Dim PhaseUserRateSQL As String
        Dim editExpRate As Boolean
        Dim editBillRate As Boolean
        Dim isAproved As Boolean = False

        ' Direct mode runs the caller's statement against the selected slips and returns; no
        ' permission checks, status rules or phase-hour refresh apply.
        If executeUpdateSQLDirect = True Then
            ' sSenderSQL must end in a WHERE clause so the appended condition attaches; for
            ' example "update time_expense set flag_markup=1 where 1=1" becomes "... where 1=1 And
            ' time_expense_id in('a','b')".
            strSQL = sSenderSQL & " And time_expense_id in(" & sSlipsList & ")"
            mdlData.gf_ExecuteQuery(DirectCast(sender.Session("cnGlobal"), SqlConnection), strSQL)
            Exit Sub
        End If

        strSQL = "SELECT * FROM time_expense WHERE time_expense_id in(" & sSlipsList & ")"
        ' In normal mode sSenderSQL is only an extra filter condition added to the select, not a
        ' statement.
        If Not String.IsNullOrEmpty(sSenderSQL) Then strSQL &= " And " & sSenderSQL

        ' The adapter works on the session's shared connection; SELECT * brings every column so
        ' the command builder can generate update commands for the whole row.
        Dim oAdapter As SqlDataAdapter = New SqlDataAdapter(strSQL, DirectCast(sender.Session("cnGlobal"), SqlConnection))
        Dim oCommandBuilder As SqlCommandBuilder
        Dim FieldList As List(Of String) = Nothing
        FieldList = Nothing
        Dim oDataset As New DataSet
        oAdapter.Fill(oDataset)
        ' The builder must be created after Fill and before the Update call below; it derives the
        ' UPDATE from the adapter's select and needs the table's primary key.
        oCommandBuilder = New SqlCommandBuilder(oAdapter)
        ' OverwriteChanges keys each generated UPDATE on the primary key alone, so changes saved
        ' by others since the fill are overwritten rather than raising a concurrency error.
        oCommandBuilder.ConflictOption = ConflictOption.OverwriteChanges

        Dim obj As Object = Nothing
        Dim rowId As Guid
        Dim newTaskID As Guid
        Dim slipProjectID As Guid
        Dim newPhaseID As Guid
        Dim slipTaskTypeID As Guid
        Dim slipProjectNumber As String
        Dim slipJobCodelist As List(Of Guid)
        Dim slipPhaseIDList As New List(Of Guid)
        Dim FlagAddTaskUser As Boolean = False
        ' Both rate rights are read once before the loop; BILLRATE uses them to pick which slip
        ' types it may change.
        editExpRate = Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "edit_expense_rate")
        editBillRate = Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "edit_time_rate")
        ' Each row goes through the same gates in order: billed or draft filter, finished-state
        ' detection, ownership check, then the per-type edit between BeginEdit and EndEdit.
        For Each sliprow In oDataset.Tables(0).Rows
            ' A failure on one row is swallowed so the loop goes on with the next slip.
            Try
                strSQL = String.Empty
                isAproved = False
                ' Case-insensitive match, so billed or draft slips are not touched by any update
                ' except BILL and UNBILL.
                If updatType <> UpdateType.UNBILL And updatType <> UpdateType.BILL Then
                    If sliprow("completion_image").ToString.ToUpper.Contains("slip_billed.png".ToUpper) = True OrElse _
                       sliprow("completion_image").ToString.ToUpper.Contains("slip_Draft.png".ToUpper) = True Then
                        Continue For
                    End If
                End If
                '' completed slip
                If sliprow("completion_image").ToString.Contains("slip_complete.png") = True OrElse _
                    sliprow("completion_image").ToString.Contains("slip_approved.png") = True OrElse _
                    sliprow("completion_image").ToString.Contains("slip_nocharge.png") = True OrElse _
                    sliprow("completion_image").ToString.Contains("slip_hold.png") = True Then
                    ' isAproved marks a slip already in a finished state: complete, approved, no
                    ' charge or hold. This match is case-sensitive. Later cases use the flag to
                    ' avoid changing such a slip's image.
                    isAproved = True
                End If

                ' Both queries are templates whose placeholders BILLRATE replaces in place, which
                ' is why they are rebuilt for each row.
                ProjectRateSQL = "SELECT isnull(project_member.bill_rate,0) as bill_rate " & _
                      " FROM project_member WHERE project_member.user_id = '[USERID]'AND " & _
                      "project_member.project_id = '[PROJECTID]'"
                ' Expense slip rate template, filled with the slip's account code in the BILLRATE
                ' case.
                PhaseUserRateSQL = "SELECT isnull( default_amount,0) as default_amount FROM account_code WHERE account_code_id ='[ACCOUNTCODE]'"
                rowId = System.Guid.Empty
                newPhaseID = System.Guid.Empty
                slipProjectNumber = String.Empty
                slipJobCodelist = New List(Of Guid)
                newTaskID = System.Guid.Empty
                ' Without the edit_all right a user may change only slips whose user_id equals
                ' their own session id; other slips are skipped untouched.
                If Security.gf_GetOneSecurity(Security.SecModules.TimeExpense, "edit_all") = False Then
                    If sender.Session("gs_user_id").ToString <> sliprow("user_id").ToString Then
                        Continue For
                    End If
                End If

                ' Changes to the row are buffered from here until EndEdit; rows left by Continue
                ' For before this point stay unmodified.
                sliprow.BeginEdit()
                Select Case updatType

                    ' A slip moves only when it already has a project; the project id changes
                    ' first, then the user's membership, phase, job code and task are carried into
                    ' the new project.
                    Case UpdateType.PROJECT
                        ' A missing or unparsable project leaves slipProjectID at its previous
                        ' value or Empty, so the move is skipped for slips without a project.
                        Guid.TryParse(sliprow("Project_ID").ToString, slipProjectID)
                        If slipProjectID <> System.Guid.Empty Then
                            sliprow("Project_ID") = params.NewProjectID
                            Guid.TryParse(sliprow("user_id").ToString, rowId)
                            ' Project_ID
                            If rowId <> System.Guid.Empty Then
                                ' Makes sure the slip's user is a member of the new project,
                                ' copying the membership row from the old project when needed.
                                checkForUser(sender, rowId, params.NewProjectID, slipProjectID)
                            End If
                            ' phase
                            Guid.TryParse(sliprow("Phase_id").ToString, rowId)
                            If rowId <> System.Guid.Empty Then
                                ' Finds a phase of the same name in the new project or copies the
                                ' old phase with its parents there. The resulting id is collected
                                ' so its actual hours are recalculated after saving.
                                newPhaseID = checkForPhase(sender, rowId, params.NewProjectID, sliprow)
                                sliprow("Phase_id") = newPhaseID
                                If slipPhaseIDList.Contains(newPhaseID) = False Then
                                    slipPhaseIDList.Add(newPhaseID)
                                End If
                            End If
                            ' jobcode
                            Guid.TryParse(sliprow("job_code_id").ToString, rowId)
                            If rowId <> System.Guid.Empty Then
                                ' Does the same for the job code. slipJobCodelist collects every
                                ' job code found or created on the way, parents included, and each
                                ' of them is then joined to the new phase.
                                rowId = checkForJobCode(sender, rowId, params.NewProjectID, sliprow, slipJobCodelist)
                                sliprow("job_code_id") = rowId
                                ' The join rows are made only when the phase mapping gave a real
                                ' id, so a failed phase lookup creates no links.
                                If newPhaseID <> System.Guid.Empty Then
                                    For Each jobcodeID As Guid In slipJobCodelist
                                        If jobcodeID <> System.Guid.Empty Then
                                            checkForPhaseCodeJoin(sender, newPhaseID, jobcodeID)
                                        End If
                                    Next
                                End If
                            End If
                            ' tasks
                            If sliprow("task_id").ToString <> "" Then
                                Guid.TryParse(sliprow("task_id").ToString, rowId)
                                If rowId <> System.Guid.Empty Then
                                    ' newPhaseID becomes the copied task's phase when a task has
                                    ' to be created.
                                    newTaskID = checkForTask(sender, rowId, params.NewProjectID, newPhaseID, slipTaskTypeID)
                                    ' Tells the code after the loop to switch the new project to
                                    ' task-based time entry once all rows are saved.
                                    FlagAddTaskUser = True
                                End If
                                ' The task type is matched by description within the new phase or
                                ' copied there, and the task row is repointed to that type.
                                If Not newPhaseID = System.Guid.Empty AndAlso Not slipTaskTypeID = System.Guid.Empty Then
                                    rowId = checkForTaskType(sender, newPhaseID, slipTaskTypeID)
                                    If rowId <> System.Guid.Empty Then
                                        mdlData.gf_ExecuteQuery(DirectCast(sender.Session("cnGlobal"), SqlConnection), "update project_task set project_task_type_id='" & rowId.ToString & "' where project_task_id='" & newTaskID.ToString & "'")
                                    End If
                                End If
                                ' Assigns the slip's user to the task in the new project when both
                                ' ids are known.
                                Guid.TryParse(sliprow("user_id").ToString, rowId)
                                If rowId <> System.Guid.Empty AndAlso newTaskID <> System.Guid.Empty Then
                                    checkForTaskUser(sender, rowId, newTaskID)
                                End If
                            End If
                            ' obj holds the new project's flag_slip_approval. When approval is
                            ' required, the empty Then branch leaves the image alone; a 0 flag or
                            ' no row re-evaluates it below.
                            obj = mdlData.gf_ExecuteQueryScalar("select isnull(flag_slip_approval,0) as flag_slip_approval from project where project_id='" & params.NewProjectID.ToString & "'", DirectCast(sender.Session("cnGlobal"), SqlConnection))
                            If obj IsNot Nothing AndAlso obj.ToString <> "0" Then
                            Else
                                ' The CASE gives 1 only when user, phase, job code, non-zero hours
                                ' and a non-zero bill rate are all present. It reads this slip's
                                ' stored row.
                                Dim oSlipSql As New SQLNative
                                ' The CASE result is concatenated with an empty string, so obj
                                ' ends up as text such as "1" or "0", and as an empty string when
                                ' the query returns nothing.
                                oSlipSql.AddParameter("@time_expense_id", SqlDbType.VarChar, sliprow("time_expense_id").ToString)
                                obj = oSlipSql.ExecuteScalar("SELECT " &
                                    "CASE WHEN user_id IS NULL THEN 0 ELSE " & vbTab & vbTab &
                                    "CASE WHEN phase_id IS NULL THEN 0 ELSE " & vbTab & vbTab & vbTab &
                                    "CASE WHEN job_code_id IS NULL THEN 0 ELSE " & vbTab & vbTab & vbTab & vbTab & vbTab &
                                    "CASE WHEN ISNULL(hours,0)= 0 THEN 0 ELSE " & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab &
                                    "CASE WHEN ISNULL(bill_rate,0)= 0 THEN 0 ELSE " & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab &
                                    "1 " & vbTab & vbTab & vbTab & vbTab & vbTab &
                                    "END " & vbTab & vbTab & vbTab & vbTab &
                                    "END " & vbTab & vbTab & vbTab &
                                    "END " & vbTab & vbTab &
                                    "END" & vbTab & " END, " &
                                    "Te.[hours], te.bill_rate " &
                                    "FROM time_expense TE " &
                                    "INNER JOIN project P ON TE.project_id = P.project_id " &
                                    "WHERE TE.time_expense_id = @time_expense_id  ") & ""
                                ' Both tests are exact string matches. An approved slip becomes
                                ' complete because the new project does not ask for approval. An
                                ' incomplete slip becomes complete only when its stored row passes
                                ' the CASE test, for example user, phase, job code, 2 hours and a
                                ' rate of 50.
                                If sliprow("completion_image") = "../AO_Images/slip_approved.png" _
                            Or (sliprow("completion_image") = "../AO_Images/slip_Incomplete.png" _
                            And obj = "1") Then
                                    sliprow("completion_image") = "../AO_Images/slip_complete.png"
                                End If

                            End If
                        End If
                    ' Both the old and the new phase ids go into slipPhaseIDList; moving a slip
                    ' from phase A to phase B makes both A and B recalculate their actual hours
                    ' after the save.
                    Case UpdateType.PHASE
                        Guid.TryParse(sliprow("phase_id").ToString, rowId)
                        If slipPhaseIDList.Contains(rowId) = False Then
                            slipPhaseIDList.Add(rowId)
                        End If
                        ' UpdatePhases changes nothing when the phase is already the target one.
                        UpdatePhases(sender, sliprow, params)
                        Guid.TryParse(sliprow("phase_id").ToString, rowId)
                        If slipPhaseIDList.Contains(rowId) = False Then
                            slipPhaseIDList.Add(rowId)
                        End If
                        ' Slips in a finished state keep their image. The others are re-evaluated:
                        ' complete fields give complete (or keep no-charge), missing fields give
                        ' incomplete.
                        If isAproved = False Then
                            If isSlipComplete(sliprow) Then
                                ' The case-insensitive match keeps a no-charge slip as no-charge
                                ' and rewrites its path in the usual form.
                                If sliprow("completion_image").ToString.ToUpper.Contains("slip_nocharge.png".ToUpper) Then
                                    sliprow("completion_image") = "../AO_Images/slip_nocharge.png"
                                Else
                                    sliprow("completion_image") = "../AO_Images/slip_complete.png"
                                End If
                            Else
                                sliprow("completion_image") = "../AO_Images/slip_Incomplete.png"
                            End If
                        End If

                    ' Sets phase and job code together. UpdatePhasesJobCode changes only the
                    ' fields that differ, and a time slip then takes a valid job code rate.
                    Case UpdateType.BOTHPHJB
                        Guid.TryParse(sliprow("phase_id").ToString, rowId)
                        If slipPhaseIDList.Contains(rowId) = False Then
                            slipPhaseIDList.Add(rowId)
                        End If
                        ' Unlike the PHASE case, this helper takes no page object and looks up no
                        ' phase–job code join.
                        UpdatePhasesJobCode(sliprow, params)
                        Guid.TryParse(sliprow("phase_id").ToString, rowId)
                        If slipPhaseIDList.Contains(rowId) = False Then
                            slipPhaseIDList.Add(rowId)
                        End If
                        ' Fills a zero bill rate from the job code, membership or cost rate chain;
                        ' a slip that already has a non-zero rate keeps it.
                        updateBillRate(sliprow, params)
                        If isAproved = False Then
                            If isSlipComplete(sliprow) Then
                                If sliprow("completion_image").ToString.ToUpper.Contains("slip_nocharge.png".ToUpper) Then
                                    sliprow("completion_image") = "../AO_Images/slip_nocharge.png"
                                Else
                                    sliprow("completion_image") = "../AO_Images/slip_complete.png"
                                End If
                            Else
                                sliprow("completion_image") = "../AO_Images/slip_Incomplete.png"
                            End If
                        End If

                    ' The job code and its display name change only when the id differs; the rate
                    ' and image steps below still run for every slip.
                    Case UpdateType.JOBCODE
                        If sliprow("job_code_id").ToString <> params.NewJobCodeID.ToString Then
                            sliprow("job_code_id") = params.NewJobCodeID
                            sliprow("clc_display_jobcodename") = params.NewJobCodeName
                            ' Example: a time slip moved to a job code whose rate is 85 gets
                            ' bill_rate 85 and fresh totals; a job code rate of -1 or 0 leaves the
                            ' slip's rate alone.
                            If sliprow("slip_type_id").ToString = "1" Then
                                ' only time slip has rate
                                Dim nBillRate As Decimal = project_job_code.gf_GetBillRate(params.NewJobCodeID)
                                Dim nJobCodeRate As String = nBillRate.ToString
                                Dim slipRaate As Decimal
                                If Decimal.TryParse(nJobCodeRate, slipRaate) = True Then
                                    If nJobCodeRate <> "-1" AndAlso nJobCodeRate <> "0" Then
                                        sliprow("bill_rate") = Decimal.Parse(nJobCodeRate)
                                        SetTotals(sliprow)
                                    End If
                                End If
                            End If
                        End If

                        ' Runs even when the job code did not change, and does nothing when the
                        ' slip already has a non-zero rate.
                        updateBillRate(sliprow, params)
                        If isAproved = False Then
                            If isSlipComplete(sliprow) Then
                                If sliprow("completion_image").ToString.ToUpper.Contains("slip_nocharge.png".ToUpper) Then
                                    sliprow("completion_image") = "../AO_Images/slip_nocharge.png"
                                Else
                                    sliprow("completion_image") = "../AO_Images/slip_complete.png"
                                End If
                            Else
                                sliprow("completion_image") = "../AO_Images/slip_Incomplete.png"
                            End If
                        End If


                    ' Slips on hold (charge status -1) are left out of billing; the others get the
                    ' invoice id, its number and the billed image.
                    Case UpdateType.BILL
                        If sliprow("charge_status_id").ToString = "-1" Then Continue For
                        sliprow("invoice_id") = params.NewID
                        sliprow("clc_invoice_number") = params.NewValue
                        sliprow("completion_image") = "../AO_Images/slip_billed.png"

                    ' Clears the invoice link and invoiced amount. Only a slip shown as billed
                    ' gets a new image: approved when flag_approved is 1, otherwise complete.
                    ' Other images stay as they were.
                    Case UpdateType.UNBILL
                        sliprow("invoice_id") = DBNull.Value
                        sliprow("clc_invoice_number") = DBNull.Value
                        sliprow("invoiced_amount") = 0
                        ' Draft slips pass the earlier filter for UNBILL, but their image is not
                        ' changed here.
                        If sliprow("completion_image").ToString.ToUpper.Contains("slip_billed.png".ToUpper) Then
                            If sliprow("flag_approved").ToString = "1" Then
                                sliprow("completion_image") = "../AO_Images/slip_approved.png"
                            Else
                                sliprow("completion_image") = "../AO_Images/slip_complete.png"
                            End If

                        End If
                    ' Approval needs a slip that is not on hold, is already in a finished state,
                    ' has a valid project and may be approved by the current user on that project.
                    Case UpdateType.APPROVE
                        If sliprow("charge_status_id").ToString = "-1" Then Continue For
                        If isAproved = False Then Continue For
                        Dim projid As String = sliprow("project_id").ToString
                        If Guid.TryParse(projid, slipProjectID) = False Then Continue For
                        ' Reads the current user's flag_approve_slips on the slip's project; the
                        ' ids are spliced into the text as they are.
                        Dim sTemp As String = "select isnull(flag_approve_slips,0) as flag_approve_slips " & _
                                              " from project_member where project_id='" & sliprow("project_id").ToString & _
                                              "' and user_id='" & sender.Session("gs_user_id").ToString & "'"
                        Dim isUserApp As String = mdlData.gf_ExecuteQueryScalar(sTemp, DirectCast(sender.Session("cnGlobal"), SqlConnection))
                        ' A null or empty result, which is what no membership row gives, or any
                        ' value other than "0" lets the slip through; only an explicit "0" skips
                        ' it.
                        If String.IsNullOrEmpty(isUserApp) OrElse isUserApp <> "0" Then
                        Else
                            Continue For
                        End If

                        ' Approval is recorded only when the project requires slip approval; when
                        ' flag_slip_approval is 0 or missing, the row stays as it was.
                        obj = mdlData.gf_ExecuteQueryScalar("select isnull(flag_slip_approval,0) as flag_slip_approval from project where project_id='" & sliprow("Project_id").ToString & "'", DirectCast(sender.Session("cnGlobal"), SqlConnection))
                        If obj Is Nothing OrElse obj.ToString = "0" Then
                        Else
                            sliprow("completion_image") = "../AO_Images/slip_approved.png"
                            sliprow("flag_approved") = 1
                            ' The approver is the session user, and the approval date is the
                            ' server's local time.
                            sliprow("approved_by_id") = New Guid(DirectCast(sender.Session("gs_user_id").ToString, String))
                            sliprow("approved_date") = Date.Now()
                        End If
                    ' Uses the same hold, project and approver-membership gates as APPROVE, but
                    ' also accepts slips that are not in a finished state.
                    Case UpdateType.UNAPPROVE
                        If sliprow("charge_status_id").ToString = "-1" Then Continue For
                        If Guid.TryParse(sliprow("project_id").ToString, slipProjectID) = False Then Continue For
                        Dim sTemp As String = "select isnull(flag_approve_slips,0) as flag_approve_slips " & _
                                              " from project_member where project_id='" & sliprow("project_id").ToString & _
                                              "' and user_id='" & sender.Session("gs_user_id").ToString & "'"
                        Dim isUserApp As String = mdlData.gf_ExecuteQueryScalar(sTemp, DirectCast(sender.Session("cnGlobal"), SqlConnection))
                        If String.IsNullOrEmpty(isUserApp) OrElse isUserApp <> "0" Then
                        Else
                            Continue For
                        End If
                        ' Only slips that are approved by image or by flag are reverted; Exit
                        ' Select leaves others unchanged and still reaches EndEdit.
                        If sliprow("completion_image").ToString.ToUpper <> "../AO_IMAGES/SLIP_APPROVED.PNG" _
                            AndAlso sliprow("flag_approved").ToString <> "1" Then
                            Exit Select
                        End If
                        ' A charge status of 0 falls back to the no-charge image; any other status
                        ' falls back to complete. The three approval columns are then cleared to
                        ' NULL.
                        If sliprow("charge_status_id").ToString = "0" Then
                            sliprow("completion_image") = "../AO_Images/slip_nocharge.png"
                        Else    ' charge status charge
                            sliprow("completion_image") = "../AO_Images/slip_complete.png"
                        End If
                        sliprow("flag_approved") = DBNull.Value
                        sliprow("approved_by_id") = DBNull.Value
                        sliprow("approved_date") = DBNull.Value

                    ' When the user may edit neither time nor expense rates, Exit For ends the
                    ' whole loop; rows changed earlier are still saved by the Update below.
                    Case UpdateType.BILLRATE
                        ' Slips without a user or project cannot be rated, so they are skipped.
                        If editExpRate = False AndAlso editBillRate = False Then Exit For
                        If sliprow("user_id").ToString = "" OrElse sliprow("project_id").ToString = "" Then
                            Continue For
                        End If
                        If sliprow("slip_type_id").ToString = "1" Then
                            If editBillRate = False Then Continue For
                            ' Fills the template for this slip; a time slip's rate becomes the
                            ' user's project_member bill_rate, and 0 when the member row has a
                            ' null rate.
                            ProjectRateSQL = ProjectRateSQL.Replace("[USERID]", sliprow("user_id").ToString)
                            ProjectRateSQL = ProjectRateSQL.Replace("[PROJECTID]", sliprow("Project_id").ToString)
                            sliprow("bill_rate") = mdlData.gf_ExecuteQueryScalar(ProjectRateSQL, DirectCast(sender.Session("cnGlobal"), SqlConnection))
                            SetTotals(sliprow)
                        ElseIf sliprow("slip_type_id").ToString = "2" Then
                            ' Expense slips need the edit_expense_rate right and an account code;
                            ' the rate comes from that code's default_amount.
                            If editExpRate = False Then Continue For
                            If sliprow("account_code_id").ToString = "" Then
                                Continue For
                            End If
                            ' The template is rebuilt at the top of each row, so this Replace
                            ' always starts from the placeholder.
                            PhaseUserRateSQL = PhaseUserRateSQL.Replace("[ACCOUNTCODE]", sliprow("account_code_id").ToString)
                            obj = mdlData.gf_ExecuteQueryScalar(PhaseUserRateSQL, DirectCast(sender.Session("cnGlobal"), SqlConnection))

                            ' Only a numeric result is applied and followed by a totals refresh;
                            ' other results leave the row's rate as it is.
                            If Not String.IsNullOrEmpty(obj.ToString) AndAlso IsNumeric(obj) Then
                                sliprow("bill_rate") = Decimal.Parse(CStr(obj))
                                SetTotals(sliprow)
                            End If
                        End If
                        ' The image is rechecked after a rate change without the isAproved guard
                        ' used by the phase and job code cases.
                        If isSlipComplete(sliprow) Then
                            If sliprow("completion_image").ToString.ToUpper.Contains("slip_nocharge.png".ToUpper) Then
                                sliprow("completion_image") = "../AO_Images/slip_nocharge.png"
                            Else
                                sliprow("completion_image") = "../AO_Images/slip_complete.png"
                            End If
                        Else
                            sliprow("completion_image") = "../AO_Images/slip_Incomplete.png"
                        End If

                    ' Slips whose image contains "slip_approved.png" (case-sensitive) keep their
                    ' charge status; the others store NewValue as their new status.
                    Case UpdateType.CHARGESTATUS
                        If sliprow("completion_image").ToString.Contains("slip_approved.png") = False Then
                            sliprow("charge_status_id") = params.NewValue
                            ' A finished slip put on hold gets the hold image, and its approval
                            ' fields are cleared, with flag_approved set to 0 rather than NULL.
                            If isAproved = True AndAlso params.NewValue = "-1" Then
                                sliprow("completion_image") = "../AO_Images/slip_hold.png"
                                sliprow("approved_by_id") = DBNull.Value
                                sliprow("approved_date") = DBNull.Value
                                sliprow("flag_approved") = 0
                            ElseIf sliprow("completion_image").ToString.ToUpper.Contains("APPROVED") Then
                            ElseIf isAproved = True OrElse isSlipComplete(sliprow) Then
                                ' Worked cases: a complete slip set to "0" becomes no-charge; a
                                ' finished slip set to any other value becomes complete; a
                                ' complete but unfinished slip keeps its image.
                                If isAproved = True AndAlso params.NewValue = "0" Then
                                    sliprow("completion_image") = "../AO_Images/slip_nocharge.png"
                                ElseIf isAproved = True Then
                                    sliprow("completion_image") = "../AO_Images/slip_complete.png"
                                End If

                            Else
                                ' A slip that is neither finished nor complete is shown as
                                ' incomplete whatever status it was given.
                                sliprow("completion_image") = "../AO_Images/slip_Incomplete.png"
                            End If

                        End If

                    ' NewValue must parse as a Decimal; a non-numeric value throws on each row,
                    ' which the per-row catch swallows, so no cost rate changes.
                    Case UpdateType.COSTRATE
                        sliprow("cost_rate") = Decimal.Parse(params.NewValue)

                    ' The paid-out and reimbursable flag updates below apply to expense slips
                    ' only; time slips are skipped by Continue For.
                    Case UpdateType.EMP_PAIDOUT
                        If sliprow("slip_type_id").ToString <> "2" Then Continue For
                        sliprow("flag_employee_paid_out") = 1

                    Case UpdateType.EMP_NOTPAIDOUT
                        If sliprow("slip_type_id").ToString <> "2" Then Continue For
                        sliprow("flag_employee_paid_out") = 0

                    Case UpdateType.EMP_REIMBURSABLE
                        If sliprow("slip_type_id").ToString <> "2" Then Continue For
                        sliprow("flag_employee_reimbursable") = 1

                    Case UpdateType.EMP_NONRREIMBURSABLE
                        If sliprow("slip_type_id").ToString <> "2" Then Continue For
                        sliprow("flag_employee_reimbursable") = 0

                    Case UpdateType.REIMBURSABLE
                        If sliprow("slip_type_id").ToString <> "2" Then Continue For
                        sliprow("flag_reimbursable") = 1

                    Case UpdateType.NONREIMBURSABLE
                        If sliprow("slip_type_id").ToString <> "2" Then Continue For
                        sliprow("flag_reimbursable") = 0

                    ' Markup changes only the flag for any slip type; totals are not recalculated
                    ' here.
                    Case UpdateType.APPLYMARKUP
                        sliprow("flag_markup") = 1

                    Case UpdateType.REMOVEMARKUP
                        sliprow("flag_markup") = 0

                End Select
                ' Commits the row's buffered changes so the adapter sees them as modified.
                sliprow.EndEdit()

            Catch ex As Exception
            End Try
        Next
        ' One Update writes every modified row through the builder's generated commands; an error
        ' here is not caught inside this method and reaches the caller.
        oAdapter.Update(oDataset)
        ' Set only when the PROJECT case moved at least one task, so the target project is then
        ' marked to use tasks for time.
        If FlagAddTaskUser Then
            FlagAddTaskUser = False
            mdlData.gf_ExecuteQuery(DirectCast(sender.Session("cnGlobal"), SqlConnection), "update project set flag_use_tasks_for_time=1 where project_id='" & params.NewProjectID.ToString & "'")
        End If
        ' Runs after the save so the recalculation sees the new phase ids; each phase id is in the
        ' list only once.
        For Each pid As Guid In slipPhaseIDList
            project_phase.gf_SetPhaseActualHours(pid)
        Next
    End Sub

    ''' <summary>
    ''' Set total,tax_with_total
    ''' </summary>
    ''' <param name="oTimeExpense">DataRow represent Slip</param>
    ''' <remarks></remarks>
    Public Shared Sub SetTotals(ByRef oTimeExpense As DataRow)
        ' Recomputes total and total_with_tax on the row in place, then marks the slip incomplete
        ' when required fields are missing; it never promotes a slip to complete. Any error is
        ' swallowed, which can leave the row partly updated.
        Try
            Dim TotalVar As Decimal = 0
            ' Blank (DBNull) amounts are set to 0 first so that the arithmetic below works with
            ' numbers.
            If oTimeExpense("total").ToString = "" Then oTimeExpense("total") = 0
            If oTimeExpense("hours").ToString = "" Then oTimeExpense("hours") = 0
            If oTimeExpense("bill_rate").ToString = "" Then oTimeExpense("bill_rate") = 0
            If oTimeExpense("tax1").ToString = "" Then oTimeExpense("tax1") = 0
            If oTimeExpense("tax2").ToString = "" Then oTimeExpense("tax2") = 0
            If oTimeExpense("total_with_tax").ToString = "" Then oTimeExpense("total_with_tax") = 0
            ' Example: rate type 1, 2 hours at a rate of 50 gives a total of 100; rate type 2 with
            ' a rate of 50 gives 50 whatever the hours.
            If oTimeExpense("rate_type_id").ToString = "1" Then
                oTimeExpense("total") = oTimeExpense("hours") * oTimeExpense("bill_rate")
            ElseIf oTimeExpense("rate_type_id") = 2 Then
                oTimeExpense("total") = oTimeExpense("bill_rate")
            End If
            ' check tax method exists
            If oTimeExpense("tax_method").ToString = "" Then
                ' A slip with no tax method is saved as "no_tax", which applies no tax.
                oTimeExpense("tax_method") = "no_tax"
            End If
            'NO TAX
            If oTimeExpense("tax_method").ToString.ToUpper <> "NO_TAX" Then
                ' tax1 is a fraction of total; any method other than NO_TAX applies it.
                TotalVar = oTimeExpense("tax1") * oTimeExpense("total")
            End If
            ' TWO_RATES
            If oTimeExpense("tax_method").ToString.ToUpper = "TWO_RATES" Then
                TotalVar += oTimeExpense("tax2") * oTimeExpense("total")
            End If
            ' Example: total 100, tax1 0.1 and TWO_RATES with tax2 0.05 give TotalVar 10 + 5 = 15
            ' and total_with_tax 115.
            oTimeExpense("total_with_tax") = oTimeExpense("total") + TotalVar
            ' Rounding to three decimals happens after tax has been computed from the unrounded
            ' total.
            oTimeExpense("total") = Math.Round(oTimeExpense("total"), 3)
            oTimeExpense("total_with_tax") = Math.Round(oTimeExpense("total_with_tax"), 3)
            ' This step can only lower the status to incomplete; raising it is left to the
            ' callers' image logic.
            If isSlipComplete(oTimeExpense) = False Then
                oTimeExpense("completion_image") = "../AO_Images/slip_Incomplete.png"
            End If
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Update Bill Rate in TEDataRow
    ''' </summary>
    ''' <param name="oTimeExpense">Slip row</param>
    ''' <param name="param">Other related Values</param>
    ''' <remarks></remarks>
    Public Shared Sub updateBillRate(ByRef oTimeExpense As DataRow, ByVal param As UpdateParamValue)
        ' Fills a zero or blank bill rate, trying in order the account code (expense slips), the
        ' job code rate, the user's project membership rate, then the user's HR cost rate or the
        ' default cost rate. A non-zero rate is left as it is. Errors are swallowed.
        Try
            Dim nBillrate As Decimal
            Dim sBillrate As String
            Dim slipPrjMemDT As DataTable
            ' A slip whose rate already parses to a non-zero number returns at once, so a rate the
            ' user entered is never overwritten.
            sBillrate = CStr(oTimeExpense("bill_rate"))
            If Decimal.TryParse(sBillrate, nBillrate) Then
                If Decimal.Parse(oTimeExpense("bill_rate")) <> 0 Then
                    Exit Sub
                End If
            End If
            ' Guid.Parse throws when the slip lacks a user or project, which the catch turns into
            ' leaving the row unchanged.
            slipPrjMemDT = Project_member.gf_GetMemberDetail(Guid.Parse(oTimeExpense("user_id").ToString), Guid.Parse(oTimeExpense("project_id").ToString))
            '' slip type
            If oTimeExpense("slip_type_id").ToString = "2" Then ' expense
                ' For an expense slip with an account code, the rate comes from the account code
                ' in param.NewValue rather than from the row's own account_code_id; a NewValue
                ' that is not a non-empty Guid returns without a change.
                Dim slipAcID As Guid, AcNewID As Guid
                If Guid.TryParse(oTimeExpense("account_code_id").ToString, slipAcID) Then
                    If Not (Guid.TryParse(param.NewValue, AcNewID) _
                    AndAlso param.NewValue <> System.Guid.Empty.ToString) Then
                        Exit Sub
                    End If
                    ' A parsable default_amount becomes the rate and the method returns; otherwise
                    ' it goes on to the job code chain.
                    Dim OoAccountCodeDT As DataTable = account_code.gf_GetAccountCodeBillRate(Guid.Parse(param.NewValue))
                    If Not OoAccountCodeDT Is Nothing AndAlso OoAccountCodeDT.Rows.Count() > 0 Then
                        sBillrate = OoAccountCodeDT(0)("default_amount").ToString()
                        nBillrate = 0
                        If Decimal.TryParse(sBillrate, nBillrate) Then
                            oTimeExpense("bill_rate") = OoAccountCodeDT(0)("default_amount")
                            Exit Sub
                        End If
                    End If
                End If
            End If
            Dim taskID As Guid
            ' The job code id is parsed into a variable named taskID; slips without a job code
            ' skip the rest and only get a totals refresh.
            If Guid.TryParse(oTimeExpense("job_code_id").ToString, taskID) Then
                Dim nJobCodeBillRate As Decimal = project_job_code.gf_GetBillRate(Guid.Parse(oTimeExpense("job_code_id").ToString))
                If Decimal.TryParse(oTimeExpense("bill_rate"), nBillrate) Then
                    If Decimal.Parse(oTimeExpense("bill_rate")) = 0 Then
                        ' A job code rate of -1 or 0 means no rate of its own, so the membership
                        ' rate is used instead; example: job code -1, member rate 60 gives 60.
                        If nJobCodeBillRate = -1 OrElse nJobCodeBillRate = 0 Then
                            If Not slipPrjMemDT Is Nothing AndAlso slipPrjMemDT.Rows.Count > 0 Then
                                sBillrate = slipPrjMemDT(0)("bill_rate")
                                nBillrate = 0
                                If Decimal.TryParse(sBillrate, nBillrate) Then
                                    oTimeExpense("bill_rate") = slipPrjMemDT(0)("bill_rate")
                                Else
                                    oTimeExpense("bill_rate") = 0
                                End If
                            End If
                        Else
                            oTimeExpense("bill_rate") = nJobCodeBillRate
                        End If
                        If Decimal.Parse(oTimeExpense("bill_rate")) = 0 Then
                            ' When both the job code and the membership give 0, the user's HR cost
                            ' rate is tried, then the default cost rate for ol_client_id 1.
                            Dim sUserQuery As String = " SELECT user_hr.cost_rate, preferences_user_defaults.cost_rate as default_cost_rate  " & _
                                                       " FROM user_table as usertable, user_hr, preferences_user_defaults   WHERE usertable.user_id = '" & oTimeExpense("user_id").ToString() & "' " & _
                                                       "  AND user_hr.user_hr_id = usertable.user_hr_id  " & _
                                                       "  AND preferences_user_defaults.ol_client_id = 1"
                            ' slipPrjMemDT is reused here to hold the cost-rate row, not
                            ' membership data.
                            slipPrjMemDT = TypeHelper.gf_GetDataTable(sUserQuery)
                            If Not slipPrjMemDT Is Nothing AndAlso slipPrjMemDT.Rows.Count > 0 Then
                                sBillrate = slipPrjMemDT(0)("cost_rate")
                                nBillrate = 0
                                ' A cost rate that does not parse, such as DBNull, falls back to
                                ' default_cost_rate, and then to 0.
                                If Decimal.TryParse(sBillrate, nBillrate) Then
                                    oTimeExpense("bill_rate") = slipPrjMemDT(0)("cost_rate")
                                Else
                                    sBillrate = slipPrjMemDT(0)("default_cost_rate")
                                    nBillrate = 0
                                    If Decimal.TryParse(sBillrate, nBillrate) Then
                                        oTimeExpense("bill_rate") = slipPrjMemDT(0)("default_cost_rate")
                                    Else
                                        oTimeExpense("bill_rate") = 0
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' Recomputes totals and the incomplete mark with whatever rate was chosen.
            SetTotals(oTimeExpense)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Moves a slip to param.NewPhaseID, making sure its current job code is joined to the new
    ''' phase first; errors are swallowed and the row is left as it was.
    ''' </summary>
    Public Shared Sub UpdatePhases(sender As UI.Page, ByRef teDataRow As DataRow, param As UpdateParamValue)
        Try
            Dim oldphaseID As Guid, oldjobCodeID As Guid
            ' Already in the target phase, so no join check and no change.
            If teDataRow("phase_id").ToString = param.NewPhaseID.ToString Then
                Exit Sub
            End If
            Guid.TryParse(teDataRow("phase_id").ToString, oldphaseID)
            Guid.TryParse(teDataRow("job_code_id").ToString, oldjobCodeID)
            ' The join is made before the row changes so that the slip's job code is valid under
            ' its new phase.
            checkForPhaseCodeJoin(sender, param.NewPhaseID, oldjobCodeID)
            teDataRow("phase_id") = param.NewPhaseID
            teDataRow("clc_display_phasename") = param.NewPhaseName
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets phase and job code to the values in Param, changing only fields that differ and keeping
    ''' the display names in step with the ids.
    ''' </summary>
    Public Shared Sub UpdatePhasesJobCode(ByRef teDataRow As DataRow, ByVal Param As UpdateParamValue)
        If teDataRow("phase_id").ToString <> Param.NewPhaseID.ToString Then
            teDataRow("phase_id") = Param.NewPhaseID
            teDataRow("clc_display_phasename") = Param.NewPhaseName
        End If
        ' Job code changes also pass through the rate rule below; phase-only changes do not touch
        ' the rate.
        If teDataRow("job_code_id").ToString <> Param.NewJobCodeID.ToString Then
            teDataRow("job_code_id") = Param.NewJobCodeID
            teDataRow("clc_display_jobcodename") = Param.NewJobCodeName
            ' As in the job code case, only a time slip (type 1) takes the job code's rate, and a
            ' job code rate of -1 or 0 leaves the slip's rate as it is.
            Dim nBillRate As Decimal = project_job_code.gf_GetBillRate(Param.NewJobCodeID)
            Dim nJobCodeRate As String = nBillRate.ToString
            Dim slipRaate As Decimal
            If teDataRow("slip_type_id").ToString = "1" AndAlso Decimal.TryParse(nJobCodeRate, slipRaate) = True Then
                If nJobCodeRate <> "-1" AndAlso nJobCodeRate <> "0" Then
                    teDataRow("bill_rate") = Decimal.Parse(nJobCodeRate)
                    SetTotals(teDataRow)
                End If
            End If

        End If

    End Sub
    'Validations
    ''' <summary>
    ''' Check if User is a member of the Project
    ''' </summary>
    ''' <param name="sender">Page Object</param>
    ''' <param name="user_ID">User ID</param>
    ''' <param name="ProjectID">Project ID</param>
    ''' <remarks></remarks>
    Public Shared Function checkForUser(sender As System.Web.UI.Page, ByRef user_ID As Guid, ProjectID As Guid) As Guid
        ' Looks up the user's membership in the project; when none exists, a bare member row for
        ' ol_client_id 1 is inserted. Either way the membership id comes back.
        Dim existsValue As String
        Dim cmdString As String
        cmdString = "SELECT project_member_id FROM project_member WHERE " & _
                 " Project_ID = '" & ProjectID.ToString & "' AND " & _
                 " user_id  = '" & user_ID.ToString & "'"
        existsValue = mdlData.gf_ExecuteQueryScalar(cmdString, DirectCast(sender.Session("cnGlobal"), SqlConnection))
        ' A null or empty scalar means no membership row was found.
        If String.IsNullOrEmpty(existsValue) Then
            Dim oPProject As New Project_member
            oPProject.project_member_id = Guid.NewGuid()
            oPProject.user_id = user_ID
            oPProject.project_id = ProjectID
            oPProject.ol_client_id = 1
            oPProject.Insert_project_member()
            Return oPProject.project_member_id
        End If
        ' The scalar text is parsed as the existing project_member_id.
        Return Guid.Parse(existsValue)
    End Function
    ''' <summary>
    ''' Used when moving slips: a missing membership in the target project is created by copying the
    ''' user's membership row from the old project, rates and other columns included. Any error
    ''' returns an empty Guid.
    ''' </summary>
    Public Shared Function checkForUser(ByVal sender As UI.Page, user_id As Guid, ProjectID As Guid, oldProjectID As Guid) As Guid
        Try
            Dim cmdString = "SELECT * FROM project_Member WHERE " & _
                                 " project_id = '" & ProjectID.ToString & "' and user_id='" & user_id.ToString() & "'"
            Dim dt As DataTable = TypeHelper.gf_GetDataTable(cmdString)
            Dim dtr As DataRow
            Dim NewPMId As Guid = Guid.Empty
            ' With several matching rows, the last parsed id wins.
            For Each dtr In dt.Rows
                Guid.TryParse(dtr("project_member_id").ToString(), NewPMId)
            Next
            ' When the user was not a member of the old project either, nothing is inserted and an
            ' empty Guid comes back.
            If NewPMId = Guid.Empty Then
                ' copy from old project
                cmdString = "SELECT * FROM project_Member WHERE " & _
                                     " project_id = '" & oldProjectID.ToString & "' and user_id='" & user_id.ToString() & "'"
                dt = TypeHelper.gf_GetDataTable(cmdString)
                Dim oPMember As Project_member = Nothing
                ' Only the first old membership row is copied; the Return inside the loop ends the
                ' method after one insert.
                For Each dtr In dt.Rows
                    oPMember = New Project_member
                    TypeHelper.gf_FillObjectProperties(oPMember, dtr)
                    oPMember.project_id = ProjectID
                    oPMember.project_member_id = Guid.NewGuid()
                    oPMember.modify_date = Date.Now
                    oPMember.create_date = Date.Now
                    ' The creator and modifier become the session user, overwriting the values
                    ' copied from the old row.
                    Guid.TryParse(sender.Session("gs_user_id").ToString, oPMember.created_by_id)
                    oPMember.modified_by_id = oPMember.created_by_id
                    oPMember.Insert_project_member()
                    Return oPMember.project_member_id
                Next
            End If
            Return NewPMId
        Catch ex As Exception
            ' Callers in gf_Update ignore the returned id, so a failure here does not stop the
            ' slip from moving.
            Return Guid.Empty
        End Try


    End Function
    ''' <summary>
    ''' Check if the phase exists in the new project; create it if not
    ''' </summary>
    ''' <param name="project_phase_id">Sending Object Id</param>
    ''' <param name="NewProjectID">user defined Project ID</param>
    ''' <remarks></remarks>
    Public Shared Function checkForPhase(sender As System.Web.UI.Page, project_phase_id As Guid, NewProjectID As Guid, ByRef teRow As DataRow) As Guid
        ' Maps a phase to the target project by case-insensitive name within ol_client_id 1,
        ' copying it together with its parent chain when no match exists. The returned id is
        ' written to the slip by the caller.
        Dim cmdString As String
        Dim cmdString2 As String
        Dim obj As Object = Nothing

        Try
            cmdString = "SELECT * FROM project_phase WHERE ol_client_id = 1 AND " & _
                "project_phase_id = '" & project_phase_id.ToString & "'"

            Dim dtTEDetail As DataTable = TypeHelper.gf_GetDataTable(cmdString)
            Dim teTEDetailRow As DataRow

            obj = Nothing
            Dim NewPMId As Guid = Guid.Empty
            ' At most one source row is expected; the name lookup runs for each row and obj keeps
            ' the last result.
            For Each teTEDetailRow In dtTEDetail.Rows
                ' Single quotes in the name are doubled so the literal stays valid inside the SQL
                ' text.
                cmdString2 = "SELECT project_phase_id FROM project_phase WHERE ol_client_id = 1 AND " & _
                        "upper(phase_name) = '" & teTEDetailRow("phase_name").ToString.ToUpper.Replace("'", "''") & "' AND " & _
                        "project_id = '" & NewProjectID.ToString & "'"
                obj = mdlData.gf_ExecuteQueryScalar(cmdString2, DirectCast(sender.Session("cnGlobal"), SqlConnection))
            Next
            ' No phase of that name in the target project, so the phase is copied and the slip row
            ' is pointed at the copy here as well as by the caller.
            If String.IsNullOrEmpty(obj.ToString) Then
                'Create new project_phase record
                ' add parent
                Dim tphese As project_phase = createPhaseWithParentPhase(sender, project_phase_id, NewProjectID, False)
                teRow("Phase_id") = tphese.project_phase_id
                teRow("clc_display_phasename") = tphese.phase_name
                Return tphese.project_phase_id
            End If
            ' A match is returned as the existing phase's id in the target project.
            Return Guid.Parse(obj)
        Catch ex As Exception
            Return Guid.Empty
        End Try


    End Function
    ''' <summary>
    ''' Copies a phase and, recursively, its ancestors into a project. Example for C under B under
    ''' A: insert C, recurse to B, insert B, recurse to A, insert and update A, update B with parent
    ''' A, then update C with parent B. Returns Nothing when the id is not found.
    ''' </summary>
    Public Shared Function createPhaseWithParentPhase(sender As UI.Page, phase_id As Guid, projectid As Guid, isparent As Boolean) As project_phase
        Dim q As String = "SELECT * FROM project_phase WHERE ol_client_id = 1 AND " & _
                 "project_phase_id = '" & phase_id.ToString & "'"
        Dim dtt As DataTable = TypeHelper.gf_GetDataTable(q)
        Dim dr As DataRow
        Dim ph As project_phase = Nothing
        Dim pparent As project_phase
        For Each dr In dtt.Rows
            ' isparent is True on recursive calls, so every copied ancestor is marked as having
            ' children.
            ph = CreatePhase(sender, dtt, projectid, isparent)
            ' A blank Parent_id ends the recursion at a root phase.
            If dr("Parent_id").ToString <> "" Then
                pparent = createPhaseWithParentPhase(sender, Guid.Parse(dr("Parent_id").ToString), projectid, True)
                If Not pparent Is Nothing Then
                    ph.parent_id = pparent.project_phase_id
                End If
            End If
            ' The update stores the parent link, which is only known after the ancestor copy
            ' exists.
            ph.Update_project_phase(ph.project_phase_id)
        Next
        Return ph
    End Function
    ''' <summary>
    ''' Inserts a copy of the first phase row in tTable under newProjectID, with a fresh id, active,
    ''' for ol_client_id 1, and placed last in sort order; Nothing when the table is empty.
    ''' </summary>
    Public Shared Function CreatePhase(ByVal sender As UI.Page, ByVal tTable As DataTable, ByVal newProjectID As Guid, isparent As Boolean) As project_phase
        For Each dtr In tTable.Rows
            Dim newPhase As New project_phase
            TypeHelper.gf_FillObjectProperties(newPhase, dtr)
            newPhase.project_id = newProjectID
            newPhase.project_phase_id = Guid.NewGuid
            newPhase.phase_name = dtr("phase_name")
            newPhase.flag_active = 1
            newPhase.ol_client_id = 1
            If isparent Then
                newPhase.node_has_children = 1
            End If
            'sort order
            Dim q As String = "SELECT max(sort_order) FROM project_phase WHERE ol_client_id = 1 AND project_id='" & newProjectID.ToString & "';"
            ' The new phase goes after the project's current last phase: a max sort_order of 7
            ' gives 8, and a project with no phases gives 1.
            Dim obj As String
            obj = mdlData.gf_ExecuteQueryScalar(q, DirectCast(sender.Session("cnGlobal"), SqlConnection))
            ' An empty scalar means the project has no phases yet.
            If obj = "" Then
                newPhase.sort_order = 1
            Else
                newPhase.sort_order = CInt(obj) + 1
            End If

            newPhase.Insert_project_phase(True)
            Return newPhase
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Check if the job code exists in the new project; create it if not
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="project_job_code_id">Sending Object Id Guid</param>
    ''' <param name="NewProjectID">user defined Project ID Guid</param>
    ''' <remarks></remarks>
    Public Shared Function checkForJobCode(sender As UI.Page, project_job_code_id As Guid, NewProjectID As Guid, ByRef TRow As DataRow, ByRef jobcodelist As List(Of Guid)) As Guid

        ' Maps a job code to the target project by trimmed, case-insensitive name, adding every
        ' job code it finds or creates to jobcodelist so the caller can join them to the slip's
        ' new phase. Errors return an empty Guid.
        Dim cmdString As String
        Dim cmdString2 As String
        Dim obj As String = Nothing
        Dim tmpNewPId As String = Nothing
        Dim newJobCodeId As Guid
        Dim NewPMId As Guid

        Try
            cmdString = "SELECT *  FROM project_job_code WHERE ol_client_id = 1 AND " & _
                        "project_job_code_id  = '" & project_job_code_id.ToString & "'"

            Dim dttJobCode As DataTable = TypeHelper.gf_GetDataTable(cmdString)
            Dim drJobCode As DataRow
            ' For each source row the target is searched by name; obj and tmpNewPId keep the last
            ' result.
            For Each drJobCode In dttJobCode.Rows
                ' The name lookup, unlike the phase lookup, is not limited to ol_client_id 1.
                cmdString2 = "SELECT project_job_code_id FROM project_job_code WHERE " & _
                            "rtrim(ltrim(upper(job_code_name))) =  '" & drJobCode("job_code_name").ToString.ToUpper.Trim.Replace("'", "''") & "' AND " & _
                            "project_id = '" & NewProjectID.ToString & "'"
                obj = mdlData.gf_ExecuteQueryScalar(cmdString2, DirectCast(sender.Session("cnGlobal"), SqlConnection))
                tmpNewPId = obj
                ' When the code already exists in the target and has a parent, checkjobCodeParent
                ' makes sure the parent structure is there as well.
                If Guid.TryParse(obj, NewPMId) Then
                    If Guid.TryParse(drJobCode("Parent_id").ToString, newJobCodeId) Then
                        checkjobCodeParent(sender, Guid.Parse(drJobCode("Parent_id").ToString), drJobCode("job_code_name").ToString, NewProjectID, jobcodelist)
                    End If
                End If
            Next

            ' check if exists
            If String.IsNullOrEmpty(tmpNewPId) Then
                ' Not found by name, so the code and its ancestors are copied, and the slip row is
                ' pointed at the copy here.
                Dim JC As project_job_code = Nothing
                JC = createJobCodeWithParent(project_job_code_id, NewProjectID, False, jobcodelist)
                TRow("job_code_id") = JC.project_job_code_id
                TRow("clc_display_jobcodename") = JC.job_code_name
                Return JC.project_job_code_id
            Else
                ' The existing match is added to jobcodelist once, so it gets joined to the new
                ' phase.
                If Guid.TryParse(obj, NewPMId) Then
                    If Not jobcodelist.Contains(New Guid(obj)) Then
                        jobcodelist.Add(Guid.Parse(obj))
                    End If
                End If
                Return Guid.Parse(tmpNewPId)
            End If
        Catch ex As Exception
            Return Guid.Empty
        End Try

    End Function

    ''' <summary>
    ''' Check if the parent job code exists in the project; create it if not
    ''' </summary>
    ''' <param name="sender">Page Object</param>
    ''' <param name="project_job_code_id">ID of the sender record</param>
    ''' <param name="codeName">Name of job code</param>
    ''' <param name="projectid"></param>
    ''' <param name="jobcodelist"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function checkjobCodeParent(sender As UI.Page, project_job_code_id As Guid, codeName As String, projectid As Guid, ByRef jobcodelist As List(Of Guid)) As Guid
        ' Walks up a job code's parent chain in the target project. It matches each parent by name
        ' among codes marked as having children, checks that the child name sits under it, and
        ' copies the source parent with its ancestors whenever either lookup fails. A path that
        ' reaches no Return gives an empty Guid.
        Dim existsValue As String = Nothing
        Dim cmdString As String
        Dim cmdString2 As String
        Dim NewPMId As Guid

        Try
            cmdString = "SELECT *  FROM project_job_code WHERE  " & _
                        "project_job_code_id  = '" & project_job_code_id.ToString & "'"
            Dim dttJobCode As DataTable = TypeHelper.gf_GetDataTable(cmdString)
            Dim drJobCode As DataRow
            Dim tmpParentID As String
            For Each drJobCode In dttJobCode.Rows
                ' Only codes flagged node_has_children = 1 can match as the parent.
                cmdString2 = "SELECT project_job_code_id FROM project_job_code WHERE node_has_children=1 and " & _
                            "rtrim(ltrim(upper(job_code_name))) =  '" & drJobCode("job_code_name").ToString.ToUpper.Trim.Replace("'", "''") & "' AND " & _
                            "project_id = '" & projectid.ToString & "'"

                existsValue = mdlData.gf_ExecuteQueryScalar(cmdString2, DirectCast(sender.Session("cnGlobal"), SqlConnection))

                ' A parent with the same name exists in the target; next, check whether codeName
                ' sits under it.
                If Guid.TryParse(existsValue, NewPMId) Then
                    cmdString2 = "SELECT project_job_code_id FROM project_job_code WHERE Parent_ID='" & existsValue & "' and " & _
                           "rtrim(ltrim(upper(job_code_name))) =  '" & codeName.ToUpper.Trim.Replace("'", "''") & "' AND " & _
                           "project_id = '" & projectid.ToString & "'"
                    tmpParentID = mdlData.gf_ExecuteQueryScalar(cmdString2, DirectCast(sender.Session("cnGlobal"), SqlConnection))
                    ' The child is missing under the matched parent, so the source parent with its
                    ' ancestors is copied into the project and the copy's id is returned.
                    If Not Guid.TryParse(tmpParentID, NewPMId) Then
                        Dim JC As project_job_code = Nothing
                        JC = createJobCodeWithParent(project_job_code_id, projectid, False, jobcodelist)
                        Return JC.project_job_code_id
                    Else
                        ' Both levels exist; the parent is recorded in jobcodelist so it also gets
                        ' joined to the phase.
                        If Not jobcodelist.Contains(New Guid(existsValue)) Then
                            jobcodelist.Add(Guid.Parse(existsValue))
                        End If
                        ' Goes one level up, using this parent's name as the child name for the
                        ' next check; a root parent ends the walk with no return value.
                        If Guid.TryParse(drJobCode("parent_id").ToString, NewPMId) Then
                            Return checkjobCodeParent(sender, Guid.Parse(drJobCode("parent_id").ToString), drJobCode("job_code_name").ToString, projectid, jobcodelist)
                        End If
                    End If
                Else
                    ' No parent of that name exists in the target, so the source parent chain is
                    ' copied.
                    Dim JC As project_job_code = Nothing
                    JC = createJobCodeWithParent(project_job_code_id, projectid, False, jobcodelist)
                    Return JC.project_job_code_id
                End If

            Next
            ' The source parent id was not found, so the lookup never ran; the chain is copied
            ' from that id.
            If String.IsNullOrEmpty(existsValue) Then
                Dim JC As project_job_code = Nothing
                JC = createJobCodeWithParent(project_job_code_id, projectid, False, jobcodelist)
                Return JC.project_job_code_id
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Create jobcode in project table
    ''' </summary>
    ''' <param name="project_job_code_id">Object Id Guid</param>
    ''' <param name="projectid">user defined Project ID Guid</param>
    ''' <param name="isparent">If the node has children</param>
    ''' <param name="jobcodelist"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function createJobCodeWithParent(project_job_code_id As Guid, projectid As Guid, isparent As Boolean, ByRef jobcodelist As List(Of Guid)) As project_job_code
        ' Job code version of createPhaseWithParentPhase: copies the code, then its ancestors
        ' recursively with isparent True, links each child to its copied parent and saves the
        ' link. The resulting code is added to jobcodelist.
        Dim q As String = "SELECT *  FROM project_job_code WHERE ol_client_id = 1 AND " & _
                    "project_job_code_id  = '" & project_job_code_id.ToString & "'"
        Dim dtt As DataTable = TypeHelper.gf_GetDataTable(q)
        Dim dr As DataRow
        Dim jc As project_job_code = Nothing
        Dim JCParent As project_job_code
        For Each dr In dtt.Rows
            jc = DirectCast(createJobCode(dtt, projectid, isparent), project_job_code)
            ' Each copied ancestor adds itself to jobcodelist at its own level of the recursion.
            If dr("Parent_id").ToString <> "" Then
                JCParent = createJobCodeWithParent(Guid.Parse(dr("Parent_id").ToString), projectid, True, jobcodelist)
                If Not JCParent Is Nothing Then
                    jc.parent_id = JCParent.project_job_code_id
                End If
            End If
            jc.Update_project_job_code(jc.project_job_code_id)
        Next
        ' Only the code copied at this level is added here; duplicates are kept out by Contains.
        If Not jobcodelist.Contains(jc.project_job_code_id) Then
            jobcodelist.Add(jc.project_job_code_id)
        End If
        Return jc
    End Function
    ''' <summary>
    ''' Create job code in project table
    ''' </summary>
    ''' <param name="tTable">data table with jobcode records</param>
    ''' <param name="newProjectID">New Id</param>
    ''' <param name="isparent">has children</param>
    ''' <remarks></remarks>
    Public Shared Function createJobCode(tTable As DataTable, newProjectID As Guid, isparent As Boolean)
        ' Inserts an active copy of the first row's job code under newProjectID with a fresh id
        ' and the current time as modify date. The function has no As clause, so it returns
        ' Object, which callers cast with DirectCast.
        Dim newJobCode As project_job_code
        For Each dtr In tTable.Rows
            newJobCode = New project_job_code
            TypeHelper.gf_FillObjectProperties(newJobCode, dtr)
            newJobCode.flag_active = 1
            newJobCode.project_id = newProjectID
            newJobCode.job_code_name = dtr("job_code_name")
            newJobCode.project_job_code_id = System.Guid.NewGuid()
            newJobCode.modify_date = System.DateTime.Now
            newJobCode.ol_client_id = 1
            ' flag_cap is normalised to 0 or 1, so a NULL cap in the source becomes 0.
            If dtr("flag_cap").ToString = "1" Then
                newJobCode.flag_cap = 1
            Else
                newJobCode.flag_cap = 0
            End If
            ' Copies made as ancestors are flagged as having children so checkjobCodeParent can
            ' find them by name later.
            If isparent Then
                newJobCode.node_has_children = 1
            End If
            newJobCode.Insert_project_job_code()
            Return newJobCode

        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' checks project phase join with the jobcode. If not found created
    ''' </summary>
    ''' <param name="sender">Page Object</param>
    ''' <param name="Phase_id">project phase Object Id Guid</param>
    ''' <param name="jobcode_ID">Jobcode  defined Project ID</param>
    ''' <remarks></remarks>
    Public Shared Function checkForPhaseCodeJoin(sender As UI.Page, Phase_id As Guid, jobcode_ID As Guid) As Guid
        ' Find-or-create for the link between a phase and a job code; returns the existing or new
        ' link id, and an empty Guid on error.
        Dim newPrjPhsCodeJoin As project_phase_job_code
        Dim existsValue As String
        Dim cmdString As String

        Try
            ' A null or empty scalar means no link row exists yet, which leads to the insert
            ' below.
            cmdString = "SELECT project_phase_job_code_id FROM project_phase_job_code WHERE  project_phase_id = '" & Phase_id.ToString & "' AND " & _
                             " project_job_code_id  = '" & jobcode_ID.ToString & "'"
            existsValue = mdlData.gf_ExecuteQueryScalar(cmdString, DirectCast(sender.Session("cnGlobal"), SqlConnection))
            ' insert into joindtable
            If String.IsNullOrEmpty(existsValue) Then
                newPrjPhsCodeJoin = New project_phase_job_code
                newPrjPhsCodeJoin.project_phase_job_code_id = Guid.NewGuid()
                newPrjPhsCodeJoin.project_job_code_id = jobcode_ID
                newPrjPhsCodeJoin.ol_client_id = 1
                newPrjPhsCodeJoin.project_phase_id = Phase_id
                newPrjPhsCodeJoin.Insert_project_phase_job_code()
                Return newPrjPhsCodeJoin.project_phase_job_code_id
            Else
                Return Guid.Parse(existsValue)
            End If
        Catch ex As Exception
            Return Guid.Empty
        End Try
    End Function

    ''' <summary>
    ''' Check if  project_task ID exists, If not add a taskID 
    ''' </summary>
    ''' <param name="sender">Page Object</param>
    ''' <param name="project_task_id">Project Task Id</param>
    ''' <param name="NewProjectID">user defined Project ID</param>
    ''' <remarks></remarks>
    Public Shared Function checkForTask(sender As UI.Page, project_task_id As Guid, NewProjectID As Guid, newPhaseID As Guid, ByRef taskTypeID As Guid) As Guid

        ' Maps a task to the target project by case-insensitive task name within ol_client_id 1,
        ' and reports the source task's type through taskTypeID. There is no Try here, so errors
        ' reach gf_Update's per-row catch.
        Dim cmdString As String
        Dim cmdString2 As String
        Dim obj As Object = Nothing

        cmdString = "SELECT *  FROM project_task WHERE ol_client_id = 1 AND " & _
                    "project_task_id   = '" & project_task_id.ToString & "'"

        Dim dttTask As DataTable = TypeHelper.gf_GetDataTable(cmdString)
        Dim drTask As DataRow

        ' check if exists
        obj = Nothing
        ' At most one source row is expected; obj keeps the name lookup's last result.
        For Each drTask In dttTask.Rows
            cmdString2 = "SELECT project_task_id FROM project_task WHERE ol_client_id = 1 AND " & _
                        "  upper(task) =  '" & drTask("task").ToString.ToUpper.Replace("'", "''") & "' AND " & _
                        "project_id = '" & NewProjectID.ToString & "'"
            ' taskTypeID is set from the source task whether or not a match is found, so the
            ' caller can map the type into the new phase.
            Guid.TryParse(drTask("project_task_type_id").ToString, taskTypeID)
            obj = mdlData.gf_ExecuteQueryScalar(cmdString2, DirectCast(sender.Session("cnGlobal"), SqlConnection))
        Next
        ' No task of that name in the target project, so the source task is copied there.
        If String.IsNullOrEmpty(obj.ToString) Then
            'Create new project_task record
            Dim newTask As project_task = Nothing
            For Each dtr In dttTask.Rows
                newTask = New project_task
                TypeHelper.gf_FillObjectProperties(newTask, dtr)
                newTask.project_id = NewProjectID
                newTask.project_task_id = Guid.NewGuid()
                newTask.sort_order = 0
                ' The copy starts Pending with sort order 0, and its creator, modifier and client
                ' come from the session.
                newTask.status = "Pending"
                newTask.create_date = Date.Now
                newTask.modify_date = Date.Now
                newTask.created_by_id = Guid.Parse(CStr(sender.Session("gs_user_id")))
                newTask.modified_by_id = Guid.Parse(CStr(sender.Session("gs_user_id")))
                ' The client id comes from the session here, while the lookups above are limited
                ' to ol_client_id 1.
                newTask.ol_client_id = CType(sender.Session("gs_ol_client").ToString, Int16)
                taskTypeID = newTask.project_task_type_id
                newTask.phase_id = newPhaseID
                newTask.Insert_project_task()
                Return newTask.project_task_id
            Next
        Else
            ' An existing task in the target is reused as it is; its phase is not changed.
            Return Guid.Parse(obj)

        End If


    End Function
    ''' <summary>
    ''' checks if project_task_type id exists. If not create
    ''' </summary>
    ''' <param name="sender">Page Object</param>
    ''' <param name="project_phase_id">Project Phase ID</param>
    ''' <param name="tasktypeid">Task type id</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function checkForTaskType(sender As UI.Page, project_phase_id As Guid, tasktypeid As Guid) As Guid

        ' Maps a task type into a phase by case-insensitive description, copying the source type
        ' into that phase when absent. Returns an empty Guid on error.
        Dim cmdString As String
        Dim cmdString2 As String
        Dim obj As Object = Nothing

        Try
            cmdString = "SELECT * FROM project_task_type WHERE ol_client_id = 1 AND " & _
                       "project_task_type_id = '" & tasktypeid.ToString & "'"

            Dim dtTaskType As DataTable = TypeHelper.gf_GetDataTable(cmdString)
            Dim drTaskType As DataRow
            ' check if exists
            obj = Nothing
            ' The description lookup is scoped to the phase, so the same type can exist once per
            ' phase.
            For Each drTaskType In dtTaskType.Rows
                cmdString2 = "SELECT project_task_type_id FROM project_task_type WHERE " & _
                         "   upper(description) =  '" & drTaskType("description").ToString.ToUpper.Replace("'", "''") & "' AND " & _
                         "project_phase_id = '" & project_phase_id.ToString & "'"
                obj = mdlData.gf_ExecuteQueryScalar(cmdString2, DirectCast(sender.Session("cnGlobal"), SqlConnection))
            Next
            ' No match in the phase, so the first source row is copied with a new id and this
            ' phase.
            If String.IsNullOrEmpty(obj.ToString) Then
                'Create new project_task_type record
                Dim newTaskType As project_task_type = Nothing
                For Each dtr In dtTaskType.Rows
                    newTaskType = New project_task_type
                    TypeHelper.gf_FillObjectProperties(newTaskType, dtr)
                    newTaskType.project_phase_id = project_phase_id
                    ' set new GUID
                    newTaskType.project_task_type_id = Guid.NewGuid()
                    newTaskType.Insert_project_task_type()
                    Return newTaskType.project_task_type_id
                Next

            Else
                Return Guid.Parse(obj)
            End If
        Catch ex As Exception
            Return Guid.Empty
        End Try

    End Function

    ''' <summary>
    ''' Check if project_task_user ID exists, If not add. Returns project_task_user ID
    ''' </summary>
    ''' <param name="sender">Page Object</param>
    ''' <param name="user_id">Incomming User ID</param>
    ''' <param name="taskid">User Project Id</param>
    ''' <remarks></remarks>
    Public Shared Function checkForTaskUser(sender As UI.Page, user_id As Guid, taskid As Guid) As Guid

        ' Find-or-create for a user's assignment to a task; returns the existing or new assignment
        ' id. Errors are not caught here.
        Dim cmdString As String
        Dim obj As Object = Nothing

        cmdString = "SELECT project_task_user_id FROM project_task_user WHERE " & _
                    " user_id = '" & user_id.ToString & "' AND task_id = '" & taskid.ToString & "'"

        obj = mdlData.gf_ExecuteQueryScalar(cmdString, DirectCast(sender.Session("cnGlobal"), SqlConnection))
        ' insert into joindtable
        If String.IsNullOrEmpty(obj) Then
            ' A null or empty scalar means the user is not yet assigned, so a new assignment row
            ' is inserted.
            Dim newPrjPhsCodeJoin As New project_task_user
            newPrjPhsCodeJoin.project_task_user_id = Guid.NewGuid()
            newPrjPhsCodeJoin.task_id = taskid
            newPrjPhsCodeJoin.user_id = user_id
            newPrjPhsCodeJoin.Insert_project_task_user()
            Return newPrjPhsCodeJoin.project_task_user_id
        Else
            Return Guid.Parse(obj)
        End If

    End Function
    ''' <summary>
    ''' A slip counts as complete when user, project, phase, job code and date are all present, bill
    ''' rate and hours are non-zero and, for an expense slip, an account code is set. Example: 1.5
    ''' hours at rate 0 is incomplete. An error, such as a missing column, gives False.
    ''' </summary>
    Public Shared Function isSlipComplete(teRow As DataRow) As Boolean
        Try
            If teRow("user_id").ToString = "" Then Return False
            If teRow("Project_id").ToString = "" Then Return False
            If teRow("Phase_id").ToString = "" Then Return False
            If teRow("Job_code_id").ToString = "" Then Return False
            If teRow("slip_date").ToString = "" Then Return False
            ' The tests compare text, so a zero rate counts only when it prints as "0"; DBNull
            ' prints as "" and fails the blank test.
            If teRow("bill_rate").ToString = "" OrElse teRow("bill_rate").ToString = "0" Then Return False
            If teRow("hours").ToString = "" OrElse teRow("hours").ToString = "0" Then Return False
            ' Only expense slips (type 2) need an account code.
            If teRow("slip_type_id").ToString = "2" AndAlso teRow("account_code_id").ToString = "" Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Retrieve project invoices with number and invoiceid for update
    ''' </summary>
    ''' <param name="projectID">project id</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetProjectInvoicesForTEUpdate(ByVal projectID As Guid) As DataTable
        ' Lists the project's finalized invoices, newest first, for the invoice picker, with a
        ' display column added; any error returns Nothing.
        Try
            Dim strSQL As String
            Dim dataTabl As DataTable
            strSQL = "SELECT invoice.invoice_id, invoice.invoice_number," & _
            "invoice_date, invoice.invoice_amount, invoice.invoice_id  " & _
            "FROM Invoice WHERE invoice.project_id = '" & projectID.ToString & "' " & _
            "AND invoice.flag_finalized = 1  ORDER BY invoice.invoice_date DESC"
            dataTabl = TypeHelper.gf_GetDataTable(strSQL)
            ' InvoiceDtl is built on the client and is not a database column.
            dataTabl.Columns.Add(New DataColumn("InvoiceDtl", GetType(String)))
            For Each TRow In dataTabl.Rows
                ' Format: "[date]:[number];[amount]", with the date and the amount (two decimals)
                ' formatted by AOCulture.
                TRow("InvoiceDtl") = "[" & AOCulture.gf_ApplyDateFormat(TRow("invoice_date").ToString()) & "]" & ":" & _
                                     "[" & TRow("invoice_number").ToString() & "];[" & _
                                     AOCulture.gf_ApplyCurrencyFormat(TRow("invoice_amount").ToString(), 2) & "]"

            Next
            Return dataTabl
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Get project associated to Time expense records
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetProjectForTEUpdate() As DataTable
        ' Active projects of ol_client_id 1 for the project picker, each shown as "number: name"
        ' and sorted by that text; any error returns Nothing.
        Try
            Dim strSQL As String
            Dim dataTabl As DataTable
            ' When either the number or the name is NULL, the concatenated display name is NULL as
            ' well, following the SQL Server default for string concatenation.
            strSQL = "SELECT DISTINCT(project_id) as project_id, " & _
                "project_number + ': ' + project_name as project_name " & _
                "FROM project WHERE ol_client_id = 1 AND upper(status) = 'ACTIVE' " & _
                "ORDER BY project_name ASC"
            dataTabl = TypeHelper.gf_GetDataTable(strSQL)

            Return dataTabl
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fill lists(projects phases) with form  across multiple pages Passed sender with proerty defind slipsNavigationID 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="tabe"></param>
    ''' <param name="PK"></param>
    ''' <param name="filllist"></param>
    ''' <param name="ProjectList"></param>
    ''' <param name="PhaseList"></param>
    ''' <remarks></remarks>
    Public Shared Sub gf_SetSessionSlipsID(ByRef sender As UI.Page, ByRef tabe As DataTable, Optional PK As String = "time_expense_id", Optional filllist As Boolean = False,
                                                Optional ByRef ProjectList As List(Of String) = Nothing, Optional ByRef PhaseList As List(Of String) = Nothing)
        ' Stores the table's slip ids in the session as a quoted, comma-separated list and, when
        ' filllist is True, collects the distinct project and phase ids of those rows. Errors are
        ' swallowed.
        Try
            ' An empty or missing table stores the empty Guid's text, so a later IN list matches
            ' no real slip.
            If tabe Is Nothing OrElse tabe.Rows.Count = 0 Then
                sender.Session("slipsNavigationID") = Guid.Empty.ToString
                Exit Sub
            End If
            Dim strSlipIDs As String
            If tabe.Rows.Count > 0 Then
                ' The lambda returns one quoted id per row and, as a side effect, adds parsable
                ' project and phase ids to the lists passed in.
                Dim getSlipID = Function(r As DataRow, filllists As Boolean, ByRef ProjectList1 As List(Of String), ByRef PhaseList1 As List(Of String)) As String
                                    If filllists Then
                                        Dim projID As Guid
                                        If Guid.TryParse(r("project_id").ToString(), projID) Then
                                            If Not ProjectList1.Contains(r("project_id").ToString) Then ProjectList1.Add(r("project_id").ToString.Trim)
                                        End If
                                        Dim phaseID As Guid
                                        If Guid.TryParse(r("phase_id").ToString(), phaseID) Then
                                            If Not PhaseList1.Contains(r("phase_id").ToString) Then PhaseList1.Add(r("phase_id").ToString.Trim)
                                        End If
                                    End If
                                    ' A null key prints as an empty string, which gives '' in the
                                    ' list.
                                    Return "'" & r.Field(Of Guid?)(PK).ToString() & "'"
                                End Function
                Dim projectIDs As New List(Of String)
                Dim phaseIDs As New List(Of String)
                ' Example: two rows give "'id1','id2'"; ToArray forces the lambda to run for every
                ' row before the lists are read.
                strSlipIDs = String.Join(",", tabe.AsEnumerable.Select(Function(r) getSlipID(r, filllist, projectIDs, phaseIDs)).ToArray)
                ' Both ByRef lists are replaced, with empty lists when filllist is False.
                ProjectList = projectIDs
                PhaseList = phaseIDs

                ' When the join produced text, the previous session value is overwritten.
                If Not String.IsNullOrEmpty(strSlipIDs) Then
                    sender.Session("slipsNavigationID") = strSlipIDs
                End If

            End If
        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' Turns each security item into "key;value;label" using the readable names below and puts
    ''' them, joined by "#", into the page's hidden field hdnsec. Example: "edit_all;1" becomes
    ''' "edit_all;1;Edit All User Slips".
    ''' </summary>
    Public Shared Sub SetUserSecurity(ByRef sender As Web.UI.Page)
        Try
            ' Each item's first ";"-separated part is its key; Nothing entries are kept and come
            ' out as empty segments in the join.
            Dim securityItems() As String = Security.gf_getSecurity(Security.SecModules.TimeExpense)
            Dim dicSecNames As New Dictionary(Of String, String)
            dicSecNames.Add("delete", "Delete Time/Expense Slip(s)")
            dicSecNames.Add("view_values", "View Slip Values")
            dicSecNames.Add("no_change", "No Change Employee Warning")
            dicSecNames.Add("mark_unbilled", "Mark Slip(s) as Unbilled")
            dicSecNames.Add("mark_billed", "Mark Slip(s) as Billed")
            dicSecNames.Add("mark_reimbursable", "Mark Slip(s) as Employee Reimbursable")
            dicSecNames.Add("mark_approved", "Mark Slip(s) as Approved")
            dicSecNames.Add("edit_team", "Select Project Team Members to Approve Slips")
            dicSecNames.Add("edit_tax", "Edit Time/Expense Slip Tax")
            dicSecNames.Add("edit_time_rate", "Edit Time Slip(s) Bill Rate")
            dicSecNames.Add("edit_time_cost", "Edit Time Slip(s) Cost Rate")
            dicSecNames.Add("edit_expense_cost", "Edit Expense Slip(s) Cost Rate")
            dicSecNames.Add("edit_all", "Edit All User Slips")
            dicSecNames.Add("edit_charge", "Mark Slip(s) as Non Reimbursable")
            dicSecNames.Add("mark_paid_out", "Mark as Paid Out to Employee")
            dicSecNames.Add("mark_apply_markup", "Apply Markup")
            dicSecNames.Add("change_phase_code", "Change Phase & Code")
            dicSecNames.Add("delete_all", "Delete Slips (others)")
            dicSecNames.Add("delete_list", "Delete Slips (entire foundset)")
            dicSecNames.Add("view_all", "View Slips (others)")
            dicSecNames.Add("view_hours_all", "View Hours (others)")
            dicSecNames.Add("edit_charge_status", "Edit slip(s) Charge Status")
            dicSecNames.Add("edit_expense_rate", "Edit Expense Slip(s) Bill Rate")
            dicSecNames.Add("mark_reimbursable_after_AB", "Mark Slip(s) as Employee Reimbursable After Approval/Billed")
            dicSecNames.Add("mark_paid_out_after_AB", "Mark Slip(s) as Employee Paid Out After Approval/Billed")
            '' re map security names
            Dim i As Int16
            ' A key missing from the dictionary throws, and the catch then leaves hdnsec unset.
            For i = 0 To securityItems.Length - 1
                If securityItems(i) IsNot Nothing Then
                    securityItems(i) = securityItems(i) & ";" & dicSecNames(securityItems(i).Split(";")(0))
                End If
            Next
            ' The page must contain a HiddenField with id hdnsec; FindControl returns Nothing
            ' otherwise, which also ends in the catch.
            DirectCast(sender.FindControl("hdnsec"), WebControls.HiddenField).Value = String.Join("#", securityItems)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the phase's spent amount as a fraction of its budget: the summed totals of time
    ''' slips and reimbursable expense slips divided by the fixed fee budget, or by the hourly
    ''' budget when the phase is hourly. Example: 2500 spent against a 10000 fixed budget gives
    ''' 0.25.
    ''' </summary>
    Public Shared Function gf_GetPhasePercentComplete(projectid As String, phaseID As String) As Single
        Dim oSQLNative As New SQLNative
        Using cn As New SqlClient.SqlConnection(oSQLNative.ConnectionString)
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If

            ' The transaction is only attached to the read and never committed; it ends when the
            ' connection is disposed.
            Dim tn As SqlTransaction = cn.BeginTransaction
            Try
                Dim GetCmd As SqlCommand = cn.CreateCommand
                Dim GetCmdID As Guid = Guid.NewGuid

                With GetCmd
                    ' The fixed budget is used when it is positive and flag_hourly_fee is 0, the
                    ' hourly budget when it is positive and the flag is 1; any other combination
                    ' gives 0, which also avoids dividing by zero.
                    .CommandText = " SELECT top(1) CASE WHEN ISNULL(budget_fees_fixed,0) > 0 AND ISNULL(flag_hourly_fee,0) = 0 THEN " & _
                        "ISNULL(te.FeeExp,0)/budget_fees_fixed ELSE CASE WHEN ISNULL(budget_fees_hourly,0) > 0 AND ISNULL(flag_hourly_fee,0) = 1 " & _
                        "THEN ISNULL(te.FeeExp,0)/budget_fees_hourly ELSE 0 END END  As ActPerc From project_phase pp Inner JOIN " & _
                        "(SELECT SUM(ISNULL(total, 0)) As FeeExp, phase_id FROM time_expense WHERE (slip_type_id = 1) OR  (slip_type_id = 2 AND flag_reimbursable=1) " & _
                        "GROUP BY phase_id" & _
                        ") te ON pp.project_phase_id=te.phase_id " & _
                        "Where pp.project_phase_id = @phase_id And  pp.Project_id=@project_id ORDER BY sort_order"
                    .CommandType = CommandType.Text
                    .Transaction = tn
                    .Parameters.AddWithValue("@phase_id", phaseID)
                    .Parameters.AddWithValue("@project_id", projectid)
                End With

                Dim obj As Object = GetCmd.ExecuteScalar
                ' No row, or a non-numeric result, gives 0.
                Return If(obj IsNot Nothing AndAlso IsNumeric(obj), CType(obj, Single), 0)
            Catch ex As Exception

                ' Returning Nothing from a Single function yields 0.
                Return Nothing
            End Try
        End Using
    End Function


    ''' <summary>
    ''' Get Last Time Expense Slip
    ''' </summary>
    ''' <param name="userID">User ID</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetUserLastTESlip(userID As Guid, Optional sliptypeid As Integer = 0) As Time_Expense
        'create instance of SqlNative
        Dim oSql As New SQLNative
        'create instance of connection
        Using cn As New SqlClient.SqlConnection(oSql.ConnectionString)
            ' Loads the user's most recently created slip that has a project, optionally only of
            ' one slip type, as a Time_Expense marked Old; it returns Nothing when there is none
            ' or on any error.
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If

            ' The transaction only wraps the read and is never committed.
            Dim tn As SqlTransaction = cn.BeginTransaction

            'Getting Data
            Try
                Dim GetCmd As SqlCommand = cn.CreateCommand

                With GetCmd
                    ' The user id and slip type are put into the SQL text; display names come from
                    ' left joins, so a slip whose project, phase or other reference is missing
                    ' still loads.
                    .CommandText = "select top(1) time_expense_id, time_expense.ol_client_id, time_expense.modified_by_id, time_expense.created_by_id, " & _
                        "user_table.user_id, time_expense.phase_id, slip_date, slip_type_id, role_id, hours, rate_type_id,    charge_status_id, description, " & _
                        "notes, tax1, tax2, tax_type_id, start_time, end_time, flag_markup, markup, flag_reimbursable,   flag_employee_reimbursable, " & _
                        "task_id, task_percent_complete, time_expense.project_id, job_code_id, " & _
                        "time_expense.create_date, time_expense.modify_date, " & _
                        "completion_image, time_expense.bill_rate, total,    total_with_tax, account_code_id, flag_approved, approved_by_id, approved_date, " & _
                        "cost_rate, clc_project_principle, clc_project_status, clc_project_type,    p.project_name as clc_project_name, " & _
                        "p.project_number as clc_project_number, clc_invoice_number, invoice_id, clc_project_requires_approval, " & _
                        "clc_total, clc_slip_code, flag_tax1, flag_tax2,    clc_time_hours, clc_time_total, clc_exp_total, pp.phase_name as clc_display_phasename, " & _
                        "pjc.job_code_name as clc_display_jobcodename , pt.task as  clc_display_taskname, clc_completion_image,    tax_method, " & _
                        "user_table.clc_user_name as clc_display_user_name, clc_display_role_name, clc_display_slip_value, flag_receipt, document_id, " & _
                        "clc_display_receipt_attached,    flag_employee_paid_out, clc_exp_qty, invoiced_amount, " & _
                        "employee_role, time_expense.qblinkid, end_time_entry, start_time_entry, start_datetime,end_datetime,   p.project_name, p.project_number, p.flag_slip_approval " & _
                        " from time_expense " & _
                        " left join project p on p.project_id=time_expense.project_id  " & _
                        " left join project_phase pp on time_expense.phase_id=pp.project_phase_id  " & _
                        " left join project_job_code pjc on time_expense.job_code_id=pjc.project_job_code_id  " & _
                        " left join project_task pt on time_expense.task_id=pt.project_task_id  " & _
                        " left join user_table  on time_expense.user_id=user_table.user_id  " & _
                        "  where time_expense.user_id='" & userID.ToString & "' and time_expense.project_id is not null " & If(sliptypeid <> 0, " and slip_type_id=" & sliptypeid.ToString, "") & " order by create_date desc"
                    .CommandType = CommandType.Text
                    .Transaction = tn
                End With
                Dim f As New DataTable
                Dim fa As New SqlDataAdapter(GetCmd)
                fa.Fill(f)
                Dim TE As Time_Expense = Nothing
                ' top(1) gives at most one row; properties are filled by matching column names.
                For Each r In f.Rows
                    TE = New Time_Expense
                    TypeHelper.gf_FillObjectProperties(TE, r)
                    TE.State = BoState.Old
                Next
                Return TE
            Catch ex As Exception

                Return Nothing
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Maps a display-format code to a template with placeholders: 1 name, 2 number, 3 "number :
    ''' name", 4 "name : number"; any other code falls back to the name.
    ''' </summary>
    Public Shared Function gf_GetProjectDisplayListFormat(project_vl_format_Code As Integer) As String
        Select Case project_vl_format_Code
            Case 1
                Return "[Project_name]"
            Case 2
                Return "[Project_Number]"
            Case 3
                Return "[Project_Number] : [Project_name]"
            Case 4
                Return "[Project_name] : [Project_Number]"
            Case Else
                Return "[Project_name]"
        End Select


    End Function
    ''' <summary>
    '''  <value> 0, delete</value>
    '''   <value>1, view_values</value>
    '''  <value>2, no_change</value>
    '''  <value>3, mark_unbilled</value>
    '''  <value>4, mark_billed</value>
    '''  <value>5, mark_reimbursable</value>
    '''  <value>6, mark_approved</value>
    '''  <value>7, edit_team</value>
    '''  <value>8, edit_tax</value>
    '''  <value>9, edit_time_rate</value>
    '''  <value>10, edit_time_cost</value>
    '''  <value>11, edit_expense_cost</value>
    '''  <value>12, edit_all</value>
    '''  <value>13, edit_charge</value>
    '''  <value>14, mark_paid_out</value>
    ''' <value>15, mark_apply_markup</value>
    '''<value>16, change_phase_code</value>
    '''<value>17, delete_all</value>
    '''<value>18, delete_list</value>
    '''<value>19, view_all</value>
    '''<value>20, view_hours_all</value>
    '''<value>21, edit_charge_status</value>
    '''<value>22, edit_expense_rate</value>
    '''<value>23, mark_reimbursable_after_AB</value>
    '''<value>24, mark_paid_out_after_AB</value> </summary>
    ''' <param name="iSecurityBit"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gf_getSecurity(ByVal iSecurityBit As Integer) As Boolean
        ' Reads one right by its index in the TimeExpense security array, whose items are
        ' "key;flag" text. The result is False only when the flag is "0"; other values, a missing
        ' item or any exception give True. Example: "edit_all;0" gives False.
        Try
            Dim UserSecurity() As String = Security.gf_getSecurity(Security.SecModules.TimeExpense)
            Dim bitFlag As String = UserSecurity(iSecurityBit)
            If UserSecurity.Length > iSecurityBit AndAlso UserSecurity(iSecurityBit) IsNot Nothing Then
                bitFlag = UserSecurity(iSecurityBit)
                ' An item without ";" is compared as a whole, so only a bare "0" denies.
                If bitFlag.Contains(";") Then
                    If bitFlag.Split(";"c).Length >= 2 Then
                        bitFlag = bitFlag.Split(";"c)(1)
                    End If
                End If
            End If
            If bitFlag = "0" Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Create or Update Time Expense record. 
    ''' If pIsUpdate = true need to fill property "ParaList" by adding records needs to by updated Parameter name
    ''' </summary>
    ''' <param name="pIsUpdate">if record exists pass true else False</param>
    ''' <param name="createduplicate"></param>
    ''' <returns>Return an integer depends on the process performed or failed</returns>
    ''' <remarks>Returns 1 on success, 0 on failure</remarks>
    Public Function CreateUpdateTimeExpense(ByVal pIsUpdate As Boolean, Optional createduplicate As Boolean = False) As Int16
        ' Saves this slip. With pIsUpdate or createduplicate the command is built from column
        ' names and property values on a connection of its own; otherwise the columns in ParamList
        ' are inserted through SQLNative. It returns 1 on success and 0 when the parameter-list
        ' path fails. The phase hours are recalculated in every case.
        Dim oSQlNative As New SQLNative
        Dim sbCleanSQl As New StringBuilder
        Try
            Dim strSQl As String
            Dim oTECmd As SqlCommand
            Dim sSQLSelection As String
            Dim prms() As String
            Dim oSQLParam As SqlParameter
            Dim DBType As SqlDbType
            Dim DBValue As Object
            Dim ParamType As Type
            Dim sPrm As String
            Dim objProp As PropertyInfo
            ' An update or a duplicate insert returns from inside this block; the parameter-list
            ' path below runs only for a plain insert.
            If pIsUpdate OrElse createduplicate Then
                Using cn As New SqlConnection(New SQLNative().ConnectionString)
                    oTECmd = cn.CreateCommand
                    ' Full column list; an update narrows it to ParamList, while a duplicate
                    ' insert uses it all.
                    sSQLSelection = " time_expense_id, ol_client_id, modified_by_id, " & _
                        "created_by_id, user_id, phase_id, slip_date, slip_type_id, role_id, hours, " & _
                        "rate_type_id,  charge_status_id, description, notes, tax1, tax2, tax_type_id, " & _
                        "start_time, end_time, flag_markup, markup, flag_reimbursable, flag_employee_reimbursable, " & _
                        "task_id, task_percent_complete, project_id, job_code_id, create_date, modify_date, " & _
                        "completion_image, bill_rate, total, total_with_tax, account_code_id, flag_approved, " & _
                        "approved_by_id, approved_date, cost_rate, clc_project_principle, clc_project_status, " & _
                        "clc_project_type, clc_project_name, clc_project_number, clc_invoice_number, " & _
                        "invoice_id, clc_project_requires_approval, clc_total, clc_slip_code, flag_tax1, " & _
                        "flag_tax2, clc_time_hours, clc_time_total, clc_exp_total, clc_display_phasename, " & _
                        "clc_display_jobcodename, clc_display_taskname, clc_completion_image, tax_method, " & _
                        "clc_display_user_name, clc_display_role_name, clc_display_slip_value, flag_receipt, " & _
                        "document_id, clc_display_receipt_attached, flag_employee_paid_out, clc_exp_qty, " & _
                        "invoiced_amount, employee_role, qblinkid, end_time_entry, start_time_entry, " & _
                        "start_datetime, end_datetime"
                    oTECmd.Parameters.Clear()
                    If pIsUpdate Then
                        ' Duplicate entries are dropped so no column is set twice.
                        If Not ParamList Is Nothing AndAlso ParamList.Count > 0 Then
                            sSQLSelection = String.Join(",", ParamList.Cast(Of Object)().[Select](Function(Plst) Plst).Distinct().ToArray())
                        End If
                        ' Builds the UPDATE keyed on time_expense_id for the chosen columns from
                        ' this object's properties.
                        TypeHelper.gf_InitilizeUpdateCommand(oTECmd, "time_expense", sSQLSelection, "time_expense_id", Me)
                    ElseIf createduplicate Then
                        '''''Insert the Records
                        ParamType = Me.GetType
                        ' Each column name is looked up as a property of this class; columns
                        ' without a matching property are left out of the parameter list.
                        sPrm = sSQLSelection
                        prms = sPrm.Split(",")
                        DBType = System.Data.SqlDbType.Variant
                        DBValue = System.DBNull.Value
                        oTECmd.Parameters.Clear()
                        oSQLParam = New SqlParameter
                        Dim sparamlist As String = ""
                        For Each sParam As String In prms
                            objProp = ParamType.GetProperty(sParam.Trim)
                            If objProp IsNot Nothing Then
                                ' The helper chooses the SQL type and value from the property; a
                                ' Date.MinValue date then goes out as NULL.
                                TypeHelper.gf_SetPrmSQlTypeAndValue(Me, objProp, DBType, DBValue)
                                ' Date.MinValue (an unset date) is sent as NULL.
                                If DBValue.Equals(Date.MinValue) Then DBValue = DBNull.Value
                                oSQLParam = New SqlParameter
                                oSQLParam.SqlDbType = DBType
                                oSQLParam.ParameterName = "@" & sParam.Trim
                                oSQLParam.Value = DBValue
                                oTECmd.Parameters.Add(oSQLParam)
                                sparamlist &= oSQLParam.ParameterName & ","
                            End If
                        Next
                        ' The trailing comma is removed, so "@a,@b," becomes "@a,@b" for the
                        ' VALUES list.
                        sparamlist = If(sparamlist.EndsWith(","), sparamlist.Substring(0, sparamlist.Length - 1), sparamlist)
                        ' The column list is the full selection, so every column in it needs a
                        ' matching property for the column and value counts to agree.
                        oTECmd.CommandText = "insert into time_expense ( " & sSQLSelection & " ) values ( " & sparamlist & " )"
                    End If
                    If oTECmd.Connection.State <> ConnectionState.Open Then
                        oTECmd.Connection.Open()
                    End If
                    ' A missing or empty task id is sent as NULL in both the update and the insert
                    ' command.
                    If sSQLSelection.ToUpper.Contains("TASK_ID") Then
                        If oTECmd.Parameters("@task_id").Value Is Nothing OrElse CType(oTECmd.Parameters("@task_id").Value, Guid) = Guid.Empty Then
                            oTECmd.Parameters("@task_id").Value = DBNull.Value
                        End If
                    End If
                    SqlConnection.ClearAllPools()
                    ' Runs the built command; an error here is caught below and gives 0.
                    oTECmd.ExecuteNonQuery()
                End Using
                ' Reached only after the update or duplicate insert has run.
                Return 1
            End If
            ' The plain insert path needs ParamList to be set; each column listed there is added,
            ' in the fixed order below.
            If ParamList.Contains("time_expense_id") Then
                oSQlNative.AddParameter("@time_expense_id", Data.SqlDbType.UniqueIdentifier, time_expense_id)
                ' This is the first column checked and the only one appended without a leading
                ' comma, so a plain insert expects time_expense_id in ParamList for both lists to
                ' start cleanly.
                If Not pIsUpdate Then
                    sbCleanSQl.Append("@time_expense_id")
                Else
                    sbCleanSQl.Append("time_expense_id = @time_expense_id")
                End If
            End If


            If ParamList.Contains("ol_client_id") Then
                oSQlNative.AddParameter("@ol_client_id", Data.SqlDbType.Int, ol_client_id)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @ol_client_id")
                Else
                    sbCleanSQl.Append(",ol_client_id = @ol_client_id")
                End If
            End If

            If ParamList.Contains("modified_by_id") Then
                oSQlNative.AddParameter("@modified_by_id", Data.SqlDbType.UniqueIdentifier, modified_by_id)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @modified_by_id")
                Else
                    sbCleanSQl.Append(",modified_by_id =  @modified_by_id")
                End If
            End If

            If ParamList.Contains("created_by_id") Then
                oSQlNative.AddParameter("@created_by_id", Data.SqlDbType.UniqueIdentifier, created_by_id)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @created_by_id")
                Else
                    sbCleanSQl.Append(", created_by_id = @created_by_id")
                End If
            End If

            If ParamList.Contains("user_id") Then
                oSQlNative.AddParameter("@user_id", Data.SqlDbType.UniqueIdentifier, user_id)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @user_id")
                Else
                    sbCleanSQl.Append(",user_id= @user_id")
                End If
            End If

            If ParamList.Contains("phase_id") Then
                oSQlNative.AddParameter("@phase_id", Data.SqlDbType.UniqueIdentifier, phase_id)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @phase_id")
                Else
                    sbCleanSQl.Append(",phase_id= @phase_id")
                End If
            End If

            If ParamList.Contains("slip_date") Then
                oSQlNative.AddParameter("@slip_date", Data.SqlDbType.DateTime, slip_date)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @slip_date")
                Else
                    sbCleanSQl.Append(",slip_date= @slip_date")
                End If
            End If

            If ParamList.Contains("slip_type_id") Then
                oSQlNative.AddParameter("@slip_type_id", Data.SqlDbType.Int, slip_type_id)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @slip_type_id")
                Else
                    sbCleanSQl.Append(",slip_type_id= @slip_type_id")
                End If
            End If

            If ParamList.Contains("role_id") Then
                oSQlNative.AddParameter("@role_id", Data.SqlDbType.UniqueIdentifier, role_id)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @role_id")
                Else
                    sbCleanSQl.Append(",role_id= @role_id")
                End If
            End If

            If ParamList.Contains("hours") Then
                oSQlNative.AddParameter("@hours", Data.SqlDbType.[Float], hours)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(" ,@hours")
                Else
                    sbCleanSQl.Append(" ,hours=@hours")
                End If
            End If

            If ParamList.Contains("rate_type_id") Then
                oSQlNative.AddParameter("@rate_type_id", Data.SqlDbType.Int, rate_type_id)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @rate_type_id")
                Else
                    sbCleanSQl.Append(", rate_type_id=@rate_type_id")
                End If
            End If

            If ParamList.Contains("charge_status_id") Then
                oSQlNative.AddParameter("@charge_status_id", Data.SqlDbType.Int, charge_status_id)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @charge_status_id")
                Else
                    sbCleanSQl.Append(", charge_status_id=@charge_status_id")
                End If
            End If

            If ParamList.Contains("description") Then
                oSQlNative.AddParameter("@description", Data.SqlDbType.NText, description)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @description")
                Else
                    sbCleanSQl.Append(",description= @description")
                End If
            End If

            If ParamList.Contains("notes") Then
                oSQlNative.AddParameter("@notes", Data.SqlDbType.NText, notes)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @notes")
                Else
                    sbCleanSQl.Append(",notes= @notes")
                End If
            End If

            If ParamList.Contains("tax1") Then
                oSQlNative.AddParameter("@tax1", Data.SqlDbType.[Float], tax1)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @tax1")
                Else
                    sbCleanSQl.Append(",tax1= @tax1")
                End If
            End If

            If ParamList.Contains("tax2") Then
                oSQlNative.AddParameter("@tax2", Data.SqlDbType.[Float], tax2)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @tax2")
                Else
                    sbCleanSQl.Append(",tax2= @tax2")
                End If
            End If

            If ParamList.Contains("tax_type_id") Then
                oSQlNative.AddParameter("@tax_type_id", Data.SqlDbType.Int, tax_type_id)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @tax_type_id")
                Else
                    sbCleanSQl.Append(",tax_type_id= @tax_type_id")
                End If
            End If

            If ParamList.Contains("start_time") Then
                oSQlNative.AddParameter("@start_time", Data.SqlDbType.DateTime, start_time)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @start_time")
                Else
                    sbCleanSQl.Append(",start_time= @start_time")
                End If
            End If

            If ParamList.Contains("end_time") Then
                oSQlNative.AddParameter("@end_time", Data.SqlDbType.DateTime, end_time)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @end_time")
                Else
                    sbCleanSQl.Append(",end_time= @end_time")
                End If
            End If

            If ParamList.Contains("flag_markup") Then
                oSQlNative.AddParameter("@flag_markup", Data.SqlDbType.Int, flag_markup)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @flag_markup")
                Else
                    sbCleanSQl.Append(",flag_markup= @flag_markup")
                End If
            End If

            If ParamList.Contains("markup") Then
                oSQlNative.AddParameter("@markup", Data.SqlDbType.[Float], markup)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @markup")
                Else
                    sbCleanSQl.Append(",markup= @markup")
                End If
            End If

            If ParamList.Contains("flag_reimbursable") Then
                oSQlNative.AddParameter("@flag_reimbursable", Data.SqlDbType.Int, flag_reimbursable)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @flag_reimbursable")
                Else
                    sbCleanSQl.Append(", flag_reimbursable=@flag_reimbursable")
                End If
            End If

            If ParamList.Contains("flag_employee_reimbursable") Then
                oSQlNative.AddParameter("@flag_employee_reimbursable", Data.SqlDbType.Int, flag_employee_reimbursable)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @flag_employee_reimbursable")
                Else
                    sbCleanSQl.Append(", flag_employee_reimbursable=@flag_employee_reimbursable")
                End If
            End If

            If ParamList.Contains("task_id") Then
                oSQlNative.AddParameter("@task_id", Data.SqlDbType.UniqueIdentifier, task_id)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @task_id")
                Else
                    sbCleanSQl.Append(", task_id=@task_id")
                End If
            End If

            If ParamList.Contains("task_percent_complete") Then
                oSQlNative.AddParameter("@task_percent_complete", Data.SqlDbType.[Float], task_percent_complete)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @task_percent_complete")
                Else
                    sbCleanSQl.Append(", task_percent_complete=@task_percent_complete")
                End If
            End If

            If ParamList.Contains("project_id") Then
                oSQlNative.AddParameter("@project_id", Data.SqlDbType.UniqueIdentifier, project_id)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @project_id")
                Else
                    sbCleanSQl.Append(",project_id= @project_id")
                End If
            End If

            If ParamList.Contains("job_code_id") Then
                oSQlNative.AddParameter("@job_code_id", Data.SqlDbType.UniqueIdentifier, job_code_id)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @job_code_id")
                Else
                    sbCleanSQl.Append(", job_code_id=@job_code_id")
                End If
            End If

            If ParamList.Contains("create_date") Then
                oSQlNative.AddParameter("@create_date", Data.SqlDbType.DateTime, create_date)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @create_date")
                Else
                    sbCleanSQl.Append(",create_date= @create_date")
                End If
            End If

            If ParamList.Contains("modify_date") Then
                oSQlNative.AddParameter("@modify_date", Data.SqlDbType.DateTime, modify_date)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @modify_date")
                Else
                    sbCleanSQl.Append(",modify_date= @modify_date")
                End If
            End If

            If ParamList.Contains("completion_image") Then
                oSQlNative.AddParameter("@completion_image", Data.SqlDbType.[Text], completion_image)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @completion_image")
                Else
                    sbCleanSQl.Append(",completion_image= @completion_image")
                End If
            End If

            If ParamList.Contains("bill_rate") Then
                oSQlNative.AddParameter("@bill_rate", Data.SqlDbType.[Float], bill_rate)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @bill_rate")
                Else
                    sbCleanSQl.Append(",bill_rate= @bill_rate")
                End If
            End If

            If ParamList.Contains("total") Then
                oSQlNative.AddParameter("@total", Data.SqlDbType.[Float], total)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @total")
                Else
                    sbCleanSQl.Append(",total= @total")
                End If
            End If

            If ParamList.Contains("total_with_tax") Then
                oSQlNative.AddParameter("@total_with_tax", Data.SqlDbType.[Float], total_with_tax)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @total_with_tax")
                Else
                    sbCleanSQl.Append(", total_with_tax=@total_with_tax")
                End If
            End If

            If ParamList.Contains("account_code_id") Then
                oSQlNative.AddParameter("@account_code_id", Data.SqlDbType.UniqueIdentifier, account_code_id)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @account_code_id")
                Else
                    sbCleanSQl.Append(", account_code_id=@account_code_id")
                End If
            End If

            If ParamList.Contains("flag_approved") Then
                oSQlNative.AddParameter("@flag_approved", Data.SqlDbType.Int, flag_approved)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @flag_approved")
                Else
                    sbCleanSQl.Append(", flag_approved=@flag_approved")
                End If
            End If

            If ParamList.Contains("approved_by_id") Then
                oSQlNative.AddParameter("@approved_by_id", Data.SqlDbType.UniqueIdentifier, approved_by_id)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @approved_by_id")
                Else
                    sbCleanSQl.Append(",approved_by_id= @approved_by_id")
                End If
            End If

            If ParamList.Contains("approved_date") Then
                oSQlNative.AddParameter("@approved_date", Data.SqlDbType.DateTime, approved_date)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @approved_date")
                Else
                    sbCleanSQl.Append(",approved_date= @approved_date")
                End If
            End If

            If ParamList.Contains("cost_rate") Then
                oSQlNative.AddParameter("@cost_rate", Data.SqlDbType.[Float], cost_rate)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @cost_rate")
                Else
                    sbCleanSQl.Append(", cost_rate=@cost_rate")
                End If
            End If

            If ParamList.Contains("clc_project_principle") Then
                oSQlNative.AddParameter("@clc_project_principle", Data.SqlDbType.Int, clc_project_principle)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @clc_project_principle")
                Else
                    sbCleanSQl.Append(",clc_project_principle= @clc_project_principle")
                End If
            End If

            If ParamList.Contains("clc_project_status") Then
                oSQlNative.AddParameter("@clc_project_status", Data.SqlDbType.NText, clc_project_status)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @clc_project_status")
                Else
                    sbCleanSQl.Append(",clc_project_status= @clc_project_status")
                End If
            End If

            If ParamList.Contains("clc_project_type") Then
                oSQlNative.AddParameter("@clc_project_type", Data.SqlDbType.Int, clc_project_type)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @clc_project_type")
                Else
                    sbCleanSQl.Append(", clc_project_type=@clc_project_type")
                End If
            End If

            If ParamList.Contains("clc_project_name") Then
                oSQlNative.AddParameter("@clc_project_name", Data.SqlDbType.NText, clc_project_name)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @clc_project_name")
                Else
                    sbCleanSQl.Append(", clc_project_name=@clc_project_name")
                End If
            End If

            If ParamList.Contains("clc_project_number") Then
                oSQlNative.AddParameter("@clc_project_number", Data.SqlDbType.NText, clc_project_number)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @clc_project_number")
                Else
                    sbCleanSQl.Append(", clc_project_number=@clc_project_number")
                End If
            End If

            If ParamList.Contains("clc_invoice_number") Then
                oSQlNative.AddParameter("@clc_invoice_number", Data.SqlDbType.NText, clc_invoice_number)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @clc_invoice_number")
                Else
                    sbCleanSQl.Append(", clc_invoice_number=@clc_invoice_number")
                End If
            End If

            If ParamList.Contains("invoice_id") Then
                oSQlNative.AddParameter("@invoice_id", Data.SqlDbType.UniqueIdentifier, invoice_id)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @invoice_id")
                Else
                    sbCleanSQl.Append(",invoice_id= @invoice_id")
                End If
            End If

            If ParamList.Contains("clc_project_requires_approval") Then
                oSQlNative.AddParameter("@clc_project_requires_approval", Data.SqlDbType.Int, clc_project_requires_approval)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @clc_project_requires_approval")
                Else
                    sbCleanSQl.Append(",clc_project_requires_approval= @clc_project_requires_approval")
                End If
            End If

            If ParamList.Contains("clc_total") Then
                oSQlNative.AddParameter("@clc_total", Data.SqlDbType.Int, clc_total)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @clc_total")
                Else
                    sbCleanSQl.Append(",clc_total= @clc_total")
                End If
            End If

            If ParamList.Contains("clc_slip_code") Then
                oSQlNative.AddParameter("@clc_slip_code", Data.SqlDbType.NText, clc_slip_code)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @clc_slip_code")
                Else
                    sbCleanSQl.Append(",clc_slip_code= @clc_slip_code")
                End If
            End If

            If ParamList.Contains("flag_tax1") Then
                oSQlNative.AddParameter("@flag_tax1", Data.SqlDbType.Int, flag_tax1)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @flag_tax1")
                Else
                    sbCleanSQl.Append(",flag_tax1= @flag_tax1")
                End If
            End If

            If ParamList.Contains("flag_tax2") Then
                oSQlNative.AddParameter("@flag_tax2", Data.SqlDbType.Int, flag_tax2)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @flag_tax2")
                Else
                    sbCleanSQl.Append(", flag_tax2=@flag_tax2")
                End If
            End If

            If ParamList.Contains("clc_time_hours") Then
                oSQlNative.AddParameter("@clc_time_hours", Data.SqlDbType.[Float], clc_time_hours)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @clc_time_hours")
                Else
                    sbCleanSQl.Append(", clc_time_hours=@clc_time_hours")
                End If
            End If

            If ParamList.Contains("clc_time_total") Then
                oSQlNative.AddParameter("@clc_time_total", Data.SqlDbType.[Float], clc_time_total)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @clc_time_total")
                Else
                    sbCleanSQl.Append(",clc_time_total= @clc_time_total")
                End If
            End If

            If ParamList.Contains("clc_exp_total") Then
                oSQlNative.AddParameter("@clc_exp_total", Data.SqlDbType.[Float], clc_exp_total)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @clc_exp_total")
                Else
                    sbCleanSQl.Append(",clc_exp_total= @clc_exp_total")
                End If
            End If

            If ParamList.Contains("clc_display_phasename") Then
                oSQlNative.AddParameter("@clc_display_phasename", Data.SqlDbType.NText, clc_display_phasename)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @clc_display_phasename")
                Else
                    sbCleanSQl.Append(", clc_display_phasename=@clc_display_phasename")
                End If
            End If

            If ParamList.Contains("clc_display_jobcodename") Then
                oSQlNative.AddParameter("@clc_display_jobcodename", Data.SqlDbType.NText, clc_display_jobcodename)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @clc_display_jobcodename")
                Else
                    sbCleanSQl.Append(",clc_display_jobcodename= @clc_display_jobcodename")
                End If
            End If

            If ParamList.Contains("clc_display_taskname") Then
                oSQlNative.AddParameter("@clc_display_taskname", Data.SqlDbType.NText, clc_display_taskname)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @clc_display_taskname")
                Else
                    sbCleanSQl.Append(",clc_display_taskname= @clc_display_taskname")
                End If
            End If

            If ParamList.Contains("clc_completion_image") Then
                oSQlNative.AddParameter("@clc_completion_image", Data.SqlDbType.[Text], clc_completion_image)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @clc_completion_image")
                Else
                    sbCleanSQl.Append(",clc_completion_image= @clc_completion_image")
                End If
            End If

            If ParamList.Contains("tax_method") Then
                oSQlNative.AddParameter("@tax_method", Data.SqlDbType.[Text], tax_method)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @tax_method")
                Else
                    sbCleanSQl.Append(",tax_method= @tax_method")
                End If
            End If

            If ParamList.Contains("clc_display_user_name") Then
                oSQlNative.AddParameter("@clc_display_user_name", Data.SqlDbType.NText, clc_display_user_name)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @clc_display_user_name")
                Else
                    sbCleanSQl.Append(",clc_display_user_name= @clc_display_user_name")
                End If
            End If

            If ParamList.Contains("clc_display_role_name") Then
                oSQlNative.AddParameter("@clc_display_role_name", Data.SqlDbType.NText, clc_display_role_name)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @clc_display_role_name")
                Else
                    sbCleanSQl.Append(",clc_display_role_name= @clc_display_role_name")
                End If
            End If

            If ParamList.Contains("clc_display_slip_value") Then
                oSQlNative.AddParameter("@clc_display_slip_value", Data.SqlDbType.NText, clc_display_slip_value)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @clc_display_slip_value")
                Else
                    sbCleanSQl.Append(",clc_display_slip_value= @clc_display_slip_value")
                End If
            End If

            If ParamList.Contains("flag_receipt") Then
                oSQlNative.AddParameter("@flag_receipt", Data.SqlDbType.Int, flag_receipt)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @flag_receipt")
                Else
                    sbCleanSQl.Append(",flag_receipt= @flag_receipt")
                End If
            End If

            If ParamList.Contains("document_id") Then
                oSQlNative.AddParameter("@document_id", Data.SqlDbType.UniqueIdentifier, document_id)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @document_id")
                Else
                    sbCleanSQl.Append(",document_id= @document_id")
                End If
            End If

            If ParamList.Contains("clc_display_receipt_attached") Then
                oSQlNative.AddParameter("@clc_display_receipt_attached", Data.SqlDbType.[Text], clc_display_receipt_attached)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @clc_display_receipt_attached")
                Else
                    sbCleanSQl.Append(",clc_display_receipt_attached= @clc_display_receipt_attached")
                End If
            End If

            If ParamList.Contains("flag_employee_paid_out") Then
                oSQlNative.AddParameter("@flag_employee_paid_out", Data.SqlDbType.Int, flag_employee_paid_out)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @flag_employee_paid_out")
                Else
                    sbCleanSQl.Append(", flag_employee_paid_out= @flag_employee_paid_out")
                End If
            End If

            If ParamList.Contains("clc_exp_qty") Then
                oSQlNative.AddParameter("@clc_exp_qty", Data.SqlDbType.Int, clc_exp_qty)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @clc_exp_qty")
                Else
                    sbCleanSQl.Append(", clc_exp_qty= @clc_exp_qty")
                End If
            End If

            If ParamList.Contains("invoiced_amount") Then
                oSQlNative.AddParameter("@invoiced_amount", Data.SqlDbType.[Float], invoiced_amount)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @invoiced_amount")
                Else
                    sbCleanSQl.Append(",invoiced_amount= @invoiced_amount")
                End If
            End If

            If ParamList.Contains("employee_role") Then
                oSQlNative.AddParameter("@employee_role", Data.SqlDbType.NText, employee_role)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @employee_role")
                Else
                    sbCleanSQl.Append(",employee_role= @employee_role")
                End If
            End If

            If ParamList.Contains("qblinkid") Then
                oSQlNative.AddParameter("@qblinkid", Data.SqlDbType.NText, qblinkid)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @qblinkid")
                Else
                    sbCleanSQl.Append(",qblinkid= @qblinkid")
                End If
            End If

            If ParamList.Contains("end_time_entry") Then
                oSQlNative.AddParameter("@end_time_entry", Data.SqlDbType.NText, end_time_entry)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @end_time_entry")
                Else
                    sbCleanSQl.Append(", end_time_entry=@end_time_entry")
                End If
            End If

            If ParamList.Contains("start_time_entry") Then
                oSQlNative.AddParameter("@start_time_entry", Data.SqlDbType.NText, start_time_entry)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @start_time_entry")
                Else
                    sbCleanSQl.Append(",start_time_entry= @start_time_entry")
                End If
            End If

            If ParamList.Contains("start_datetime") Then
                oSQlNative.AddParameter("@start_datetime", Data.SqlDbType.DateTime, start_datetime)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @start_datetime")
                Else
                    sbCleanSQl.Append(", start_datetime=@start_datetime")
                End If
            End If

            If ParamList.Contains("end_datetime") Then
                oSQlNative.AddParameter("@end_datetime", Data.SqlDbType.DateTime, end_datetime)
                If Not pIsUpdate Then
                    sbCleanSQl.Append(", @end_datetime")
                Else
                    sbCleanSQl.Append(",end_datetime= @end_datetime")
                End If
            End If

            ' Example: ParamList {time_expense_id, hours} gives "@time_expense_id ,@hours";
            ' removing "@" gives the column list "time_expense_id ,hours".
            If pIsUpdate = False Then
                ' The parameter names are the column names with "@" added, so the same text serves
                ' as both the column list and the values list.
                strSQl = String.Format("Insert Into time_expense ({0}) Values ({1})", sbCleanSQl.ToString().Replace("@", ""), sbCleanSQl.ToString)
            Else
                strSQl = String.Format("Update time_expense Set {0} Where time_expense_id = @time_expense_id", sbCleanSQl.ToString)
            End If

            ' Runs the statement with the parameters added above.
            oSQlNative.ExecuteSql(strSQl, True)
            ' After a successful save the object counts as stored.
            State = BoState.Old

            Return 1

        Catch ex As Exception
            ' Errors are turned into 0; the Finally block still recalculates the phase hours.
            Return 0
        Finally
            'set phase actual hours

            If old_phase_id <> Guid.Empty AndAlso
            old_phase_id <> phase_id Then
                ' The old phase loses this slip's hours, so its actual hours are recalculated too.
                project_phase.gf_SetPhaseActualHours(old_phase_id)
            End If
            ' Runs whether the save succeeded or failed, including an empty phase_id.
            project_phase.gf_SetPhaseActualHours(phase_id)

        End Try
    End Function
    ''' <summary>
    ''' Delete Record From Time_Expense With Respect to TimeExpense.time_expense_id 
    ''' </summary>
    ''' <param name="id"></param>
    ''' <remarks></remarks>
    Public Shared Sub DeleteTE(ByVal id As System.Guid)
        ' Deletes a slip by id after removing its attached receipt, then recalculates its phase's
        ' actual hours. Errors are swallowed; a slip that is not found leaves phaseID empty.
        Dim phaseID As Guid
        Try
            Dim oSql As New SQLNative
            oSql.AddParameter("@time_expense_id", Data.SqlDbType.UniqueIdentifier, id)

            ' The project, phase and receipt name are read before the delete, because they are
            ' gone afterwards.
            Dim dtTEDetail As DataTable = TypeHelper.gf_GetDataTable("SELECT project_id,phase_id, isnull(flag_receipt,0) as flag_receipt,clc_display_receipt_attached from time_expense where time_expense_id='" & id.ToString & "'")
            For Each drTEDetail In dtTEDetail.Rows
                Guid.TryParse(drTEDetail("phase_id").ToString, phaseID)
                ' The receipt is located by project and the stored receipt name.
                TEDetail.lf_DeleteRecipt(drTEDetail("project_id").ToString, drTEDetail("clc_display_receipt_attached").ToString, False)
                ' Only the first row is used, since the id is unique.
                Exit For
            Next

            ' Deleted with a typed parameter, unlike the lookup above.
            oSql.ExecuteSql("Delete time_expense Where time_expense_id = @time_expense_id", True)
        Catch ex As Exception
        Finally
            ' Runs even when the delete failed, so the phase's hours are always recalculated.
            project_phase.gf_SetPhaseActualHours(phaseID)
        End Try
    End Sub

    ''' <summary>
    ''' Get TE Detail for a slip
    ''' </summary>
    ''' <param name="_slipID">ID Of Slip</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetTimeExpenseDetail(_slipID As Guid _
                                                   , _con As SqlClient.SqlConnection _
                                                   , _trn As SqlClient.SqlTransaction) As DataTable
        'create instance of command
        Dim _cmd As SqlClient.SqlCommand = _con.CreateCommand
        'assign properties to the command
        With _cmd
            ' Returns one slip with its display values taken from left joins on project, phase,
            ' job code, task, user and invoice. The invoice number comes from the invoice table
            ' rather than the stored clc_invoice_number, and a slip with missing references still
            ' comes back with NULLs.
            .CommandText = "select time_expense_id, time_expense.ol_client_id, time_expense.modified_by_id, time_expense.created_by_id, " & _
            "user_table.user_id, time_expense.phase_id, slip_date, slip_type_id, role_id, hours, rate_type_id,    charge_status_id, description, " & _
            "notes, tax1, tax2, tax_type_id, start_time, end_time, flag_markup, markup, flag_reimbursable,   flag_employee_reimbursable, " & _
            "task_id, task_percent_complete, time_expense.project_id, job_code_id, " & _
            "time_expense.create_date, time_expense.modify_date, " & _
            "completion_image, time_expense.bill_rate, total,    total_with_tax, account_code_id, flag_approved, approved_by_id, approved_date, " & _
            "cost_rate, clc_project_principle, clc_project_status, clc_project_type,    p.project_name as clc_project_name, " & _
            "p.project_number as clc_project_number, invoice.invoice_number as clc_invoice_number, time_expense.invoice_id, clc_project_requires_approval, " & _
            "clc_total, clc_slip_code, flag_tax1, flag_tax2,    clc_time_hours, clc_time_total, clc_exp_total, pp.phase_name as clc_display_phasename, " & _
            "pjc.job_code_name as clc_display_jobcodename , pt.task as  clc_display_taskname, clc_completion_image,    tax_method, " & _
            "user_table.clc_user_name as clc_display_user_name, clc_display_role_name, clc_display_slip_value, flag_receipt, document_id, " & _
            "clc_display_receipt_attached,    flag_employee_paid_out, clc_exp_qty, invoiced_amount, " & _
            "employee_role, time_expense.qblinkid, end_time_entry, start_time_entry, start_datetime,end_datetime,   p.project_name, p.project_number, p.flag_slip_approval " & _
            " from time_expense " & _
            " left join project p on p.project_id=time_expense.project_id  " & _
            " left join project_phase pp on time_expense.phase_id=pp.project_phase_id  " & _
            " left join project_job_code pjc on time_expense.job_code_id=pjc.project_job_code_id  " & _
            " left join project_task pt on time_expense.task_id=pt.project_task_id  " & _
            " left join user_table  on time_expense.user_id=user_table.user_id  " & _
            " left join Invoice  on time_expense.invoice_id=Invoice.invoice_id  " & _
            "  where time_expense_id = @time_expense_id"
            .CommandType = CommandType.Text
            ' The caller owns the connection, which must be open, and may pass Nothing for the
            ' transaction.
            .Transaction = _trn
            .Parameters.Clear()
            ' The slip id goes in as a typed uniqueidentifier parameter.
            .Parameters.Add(New SqlClient.SqlParameter("@time_expense_id", SqlDbType.UniqueIdentifier)).Value = _slipID
        End With
        'create instance of DataTable
        Dim _dt As New DataTable("Time_ExpenseDetail")
        'create instance of adapter
        Dim _da As New SqlClient.SqlDataAdapter(_cmd)
        'fill the datatable
        _da.Fill(_dt)
        'return the datatable
        Return _dt
    End Function
    ''' <summary>
    ''' Get user Last Time Expense Detail
    ''' </summary>
    ''' <param name="_userid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetUserLastTEDetail(_userid As Guid) As DataTable
        'create instance of SqlNative
        Dim oSql As New SQLNative
        'create instance of connection
        Using cn As New SqlClient.SqlConnection(oSql.ConnectionString)
            'create instance of command
            Dim cmd As SqlClient.SqlCommand = cn.CreateCommand
            'check if connection closed; open if so
            If cn.State = ConnectionState.Closed Then
                ' Returns the last slip created by the user as raw table columns; it filters on
                ' created_by_id, whereas gf_GetUserLastTESlip filters on user_id and requires a
                ' project.
                cn.Open()
            End If
            'assign properties to the command 
            With cmd
                ' top(1) with descending create_date gives at most one row, the newest.
                .CommandText = "select top(1)* from time_expense Where created_by_id = @user_id order by create_date desc"
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Clear()
                .Parameters.Add(New SqlClient.SqlParameter("@user_id", SqlDbType.UniqueIdentifier)).Value = _userid
            End With


            'create instance of DataTable
            Dim dt As New DataTable("T_EDetail")

            'create instance of adapter
            Dim da As New SqlClient.SqlDataAdapter(cmd)

            'fill the datatable
            da.Fill(dt)

            'return the datatable
            Return dt
        End Using
    End Function

    ''' <summary>
    ''' Get the hours booked on capped job codes of the phase and the budgeted hours of the phase
    ''' </summary>
    ''' <param name="phaseid"></param>
    ''' <param name="_con"></param>
    ''' <param name="_trn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetHoursRemaining(phaseid As Guid, sliptypeid As Short, _con As SqlClient.SqlConnection, _trn As SqlClient.SqlTransaction) As DataTable
        'create instance of command
        Dim _cmd As SqlClient.SqlCommand = _con.CreateCommand
        'assign properties to the command
        With _cmd
            ' Returns one row with tHours, the hours of time slips booked in this phase to capped
            ' job codes, and budget_hours, the phase budget. Example: a capped code with 10 hours,
            ' an uncapped code with 5 and a budget of 40 give tHours 10 and budget_hours 40. A
            ' phase with no job code links returns no row.
            .CommandText = " SELECT " & vbTab & "ISNULL(SUM(CASE WHEN pjc.flag_cap= 0 THEN 0 ELSE te.hours END), 0) as tHours, isnull(p.budget_hours,0) as budget_hours     " & _
                "FROM  " & _
                "  project_phase p INNER JOIN project_phase_job_code PPJC ON p.project_phase_id = PPJC.project_phase_id    " & _
                "INNER JOIN project_job_code PJC ON ppjc.project_job_code_id  = PJC.project_job_code_id   " & _
                " LEFT JOIN time_expense TE ON PJC.project_job_code_id = te.job_code_id" & _
                " AND p.project_phase_id = te.phase_id AND slip_type_id =1 " & _
                " WHERE p.project_phase_id = @phase_id  " & _
               " Group BY   p.budget_hours"
            ' The LEFT JOIN keeps job codes without slips, and ISNULL turns their empty sum into
            ' 0; grouping by budget_hours gives a single row per phase.
            .CommandType = CommandType.Text
            .Transaction = _trn
            .Parameters.Clear()
            .Parameters.Add(New SqlClient.SqlParameter("@phase_id", SqlDbType.UniqueIdentifier)).Value = phaseid
            .Parameters.Add(New SqlClient.SqlParameter("@slip_type_id", SqlDbType.Int)).Value = sliptypeid
        End With
        'create instance of DataTable
        Dim _dt As New DataTable("Remaining")
        'create instance of adapter
        Dim _da As New SqlClient.SqlDataAdapter(_cmd)
        'fill the datatable
        _da.Fill(_dt)
        'return the datatable
        Return _dt
    End Function

End Class
