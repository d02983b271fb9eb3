Imports System.Web
Imports System.Data.SqlClient
''' <summary>
''' Holds one project row as private fields behind plain properties, and adds shared helpers that
''' read, copy, total and delete project data. For instance use, a caller sets the properties it
''' cares about and then calls Insert_project or Update_project; those write only the fields that
''' count as set. The shared functions work directly against the database and never touch instance
''' state. Some of them open their own connection from SQLNative, while the others run their SQL
''' through the connection stored in Session("cnGlobal").
''' </summary>
Public Class Project
	'local variable(s) to hold property value(s)
	Private _project_name As String
	''' <summary>
	''' Insert_project and Update_project compare Guid fields with Nothing, which for a Guid means
	''' Guid.Empty. An empty Guid therefore counts as "not set" and its column is skipped. Only
	''' Update_project with isRequestFromProject = True turns an empty value into NULL, and only for
	''' the leader, originator and principle columns.
	''' </summary>
	Private _project_leader_id As System.Guid
	Private _contact_id As System.Guid
	''' <summary>
	''' String fields are skipped on save only when they are Nothing; an empty string is still
	''' written to the column.
	''' </summary>
	Private _status As String
	Private _project_number As String
	Private _project_id As System.Guid
	''' <summary>
	''' Nullable(Of Int16) and Nullable(Of Double) fields are saved only when HasValue is True.
	''' Leaving one as Nothing keeps the stored value on update and the database default on insert,
	''' so neither save method can set these columns back to NULL.
	''' </summary>
	Private _ol_client_id As Nullable(Of Int16)
	Private _color As String
	''' <summary>
	''' DateTime fields cannot be empty. The save methods compare them with Nothing, which is
	''' DateTime.MinValue, and skip the column in that case, so an unassigned date is never written.
	''' </summary>
	Private _create_date As System.DateTime
	Private _modify_date As System.DateTime
	Private _flag_internal As Nullable(Of Int16)
	Private _originator_id As System.Guid
	Private _principle_id As System.Guid
	Private _flag_published As Nullable(Of Int16)
	Private _flag_rfp As Nullable(Of Int16)
	Private _flag_selected_project As Nullable(Of Int16)
	Private _flag_slip_approval As Nullable(Of Int16)
	Private _sequence_nr As Nullable(Of Int16)
	Private _clc_category As String
	Private _flag_billable As Nullable(Of Int16)
	Private _created_by_id As System.Guid
	Private _modified_by_id As System.Guid
	Private _project_type_id As System.Guid
	Private _clc_contact_name As String
	Private _clc_project_leader_name As String
	Private _clc_project_type_name As String
	Private _clc_project_principle_name As String
	Private _clc_project_name_full As String
	Private _flag_use_tasks_for_time As Nullable(Of Int16)
	Private _flag_inherit_job_code_phases As Nullable(Of Int16)
	''' <summary>
	''' Unlike the other flag_ fields this one is a String, so the save methods check it with Is
	''' Nothing rather than HasValue.
	''' </summary>
	Private _flag_set_budget_by_percent As String
	Private _user_total_budget_fees As Nullable(Of Double)
	Private _flag_set_rate As Nullable(Of Int16)
	Private _folder As String
	Private _clc_slip_status_icon As String
	Private _flag_slips_unbilled As Nullable(Of Int16)
	Private _flag_slips_unapproved As Nullable(Of Int16)
	Private _flag_slips_onhold As Nullable(Of Int16)
	Private _clc_inv_mthd As String
	Private _flag_slips_incomplete As Nullable(Of Int16)
	Private _quickview_type As String
	Private _quickview_services As String
	Private _department As String
	Private _project_type_display As String
	Private _clc_code_t_act_fees As Nullable(Of Double)
	Private _clc_code_t_act_hrs As Nullable(Of Double)
	Private _clc_code_t_act_fees_add As Nullable(Of Double)
	Private _clc_code_t_act_hrs_add As Nullable(Of Double)
	Private _clc_code_t_act_prcntg As Nullable(Of Double)
	Private _clc_code_t_act_prcntg_add As Nullable(Of Double)
	Private _clc_code_t_act_rate As Nullable(Of Double)
	Private _clc_code_tot_act_rate_add As Nullable(Of Double)
	Private _clc_code_t_bgt_fees_fix As Nullable(Of Double)
	Private _clc_code_t_bdgt_hrs As Nullable(Of Double)
	Private _clc_code_t_bdgt_fees_fix_add As Nullable(Of Double)
	Private _clc_code_t_bdgt_hrs_add As Nullable(Of Double)
	Private _clc_code_t_bgt_rate As Nullable(Of Double)
	Private _clc_code_t_bdgt_rate_add As Nullable(Of Double)
	Private _clc_code_t_inv_fees As Nullable(Of Double)
	Private _clc_code_t_inv_hrs As Nullable(Of Double)
	Private _clc_code_t_inv_fees_add As Nullable(Of Double)
	Private _clc_code_t_inv_hrs_add As Nullable(Of Double)
	Private _clc_code_t_inv_prcnt As Nullable(Of Double)
	Private _clc_code_t_inv_prcnt_add As Nullable(Of Double)
	Private _clc_code_t_inv_remng As Nullable(Of Double)
	Private _clc_code_t_inv_remng_add As Nullable(Of Double)
	Private _clc_flag_draft_invoice_exists As Nullable(Of Int16)
	Private _clc_inv_t_bill_fees As Nullable(Of Double)
	Private _clc_inv_t_bill_prcnt As Nullable(Of Double)
	Private _clc_phase_t_act_fees As Nullable(Of Double)
	Private _clc_phase_t_act_hrs As Nullable(Of Double)
	Private _clc_phase_t_act_prcnt As Nullable(Of Double)
	Private _clc_phase_t_act_rate As Nullable(Of Double)
	Private _clc_t_prcnt_phase_compl As Nullable(Of Double)
	Private _clc_phase_t_bgt_fees_fix As Nullable(Of Double)
	Private _clc_phase_t_bgt_fees_hrly As Nullable(Of Double)
	Private _clc_phase_t_bgt_fees_t As Nullable(Of Double)
	Private _clc_phase_t_bgt_hrs As Nullable(Of Double)
	Private _clc_phase_t_bgt_prcnt As Nullable(Of Double)
	Private _clc_phase_t_bdgt_rate As Nullable(Of Double)
	Private _clc_phase_t_inv_fees_fix As Nullable(Of Double)
	Private _clc_phase_t_inv_fees_hrly As Nullable(Of Double)
	Private _clc_phase_t_inv_fees_remng As Nullable(Of Double)
	Private _clc_phase_t_inv_fees_remng_fix As Nullable(Of Double)
	Private _clc_phase_t_inv_fees_t As Nullable(Of Double)
	Private _clc_phase_t_inv_prcnt As Nullable(Of Double)
	Private _clc_project_retainer_balance As Nullable(Of Double)
	Private _clc_t_cost As Nullable(Of Double)
	Private _clc_t_invoiced As Nullable(Of Double)
	Private _clc_t_net As Nullable(Of Double)
	Private _clc_t_profit_accrued As Nullable(Of Double)
	Private _clc_t_profit_cash As Nullable(Of Double)
	Private _clc_t_profitability As Nullable(Of Double)
	Private _clc_last_inv_amnt As Nullable(Of Double)
	''' <summary>
	''' This field is not nullable, so "no last invoice date" is held as DateTime.MinValue, and the
	''' save methods do not write it.
	''' </summary>
	Private _clc_last_inv_date As System.DateTime
	Private _clc_t_paid As Nullable(Of Double)
	Private _clc_t_project_balance As Nullable(Of Double)
	Private _clc_phase_t_act_fees_cap As Nullable(Of Double)
	Private _clc_phase_t_act_hrs_cap As Nullable(Of Double)
	Private _clc_phase_t_act_prcnt_cap As Nullable(Of Double)
	Private _clc_phase_t_act_rate_cap As Nullable(Of Double)
	Private _qb_job_name As String
	Private _project_folder_path As String
	Private _clc_phase_t_bdgt_prcnt_fix As Nullable(Of Double)
	Private _clc_t_credit As Nullable(Of Double)
	Private _clc_phase_t_act_prcnt_t As Nullable(Of Double)
	Private _clc_phase_t_act_hrs_t As Nullable(Of Double)
	Private _clc_phase_t_act_rate_t As Nullable(Of Double)
	Private _clc_phase_t_act_fees_t As Nullable(Of Double)
	Private _clc_phase_t_exps As Nullable(Of Double)
	Private _qblinkid As String
	Private _clc_phase_t_inv_prcnt_fix As Nullable(Of Double)
	Private _invoice_output As Nullable(Of Int16)
	Private _flag_use_estimated_progress As Nullable(Of Int16)
    ''' <summary>
    ''' This field is exposed only through invoiceCollecton. Neither save method reads it, so
    ''' invoices placed here are not persisted by this class, and it stays Nothing until a caller
    ''' assigns a list.
    ''' </summary>
    Private _invoiceCollecton As List(Of Invoice)
	''' <summary>
	''' Every property in this block passes its value straight to or from the matching field with no
	''' checks. Whether a value counts as set is decided later by the checks in Insert_project and
	''' Update_project.
	''' </summary>
	Public Property project_name() As String
		Get
			Return _project_name
		End Get
		Set(ByVal Value As String)
			_project_name = Value
		End Set
	End Property
	Public Property project_leader_id() As System.Guid
		Get
			Return _project_leader_id
		End Get
		Set(ByVal Value As System.Guid)
			_project_leader_id = Value
		End Set
	End Property
	Public Property contact_id() As System.Guid
		Get
			Return _contact_id
		End Get
		Set(ByVal Value As System.Guid)
			_contact_id = Value
		End Set
	End Property
	Public Property status() As String
		Get
			Return _status
		End Get
		Set(ByVal Value As String)
			_status = Value
		End Set
	End Property
	Public Property project_number() As String
		Get
			Return _project_number
		End Get
		Set(ByVal Value As String)
			_project_number = Value
		End Set
	End Property
	Public Property project_id() As System.Guid
		Get
			Return _project_id
		End Get
		Set(ByVal Value As System.Guid)
			_project_id = Value
		End Set
	End Property
	Public Property ol_client_id() As Nullable(Of Int16)
		Get
			Return _ol_client_id
		End Get
		Set(ByVal Value As Nullable(Of Int16))
			_ol_client_id = Value
		End Set
	End Property
	Public Property color() As String
		Get
			Return _color
		End Get
		Set(ByVal Value As String)
			_color = Value
		End Set
	End Property
	Public Property create_date() As System.DateTime
		Get
			Return _create_date
		End Get
		Set(ByVal Value As System.DateTime)
			_create_date = Value
		End Set
	End Property
	Public Property modify_date() As System.DateTime
		Get
			Return _modify_date
		End Get
		Set(ByVal Value As System.DateTime)
			_modify_date = Value
		End Set
	End Property
	Public Property flag_internal() As Nullable(Of Int16)
		Get
			Return _flag_internal
		End Get
		Set(ByVal Value As Nullable(Of Int16))
			_flag_internal = Value
		End Set
	End Property
	Public Property originator_id() As System.Guid
		Get
			Return _originator_id
		End Get
		Set(ByVal Value As System.Guid)
			_originator_id = Value
		End Set
	End Property
	Public Property principle_id() As System.Guid
		Get
			Return _principle_id
		End Get
		Set(ByVal Value As System.Guid)
			_principle_id = Value
		End Set
	End Property
	Public Property flag_published() As Nullable(Of Int16)
		Get
			Return _flag_published
		End Get
		Set(ByVal Value As Nullable(Of Int16))
			_flag_published = Value
		End Set
	End Property
	Public Property flag_rfp() As Nullable(Of Int16)
		Get
			Return _flag_rfp
		End Get
		Set(ByVal Value As Nullable(Of Int16))
			_flag_rfp = Value
		End Set
	End Property
	Public Property flag_selected_project() As Nullable(Of Int16)
		Get
			Return _flag_selected_project
		End Get
		Set(ByVal Value As Nullable(Of Int16))
			_flag_selected_project = Value
		End Set
	End Property
	Public Property flag_slip_approval() As Nullable(Of Int16)
		Get
			Return _flag_slip_approval
		End Get
		Set(ByVal Value As Nullable(Of Int16))
			_flag_slip_approval = Value
		End Set
	End Property
	Public Property sequence_nr() As Nullable(Of Int16)
		Get
			Return _sequence_nr
		End Get
		Set(ByVal Value As Nullable(Of Int16))
			_sequence_nr = Value
		End Set
	End Property
	Public Property clc_category() As String
		Get
			Return _clc_category
		End Get
		Set(ByVal Value As String)
			_clc_category = Value
		End Set
	End Property
	Public Property flag_billable() As Nullable(Of Int16)
		Get
			Return _flag_billable
		End Get
		Set(ByVal Value As Nullable(Of Int16))
			_flag_billable = Value
		End Set
	End Property
	Public Property created_by_id() As System.Guid
		Get
			Return _created_by_id
		End Get
		Set(ByVal Value As System.Guid)
			_created_by_id = Value
		End Set
	End Property
	Public Property modified_by_id() As System.Guid
		Get
			Return _modified_by_id
		End Get
		Set(ByVal Value As System.Guid)
			_modified_by_id = Value
		End Set
	End Property
	Public Property project_type_id() As System.Guid
		Get
			Return _project_type_id
		End Get
		Set(ByVal Value As System.Guid)
			_project_type_id = Value
		End Set
	End Property
	Public Property clc_contact_name() As String
		Get
			Return _clc_contact_name
		End Get
		Set(ByVal Value As String)
			_clc_contact_name = Value
		End Set
	End Property
	Public Property clc_project_leader_name() As String
		Get
			Return _clc_project_leader_name
		End Get
		Set(ByVal Value As String)
			_clc_project_leader_name = Value
		End Set
	End Property
	Public Property clc_project_type_name() As String
		Get
			Return _clc_project_type_name
		End Get
		Set(ByVal Value As String)
			_clc_project_type_name = Value
		End Set
	End Property
	Public Property clc_project_principle_name() As String
		Get
			Return _clc_project_principle_name
		End Get
		Set(ByVal Value As String)
			_clc_project_principle_name = Value
		End Set
	End Property
	Public Property clc_project_name_full() As String
		Get
			Return _clc_project_name_full
		End Get
		Set(ByVal Value As String)
			_clc_project_name_full = Value
		End Set
	End Property
	Public Property flag_use_tasks_for_time() As Nullable(Of Int16)
		Get
			Return _flag_use_tasks_for_time
		End Get
		Set(ByVal Value As Nullable(Of Int16))
			_flag_use_tasks_for_time = Value
		End Set
	End Property
	Public Property flag_inherit_job_code_phases() As Nullable(Of Int16)
		Get
			Return _flag_inherit_job_code_phases
		End Get
		Set(ByVal Value As Nullable(Of Int16))
			_flag_inherit_job_code_phases = Value
		End Set
	End Property
	Public Property flag_set_budget_by_percent() As String
		Get
			Return _flag_set_budget_by_percent
		End Get
		Set(ByVal Value As String)
			_flag_set_budget_by_percent = Value
		End Set
	End Property
	Public Property user_total_budget_fees() As Nullable(Of Double)
		Get
			Return _user_total_budget_fees
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_user_total_budget_fees = Value
		End Set
	End Property
	Public Property flag_set_rate() As Nullable(Of Int16)
		Get
			Return _flag_set_rate
		End Get
		Set(ByVal Value As Nullable(Of Int16))
			_flag_set_rate = Value
		End Set
	End Property
	Public Property folder() As String
		Get
			Return _folder
		End Get
		Set(ByVal Value As String)
			_folder = Value
		End Set
	End Property
	Public Property clc_slip_status_icon() As String
		Get
			Return _clc_slip_status_icon
		End Get
		Set(ByVal Value As String)
			_clc_slip_status_icon = Value
		End Set
	End Property
	Public Property flag_slips_unbilled() As Nullable(Of Int16)
		Get
			Return _flag_slips_unbilled
		End Get
		Set(ByVal Value As Nullable(Of Int16))
			_flag_slips_unbilled = Value
		End Set
	End Property
	Public Property flag_slips_unapproved() As Nullable(Of Int16)
		Get
			Return _flag_slips_unapproved
		End Get
		Set(ByVal Value As Nullable(Of Int16))
			_flag_slips_unapproved = Value
		End Set
	End Property
	Public Property flag_slips_onhold() As Nullable(Of Int16)
		Get
			Return _flag_slips_onhold
		End Get
		Set(ByVal Value As Nullable(Of Int16))
			_flag_slips_onhold = Value
		End Set
	End Property
	Public Property clc_inv_mthd() As String
		Get
			Return _clc_inv_mthd
		End Get
		Set(ByVal Value As String)
			_clc_inv_mthd = Value
		End Set
	End Property
	Public Property flag_slips_incomplete() As Nullable(Of Int16)
		Get
			Return _flag_slips_incomplete
		End Get
		Set(ByVal Value As Nullable(Of Int16))
			_flag_slips_incomplete = Value
		End Set
	End Property
	Public Property quickview_type() As String
		Get
			Return _quickview_type
		End Get
		Set(ByVal Value As String)
			_quickview_type = Value
		End Set
	End Property
	Public Property quickview_services() As String
		Get
			Return _quickview_services
		End Get
		Set(ByVal Value As String)
			_quickview_services = Value
		End Set
	End Property
	Public Property department() As String
		Get
			Return _department
		End Get
		Set(ByVal Value As String)
			_department = Value
		End Set
	End Property
	Public Property project_type_display() As String
		Get
			Return _project_type_display
		End Get
		Set(ByVal Value As String)
			_project_type_display = Value
		End Set
	End Property
	Public Property clc_code_t_act_fees() As Nullable(Of Double)
		Get
			Return _clc_code_t_act_fees
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_code_t_act_fees = Value
		End Set
	End Property
	Public Property clc_code_t_act_hrs() As Nullable(Of Double)
		Get
			Return _clc_code_t_act_hrs
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_code_t_act_hrs = Value
		End Set
	End Property
	Public Property clc_code_t_act_fees_add() As Nullable(Of Double)
		Get
			Return _clc_code_t_act_fees_add
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_code_t_act_fees_add = Value
		End Set
	End Property
	Public Property clc_code_t_act_hrs_add() As Nullable(Of Double)
		Get
			Return _clc_code_t_act_hrs_add
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_code_t_act_hrs_add = Value
		End Set
	End Property
	Public Property clc_code_t_act_prcntg() As Nullable(Of Double)
		Get
			Return _clc_code_t_act_prcntg
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_code_t_act_prcntg = Value
		End Set
	End Property
	Public Property clc_code_t_act_prcntg_add() As Nullable(Of Double)
		Get
			Return _clc_code_t_act_prcntg_add
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_code_t_act_prcntg_add = Value
		End Set
	End Property
	Public Property clc_code_t_act_rate() As Nullable(Of Double)
		Get
			Return _clc_code_t_act_rate
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_code_t_act_rate = Value
		End Set
	End Property
	Public Property clc_code_tot_act_rate_add() As Nullable(Of Double)
		Get
			Return _clc_code_tot_act_rate_add
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_code_tot_act_rate_add = Value
		End Set
	End Property
	Public Property clc_code_t_bgt_fees_fix() As Nullable(Of Double)
		Get
			Return _clc_code_t_bgt_fees_fix
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_code_t_bgt_fees_fix = Value
		End Set
	End Property
	Public Property clc_code_t_bdgt_hrs() As Nullable(Of Double)
		Get
			Return _clc_code_t_bdgt_hrs
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_code_t_bdgt_hrs = Value
		End Set
	End Property
	Public Property clc_code_t_bdgt_fees_fix_add() As Nullable(Of Double)
		Get
			Return _clc_code_t_bdgt_fees_fix_add
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_code_t_bdgt_fees_fix_add = Value
		End Set
	End Property
	Public Property clc_code_t_bdgt_hrs_add() As Nullable(Of Double)
		Get
			Return _clc_code_t_bdgt_hrs_add
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_code_t_bdgt_hrs_add = Value
		End Set
	End Property
	Public Property clc_code_t_bgt_rate() As Nullable(Of Double)
		Get
			Return _clc_code_t_bgt_rate
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_code_t_bgt_rate = Value
		End Set
	End Property
	Public Property clc_code_t_bdgt_rate_add() As Nullable(Of Double)
		Get
			Return _clc_code_t_bdgt_rate_add
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_code_t_bdgt_rate_add = Value
		End Set
	End Property
	Public Property clc_code_t_inv_fees() As Nullable(Of Double)
		Get
			Return _clc_code_t_inv_fees
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_code_t_inv_fees = Value
		End Set
	End Property
	Public Property clc_code_t_inv_hrs() As Nullable(Of Double)
		Get
			Return _clc_code_t_inv_hrs
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_code_t_inv_hrs = Value
		End Set
	End Property
	Public Property clc_code_t_inv_fees_add() As Nullable(Of Double)
		Get
			Return _clc_code_t_inv_fees_add
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_code_t_inv_fees_add = Value
		End Set
	End Property
	Public Property clc_code_t_inv_hrs_add() As Nullable(Of Double)
		Get
			Return _clc_code_t_inv_hrs_add
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_code_t_inv_hrs_add = Value
		End Set
	End Property
	Public Property clc_code_t_inv_prcnt() As Nullable(Of Double)
		Get
			Return _clc_code_t_inv_prcnt
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_code_t_inv_prcnt = Value
		End Set
	End Property
	Public Property clc_code_t_inv_prcnt_add() As Nullable(Of Double)
		Get
			Return _clc_code_t_inv_prcnt_add
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_code_t_inv_prcnt_add = Value
		End Set
	End Property
	Public Property clc_code_t_inv_remng() As Nullable(Of Double)
		Get
			Return _clc_code_t_inv_remng
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_code_t_inv_remng = Value
		End Set
	End Property
	Public Property clc_code_t_inv_remng_add() As Nullable(Of Double)
		Get
			Return _clc_code_t_inv_remng_add
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_code_t_inv_remng_add = Value
		End Set
	End Property
	Public Property clc_flag_draft_invoice_exists() As Nullable(Of Int16)
		Get
			Return _clc_flag_draft_invoice_exists
		End Get
		Set(ByVal Value As Nullable(Of Int16))
			_clc_flag_draft_invoice_exists = Value
		End Set
	End Property
	Public Property clc_inv_t_bill_fees() As Nullable(Of Double)
		Get
			Return _clc_inv_t_bill_fees
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_inv_t_bill_fees = Value
		End Set
	End Property
	Public Property clc_inv_t_bill_prcnt() As Nullable(Of Double)
		Get
			Return _clc_inv_t_bill_prcnt
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_inv_t_bill_prcnt = Value
		End Set
	End Property
	Public Property clc_phase_t_act_fees() As Nullable(Of Double)
		Get
			Return _clc_phase_t_act_fees
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_act_fees = Value
		End Set
	End Property
	Public Property clc_phase_t_act_hrs() As Nullable(Of Double)
		Get
			Return _clc_phase_t_act_hrs
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_act_hrs = Value
		End Set
	End Property
	Public Property clc_phase_t_act_prcnt() As Nullable(Of Double)
		Get
			Return _clc_phase_t_act_prcnt
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_act_prcnt = Value
		End Set
	End Property
	Public Property clc_phase_t_act_rate() As Nullable(Of Double)
		Get
			Return _clc_phase_t_act_rate
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_act_rate = Value
		End Set
	End Property
	Public Property clc_t_prcnt_phase_compl() As Nullable(Of Double)
		Get
			Return _clc_t_prcnt_phase_compl
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_t_prcnt_phase_compl = Value
		End Set
	End Property
	Public Property clc_phase_t_bgt_fees_fix() As Nullable(Of Double)
		Get
			Return _clc_phase_t_bgt_fees_fix
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_bgt_fees_fix = Value
		End Set
	End Property
	Public Property clc_phase_t_bgt_fees_hrly() As Nullable(Of Double)
		Get
			Return _clc_phase_t_bgt_fees_hrly
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_bgt_fees_hrly = Value
		End Set
	End Property
	Public Property clc_phase_t_bgt_fees_t() As Nullable(Of Double)
		Get
			Return _clc_phase_t_bgt_fees_t
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_bgt_fees_t = Value
		End Set
	End Property
	Public Property clc_phase_t_bgt_hrs() As Nullable(Of Double)
		Get
			Return _clc_phase_t_bgt_hrs
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_bgt_hrs = Value
		End Set
	End Property
	Public Property clc_phase_t_bgt_prcnt() As Nullable(Of Double)
		Get
			Return _clc_phase_t_bgt_prcnt
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_bgt_prcnt = Value
		End Set
	End Property
	Public Property clc_phase_t_bdgt_rate() As Nullable(Of Double)
		Get
			Return _clc_phase_t_bdgt_rate
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_bdgt_rate = Value
		End Set
	End Property
	Public Property clc_phase_t_inv_fees_fix() As Nullable(Of Double)
		Get
			Return _clc_phase_t_inv_fees_fix
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_inv_fees_fix = Value
		End Set
	End Property
	Public Property clc_phase_t_inv_fees_hrly() As Nullable(Of Double)
		Get
			Return _clc_phase_t_inv_fees_hrly
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_inv_fees_hrly = Value
		End Set
	End Property
	Public Property clc_phase_t_inv_fees_remng() As Nullable(Of Double)
		Get
			Return _clc_phase_t_inv_fees_remng
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_inv_fees_remng = Value
		End Set
	End Property
	Public Property clc_phase_t_inv_fees_remng_fix() As Nullable(Of Double)
		Get
			Return _clc_phase_t_inv_fees_remng_fix
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_inv_fees_remng_fix = Value
		End Set
	End Property
	Public Property clc_phase_t_inv_fees_t() As Nullable(Of Double)
		Get
			Return _clc_phase_t_inv_fees_t
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_inv_fees_t = Value
		End Set
	End Property
	Public Property clc_phase_t_inv_prcnt() As Nullable(Of Double)
		Get
			Return _clc_phase_t_inv_prcnt
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_inv_prcnt = Value
		End Set
	End Property
	Public Property clc_project_retainer_balance() As Nullable(Of Double)
		Get
			Return _clc_project_retainer_balance
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_project_retainer_balance = Value
		End Set
	End Property
	Public Property clc_t_cost() As Nullable(Of Double)
		Get
			Return _clc_t_cost
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_t_cost = Value
		End Set
	End Property
	Public Property clc_t_invoiced() As Nullable(Of Double)
		Get
			Return _clc_t_invoiced
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_t_invoiced = Value
		End Set
	End Property
	Public Property clc_t_net() As Nullable(Of Double)
		Get
			Return _clc_t_net
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_t_net = Value
		End Set
	End Property
	Public Property clc_t_profit_accrued() As Nullable(Of Double)
		Get
			Return _clc_t_profit_accrued
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_t_profit_accrued = Value
		End Set
	End Property
	Public Property clc_t_profit_cash() As Nullable(Of Double)
		Get
			Return _clc_t_profit_cash
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_t_profit_cash = Value
		End Set
	End Property
	Public Property clc_t_profitability() As Nullable(Of Double)
		Get
			Return _clc_t_profitability
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_t_profitability = Value
		End Set
	End Property
	Public Property clc_last_inv_amnt() As Nullable(Of Double)
		Get
			Return _clc_last_inv_amnt
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_last_inv_amnt = Value
		End Set
	End Property
	Public Property clc_last_inv_date() As System.DateTime
		Get
			Return _clc_last_inv_date
		End Get
		Set(ByVal Value As System.DateTime)
			_clc_last_inv_date = Value
		End Set
	End Property
	Public Property clc_t_paid() As Nullable(Of Double)
		Get
			Return _clc_t_paid
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_t_paid = Value
		End Set
	End Property
	Public Property clc_t_project_balance() As Nullable(Of Double)
		Get
			Return _clc_t_project_balance
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_t_project_balance = Value
		End Set
	End Property
	Public Property clc_phase_t_act_fees_cap() As Nullable(Of Double)
		Get
			Return _clc_phase_t_act_fees_cap
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_act_fees_cap = Value
		End Set
	End Property
	Public Property clc_phase_t_act_hrs_cap() As Nullable(Of Double)
		Get
			Return _clc_phase_t_act_hrs_cap
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_act_hrs_cap = Value
		End Set
	End Property
	Public Property clc_phase_t_act_prcnt_cap() As Nullable(Of Double)
		Get
			Return _clc_phase_t_act_prcnt_cap
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_act_prcnt_cap = Value
		End Set
	End Property
	Public Property clc_phase_t_act_rate_cap() As Nullable(Of Double)
		Get
			Return _clc_phase_t_act_rate_cap
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_act_rate_cap = Value
		End Set
	End Property
	Public Property qb_job_name() As String
		Get
			Return _qb_job_name
		End Get
		Set(ByVal Value As String)
			_qb_job_name = Value
		End Set
	End Property
	Public Property project_folder_path() As String
		Get
			Return _project_folder_path
		End Get
		Set(ByVal Value As String)
			_project_folder_path = Value
		End Set
	End Property
	Public Property clc_phase_t_bdgt_prcnt_fix() As Nullable(Of Double)
		Get
			Return _clc_phase_t_bdgt_prcnt_fix
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_bdgt_prcnt_fix = Value
		End Set
	End Property
	Public Property clc_t_credit() As Nullable(Of Double)
		Get
			Return _clc_t_credit
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_t_credit = Value
		End Set
	End Property
	Public Property clc_phase_t_act_prcnt_t() As Nullable(Of Double)
		Get
			Return _clc_phase_t_act_prcnt_t
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_act_prcnt_t = Value
		End Set
	End Property
	Public Property clc_phase_t_act_hrs_t() As Nullable(Of Double)
		Get
			Return _clc_phase_t_act_hrs_t
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_act_hrs_t = Value
		End Set
	End Property
	Public Property clc_phase_t_act_rate_t() As Nullable(Of Double)
		Get
			Return _clc_phase_t_act_rate_t
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_act_rate_t = Value
		End Set
	End Property
	Public Property clc_phase_t_act_fees_t() As Nullable(Of Double)
		Get
			Return _clc_phase_t_act_fees_t
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_act_fees_t = Value
		End Set
	End Property
	Public Property clc_phase_t_exps() As Nullable(Of Double)
		Get
			Return _clc_phase_t_exps
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_exps = Value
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
	Public Property clc_phase_t_inv_prcnt_fix() As Nullable(Of Double)
		Get
			Return _clc_phase_t_inv_prcnt_fix
		End Get
		Set(ByVal Value As Nullable(Of Double))
			_clc_phase_t_inv_prcnt_fix = Value
		End Set
	End Property
	Public Property invoice_output() As Nullable(Of Int16)
		Get
			Return _invoice_output
		End Get
		Set(ByVal Value As Nullable(Of Int16))
			_invoice_output = Value
		End Set
	End Property
	Public Property flag_use_estimated_progress() As Nullable(Of Int16)
		Get
			Return _flag_use_estimated_progress
		End Get
		Set(ByVal Value As Nullable(Of Int16))
			_flag_use_estimated_progress = Value
		End Set
	End Property
    ''' <summary>
    ''' The getter returns the same List instance the setter received, so changes made through it
    ''' are seen by every holder of that list.
    ''' </summary>
    Public Property invoiceCollecton() As List(Of Invoice)
        Get
            Return _invoiceCollecton
        End Get
        Set(ByVal value As List(Of Invoice))
            _invoiceCollecton = value
        End Set
    End Property
	''' <summary>
	''' This DataSet is rebuilt on each call to Insert_project or Update_project and holds the
	''' single-table result whose row the adapter sends back to the database.
	''' </summary>
	Private _ds_project As DataSet
	''' <summary>
	''' The adapter is bound to the session connection, so the SqlCommandBuilder below can derive
	''' INSERT and UPDATE statements from its SELECT.
	''' </summary>
	Private _da_project As SqlDataAdapter
	''' <summary>
	''' Constructing the builder over _da_project is what gives the adapter generated commands when
	''' Update is called. Without it the adapter has no InsertCommand or UpdateCommand for the
	''' changed row.
	''' </summary>
	Private _cmdBuilder As System.Data.SqlClient.SqlCommandBuilder

    ''' <summary>
    ''' Convenience overload: it opens a fresh connection from SQLNative and hands it to the
    ''' five-argument overload further down, which builds and runs the query. Use this one when no
    ''' connection is already open.
    ''' </summary>
    Public Shared Function gf_GetProjectColumnValue(ByVal selectcolumnlist As List(Of String), ByVal projectid As Guid, ByVal olclientID As Int16, ByVal contactid As Nullable(Of Guid)) As DataTable
        Try
            Dim ssql = New SQLNative
            Using _con As New SqlConnection(ssql.ConnectionString)
                ' A newly constructed SqlConnection is always Closed, so this check always opens
                ' it.
                If _con.State <> ConnectionState.Open Then _con.Open()
                ' The result is returned from inside Using. The DataTable is already filled at
                ' that point, so disposing the connection afterwards does not affect it.
                Return Project.gf_GetProjectColumnValue(selectcolumnlist, projectid, olclientID, contactid, _con)

            End Using
        Catch ex As SqlException
            ' Both Catch blocks pass the exception on to the caller without logging or translating
            ' it.
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try
    End Function


	''' <summary>
	''' Returns Project Details
	''' </summary>
	''' <returns>entire result set of specifed Company</returns>
	''' <remarks></remarks>
    Public Shared Function gf_GetClientProjects(ByVal clientid As Guid, ByVal olclientID As Int16, Optional ByVal pProjId As String = "") As DataTable
		' Builds one summary row per project of the given contact within the given ol_client_id,
		' leaving out projects whose status is Template. Each row carries two computed money
		' columns: a retainer balance and an outstanding project balance. An optional project id
		' narrows the result to that single project, and rows are ordered by project number, then
		' name.
		Try

			' SQLNative supplies the connection string. The connection is disposed at the end of
			' the Using block, after the adapter has filled the table.
			Dim ssql As New SQLNative
			Using _con As New SqlConnection(ssql.ConnectionString)

				If _con.State <> ConnectionState.Open Then _con.Open()
				Dim _cmdProject As SqlCommand = _con.CreateCommand()
				' The retainer CASE adds items paid into the retainer or drawn from it with flag 2
				' or 3. It subtracts items drawn with flag 1 or refunded from it. In SQL CASE the
				' first matching WHEN wins, so an item carrying several flags counts once.
				' Example: 500 paid in, then 200 drawn with flag 1, gives a retainer balance of
				' 300. Projects with no items get 0 through ISNULL.
				With _cmdProject
					' The left join to transaction items yields one row per item before grouping.
					' Finalized invoices are therefore pre-summed per project in a subquery and
					' read with MAX; summing them after the join would multiply the total, so 1000
					' invoiced across 3 items would become 3000, while MAX keeps 1000. The project
					' balance is that total minus payments, overpayments, credits and retainer
					' draws, with refunds counted negative: 1000 − (300 − 50) = 750. Retainer
					' draws count only when the item is not marked as a retainer refund.
					.CommandText = " Select P.project_id ,MAX(P.project_number) AS project_number,MAX(P.project_name)  AS project_name,max(status) as status," _
												  & "isnull(SUM( CASE WHEN TT.flag_payment_to_retainer =1 THEN TI.amount   " _
                                                & " WHEN TT.flag_payment_to_retainer =1 THEN TI.amount  WHEN TT.flag_payment_from_retainer = 3 OR TT.flag_payment_from_retainer = 2 THEN TI.amount " _
                                                & " WHEN TT.flag_payment_from_retainer =1  then (TI.amount*-1) WHEN TT.flag_refund_retainer=1 then  (TI.amount*-1)" _
											   & " ELSE 0 END ) ,0) as clc_project_retainer_balance,   " _
												   & "isnull( max(  I.invoice_amount),0) - " _
												   & "isnull(SUM (  CASE  WHEN  UPPER(TI.trans_type) = 'PAYMENT'     THEN  TI.amount  WHEN UPPER(TI.trans_type) = 'OVERPAYMENT' " _
												   & "THEN  TI.amount  WHEN  UPPER(TI.trans_type) = 'CREDIT' THEN  TI.amount   WHEN  UPPER(TI.trans_type) = 'REFUND'" _
												   & " THEN  TI.amount * -1  WHEN  UPPER(TI.trans_type) = 'RETAINER' AND  TT.flag_payment_from_retainer = 1 " _
												   & " AND ( TI.flag_retainer_refund IS NULL OR  TI.flag_retainer_refund = 0) THEN  TI.amount  ELSE 0  END ) ,0)  as clc_t_project_balance   " _
												   & "   From   project P Left Join " _
												   & " (SELECT SUM(I1.invoice_amount) as invoice_amount ,Project_ID " _
												   & " From Invoice I1  WHERE flag_finalized =1 Group By Project_ID) I ON I.project_id=P.project_id    " _
												   & "LEFT JOIN (transaction_table  TT  INNER JOIN transaction_items TI ON TT.trans_id=TI.trans_id )  " _
												   & "ON TI.project_id=P.project_id    WHERE  p.ol_client_id = @ol_client_id AND   p.contact_id = @contact_id AND p.status != 'Template' "
                    ' This uses the same test as the parameter block below. The SQL fragment and
                    ' the @project_id parameter must be added together, or the command would
                    ' reference an undeclared variable.
                    If pProjId <> String.Empty Then
                        .CommandText &= "AND p.project_id = @project_id "
                    End If

					' Number and name are grouped as well, so the ORDER BY below can reference
					' them directly while the SELECT still wraps them in MAX.
					.CommandText &= " Group By P.Project_ID ,p.project_number ,p.project_name"
					.CommandText &= " order by p.project_number ,p.project_name "
					.CommandType = CommandType.Text
					.Transaction = Nothing
                    .Parameters.Clear()

					' The clientid argument is bound to @contact_id, so it is matched against
					' project.contact_id, not against ol_client_id.
					.Parameters.Add(New SqlParameter("@contact_id", SqlDbType.UniqueIdentifier)).Value = clientid
                    ' The Int16 argument is sent as a SQL int and compared with p.ol_client_id.
                    .Parameters.Add(New SqlParameter("@ol_client_id", SqlDbType.Int)).Value = olclientID
                    If pProjId <> String.Empty Then
                        ' Guid.Parse throws a FormatException for text that is not a GUID, and the
                        ' generic Catch below passes it on to the caller.
                        .Parameters.Add(New SqlParameter("@project_id", SqlDbType.UniqueIdentifier)).Value = Guid.Parse(pProjId)
                    End If
				End With
				Dim _dtProject As New DataTable("projectdtl")
				Dim _daProject As New SqlDataAdapter(_cmdProject)
				' Fill runs the grouped query and loads one row per matching project into the
				' table named "projectdtl".
				_daProject.Fill(_dtProject)
				Return _dtProject
			End Using
		Catch ex As SqlException
			Throw ex
		Catch ex As Exception
			Throw ex
		End Try
    End Function

    ''' <summary>
    ''' Opens a connection of its own and then returns the result of gf_getProjectInfo, which builds
    ''' and fills through a separate connection. The returned table is the single project row, or
    ''' empty. Exceptions from either step are passed on to the caller.
    ''' </summary>
    Public Shared Function gf_getProjectInfo2(ByVal projectId As Guid) As DataTable
        Try
            Dim ssql = New SQLNative
            Using _con As New SqlConnection(ssql.ConnectionString)
                If _con.State <> ConnectionState.Open Then _con.Open()
                Return gf_getProjectInfo(projectId)
            End Using
        Catch ex As SqlException
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Gets list of active projects for user
    ''' </summary>
    ''' <returns>
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function gf_getUserProjects(ByVal user_id As Guid, Optional ByVal textfld As String = "project_name", Optional ByVal orderBy As String = "project_Name") As DataTable
        ' Returns one row per project in which the user is an active member, leaving out projects
        ' in the listed closed, template or open statuses. textfld and orderBy are inserted
        ' verbatim into the SQL, so they must be valid column expressions over Project and
        ' Project_Member. The defaults show the project name as the text and sort by it. There is
        ' no Try block, so database errors reach the caller.
        Dim ssql = New SQLNative
        Using _con As New SqlConnection(ssql.ConnectionString)

            If _con.State <> ConnectionState.Open Then _con.Open()
            Dim _cmd As SqlCommand = _con.CreateCommand()
            With _cmd
                ' The value column packs three parts into one string: the project id, the
                ' flag_use_tasks_for_time value (0 when NULL) and project_type_display (empty when
                ' NULL). The two separators differ: " |. " with spaces before the flag and "|."
                ' without spaces after it, as in "<id> |. 1|.Design". Code that splits this value
                ' has to match both. DISTINCT removes rows identical in all four selected columns.
                .CommandText = "SELECT distinct project_Name,Project_number, " & textfld _
                            & " AS text, CONVERT(VARCHAR(100), project.project_id) + ' |. ' + CONVERT(VARCHAR(5), " _
                            & "ISNULL(flag_use_tasks_for_time, 0))+ '|.'+ isnull(project_type_display,'') AS value From Project INNER JOIN Project_Member " _
                            & "ON Project.Project_ID=Project_Member.Project_ID " _
                            & " WHERE  project.status not in( 'Inactive', 'Cancelled', 'Completed','Awarded','Awarded to Competitor','Template','Open') and Project_Member.user_id= @user_id  and project_member.flag_active=1 " _
                            & " order by " & orderBy

                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Clear()
                ' Only user_id is bound as a parameter; textfld and orderBy are already part of
                ' the command text.
                .Parameters.Add(New SqlParameter("@user_id", SqlDbType.UniqueIdentifier)).Value = user_id
            End With
            Dim _dtResult As New DataTable("user_projects")
            Dim _da As New SqlDataAdapter(_cmd)
            _da.Fill(_dtResult)
            Return _dtResult
        End Using
    End Function
    ''' <summary>
    ''' Looks up the contact_id of one project through the session connection and returns it as
    ''' text. Any exception, including a failure to run the query, yields the string form of
    ''' Guid.Empty instead.
    ''' </summary>
    Public Shared Function gf_GetProjClientId(ByVal pProjId As String) As String
        Try
            ' Single quotes in the id are doubled before it is placed inside the quoted literal.
            Dim _ssql As String = "SELECT contact_id FROM project WHERE project_id ='" + Replace(pProjId, "'", "''") + "'"
            _ssql = gf_ExecuteQueryScalar(_ssql, HttpContext.Current.Session("cnGlobal"))
            Return _ssql.ToString
        Catch ex As Exception
            Return Guid.Empty.ToString
        End Try
    End Function
    ''' <summary>
    ''' Returns the contact id as stored when that contact is marked as the default contact of the
    ''' given document. Any exception yields the string form of Guid.Empty. Both ids have their
    ''' single quotes doubled before being embedded.
    ''' </summary>
    Public Shared Function gf_GetDocumentContactId(ByVal pDocId As String, ByVal pContactId As String) As String
        Try
            Dim _ssql As String = "SELECT contact_id FROM document_contact WHERE document_id ='" + Replace(pDocId, "'", "''") + "' AND contact_id='" & Replace(pContactId, "'", "''") & "' AND is_default_contact=1"
            _ssql = gf_ExecuteQueryScalar(_ssql, HttpContext.Current.Session("cnGlobal"))
            Return _ssql.ToString
        Catch ex As Exception
            Return Guid.Empty.ToString
        End Try
    End Function

    ''' <summary>
    ''' Loads every column of the project row with the given id into a table named "project"; the
    ''' result has no rows if the id does not exist. The connection is never opened explicitly:
    ''' SqlDataAdapter.Fill opens a closed connection for the duration of the fill and closes it
    ''' again.
    ''' </summary>
    Public Shared Function gf_getProjectInfo(ByVal projectId As Guid) As DataTable
		Dim ssql As New SQLNative
		Using _con As New SqlConnection(ssql.ConnectionString)
			Dim _cmd As New SqlCommand()
			_cmd = _con.CreateCommand()
			With _cmd
				.CommandText = "SELECT  * FROM project WHERE project_id=@project_id"
				.CommandType = CommandType.Text
				.Parameters.Clear()
				.Parameters.Add(New SqlParameter("@project_id", SqlDbType.UniqueIdentifier)).Value = projectId
			End With
			Dim _dtResult As New DataTable("project")
			Dim _da As New SqlDataAdapter(_cmd)
			_da.Fill(_dtResult)
			Return _dtResult
		End Using
	End Function


    ''' <summary>
    ''' Copies a project and most of its dependent rows under a fresh project id and the given
    ''' number, using a long series of INSERT ... SELECT and UPDATE statements on the session
    ''' connection. Tables whose rows point at each other are first copied with those pointers still
    ''' aimed at the source rows, then repointed by joining on a back-reference column. The
    ''' statements run one by one with no enclosing transaction, so a failure part-way keeps
    ''' whatever was already copied.
    ''' </summary>
    Public Shared Function gf_DuplicateProject(ByVal projectId As String, ByVal pNewProjectNumber As String, Optional ByRef pIsTemplateDupe As Boolean = False) As Boolean
        ' The Catch below is empty, so any exception ends the function without a Return, and it
        ' yields False, the Boolean default.
        Try
            Dim _ssql As String = ""
            ' Quotes are doubled once here; projectId is then embedded in every WHERE clause below
            ' as a quoted literal.
            projectId = Replace(projectId, "'", "''")
            Dim _sqlNewProjectNumber As String = Replace(pNewProjectNumber, "'", "''")
            ' The source project's number is read first because folder and document paths below
            ' are rewritten by replacing it with the new number.
            Dim _project_number As String = gf_ExecuteQueryScalar("SELECT Project_Number FROM Project WHERE Project_Id='" & projectId & "';", HttpContext.Current.Session("cnGlobal"))

            ' The id is generated in .NET rather than by NEWID(), so every later statement can
            ' refer to the same new project id by value.
            Dim _new_proj_id As String = Guid.NewGuid.ToString
            ' The column list and the SELECT list below are positional: each SELECT item fills the
            ' column at the same position. Adding or removing a column therefore means editing
            ' both lists at the same place.
            _ssql = "INSERT INTO project ("
            _ssql = _ssql & " project_name"
            _ssql = _ssql & " ,project_leader_id"
            _ssql = _ssql & " ,contact_id"
            _ssql = _ssql & ",status"
            _ssql = _ssql & ",project_number"
            _ssql = _ssql & ",project_id"
            _ssql = _ssql & ",ol_client_id"
            _ssql = _ssql & ",color"
            _ssql = _ssql & ",create_date"
            _ssql = _ssql & ",modify_date"
            _ssql = _ssql & ",flag_internal"
            _ssql = _ssql & ",originator_id"
            _ssql = _ssql & ",principle_id"
            _ssql = _ssql & ",flag_published"
            _ssql = _ssql & ",flag_rfp"
            _ssql = _ssql & ",flag_selected_project"
            _ssql = _ssql & ",flag_slip_approval"
            _ssql = _ssql & ",sequence_nr"
            _ssql = _ssql & ",clc_category"
            _ssql = _ssql & ",flag_billable"
            _ssql = _ssql & ",created_by_id"
            _ssql = _ssql & ",modified_by_id"
            _ssql = _ssql & ",project_type_id"
            _ssql = _ssql & ",clc_contact_name"
            _ssql = _ssql & ",clc_project_leader_name"
            _ssql = _ssql & ",clc_project_type_name"
            _ssql = _ssql & ",clc_project_principle_name"
            _ssql = _ssql & ",clc_project_name_full"
            _ssql = _ssql & ",flag_use_tasks_for_time"
            _ssql = _ssql & ",flag_inherit_job_code_phases"
            _ssql = _ssql & ",flag_set_budget_by_percent"
            _ssql = _ssql & ",user_total_budget_fees"
            _ssql = _ssql & ",flag_set_rate"
            _ssql = _ssql & ",folder"
            _ssql = _ssql & ",clc_slip_status_icon"
            _ssql = _ssql & ",flag_slips_unbilled"
            _ssql = _ssql & ",flag_slips_unapproved"
            _ssql = _ssql & ",flag_slips_onhold"
            _ssql = _ssql & ",clc_inv_mthd"
            _ssql = _ssql & ",flag_slips_incomplete"
            _ssql = _ssql & ",quickview_type"
            _ssql = _ssql & ",quickview_services"
            _ssql = _ssql & ",department"
            _ssql = _ssql & ",project_type_display"
            _ssql = _ssql & ",clc_code_t_act_fees"
            _ssql = _ssql & ",clc_code_t_act_hrs"
            _ssql = _ssql & ",clc_code_t_act_fees_add"
            _ssql = _ssql & ",clc_code_t_act_hrs_add"
            _ssql = _ssql & ",clc_code_t_act_prcntg"
            _ssql = _ssql & ",clc_code_t_act_prcntg_add"
            _ssql = _ssql & ",clc_code_t_act_rate"
            _ssql = _ssql & ",clc_code_tot_act_rate_add"
            _ssql = _ssql & ",clc_code_t_bgt_fees_fix"
            _ssql = _ssql & ",clc_code_t_bdgt_hrs"
            _ssql = _ssql & ",clc_code_t_bdgt_fees_fix_add"
            _ssql = _ssql & ",clc_code_t_bdgt_hrs_add"
            _ssql = _ssql & ",clc_code_t_bgt_rate"
            _ssql = _ssql & ",clc_code_t_bdgt_rate_add"
            _ssql = _ssql & ",clc_code_t_inv_fees"
            _ssql = _ssql & ",clc_code_t_inv_hrs"
            _ssql = _ssql & ",clc_code_t_inv_fees_add"
            _ssql = _ssql & ",clc_code_t_inv_hrs_add"
            _ssql = _ssql & ",clc_code_t_inv_prcnt"
            _ssql = _ssql & ",clc_code_t_inv_prcnt_add"
            _ssql = _ssql & ",clc_code_t_inv_remng"
            _ssql = _ssql & ",clc_code_t_inv_remng_add"
            _ssql = _ssql & ",clc_flag_draft_invoice_exists"
            _ssql = _ssql & ",clc_inv_t_bill_fees"
            _ssql = _ssql & ",clc_inv_t_bill_prcnt"
            _ssql = _ssql & ",clc_phase_t_act_fees"
            _ssql = _ssql & ",clc_phase_t_act_hrs"
            _ssql = _ssql & ",clc_phase_t_act_prcnt"
            _ssql = _ssql & ",clc_phase_t_act_rate"
            _ssql = _ssql & ",clc_t_prcnt_phase_compl"
            _ssql = _ssql & ",clc_phase_t_bgt_fees_fix"
            _ssql = _ssql & ",clc_phase_t_bgt_fees_hrly"
            _ssql = _ssql & ",clc_phase_t_bgt_fees_t"
            _ssql = _ssql & ",clc_phase_t_bgt_hrs"
            _ssql = _ssql & ",clc_phase_t_bgt_prcnt"
            _ssql = _ssql & ",clc_phase_t_bdgt_rate"
            _ssql = _ssql & ",clc_phase_t_inv_fees_fix"
            _ssql = _ssql & ",clc_phase_t_inv_fees_hrly"
            _ssql = _ssql & ",clc_phase_t_inv_fees_remng"
            _ssql = _ssql & ",clc_phase_t_inv_fees_remng_fix"
            _ssql = _ssql & ",clc_phase_t_inv_fees_t"
            _ssql = _ssql & ",clc_phase_t_inv_prcnt"
            _ssql = _ssql & ",clc_project_retainer_balance"
            _ssql = _ssql & ",clc_t_cost"
            _ssql = _ssql & ",clc_t_invoiced"
            _ssql = _ssql & ",clc_t_net"
            _ssql = _ssql & ",clc_t_profit_accrued"
            _ssql = _ssql & ",clc_t_profit_cash"
            _ssql = _ssql & ",clc_t_profitability"
            _ssql = _ssql & ",clc_last_inv_amnt"
            _ssql = _ssql & ",clc_last_inv_date"
            _ssql = _ssql & ",clc_t_paid"
            _ssql = _ssql & ",clc_t_project_balance"
            _ssql = _ssql & ",clc_phase_t_act_fees_cap"
            _ssql = _ssql & ",clc_phase_t_act_hrs_cap"
            _ssql = _ssql & ",clc_phase_t_act_prcnt_cap"
            _ssql = _ssql & ",clc_phase_t_act_rate_cap"
            _ssql = _ssql & ",qb_job_name"
            _ssql = _ssql & ",project_folder_path"
            _ssql = _ssql & ",clc_phase_t_bdgt_prcnt_fix"
            _ssql = _ssql & ",clc_t_credit"
            _ssql = _ssql & ",clc_phase_t_act_prcnt_t"
            _ssql = _ssql & ",clc_phase_t_act_hrs_t"
            _ssql = _ssql & ",clc_phase_t_act_rate_t"
            _ssql = _ssql & ",clc_phase_t_act_fees_t"
            _ssql = _ssql & ",clc_phase_t_exps"
            _ssql = _ssql & ",qblinkid"
            _ssql = _ssql & ",clc_phase_t_inv_prcnt_fix"
            _ssql = _ssql & ",invoice_output"
            _ssql = _ssql & ",flag_use_estimated_progress) "

            'Values
            _ssql = _ssql & "SELECT "
            ' The copy starts with a placeholder name; the full-name column gets the same
            ' placeholder further down.
            _ssql = _ssql & "'Edit Project Name'"

            _ssql = _ssql & ",project_leader_id"
            _ssql = _ssql & ", contact_id"
            ' A normal copy keeps the source status; a copy made from a template is always set to
            ' 'Active'.
            If Not pIsTemplateDupe Then
                _ssql = _ssql & ",status"
            Else
                _ssql = _ssql & ",'Active'"
            End If
            ' The new number goes in with its single quotes already doubled.
            _ssql = _ssql & ",'" & _sqlNewProjectNumber & "'"

            _ssql = _ssql & ",'" & _new_proj_id & "'"
            _ssql = _ssql & ",ol_client_id"
            _ssql = _ssql & ",color"
            ' Create and modify dates are set to the current time as formatted by gf_GetMeDate,
            ' not copied from the source.
            _ssql = _ssql & ",'" & gf_GetMeDate(Date.Now) & "'"
            _ssql = _ssql & ",'" & gf_GetMeDate(Date.Now) & "'"

            _ssql = _ssql & ",flag_internal"
            _ssql = _ssql & ",originator_id"
            _ssql = _ssql & ",principle_id"
            _ssql = _ssql & ",flag_published"
            _ssql = _ssql & ",flag_rfp"
            _ssql = _ssql & ",flag_selected_project"
            _ssql = _ssql & ",flag_slip_approval"
            _ssql = _ssql & ",sequence_nr"
            _ssql = _ssql & ",clc_category"
            _ssql = _ssql & ",flag_billable"
            ' Created-by and modified-by both become the current session user, taken from
            ' Session("gs_user_id").
            _ssql += ",'" & HttpContext.Current.Session("gs_user_id") & "'"

            _ssql += ",'" & HttpContext.Current.Session("gs_user_id") & "'"

            _ssql = _ssql & ",project_type_id"
            _ssql = _ssql & ",clc_contact_name"
            _ssql = _ssql & ",clc_project_leader_name"
            _ssql = _ssql & ",clc_project_type_name"
            _ssql = _ssql & ",clc_project_principle_name"
            _ssql = _ssql & ",'Edit Project Name'"
            _ssql = _ssql & ",flag_use_tasks_for_time"
            _ssql = _ssql & ",flag_inherit_job_code_phases"
            _ssql = _ssql & ",flag_set_budget_by_percent"
            _ssql = _ssql & ",user_total_budget_fees"
            _ssql = _ssql & ",flag_set_rate"

            ' REPLACE changes every occurrence of the old number inside the folder text. With old
            ' number 1005 and new number 1006, a folder ending in "\1005" becomes one ending in
            ' "\1006". A folder that does not contain the old number is copied unchanged.
            _ssql = _ssql & ",REPLACE(folder,'" & _project_number & "','" & _sqlNewProjectNumber & "')"
            _ssql = _ssql & ",clc_slip_status_icon"
            _ssql = _ssql & ",flag_slips_unbilled"
            _ssql = _ssql & ",flag_slips_unapproved"
            _ssql = _ssql & ",flag_slips_onhold"
            _ssql = _ssql & ",clc_inv_mthd"
            _ssql = _ssql & ",flag_slips_incomplete"
            _ssql = _ssql & ",quickview_type"
            _ssql = _ssql & ",quickview_services"
            _ssql = _ssql & ",department"
            _ssql = _ssql & ",project_type_display"
            _ssql = _ssql & ",clc_code_t_act_fees"
            _ssql = _ssql & ",clc_code_t_act_hrs"
            _ssql = _ssql & ",clc_code_t_act_fees_add"
            _ssql = _ssql & ",clc_code_t_act_hrs_add"
            _ssql = _ssql & ",clc_code_t_act_prcntg"
            _ssql = _ssql & ",clc_code_t_act_prcntg_add"
            _ssql = _ssql & ",clc_code_t_act_rate"
            _ssql = _ssql & ",clc_code_tot_act_rate_add"
            _ssql = _ssql & ",clc_code_t_bgt_fees_fix"
            _ssql = _ssql & ",clc_code_t_bdgt_hrs"
            _ssql = _ssql & ",clc_code_t_bdgt_fees_fix_add"
            _ssql = _ssql & ",clc_code_t_bdgt_hrs_add"
            _ssql = _ssql & ",clc_code_t_bgt_rate"
            _ssql = _ssql & ",clc_code_t_bdgt_rate_add"
            _ssql = _ssql & ",clc_code_t_inv_fees"
            _ssql = _ssql & ",clc_code_t_inv_hrs"
            _ssql = _ssql & ",clc_code_t_inv_fees_add"
            _ssql = _ssql & ",clc_code_t_inv_hrs_add"
            _ssql = _ssql & ",clc_code_t_inv_prcnt"
            _ssql = _ssql & ",clc_code_t_inv_prcnt_add"
            _ssql = _ssql & ",clc_code_t_inv_remng"
            _ssql = _ssql & ",clc_code_t_inv_remng_add"
            _ssql = _ssql & ",clc_flag_draft_invoice_exists"
            _ssql = _ssql & ",clc_inv_t_bill_fees"
            _ssql = _ssql & ",clc_inv_t_bill_prcnt"
            _ssql = _ssql & ",clc_phase_t_act_fees"
            _ssql = _ssql & ",clc_phase_t_act_hrs"
            _ssql = _ssql & ",clc_phase_t_act_prcnt"
            _ssql = _ssql & ",clc_phase_t_act_rate"
            _ssql = _ssql & ",clc_t_prcnt_phase_compl"
            _ssql = _ssql & ",clc_phase_t_bgt_fees_fix"
            _ssql = _ssql & ",clc_phase_t_bgt_fees_hrly"
            _ssql = _ssql & ",clc_phase_t_bgt_fees_t"
            _ssql = _ssql & ",clc_phase_t_bgt_hrs"
            _ssql = _ssql & ",clc_phase_t_bgt_prcnt"
            _ssql = _ssql & ",clc_phase_t_bdgt_rate"
            _ssql = _ssql & ",clc_phase_t_inv_fees_fix"
            _ssql = _ssql & ",clc_phase_t_inv_fees_hrly"
            _ssql = _ssql & ",clc_phase_t_inv_fees_remng"
            _ssql = _ssql & ",clc_phase_t_inv_fees_remng_fix"
            _ssql = _ssql & ",clc_phase_t_inv_fees_t"
            _ssql = _ssql & ",clc_phase_t_inv_prcnt"
            ' The retainer balance is reset to 0 for the copy instead of being copied.
            _ssql = _ssql & ",0"
            _ssql = _ssql & ",clc_t_cost"
            _ssql = _ssql & ",clc_t_invoiced"
            _ssql = _ssql & ",clc_t_net"
            _ssql = _ssql & ",clc_t_profit_accrued"
            _ssql = _ssql & ",clc_t_profit_cash"
            _ssql = _ssql & ",clc_t_profitability"
            _ssql = _ssql & ",clc_last_inv_amnt"
            _ssql = _ssql & ",clc_last_inv_date"
            _ssql = _ssql & ",clc_t_paid"
            _ssql = _ssql & ",clc_t_project_balance"
            _ssql = _ssql & ",clc_phase_t_act_fees_cap"
            _ssql = _ssql & ",clc_phase_t_act_hrs_cap"
            _ssql = _ssql & ",clc_phase_t_act_prcnt_cap"
            _ssql = _ssql & ",clc_phase_t_act_rate_cap"
            _ssql = _ssql & ",qb_job_name"
            _ssql = _ssql & ",project_folder_path"
            _ssql = _ssql & ",clc_phase_t_bdgt_prcnt_fix"
            _ssql = _ssql & ",clc_t_credit"
            _ssql = _ssql & ",clc_phase_t_act_prcnt_t"
            _ssql = _ssql & ",clc_phase_t_act_hrs_t"
            _ssql = _ssql & ",clc_phase_t_act_rate_t"
            _ssql = _ssql & ",clc_phase_t_act_fees_t"
            _ssql = _ssql & ",clc_phase_t_exps"
            ' qblinkid is not carried over; the copy starts with NULL.
            _ssql = _ssql & ",NULL"
            _ssql = _ssql & ",clc_phase_t_inv_prcnt_fix"
            _ssql = _ssql & ",invoice_output"
            _ssql = _ssql & ",flag_use_estimated_progress "

            ' One row is inserted when the source id exists and none when it does not; every later
            ' statement still runs either way.
            _ssql = _ssql & "FROM project WHERE Project_Id='" & projectId & "';"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

            'project_address
            _ssql = "INSERT INTO Project_Address ("
            ' Address rows of the source are copied onto the new project id, keeping ol_client_id
            ' and every address field.
            _ssql = _ssql & " project_address_id"
            _ssql = _ssql & ",project_id"
            _ssql = _ssql & ",ol_client_id"
            _ssql = _ssql & ",project_address1"
            _ssql = _ssql & ",project_address2"
            _ssql = _ssql & ",project_city"
            _ssql = _ssql & ",project_status"
            _ssql = _ssql & ",project_zip"
            _ssql = _ssql & ",project_state"
            _ssql = _ssql & ",project_country) "

            _ssql = _ssql & "SELECT "
            _ssql = _ssql & "'" & Guid.NewGuid.ToString & "'"
            _ssql = _ssql & ",'" & _new_proj_id & "'"
            _ssql = _ssql & ",ol_client_id"
            _ssql = _ssql & ",project_address1"
            _ssql = _ssql & ",project_address2"
            _ssql = _ssql & ",project_city"
            _ssql = _ssql & ",project_status"
            _ssql = _ssql & ",project_zip"
            _ssql = _ssql & ",project_state"
            _ssql = _ssql & ",project_country "

            _ssql = _ssql & "FROM Project_Address WHERE Project_Id='" & projectId & "';"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

			'project_member
			_ssql = "INSERT INTO project_member ("
			' Members are copied with fresh ids from NEWID(), keeping the same user, role, rate
			' and flags. Their time and expense totals and qblinkid are cleared, and the create
			' and modify data are set to now and to the session user.
			_ssql = _ssql & "project_member_id"
			_ssql = _ssql & ",project_team_id"
			_ssql = _ssql & ",role_id"
			_ssql = _ssql & ",ol_client_id"
			_ssql = _ssql & ",shuffle"
			_ssql = _ssql & " ,sort_order"
			_ssql = _ssql & ",bill_rate"
			_ssql = _ssql & ",flag_active"
			_ssql = _ssql & ",flag_approve_slips"
			_ssql = _ssql & " ,flag_use_for_proposal"
			_ssql = _ssql & " ,user_bio"
			_ssql = _ssql & " ,user_id"
			_ssql = _ssql & " ,project_id"
			_ssql = _ssql & ",user_photo"
			_ssql = _ssql & ",clc_total_amount_time"
			_ssql = _ssql & ",clc_total_hours_time"
			_ssql = _ssql & ",clc_total_amount_expense"
			_ssql = _ssql & " ,clc_total_hours_expense"
            _ssql = _ssql & " ,create_date"
            _ssql = _ssql & " ,modify_date"
			_ssql = _ssql & ",created_by_id"
			_ssql = _ssql & " ,modified_by_id"
			_ssql = _ssql & " ,member_role"
			_ssql = _ssql & ",qblinkid) "


			_ssql = _ssql & "SELECT "
			_ssql = _ssql & "NEWID()"
			_ssql = _ssql & ",project_team_id"
			_ssql = _ssql & ",role_id"
			_ssql = _ssql & ",ol_client_id"
			_ssql = _ssql & ",shuffle"
			_ssql = _ssql & " ,sort_order"
			_ssql = _ssql & ",bill_rate"
			_ssql = _ssql & ",flag_active"
			_ssql = _ssql & ",flag_approve_slips"
			_ssql = _ssql & " ,flag_use_for_proposal"
			_ssql = _ssql & " ,user_bio"
			_ssql = _ssql & " ,user_id"
            _ssql = _ssql & ",'" & _new_proj_id & "'"
			_ssql = _ssql & ",user_photo"
			_ssql = _ssql & ",NULL"
			_ssql = _ssql & ",NULL"
			_ssql = _ssql & ",NULL"
			_ssql = _ssql & ",NULL"
            _ssql = _ssql & ",'" & gf_GetMeDate(Date.Now) & "'"
            _ssql = _ssql & ",'" & gf_GetMeDate(Date.Now) & "'"

            _ssql += ",'" & HttpContext.Current.Session("gs_user_id") & "'"

            _ssql += ",'" & HttpContext.Current.Session("gs_user_id") & "'"

			_ssql = _ssql & ",member_role"
			_ssql = _ssql & ",NULL "

			_ssql = _ssql & "FROM project_member WHERE Project_Id='" & projectId & "';"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)


			'project_contact
			_ssql = "INSERT INTO project_contact ("
			' Contacts are copied with fresh ids, the new project number is written into their
			' project_number column, and qblinkid is cleared.
			_ssql = _ssql & "project_contact_id"
			_ssql = _ssql & ",is_active"
			_ssql = _ssql & ",contact_id"
			_ssql = _ssql & " ,is_default"
			_ssql = _ssql & ",project_number"
			_ssql = _ssql & ",project_id"
			_ssql = _ssql & ",contact_role"
			_ssql = _ssql & " ,sort_order"
			_ssql = _ssql & " ,shuffle"
			_ssql = _ssql & ",ol_client_id"
			_ssql = _ssql & ",role_id"
			_ssql = _ssql & ",qblinkid) "


			_ssql = _ssql & "SELECT "
			_ssql = _ssql & "NEWID()"
			_ssql = _ssql & ",is_active"
			_ssql = _ssql & ",contact_id"
			_ssql = _ssql & " ,is_default"
			_ssql = _ssql & ",'" & _sqlNewProjectNumber & "'"
            _ssql = _ssql & ",'" & _new_proj_id & "'"
			_ssql = _ssql & ",contact_role"
			_ssql = _ssql & " ,sort_order"
			_ssql = _ssql & " ,shuffle"
			_ssql = _ssql & ",ol_client_id"
			_ssql = _ssql & ",role_id"
			_ssql = _ssql & ",NULL "

			_ssql = _ssql & "FROM project_contact WHERE Project_Id='" & projectId & "';"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

			'project_phase
			_ssql = "INSERT INTO project_phase ("
			' Phases are copied with new ids, and each copy's pref_phase_id is set to the id of
			' the phase it came from. That back-reference is what later UPDATE statements join on
			' to repoint parent_id, task phase ids and phase/job-code links. It is overwritten
			' near the end of the method, so those updates must run before that point.
			_ssql = _ssql & "project_phase_id "
			_ssql = _ssql & ",flag_active"
			_ssql = _ssql & ",hourly_fee"
			_ssql = _ssql & ",flag_hourly_cap"
			_ssql = _ssql & ",flag_hourly_fee"
			_ssql = _ssql & ",phase_name"
			_ssql = _ssql & ",project_id"
			_ssql = _ssql & ",flag_show_on_invoice"
			_ssql = _ssql & ",sort_order"
			_ssql = _ssql & ",shuffle"
			_ssql = _ssql & ",phase_type"
			_ssql = _ssql & ",ol_client_id"
			_ssql = _ssql & ",parent_id"
			_ssql = _ssql & ",pref_phase_id"
			_ssql = _ssql & ",flag_tasks_loaded"
			_ssql = _ssql & ",budget_fees_hourly"
			_ssql = _ssql & ",budget_fees_fixed"
			_ssql = _ssql & ",budget_hours"
			_ssql = _ssql & ",clc_actual_fees_total"
			_ssql = _ssql & ",clc_actual_hours"
			_ssql = _ssql & ",clc_budget_hours"
			_ssql = _ssql & ",clc_variance_hours"
			_ssql = _ssql & ",clc_variance_fees_total"
			_ssql = _ssql & ",clc_budget_fees_fixed"
			_ssql = _ssql & ",node_expanded"
			_ssql = _ssql & ",node_last_child"
			_ssql = _ssql & ",node_has_children"
			_ssql = _ssql & ",node_is_parent"
			_ssql = _ssql & ",clc_actual_percent"
			_ssql = _ssql & ",clc_actual_rate"
			_ssql = _ssql & ",clc_budget_fees_hourly"
			_ssql = _ssql & ",clc_budget_percent"
			_ssql = _ssql & ",clc_invoiced_fees_fixed"
			_ssql = _ssql & ",clc_invoiced_fees_hourly"
			_ssql = _ssql & ",clc_invoiced_fees_remaining"
			_ssql = _ssql & ",clc_invoiced_percent"
			_ssql = _ssql & ",clc_budget_rate"
			_ssql = _ssql & ",clc_node_symbol"
			_ssql = _ssql & ",clc_node_type"
			_ssql = _ssql & ",clc_budget_fees_total"
			_ssql = _ssql & ",budget_percent"
			_ssql = _ssql & ",budget_rate"
			_ssql = _ssql & ",invoice_bill_percent"
			_ssql = _ssql & ",invoice_bill_fees"
			_ssql = _ssql & ",clc_invoiced_fees_remaining_t"
			_ssql = _ssql & ",clc_invoice_bill_fees"
			_ssql = _ssql & ",clc_invoice_bill_percent"
			_ssql = _ssql & ",node_expanded_for_billing"
			_ssql = _ssql & ",clc_qv_cost"
			_ssql = _ssql & ",clc_qv_remaining"
			_ssql = _ssql & ",clc_qv_billed"
			_ssql = _ssql & ",clc_actual_hours_cap"
			_ssql = _ssql & ",clc_tasks_actual_hours"
			_ssql = _ssql & ",clc_tasks_budget_hours"
			_ssql = _ssql & ",clc_tasks_percent"
			_ssql = _ssql & ",clc_actual_fees_total_cap"
			_ssql = _ssql & ",clc_budget_percent_fixed"
			_ssql = _ssql & ",clc_quickview_bars"
			_ssql = _ssql & ",clc_expenses"
			_ssql = _ssql & ",clc_t_bdgt_hrs_compl_tsks"
			_ssql = _ssql & ",invoiced_amount_matrix"
			_ssql = _ssql & ",invoiced_amount_time"
			_ssql = _ssql & ",clc_actual_percent_cap"
			_ssql = _ssql & ",qblinkid"
			_ssql = _ssql & ",clc_display_phasename"
			_ssql = _ssql & ",clc_actual_fees_cap_hrly"
			_ssql = _ssql & ",clc_actual_hours_cap_hrly"
			_ssql = _ssql & ",clc_actual_percent_cap_hrly"
			_ssql = _ssql & ",parent_id_copy"
            _ssql = _ssql & ",clc_expenses_reimb"
            _ssql = _ssql & ",clc_invoiced_fees_add"
            _ssql = _ssql & ",modify_date"
            _ssql = _ssql & ",clc_tasks_percent_estimated, invoice_sort_order, node_level) "

			_ssql = _ssql & "SELECT "
			_ssql = _ssql & "NEWID()"
			_ssql = _ssql & ",flag_active"
			_ssql = _ssql & ",hourly_fee"
			_ssql = _ssql & ",flag_hourly_cap"
			_ssql = _ssql & ",flag_hourly_fee"
			_ssql = _ssql & ",phase_name"
            _ssql = _ssql & ",'" & _new_proj_id & "'"
			_ssql = _ssql & ",flag_show_on_invoice"
			_ssql = _ssql & ",sort_order"
			_ssql = _ssql & ",shuffle"
			_ssql = _ssql & ",phase_type"
			_ssql = _ssql & ",ol_client_id"
			_ssql = _ssql & ",parent_id"
			' This item fills pref_phase_id, so the copy remembers the id of its source phase.
			_ssql = _ssql & ",project_phase_id"
			_ssql = _ssql & ",flag_tasks_loaded"
			_ssql = _ssql & ",budget_fees_hourly"
			_ssql = _ssql & ",budget_fees_fixed"
			_ssql = _ssql & ",budget_hours"
			' Actual fees and hours start empty; the budget columns are copied.
			_ssql = _ssql & ",NULL"
			_ssql = _ssql & ",NULL"
			_ssql = _ssql & ",clc_budget_hours"
			_ssql = _ssql & ",clc_variance_hours"
			_ssql = _ssql & ",clc_variance_fees_total"
			_ssql = _ssql & ",clc_budget_fees_fixed"
			_ssql = _ssql & ",node_expanded"
			_ssql = _ssql & ",node_last_child"
			_ssql = _ssql & ",node_has_children"
			_ssql = _ssql & ",node_is_parent"
			_ssql = _ssql & ",clc_actual_percent"
			_ssql = _ssql & ",NULL"  'clc_actual_rate
			_ssql = _ssql & ",clc_budget_fees_hourly"
			_ssql = _ssql & ",clc_budget_percent"
			_ssql = _ssql & ",NULL"  'clc_invoiced_fees_fixed
			_ssql = _ssql & ",NULL"  'clc_invoiced_fees_hourly
			_ssql = _ssql & ",clc_invoiced_fees_remaining"
			_ssql = _ssql & ",NULL"  'clc_invoiced_percent
			_ssql = _ssql & ",clc_budget_rate"
			_ssql = _ssql & ",clc_node_symbol"
			_ssql = _ssql & ",clc_node_type"
			_ssql = _ssql & ",clc_budget_fees_total"
			_ssql = _ssql & ",budget_percent"
			_ssql = _ssql & ",budget_rate"
			_ssql = _ssql & ",NULL"  'invoice_bill_percent
			_ssql = _ssql & ",NULL"  'invoice_bill_fees
			_ssql = _ssql & ",clc_invoiced_fees_remaining_t"
			_ssql = _ssql & ",NULL"  'clc_invoice_bill_fees
			_ssql = _ssql & ",NULL"  'clc_invoice_bill_percent
			_ssql = _ssql & ",node_expanded_for_billing"
			_ssql = _ssql & ",clc_qv_cost"
			_ssql = _ssql & ",clc_qv_remaining"
			_ssql = _ssql & ",clc_qv_billed"
			_ssql = _ssql & ",NULL" 'clc_actual_hours_cap
			_ssql = _ssql & ",clc_tasks_actual_hours"
			_ssql = _ssql & ",clc_tasks_budget_hours"
			' Task percentages in the copy start at 0.
			_ssql = _ssql & ",0 as clc_tasks_percent"
			_ssql = _ssql & ",NULL" 'clc_actual_fees_total_cap
			_ssql = _ssql & ",clc_budget_percent_fixed"
			_ssql = _ssql & ",clc_quickview_bars"
			_ssql = _ssql & ",clc_expenses"
			_ssql = _ssql & ",clc_t_bdgt_hrs_compl_tsks"
			_ssql = _ssql & ",invoiced_amount_matrix"
			_ssql = _ssql & ",invoiced_amount_time"
            _ssql = _ssql & ",NULL" 'clc_actual_percent_cap
            _ssql = _ssql & ",NULL" 'qblinkid
            _ssql = _ssql & ",clc_display_phasename"
            _ssql = _ssql & ",NULL" 'clc_actual_fees_cap_hrly
			_ssql = _ssql & ",NULL" 'clc_actual_hours_cap_hrly
			_ssql = _ssql & ",NULL" 'clc_actual_percent_cap_hrly
			_ssql = _ssql & ",parent_id_copy"
            _ssql = _ssql & ",clc_expenses_reimb"
            _ssql = _ssql & ",clc_invoiced_fees_add"
            _ssql = _ssql & ",'" & gf_GetMeDate(Date.Now) & "'"
            _ssql = _ssql & ",0 as clc_tasks_percent_estimated, invoice_sort_order, node_level "

            _ssql = _ssql & "FROM project_phase WHERE Project_Id='" & projectId & "';"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)


            ' After the insert, a copied phase's parent_id still holds the source parent's id.
            ' Joining on PT.pref_phase_id finds the copied parent, whose pref_phase_id is that
            ' same source id, and its new id is put in place. Example: source child C under parent
            ' P becomes C' with parent_id = P; since P' has pref_phase_id = P, C'.parent_id
            ' becomes P'.
            _ssql = "UPDATE project_phase "
            _ssql = _ssql & "SET parent_id = PT.project_phase_id FROM project_phase INNER JOIN project_phase "
            _ssql = _ssql & "PT ON project_phase.parent_id = PT.pref_phase_id WHERE project_phase.project_id = '" & _new_proj_id & "'"

            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

			'project_job_code
			_ssql = "INSERT INTO project_job_code ("
			' Job codes follow the same pattern as phases. They get new ids, pref_job_code_id
			' holds the source job code's id, and qblinkid and both QBAccountId columns are
			' cleared.
			_ssql = _ssql & "project_job_code_id"
			_ssql = _ssql & ",flag_active"
			_ssql = _ssql & ",bill_rate"
			_ssql = _ssql & ",budget_fees"
			_ssql = _ssql & ",budget_hours"
			_ssql = _ssql & ",flag_cap"
			_ssql = _ssql & ",project_id"
			_ssql = _ssql & ",sort_order"
			_ssql = _ssql & ",shuffle"
			_ssql = _ssql & ",ol_client_id"
			_ssql = _ssql & ",job_code_name"
			_ssql = _ssql & ",parent_id"
			_ssql = _ssql & ",pref_job_code_id"
			_ssql = _ssql & ",node_expanded"
			_ssql = _ssql & ",node_has_children"
			_ssql = _ssql & ",node_last_child"
			_ssql = _ssql & ",node_is_parent"
			_ssql = _ssql & ",clc_actual_fees"
			_ssql = _ssql & ",clc_actual_hours"
			_ssql = _ssql & ",clc_actual_percent"
			_ssql = _ssql & ",clc_actual_rate"
			_ssql = _ssql & ",clc_budget_rate"
			_ssql = _ssql & ",clc_invoiced_fees"
			_ssql = _ssql & ",clc_invoiced_percent"
			_ssql = _ssql & ",clc_invoiced_remaining"
			_ssql = _ssql & ",budget_rate"
			_ssql = _ssql & ",tax_slipspecific_rate"
			_ssql = _ssql & ",tax_tworates_userate1"
			_ssql = _ssql & ",tax_tworates_userate2"
			_ssql = _ssql & ",clc_qv_cost"
			_ssql = _ssql & ",clc_qv_billed"
			_ssql = _ssql & ",clc_qv_remaining"
			_ssql = _ssql & ",clc_budget_hours"
			_ssql = _ssql & ",clc_budget_fees"
			_ssql = _ssql & ",clc_quickview_bars"
            _ssql = _ssql & ",qblinkid"
            _ssql = _ssql & ",clc_display_jobcodename"
            _ssql = _ssql & ",parent_id_copy"
            _ssql = _ssql & ",modify_date"
            _ssql = _ssql & ",QBAccountId1"
            _ssql = _ssql & ",QBAccountId2) "



			_ssql = _ssql & "SELECT "
			_ssql = _ssql & "NEWID()"
			_ssql = _ssql & ",flag_active"
			_ssql = _ssql & ",bill_rate"
			_ssql = _ssql & ",budget_fees"
			_ssql = _ssql & ",budget_hours"
            _ssql = _ssql & ",flag_cap"
            _ssql = _ssql & ",'" & _new_proj_id & "'"
			_ssql = _ssql & ",sort_order"
			_ssql = _ssql & ",shuffle"
			_ssql = _ssql & ",ol_client_id"
			_ssql = _ssql & ",job_code_name"
			_ssql = _ssql & ",parent_id"
			' This item fills pref_job_code_id with the source job code's id.
			_ssql = _ssql & ",project_job_code_id"
			_ssql = _ssql & ",node_expanded"
			_ssql = _ssql & ",node_has_children"
			_ssql = _ssql & ",node_last_child"
			_ssql = _ssql & ",node_is_parent"
			_ssql = _ssql & ",clc_actual_fees"
			_ssql = _ssql & ",clc_actual_hours"
			_ssql = _ssql & ",clc_actual_percent"
			_ssql = _ssql & ",clc_actual_rate"
			_ssql = _ssql & ",clc_budget_rate"
			_ssql = _ssql & ",clc_invoiced_fees"
			_ssql = _ssql & ",clc_invoiced_percent"
			_ssql = _ssql & ",clc_invoiced_remaining"
			_ssql = _ssql & ",budget_rate"
			_ssql = _ssql & ",tax_slipspecific_rate"
			_ssql = _ssql & ",tax_tworates_userate1"
			_ssql = _ssql & ",tax_tworates_userate2"
			_ssql = _ssql & ",clc_qv_cost"
			_ssql = _ssql & ",clc_qv_billed"
			_ssql = _ssql & ",clc_qv_remaining"
			_ssql = _ssql & ",clc_budget_hours"
			_ssql = _ssql & ",clc_budget_fees"
            _ssql = _ssql & ",clc_quickview_bars"
            _ssql = _ssql & ",NULL" 'qblinkid
            _ssql = _ssql & ",clc_display_jobcodename"
            _ssql = _ssql & ",parent_id_copy"
            _ssql = _ssql & ",'" & gf_GetMeDate(Date.Now) & "'"
            _ssql = _ssql & ",NULL" 'QBAccountId1
            _ssql = _ssql & ",NULL " 'QBAccountId2

            _ssql = _ssql & "FROM project_job_code WHERE Project_Id='" & projectId & "';"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

			' Repoints parent_id of the copied job codes from source ids to copied ids by matching
			' the source id against pref_job_code_id, as done for phases.
			_ssql = "UPDATE project_job_code "
			_ssql = _ssql & "SET parent_id = PT.project_job_code_id FROM project_job_code INNER JOIN project_job_code "
			_ssql = _ssql & "PT ON project_job_code.parent_id = PT.pref_job_code_id WHERE project_job_code.project_id = '" & _new_proj_id & "'"

            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

			'project_phase_job_code
			_ssql = "INSERT INTO project_phase_job_code ("
			_ssql = _ssql & "project_phase_job_code_id "
			_ssql = _ssql & " ,project_phase_id"
			_ssql = _ssql & ",project_job_code_id"
			_ssql = _ssql & ",ol_client_id) "


			' The phase/job-code links of the source project's phases are copied while still
			' pointing at the source phase and the source job code. The literal 99 written into
			' ol_client_id marks these new rows so the next two UPDATEs can find them. The second
			' of those UPDATEs replaces it with the phase's own ol_client_id.
			_ssql = _ssql & "SELECT "
			_ssql = _ssql & "NEWID()"
			_ssql = _ssql & ",project_phase_job_code.project_phase_id"
			_ssql = _ssql & " ,project_job_code_id"
			_ssql = _ssql & ",99 "

            _ssql = _ssql & "FROM project_phase inner join project_phase_job_code ON project_phase.[project_phase_id]=project_phase_job_code.project_phase_id "
            _ssql = _ssql & "WHERE Project_Id='" & projectId & "';"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)


			' Repoints the marked links to the copied job code, found as the job code whose
			' pref_job_code_id equals the source job code id. This must run before the next
			' UPDATE, which clears the 99 marker.
			_ssql = "UPDATE project_phase_job_code "
			_ssql = _ssql & "SET project_job_code_id = project_job_code.project_job_code_id FROM project_job_code INNER JOIN project_phase_job_code "
			_ssql = _ssql & "PT ON PT.project_job_code_id = project_job_code.pref_job_code_id WHERE PT.ol_client_id = 99"

            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

			' Repoints the marked links to the copied phase and copies that phase's ol_client_id
			' into the link, which removes the 99 marker.
			_ssql = "UPDATE project_phase_job_code "
			_ssql = _ssql & "SET project_phase_id = project_phase.project_phase_id, ol_client_id = project_phase.ol_client_id FROM project_phase INNER JOIN project_phase_job_code "
			_ssql = _ssql & "PT ON PT.project_phase_id = project_phase.pref_phase_id WHERE PT.ol_client_id = 99"

            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

			' Replaces each copied job code's pref_job_code_id, which still holds the source job
			' code's id, with the source job code's own pref_job_code_id, so the copy ends with
			' the same pref as its source. After this the back-reference is gone, which is why the
			' job-code repointing above had to come first.
			_ssql = "UPDATE project_job_code "
			_ssql = _ssql & "SET pref_job_code_id = PJC.pref_job_code_id FROM project_job_code INNER JOIN project_job_code "
			_ssql = _ssql & "PJC ON project_job_code.pref_job_code_id = PJC.project_job_code_id WHERE project_job_code.project_id = '" & _new_proj_id & "'"

            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

			'project_task_type
			_ssql = "INSERT INTO project_task_type ("
			' Task types of the source project's phases are copied with pref_task_type_id holding
			' the source task type id and ol_client_id set to the marker 99.
			_ssql = _ssql & "project_task_type_id "
			_ssql = _ssql & ",description"
			_ssql = _ssql & ",project_phase_id"
			_ssql = _ssql & ",pref_task_type_id"
			_ssql = _ssql & ",ol_client_id) "


			_ssql = _ssql & "SELECT "
			_ssql = _ssql & "NEWID()"
			_ssql = _ssql & ",description"
			_ssql = _ssql & ",project_task_type.project_phase_id"
			_ssql = _ssql & ",project_task_type_id"
			_ssql = _ssql & ",99 "

            _ssql = _ssql & "FROM project_phase inner join project_task_type ON project_phase.[project_phase_id]=project_task_type.project_phase_id "
            _ssql = _ssql & "WHERE Project_Id='" & projectId & "';"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)


			' Moves the marked task types onto the copied phases. Their ol_client_id is still 99
			' after this; it is replaced only by the project_task_type UPDATE further down.
			_ssql = "UPDATE project_task_type "
			_ssql = _ssql & "SET project_phase_id = project_phase.project_phase_id FROM project_phase INNER JOIN project_task_type "
			_ssql = _ssql & "PT ON PT.project_phase_id = project_phase.pref_phase_id WHERE PT.ol_client_id = 99"

            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

			'project_task
			_ssql = "INSERT INTO project_task ("
			' Tasks are copied with status 'Pending' and with the completion, actual, date and
			' variance columns cleared. pref_task_id holds the source task id and ol_client_id is
			' set to the marker 99. phase_id and project_task_type_id still point at source rows.
			_ssql = _ssql & "project_task_id"
			_ssql = _ssql & ",task_comment"
			_ssql = _ssql & " ,completed_by_id"
			_ssql = _ssql & ",pref_task_id"
			_ssql = _ssql & " ,phase_id"
			_ssql = _ssql & ",project_id"
			_ssql = _ssql & ",sort_order"
			_ssql = _ssql & " ,shuffle"
			_ssql = _ssql & ",status"
			_ssql = _ssql & " ,task"
			_ssql = _ssql & " ,ol_client_id"
			_ssql = _ssql & " ,parent_id"
			_ssql = _ssql & ",project_task_type_id"
			_ssql = _ssql & " ,budget_hours"
			_ssql = _ssql & " ,budget_amount"
			_ssql = _ssql & ",clc_actual_amount"
			_ssql = _ssql & ",clc_actual_hours"
			_ssql = _ssql & " ,clc_actual_start_date"
			_ssql = _ssql & " ,clc_actual_complete_date"
			_ssql = _ssql & ",budget_start_date"
			_ssql = _ssql & " ,budget_complete_date"
			_ssql = _ssql & ",dependency_task_id"
			_ssql = _ssql & " ,dependency_type_id"
			_ssql = _ssql & " ,dependency_offset_hrs"
			_ssql = _ssql & " ,clc_variance_start_date"
			_ssql = _ssql & " ,clc_variance_complete_date"
			_ssql = _ssql & ",clc_variance_amount"
			_ssql = _ssql & ",clc_variance_hours"
			_ssql = _ssql & " ,clc_percent_complete_actual"
			_ssql = _ssql & ",create_date"
			_ssql = _ssql & ",created_by_id"
			_ssql = _ssql & ",modify_date"
			_ssql = _ssql & ",modified_by_id"
			_ssql = _ssql & ",node_expanded"
			_ssql = _ssql & " ,node_has_children"
			_ssql = _ssql & " ,node_is_parent"
			_ssql = _ssql & " ,node_last_child"
			_ssql = _ssql & ",clc_node_symbol"
			_ssql = _ssql & ",clc_node_type"
			_ssql = _ssql & " ,percent_complete_estimated) "


			_ssql = _ssql & "SELECT "
			_ssql = _ssql & "NEWID()"
			_ssql = _ssql & ",task_comment"
			_ssql = _ssql & ",NULL"
			_ssql = _ssql & ",project_task_id"
			_ssql = _ssql & " ,phase_id"
			_ssql = _ssql & ",'" & _new_proj_id & "'"
			_ssql = _ssql & ",sort_order"
			_ssql = _ssql & " ,shuffle"
			_ssql = _ssql & ",'Pending'"
			_ssql = _ssql & " ,task"
			_ssql = _ssql & " ,99"
			_ssql = _ssql & " ,parent_id"
			_ssql = _ssql & ",project_task_type_id"
			_ssql = _ssql & " ,budget_hours"
			_ssql = _ssql & " ,budget_amount"
			_ssql = _ssql & ",NULL" 'clc_actual_amount
			_ssql = _ssql & ",NULL" 'clc_actual_hours
			_ssql = _ssql & " ,NULL" 'clc_actual_start_date
			_ssql = _ssql & " ,NULL" 'clc_actual_complete_date
			_ssql = _ssql & ",NULL" 'budget_start_date
			_ssql = _ssql & " ,NULL" 'budget_complete_date
			_ssql = _ssql & ",dependency_task_id"
			_ssql = _ssql & " ,dependency_type_id"
			_ssql = _ssql & " ,dependency_offset_hrs"
			_ssql = _ssql & " ,NULL" 'clc_variance_start_date
			_ssql = _ssql & " ,NULL" 'clc_variance_complete_date
			_ssql = _ssql & ",NULL" 'clc_variance_amount
			_ssql = _ssql & ",NULL" 'clc_variance_hours
			_ssql = _ssql & " ,NULL" 'clc_percent_complete_actual
			_ssql = _ssql & ",'" & gf_GetMeDate(Date.Now) & "'"
			_ssql += ",'" & HttpContext.Current.Session("gs_user_id") & "'"
			_ssql = _ssql & ",'" & gf_GetMeDate(Date.Now) & "'"
			_ssql += ",'" & HttpContext.Current.Session("gs_user_id") & "'"
			_ssql = _ssql & ",node_expanded"
			_ssql = _ssql & " ,node_has_children"
			_ssql = _ssql & " ,node_is_parent"
			_ssql = _ssql & " ,node_last_child"
			_ssql = _ssql & ",clc_node_symbol"
			_ssql = _ssql & ",clc_node_type"
			_ssql = _ssql & " ,NULL "

            _ssql = _ssql & "FROM project_task WHERE Project_Id='" & projectId & "';"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

            ' Repoints parent_id of the copied tasks from the source parent to the copied parent
            ' through pref_task_id, as for phases.
            _ssql = "UPDATE project_task "
            _ssql = _ssql & "SET parent_id = PT.project_task_id FROM project_task INNER JOIN project_task "
            _ssql = _ssql & "PT ON project_task.parent_id = PT.pref_task_id WHERE project_task.project_id = '" & _new_proj_id & "'"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

			' Moves marked tasks onto the copied phase. This relies on the copied phases still
			' carrying their source id in pref_phase_id, so it must run before the project_phase
			' UPDATE below overwrites that column.
			_ssql = "UPDATE project_task "
			_ssql = _ssql & "SET phase_id = project_phase.project_phase_id FROM project_phase INNER JOIN project_task "
			_ssql = _ssql & "PT ON PT.phase_id = project_phase.pref_phase_id WHERE PT.ol_client_id = 99"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

			' Repoints marked tasks to the copied task type whose pref_task_type_id equals the
			' source type id, and copies that type's ol_client_id. The copied types still hold 99
			' at this point, so the tasks keep the marker; it is cleared by the project_task
			' UPDATE further down.
			_ssql = "UPDATE project_task "
			_ssql = _ssql & "SET project_task_type_id = PT.project_task_type_id, ol_client_id = PT.ol_client_id FROM project_task INNER JOIN project_task_type "
			_ssql = _ssql & "PT ON PT.pref_task_type_id = project_task.project_task_type_id WHERE project_task.ol_client_id = 99"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

			' Sets each phase's pref_phase_id and ol_client_id to those of the phase its
			' pref_phase_id points at; for the copies this restores the source phase's values. The
			' statement has no project filter, so it applies to every project_phase row whose
			' pref_phase_id matches an existing project_phase_id.
			_ssql = "UPDATE project_phase "
			_ssql = _ssql & "SET pref_phase_id = PP.pref_phase_id, ol_client_id = PP.ol_client_id FROM project_phase PP INNER JOIN project_phase ON PP.project_phase_id = project_phase.pref_phase_id"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

			' The pref value assigned equals the join key, so pref_job_code_id is unchanged. The
			' effect is to copy ol_client_id from the job code that pref_job_code_id points at.
			' Like the phase statement, it has no project filter.
			_ssql = "UPDATE project_job_code "
			_ssql = _ssql & "SET pref_job_code_id = PP.project_job_code_id, ol_client_id = PP.ol_client_id FROM project_job_code PP INNER JOIN project_job_code ON PP.project_job_code_id = project_job_code.pref_job_code_id"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

			' Same shape as the job-code statement: pref_task_type_id stays as it is, and
			' ol_client_id is copied from the referenced row. For the copied types that row is the
			' source type, which replaces their 99 marker.
			_ssql = "UPDATE project_task_type "
			_ssql = _ssql & "SET pref_task_type_id = PP.project_task_type_id, ol_client_id = PP.ol_client_id FROM project_task_type PP INNER JOIN project_task_type ON PP.project_task_type_id = project_task_type.pref_task_type_id"

            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

			' Sets the tasks' ol_client_id to that of the task their pref_task_id points at; for
			' the copies that is the source task, which clears the 99 marker. pref_task_id itself
			' is unchanged here.
			_ssql = "UPDATE project_task "
			_ssql = _ssql & "SET pref_task_id = PP.project_task_id, ol_client_id = PP.ol_client_id FROM project_task PP INNER JOIN project_task ON PP.project_task_id = project_task.pref_task_id"

            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

			' Restores the copied task types' pref_task_type_id to their source type's own pref.
			' The source types are selected through the source project's phases.
			_ssql = "UPDATE project_task_type SET pref_task_type_id = PTT.pref_task_type_id FROM project_task_type INNER JOIN "
            _ssql = _ssql & "project_task_type PTT ON project_task_type.pref_task_type_id = PTT.project_task_type_id "
			_ssql = _ssql & "WHERE PTT.project_phase_id IN (SELECT project_phase_id FROM project_phase WHERE project_id = '" & projectId & "'); "
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

			' Restores the copied tasks' pref_task_id to the source task's own pref_task_id. This
			' has to come last among the task updates, because the earlier ones match on the
			' back-reference it replaces.
			_ssql = "UPDATE project_task SET pref_task_id = PT.pref_task_id FROM project_task "
			_ssql = _ssql & " INNER JOIN project_task PT ON project_task.pref_task_id = PT.project_task_id "
			_ssql = _ssql & "WHERE project_task.project_id = '" & _new_proj_id & "'; "
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

			'event
			_ssql = "INSERT INTO event ("
			' Only events of the single event_type_id named in the WHERE clause are copied. Their
			' date, time, duration and progress columns are cleared, and each gets a new
			' GUIDevent_id from NewID().
			_ssql = _ssql & "Project_id"
			_ssql = _ssql & ",create_date"
			_ssql = _ssql & ",modify_date"
			_ssql = _ssql & ",created_by_id"
			_ssql = _ssql & ",modified_by_id"
			_ssql = _ssql & ", event_date"
			_ssql = _ssql & ", start_datetime"
			_ssql = _ssql & ", duration"
			_ssql = _ssql & ", end_datetime"
			_ssql = _ssql & ",flag_progress_done"
			_ssql = _ssql & ", progress_done_date"
			_ssql = _ssql & ", ol_client_id"
			_ssql = _ssql & ", GUIDevent_id"
			_ssql = _ssql & " ,all_day_event"
			_ssql = _ssql & " ,csi_id"
			_ssql = _ssql & " ,description"
			_ssql = _ssql & ",name"
			_ssql = _ssql & " ,user_ids"
			_ssql = _ssql & " ,submittal_id"
			_ssql = _ssql & " ,event_type_id"
			_ssql = _ssql & " ,flag_repeating_event"
			_ssql = _ssql & " ,flag_all_day_event"
			_ssql = _ssql & " ,clc_flag_outlook"
			_ssql = _ssql & " ,clc_eventstatus"
			_ssql = _ssql & ",event_type"
			_ssql = _ssql & " ,pref_milestone_id"
			_ssql = _ssql & " ,event_recurrence_id"
			_ssql = _ssql & " ,clc_event_conflict"
			_ssql = _ssql & " ,csi_description"
			_ssql = _ssql & " ,sort_order"
            _ssql = _ssql & ",comments) "


            _ssql = _ssql & "SELECT "
            _ssql = _ssql & "'" & _new_proj_id & "'"
            _ssql = _ssql & ",'" & gf_GetMeDate(Date.Now) & "'"
            _ssql = _ssql & ",'" & gf_GetMeDate(Date.Now) & "'"
            _ssql += ",'" & HttpContext.Current.Session("gs_user_id") & "'"

            _ssql += ",'" & HttpContext.Current.Session("gs_user_id") & "'"

			_ssql = _ssql & ", NULL"
			_ssql = _ssql & ", NULL"
			_ssql = _ssql & ", NULL"
			_ssql = _ssql & ", NULL"
			_ssql = _ssql & ",NULL"
			_ssql = _ssql & ", NULL"
			_ssql = _ssql & ", ol_client_id"
			_ssql = _ssql & ", NewID()"
			_ssql = _ssql & " ,all_day_event"
			_ssql = _ssql & " ,csi_id"
			_ssql = _ssql & " ,description"
			_ssql = _ssql & ",name"
			_ssql = _ssql & " ,user_ids"
			_ssql = _ssql & " ,submittal_id"
			_ssql = _ssql & " ,event_type_id"
			_ssql = _ssql & " ,flag_repeating_event"
			_ssql = _ssql & " ,flag_all_day_event"
			_ssql = _ssql & " ,clc_flag_outlook"
			_ssql = _ssql & " ,clc_eventstatus"
			_ssql = _ssql & ",event_type"
			_ssql = _ssql & " ,pref_milestone_id"
			_ssql = _ssql & " ,event_recurrence_id"
			_ssql = _ssql & " ,clc_event_conflict"
			_ssql = _ssql & " ,csi_description"
			_ssql = _ssql & " ,sort_order"
			_ssql = _ssql & ",comments "

			_ssql = _ssql & "FROM event WHERE Project_Id='" & projectId & "' AND event_type_id ='00000001-0000-0000-0000-000000000000';"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

			'project_bill
			_ssql = "INSERT INTO project_bill ("
			' Billing settings are copied with a new id. The last-invoice amount, date and number,
			' the previous balance and the invoice balance due start as NULL.
			_ssql = _ssql & "project_bill_id "
			_ssql = _ssql & ",project_id"
			_ssql = _ssql & ",ol_client_id"
			_ssql = _ssql & " ,charge_status"
			_ssql = _ssql & " ,flag_compound_interest"
			_ssql = _ssql & ",interest_rate"
			_ssql = _ssql & ",interest_terms"
			_ssql = _ssql & ",last_invoice_amount"
			_ssql = _ssql & ",last_invoice_date"
			_ssql = _ssql & ",last_invoice_no"
			_ssql = _ssql & ",payment_terms"
			_ssql = _ssql & ",previous_balance"
			_ssql = _ssql & ",project_balance_adjustment"
			_ssql = _ssql & ",invoice_method"
			_ssql = _ssql & " ,flag_cap"
			_ssql = _ssql & ",hourly_cap_amount"
			_ssql = _ssql & ",adjustment_type"
			_ssql = _ssql & " ,adjustment_by"
			_ssql = _ssql & ",adjustment_amount"
			_ssql = _ssql & " ,adjustment_apply_to"
			_ssql = _ssql & " ,adjustment_description"
			_ssql = _ssql & " ,expense_markup_by"
			_ssql = _ssql & " ,expense_markup_amount"
			_ssql = _ssql & " ,show_optional_report"
			_ssql = _ssql & " ,flag_include_statement"
			_ssql = _ssql & " ,flag_show_retainer"
			_ssql = _ssql & ",invoice_report"
			_ssql = _ssql & " ,invoice_message"
			_ssql = _ssql & ",invoice_title"
			_ssql = _ssql & ",flag_invoice_msg_top"
			_ssql = _ssql & " ,tax_rate1"
			_ssql = _ssql & " ,tax_rate2"
			_ssql = _ssql & " ,unit_cost_size"
			_ssql = _ssql & " ,unit_cost_rate"
			_ssql = _ssql & " ,unit_cost_units"
			_ssql = _ssql & " ,tax_method"
			_ssql = _ssql & ",tax_rate_time"
			_ssql = _ssql & " ,tax_rate_exp"
			_ssql = _ssql & ",flag_invoice_time"
			_ssql = _ssql & " ,flag_invoice_time_showrate"
			_ssql = _ssql & " ,flag_invoice_exp"
			_ssql = _ssql & " ,flag_invoice_time_showhrs"
			_ssql = _ssql & " ,invoice_time_method"
			_ssql = _ssql & ",invoice_exp_method"
			_ssql = _ssql & " ,invoice_summarize_by"
			_ssql = _ssql & " ,flag_invoice_exp_qtyrate"
			_ssql = _ssql & ",flag_show_fee_calc"
			_ssql = _ssql & ",invoice_balance_due"
			_ssql = _ssql & " ,dsedpe_rate"
			_ssql = _ssql & ",dsedpe_type"
			_ssql = _ssql & ",poc_value"
			_ssql = _ssql & ",poc_percent"
			_ssql = _ssql & " ,poc_fees_clc"
			_ssql = _ssql & ",invoice_output "
			_ssql = _ssql & ", Flag_Show_Task) "


			_ssql = _ssql & "SELECT "
			_ssql = _ssql & "NEWID()  "

			_ssql = _ssql & ",'" & _new_proj_id & "'"
			_ssql = _ssql & ",ol_client_id"
			_ssql = _ssql & " ,charge_status"
			_ssql = _ssql & " ,flag_compound_interest"
			_ssql = _ssql & ",interest_rate"
			_ssql = _ssql & ",interest_terms"
			_ssql = _ssql & ",NULL"
			_ssql = _ssql & ",NULL"
			_ssql = _ssql & ",NULL"
			_ssql = _ssql & ",payment_terms"
			_ssql = _ssql & ",NULL"
			_ssql = _ssql & ",project_balance_adjustment"
			_ssql = _ssql & ",invoice_method"
			_ssql = _ssql & " ,flag_cap"
			_ssql = _ssql & ",hourly_cap_amount"
			_ssql = _ssql & ",adjustment_type"
			_ssql = _ssql & " ,adjustment_by"
			_ssql = _ssql & ",adjustment_amount"
			_ssql = _ssql & " ,adjustment_apply_to"
			_ssql = _ssql & " ,adjustment_description"
			_ssql = _ssql & " ,expense_markup_by"
			_ssql = _ssql & " ,expense_markup_amount"
			_ssql = _ssql & " ,show_optional_report"
			_ssql = _ssql & " ,flag_include_statement"
			_ssql = _ssql & " ,flag_show_retainer"
			_ssql = _ssql & ",invoice_report"
			_ssql = _ssql & " ,invoice_message"
			_ssql = _ssql & ",invoice_title"
			_ssql = _ssql & ",flag_invoice_msg_top"
			_ssql = _ssql & " ,tax_rate1"
			_ssql = _ssql & " ,tax_rate2"
			_ssql = _ssql & " ,unit_cost_size"
			_ssql = _ssql & " ,unit_cost_rate"
			_ssql = _ssql & " ,unit_cost_units"
			_ssql = _ssql & " ,tax_method"
			_ssql = _ssql & ",tax_rate_time"
			_ssql = _ssql & " ,tax_rate_exp"
			_ssql = _ssql & ",flag_invoice_time"
			_ssql = _ssql & " ,flag_invoice_time_showrate"
			_ssql = _ssql & " ,flag_invoice_exp"
			_ssql = _ssql & " ,flag_invoice_time_showhrs"
			_ssql = _ssql & " ,invoice_time_method"
			_ssql = _ssql & ",invoice_exp_method"
			_ssql = _ssql & " ,invoice_summarize_by"
			_ssql = _ssql & " ,flag_invoice_exp_qtyrate"
			_ssql = _ssql & ",flag_show_fee_calc"
			_ssql = _ssql & ",NULL"
			_ssql = _ssql & " ,dsedpe_rate"
			_ssql = _ssql & ",dsedpe_type"
			_ssql = _ssql & ",poc_value"
			_ssql = _ssql & ",poc_percent"
			_ssql = _ssql & " ,poc_fees_clc"
			_ssql = _ssql & ",invoice_output "
			_ssql = _ssql & ",Flag_Show_Task "

            _ssql = _ssql & "FROM project_bill WHERE Project_Id='" & projectId & "';"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)


			'Document
			_ssql = "INSERT INTO document ("
			' Copies every document linked to the source project through document_project. Each
			' copy gets a new id, current dates, the session user as creator and modifier,
			' clc_project_id set to the new project, and cleared last-viewed data. parent_id still
			' names the source parent here and is repointed by the loop below.
			_ssql = _ssql & "document_id "
			_ssql = _ssql & ",create_date"
			_ssql = _ssql & ",modify_date"
			_ssql = _ssql & ",document_date"
			_ssql = _ssql & ",pref_document_type_id"
			_ssql = _ssql & ",pref_document_template_id"
			_ssql = _ssql & ",description"
			_ssql = _ssql & ",title"
			_ssql = _ssql & ",record_type"
			_ssql = _ssql & ",parent_id"
			_ssql = _ssql & ",sort_order"
			_ssql = _ssql & ",ol_client_id"
			_ssql = _ssql & ",sequence_nr"
			_ssql = _ssql & ",last_viewed_by_id"
			_ssql = _ssql & ",source"
			_ssql = _ssql & ",proposal_use_flag"
			_ssql = _ssql & ",last_viewed_date"
			_ssql = _ssql & ",default_contact_id"
			_ssql = _ssql & ",clc_file_type_id"
			_ssql = _ssql & ",clc_file_type"
			_ssql = _ssql & ",created_by_id"
			_ssql = _ssql & ",zip_password"
			_ssql = _ssql & ",modified_by_id"
			_ssql = _ssql & ",clc_project_number"
			_ssql = _ssql & ",clc_project_name"
			_ssql = _ssql & ",clc_contact_name"
			_ssql = _ssql & ",thumbnail"
			_ssql = _ssql & ",clc_project_id"
			_ssql = _ssql & ",clc_file_ext"
			_ssql = _ssql & ",clc_file_type_icon"
			_ssql = _ssql & ",clc_file_size"
			_ssql = _ssql & ",clc_project_name_full"
			_ssql = _ssql & ",shuffle"
			_ssql = _ssql & ",document_status"
			_ssql = _ssql & ",doc_path"
			_ssql = _ssql & ",is_folder"
			_ssql = _ssql & ",is_link"
			_ssql = _ssql & ",create_key"
			_ssql = _ssql & ",file_name"
			_ssql = _ssql & ",clc_file_type_icon_fullsize"
			_ssql = _ssql & ",is_email"
			_ssql = _ssql & ",use_v9filepath"
			_ssql = _ssql & ",is_attachment"
			_ssql = _ssql & ",clc_project_folder"
			_ssql = _ssql & ",lock_status"
			_ssql = _ssql & ",file_storage_structure"
			_ssql = _ssql & ",flag_use"
			_ssql = _ssql & ",temp_internal"
			_ssql = _ssql & ",file_unc_path) "

			_ssql = _ssql & "SELECT "
			_ssql = _ssql & "NEWID()  "
			_ssql = _ssql & ",'" & gf_GetMeDate(Date.Now) & "'"
			_ssql = _ssql & ",'" & gf_GetMeDate(Date.Now) & "'"
			_ssql = _ssql & ",'" & gf_GetMeDate(Date.Now) & "'"
			_ssql = _ssql & ",pref_document_type_id"
			_ssql = _ssql & ",pref_document_template_id"
			_ssql = _ssql & ",description"
			_ssql = _ssql & ",title"
			_ssql = _ssql & ",record_type"
			_ssql = _ssql & ",parent_id"
			_ssql = _ssql & ",sort_order"
			_ssql = _ssql & ",document.ol_client_id"
			_ssql = _ssql & ",sequence_nr"
			_ssql = _ssql & ",NULL"
			_ssql = _ssql & ",source"
			_ssql = _ssql & ",proposal_use_flag"
			_ssql = _ssql & ",NULL"
			_ssql = _ssql & ",default_contact_id"
			_ssql = _ssql & ",clc_file_type_id"
			_ssql = _ssql & ",clc_file_type"
			_ssql += ",'" & HttpContext.Current.Session("gs_user_id") & "'"
			_ssql = _ssql & ",zip_password"
			_ssql += ",'" & HttpContext.Current.Session("gs_user_id") & "'"
			_ssql = _ssql & ",clc_project_number"
			_ssql = _ssql & ",clc_project_name"
			_ssql = _ssql & ",clc_contact_name"
			_ssql = _ssql & ",thumbnail"
            _ssql = _ssql & ",'" & _new_proj_id & "'"
			_ssql = _ssql & ",clc_file_ext"
			_ssql = _ssql & ",clc_file_type_icon"
			_ssql = _ssql & ",clc_file_size"
            ' This runs as a separate query while the statement is being built, reading
            ' "number:name" from the already inserted new project, e.g. "1006:Edit Project Name".
            ' The project insert above must therefore have succeeded. The result is embedded as a
            ' quoted literal.
            _ssql = _ssql & ",'" & gf_ExecuteQueryScalar("SELECT Project_Number" & " + " & "':'" & " + " & "Project_Name FROM Project WHERE Project_Id='" & _new_proj_id & "';", HttpContext.Current.Session("cnGlobal")) & "'"
			_ssql = _ssql & ",shuffle"
			_ssql = _ssql & ",document_status"
			_ssql = _ssql & ",doc_path"
			_ssql = _ssql & ",is_folder"
			_ssql = _ssql & ",is_link"
			_ssql = _ssql & ",create_key"
			_ssql = _ssql & ",file_name"
			_ssql = _ssql & ",clc_file_type_icon_fullsize"
			_ssql = _ssql & ",is_email"
			_ssql = _ssql & ",use_v9filepath"
			_ssql = _ssql & ",is_attachment"
			_ssql = _ssql & ",clc_project_folder"
			_ssql = _ssql & ",lock_status"
			_ssql = _ssql & ",file_storage_structure"
			_ssql = _ssql & ",flag_use"
			_ssql = _ssql & ",temp_internal"
			' The UNC path gets the same old-number-to-new-number replacement as the project
			' folder.
			_ssql = _ssql & ",REPLACE(file_unc_path,'" & _project_number & "','" & _sqlNewProjectNumber & "') "
            _ssql = _ssql & "FROM document INNER JOIN document_project ON document.document_id=document_project.document_id WHERE Project_Id='" & projectId & "';"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)


			'Document_Project
			_ssql = "INSERT INTO document_project ("
			' The links are copied while still pointing at the source document ids; the loop below
			' moves each one to the matching copied document.
			_ssql = _ssql & "document_project_id "
			_ssql = _ssql & ",document_id"
			_ssql = _ssql & ",project_id"
			_ssql = _ssql & ",ol_client_id) "


			_ssql = _ssql & "SELECT "
			_ssql = _ssql & "NEWID() "

			_ssql = _ssql & ",document_id"
            _ssql = _ssql & ",'" & _new_proj_id & "'"
			_ssql = _ssql & ",ol_client_id "

            _ssql = _ssql & "FROM document_project WHERE Project_Id='" & projectId & "';"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

			Dim dtDocumentCp As New DataTable()
			Dim dtFolder As New DataTable()
			Dim dtAttachments As New DataTable()
			Dim dtTemp As New DataTable()

			' Three snapshots drive the remapping: the new project's links, the source project's
			' documents and the copied documents. The last two use the same ORDER BY on parent_id
			' and sort_order, which the copies inherited unchanged, so row j of dtFolder and row j
			' of dtTemp are treated as original and copy. This pairing holds only while both
			' queries return the same documents in the same order.
			dtDocumentCp = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), "SELECT document_project_id,document_id,project_id FROM document_Project WHERE Project_Id='" & _new_proj_id & "';")
			dtFolder = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), "SELECT document_id,clc_Project_Id FROM document WHERE clc_Project_Id='" & projectId & "' ORDER BY  parent_id asc,sort_order asc;")
            dtTemp = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), "SELECT document_id,clc_Project_Id FROM document WHERE clc_Project_Id='" & _new_proj_id & "' ORDER BY  parent_id asc,sort_order asc;")

			' For each new link, finds the source document it still points at and, at the first
			' match, repoints it to the copy at the same row index.
			For k As Integer = 0 To dtDocumentCp.Rows.Count - 1
				For j As Integer = 0 To dtFolder.Rows.Count - 1
					If dtDocumentCp.Rows(k)("document_id").ToString = dtFolder.Rows(j)("document_id").ToString Then
						_ssql = "UPDATE document_project "
						_ssql = _ssql & "SET document_id='" & dtTemp.Rows(j).Item(0).ToString & "' "
						_ssql = _ssql & "WHERE document_project_id='" & dtDocumentCp.Rows(k)("document_project_id").ToString & "';"
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)
						Exit For
					End If
				Next
			Next
            dtAttachments = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), "SELECT document.document_id,parent_id,file_unc_path,file_name,is_folder FROM document INNER JOIN document_project ON document.document_id=document_project.document_id  WHERE Project_Id='" & _new_proj_id & "';")

			Dim _root_path As String = ""
			Dim _current_path As String = ""

			' For every document now linked to the new project, creates the folder tree on disk
			' for folder entries. It then repoints parent_id from the source parent to the copied
			' parent using the same positional pairing.
			For k As Integer = 0 To dtAttachments.Rows.Count - 1
				_root_path = ""
				_current_path = ""
				Try

					_current_path = dtAttachments.Rows(k)("file_unc_path").ToString()
					_current_path = _current_path.Replace("/", "\")

					' The value must read exactly "1"; a NULL concatenates to an empty string and
					' is treated as a non-folder.
					If ((dtAttachments.Rows(k)("is_folder") & "") = "1") Then

						' Rebuilds the path one segment at a time, starting with a backslash. For
						' "\\srv\share\P1" the split gives "", "", "srv", "share", "P1"; skipping
						' index 0 produces "\", "\\srv", "\\srv\share", then "\\srv\share\P1".
						' Server and share levels cannot be created as directories, so the inner
						' Catch lets the loop carry on to the deeper levels.
						For i As Integer = 0 To _current_path.Split("\").Length - 1
							If i = 0 Then Continue For
							_root_path = _root_path & "\" & _current_path.Split("\")(i)
							Try
								If Not IO.Directory.Exists(_root_path) Then
									MkDir(_root_path)
								End If

							Catch ex As Exception
							End Try

						Next

					End If
				Catch ex As Exception

				End Try
				' A NULL or empty parent_id marks a top-level document, which needs no repointing.
				If dtAttachments.Rows(k)("parent_id") IsNot DBNull.Value Then
					If dtAttachments.Rows(k)("parent_id").ToString = "" Then Continue For
					For i As Integer = 0 To dtFolder.Rows.Count - 1
						If dtAttachments.Rows(k)("parent_id").ToString = dtFolder.Rows(i)("document_id").ToString Then
							_ssql = "UPDATE document "
							_ssql = _ssql & "SET parent_id='" & dtTemp.Rows(i).Item(0).ToString & "' "
							_ssql = _ssql & "WHERE document_id='" & dtAttachments.Rows(k)("document_id").ToString & "';"
                            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)
							Exit For
						End If
					Next
				End If
			Next

			' Links are removed before documents because the subquery identifies non-folder
			' documents by reading the document table. After the next statement only folder
			' entries remain in the copy.
			_ssql = "DELETE FROM document_project WHERE document_id IN (SELECT document_id FROM document WHERE ISNULL(is_folder,0) <> 1) AND project_id='" & _new_proj_id & "';"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

			' Deletes the copied non-folder documents, so the duplicate keeps the folder structure
			' but no file records.
			_ssql = "DELETE FROM document WHERE clc_Project_Id='" & _new_proj_id & "' AND ISNULL(is_folder,0) <> 1;"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

			'Project_misc
			_ssql = "INSERT INTO project_misc ("
			' Misc rows are copied one-to-one onto the new project id with fresh ids.
			_ssql = _ssql & " project_misc_id "
			_ssql = _ssql & "  ,project_id"
			_ssql = _ssql & " ,ol_client_id"
			_ssql = _ssql & "    ,sitework_unit"
			_ssql = _ssql & " ,construction_unit) "

			_ssql = _ssql & "SELECT "
			_ssql = _ssql & "NEWID() "

            _ssql = _ssql & ",'" & _new_proj_id & "'"
			_ssql = _ssql & " ,ol_client_id"
			_ssql = _ssql & "    ,sitework_unit"
			_ssql = _ssql & " ,construction_unit "

            _ssql = _ssql & "FROM project_misc WHERE Project_Id='" & projectId & "';"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

			'Project_custom_field
			_ssql = "INSERT INTO project_custom_field ("
			' Custom-field rows are copied onto the new project id, keeping their pref id, value
			' and order.
			_ssql = _ssql & " project_id"
			_ssql = _ssql & ",pref_project_custom_field_id"
			_ssql = _ssql & ",ol_client_id"
			_ssql = _ssql & " ,field_value"
			_ssql = _ssql & " ,sort_order) "


            _ssql = _ssql & "SELECT "
            _ssql = _ssql & "'" & _new_proj_id & "'"
			_ssql = _ssql & ",pref_project_custom_field_id"
			_ssql = _ssql & ",ol_client_id"
			_ssql = _ssql & " ,field_value"
			_ssql = _ssql & " ,sort_order "

            _ssql = _ssql & "FROM project_custom_field WHERE Project_Id='" & projectId & "';"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)
            ' Only a normal copy advances the next-number preference, fills the session values and
            ' redirects. Template copies skip all three.
            If Not pIsTemplateDupe Then
                ' The new row's flag_rfp, copied from the source, decides which preference counter
                ' applies: project_number for 0 and rfp_number otherwise.
                Dim _iFlagRfp As Integer = CInt(gf_ExecuteQueryScalar("SELECT ISNULL(flag_rfp,0) FROM Project WHERE Project_ID='" & _new_proj_id & "';", HttpContext.Current.Session("cnGlobal")))
                If _iFlagRfp = 0 Then
                    _ssql = "SELECT project_number FROM preferences WHERE ol_client_id='" & HttpContext.Current.Session("gs_ol_client") & "';"
                Else
                    _ssql = "SELECT rfp_number as project_number FROM preferences WHERE ol_client_id='" & HttpContext.Current.Session("gs_ol_client") & "';"
                End If
                Dim _sprojectnumber As String = String.Empty
                Dim _Flagintervalsnum As String = String.Empty
                ' flag_internal is read as text, and only the exact value "1" keeps the copy from
                ' advancing the counter.
                _Flagintervalsnum = gf_ExecuteQueryScalar("SELECT ISNULL(flag_internal,0) FROM Project WHERE Project_ID='" & _new_proj_id & "';", HttpContext.Current.Session("cnGlobal"))
                _sprojectnumber = gf_ExecuteQueryScalar(_ssql, HttpContext.Current.Session("cnGlobal"))

                ' The counter advances only when the number given to this copy equals the stored
                ' next number and the project is not internal. Any other number leaves the
                ' preference as it is.
                If (_sprojectnumber = pNewProjectNumber AndAlso _Flagintervalsnum <> "1") Then
                    Dim _newprojectnumber As String = pNewProjectNumber
                    Dim _strvalue As String = _newprojectnumber
                    Dim _spasenumber, _sIntervalvalue As String
                    Dim _sintToindex, _sintFromindex As Short
                    Dim _slastnumberlength As Integer
                    Dim _strprojectnumber As String

                    _spasenumber = Nothing
                    _sintToindex = 0
                    _sintFromindex = 0
                    _strprojectnumber = Nothing
                    _sIntervalvalue = Nothing
                    ' Separator priority is space, then dash, then dot. The first one found
                    ' anywhere in the number is used, and the numeric part starts after its last
                    ' occurrence. Example: "A.B-7" contains a dash, so the prefix is "A.B-" and
                    ' "7" becomes "8".
                    If _newprojectnumber.Contains(" ") Then
                        _spasenumber = " "
                    ElseIf _newprojectnumber.Contains("-") Then
                        _spasenumber = "-"
                    ElseIf _newprojectnumber.Contains(".") Then
                        _spasenumber = "."
                    End If

                    ' For Strings, VB treats Nothing = "" as True, so this branch covers numbers
                    ' with no separator that are entirely numeric: "1005" becomes "1006".
                    If _spasenumber = "" And IsNumeric(_newprojectnumber) Then
                        Dim _Pronumber1 As Integer
                        _Pronumber1 = CInt(_newprojectnumber)
                        _Pronumber1 += 1
                        _newprojectnumber = CStr(_Pronumber1)


                    Else
                        ' Without a separator the number is scanned from the right while the
                        ' characters are digits, and the index stops on the last non-digit.
                        If _spasenumber Is Nothing Then
                            _sintFromindex = CShort(_newprojectnumber.Length - 1)
                            While _sintFromindex >= 0 AndAlso Char.IsDigit(_newprojectnumber(_sintFromindex))
                                _sintFromindex -= 1S
                            End While
                        Else
                            _sintFromindex = CShort(_newprojectnumber.LastIndexOf(_spasenumber))
                        End If
                        ' The number is split at that index. For "AB12" the scan stops at index 1,
                        ' so the prefix is "AB" and the numeric part is "12".
                        _strprojectnumber = Left(_newprojectnumber, _sintFromindex + 1)
                        _sIntervalvalue = Right(_newprojectnumber, _newprojectnumber.Length - 1 - _sintFromindex)
                        Dim _ProNumber As Integer
                        ' The numeric part is converted implicitly. If it has no digits, as with
                        ' "P-" ending in its separator, the conversion throws, and the function
                        ' returns False through the empty Catch after all copying is done.
                        _ProNumber = _sIntervalvalue + 1
                        Dim _ProjNUmber2 As String
                        _ProjNUmber2 = Nothing
                        _ProjNUmber2 = _strprojectnumber
                        _slastnumberlength = _sIntervalvalue.Length
                        ' Str puts a leading space before positive numbers, so its length is one
                        ' more than the digit count, and the loop adds (old length − new digits)
                        ' zeros. "P-0099" gives part "0099" and 100 with Str length 4, so one zero
                        ' is added: "P-0100". "P-0009" gives 10 with Str length 3, so two zeros:
                        ' "P-0010". "AB12" gives 13 and no zeros: "AB13".
                        For index As Integer = 0 To _slastnumberlength - (Str(_ProNumber).Length)
                            _ProjNUmber2 &= "0"
                        Next
                        _newprojectnumber = _ProjNUmber2 & Convert.ToString(_ProNumber)
                    End If
                    ' The incremented value is written back, quotes doubled, to the same
                    ' preference column it was read from.
                    If _iFlagRfp = 0 Then
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE preferences SET project_number='" & Replace(_newprojectnumber, "'", "''") & "' WHERE ol_client_id='" & HttpContext.Current.Session("gs_ol_client") & "';")
                    Else
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), "UPDATE preferences SET rfp_number='" & Replace(_newprojectnumber, "'", "''") & "' WHERE ol_client_id='" & HttpContext.Current.Session("gs_ol_client") & "';")
                    End If
                End If


                ' Session values for the new project are set before the redirect: its id, the
                ' number passed in (not the advanced one), and its name as stored, which is the
                ' placeholder name.
                HttpContext.Current.Session("pid") = _new_proj_id
                HttpContext.Current.Session("pnum") = pNewProjectNumber
                HttpContext.Current.Session("pname") = gf_ExecuteQueryScalar("SELECT Project_Name FROM Project WHERE Project_Id='" & _new_proj_id & "';", HttpContext.Current.Session("cnGlobal"))

                HttpContext.Current.Session("pagename") = "add_new"
                ' Passing False to Redirect does not end the response, so execution continues and
                ' the function still returns True.
                HttpContext.Current.Response.Redirect("../Project/ProjectDetailView.aspx?page=Project", False)
            End If
            Return True
        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Returns True when the project's flag_slip_approval is non-zero. NULL is read as 0 by the
    ''' query and gives False.
    ''' </summary>
    Public Shared Function gf_IsProjectSlipsRequiredApproval(ByVal projectId As Guid) As Boolean
        Dim _sSql As New SQLNative

        Using _con As New SqlConnection(_sSql.ConnectionString)
            If _con.State <> ConnectionState.Open Then _con.Open()
            Dim cmd As New SqlCommand()
            cmd = _con.CreateCommand()
            With cmd
                .CommandText = "SELECT  isnull(flag_slip_approval,0) FROM project WHERE project_id=@project_id"
                .CommandType = CommandType.Text
                .Parameters.Clear()
                .Parameters.Add(New SqlParameter("@project_id", SqlDbType.UniqueIdentifier)).Value = projectId
            End With
            ' ExecuteScalar returns the first column of the first row as an Object, so the
            ' comparison with 0 below is late-bound.
            Dim _flagSlipApproval = cmd.ExecuteScalar()
            Return If(_flagSlipApproval = 0, False, True)
        End Using

    End Function

	''' <summary>
	''' Inserts a new project row built only from the fields that count as set; columns left out
	''' take the database default. Any failure, from reading the schema to sending the INSERT, is
	''' caught and reported as False.
	''' </summary>
	Public Function Insert_project() As Boolean

		Try
			' WHERE 1=2 returns no rows but gives the adapter the table's columns, so NewRow has
			' the right schema. The session value must be a SqlConnection; otherwise the cast
			' throws and the Catch returns False.
			_da_project = New SqlDataAdapter("SELECT * FROM project WHERE 1=2;", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
			_ds_project = New DataSet
			_da_project.Fill(_ds_project)

			_cmdBuilder = New System.Data.SqlClient.SqlCommandBuilder(_da_project)

			Dim objRow As DataRow
			' The new row stays detached until Rows.Add below; values set before that are not yet
			' part of the table.
			objRow = _ds_project.Tables(0).NewRow()

			objRow.BeginEdit()
			If Not _project_name Is Nothing Then objRow.Item("project_name") = _project_name
			' Guid fields use = Nothing, i.e. Guid.Empty, as the "not set" test; Nullable fields
			' use HasValue, and strings use Is Nothing.
			If Not _project_leader_id = Nothing Then objRow.Item("project_leader_id") = _project_leader_id
			If Not _contact_id = Nothing Then objRow.Item("contact_id") = _contact_id
			If Not _status Is Nothing Then objRow.Item("status") = _status
			If Not _project_number Is Nothing Then objRow.Item("project_number") = _project_number
			If Not _project_id = Nothing Then objRow.Item("project_id") = _project_id
			' Assigning a Nullable that has a value stores the underlying Int16 or Double in the
			' row.
			If _ol_client_id.HasValue Then objRow.Item("ol_client_id") = _ol_client_id
			If Not _color Is Nothing Then objRow.Item("color") = _color
			' create_date and modify_date are written only when the caller set them; nothing here
			' fills them with the current time.
			If Not _create_date = Nothing Then objRow.Item("create_date") = _create_date
			If Not _modify_date = Nothing Then objRow.Item("modify_date") = _modify_date
			If _flag_internal.HasValue Then objRow.Item("flag_internal") = _flag_internal
			If Not _originator_id = Nothing Then objRow.Item("originator_id") = _originator_id
			If Not _principle_id = Nothing Then objRow.Item("principle_id") = _principle_id
			If _flag_published.HasValue Then objRow.Item("flag_published") = _flag_published
			If _flag_rfp.HasValue Then objRow.Item("flag_rfp") = _flag_rfp
			If _flag_selected_project.HasValue Then objRow.Item("flag_selected_project") = _flag_selected_project
			If _flag_slip_approval.HasValue Then objRow.Item("flag_slip_approval") = _flag_slip_approval
			If _sequence_nr.HasValue Then objRow.Item("sequence_nr") = _sequence_nr
			If Not _clc_category Is Nothing Then objRow.Item("clc_category") = _clc_category
			If _flag_billable.HasValue Then objRow.Item("flag_billable") = _flag_billable
			If Not _created_by_id = Nothing Then objRow.Item("created_by_id") = _created_by_id
			If Not _modified_by_id = Nothing Then objRow.Item("modified_by_id") = _modified_by_id
			If Not _project_type_id = Nothing Then objRow.Item("project_type_id") = _project_type_id
			If Not _clc_contact_name Is Nothing Then objRow.Item("clc_contact_name") = _clc_contact_name
			If Not _clc_project_leader_name Is Nothing Then objRow.Item("clc_project_leader_name") = _clc_project_leader_name
			If Not _clc_project_type_name Is Nothing Then objRow.Item("clc_project_type_name") = _clc_project_type_name
			If Not _clc_project_principle_name Is Nothing Then objRow.Item("clc_project_principle_name") = _clc_project_principle_name
			If Not _clc_project_name_full Is Nothing Then objRow.Item("clc_project_name_full") = _clc_project_name_full
			If _flag_use_tasks_for_time.HasValue Then objRow.Item("flag_use_tasks_for_time") = _flag_use_tasks_for_time
			If _flag_inherit_job_code_phases.HasValue Then objRow.Item("flag_inherit_job_code_phases") = _flag_inherit_job_code_phases
			' Empty text is written as it is; only Nothing leaves the column out.
			If Not _flag_set_budget_by_percent Is Nothing Then objRow.Item("flag_set_budget_by_percent") = _flag_set_budget_by_percent
			If _user_total_budget_fees.HasValue Then objRow.Item("user_total_budget_fees") = _user_total_budget_fees
			If _flag_set_rate.HasValue Then objRow.Item("flag_set_rate") = _flag_set_rate
			If Not _folder Is Nothing Then objRow.Item("folder") = _folder
			If Not _clc_slip_status_icon Is Nothing Then objRow.Item("clc_slip_status_icon") = _clc_slip_status_icon
			If _flag_slips_unbilled.HasValue Then objRow.Item("flag_slips_unbilled") = _flag_slips_unbilled
			If _flag_slips_unapproved.HasValue Then objRow.Item("flag_slips_unapproved") = _flag_slips_unapproved
			If _flag_slips_onhold.HasValue Then objRow.Item("flag_slips_onhold") = _flag_slips_onhold
			If Not _clc_inv_mthd Is Nothing Then objRow.Item("clc_inv_mthd") = _clc_inv_mthd
			If _flag_slips_incomplete.HasValue Then objRow.Item("flag_slips_incomplete") = _flag_slips_incomplete
			If Not _quickview_type Is Nothing Then objRow.Item("quickview_type") = _quickview_type
			If Not _quickview_services Is Nothing Then objRow.Item("quickview_services") = _quickview_services
			If Not _department Is Nothing Then objRow.Item("department") = _department
			If Not _project_type_display Is Nothing Then objRow.Item("project_type_display") = _project_type_display
			If _clc_code_t_act_fees.HasValue Then objRow.Item("clc_code_t_act_fees") = _clc_code_t_act_fees
			If _clc_code_t_act_hrs.HasValue Then objRow.Item("clc_code_t_act_hrs") = _clc_code_t_act_hrs
			If _clc_code_t_act_fees_add.HasValue Then objRow.Item("clc_code_t_act_fees_add") = _clc_code_t_act_fees_add
			If _clc_code_t_act_hrs_add.HasValue Then objRow.Item("clc_code_t_act_hrs_add") = _clc_code_t_act_hrs_add
			If _clc_code_t_act_prcntg.HasValue Then objRow.Item("clc_code_t_act_prcntg") = _clc_code_t_act_prcntg
			If _clc_code_t_act_prcntg_add.HasValue Then objRow.Item("clc_code_t_act_prcntg_add") = _clc_code_t_act_prcntg_add
			If _clc_code_t_act_rate.HasValue Then objRow.Item("clc_code_t_act_rate") = _clc_code_t_act_rate
			If _clc_code_tot_act_rate_add.HasValue Then objRow.Item("clc_code_tot_act_rate_add") = _clc_code_tot_act_rate_add
			If _clc_code_t_bgt_fees_fix.HasValue Then objRow.Item("clc_code_t_bgt_fees_fix") = _clc_code_t_bgt_fees_fix
			If _clc_code_t_bdgt_hrs.HasValue Then objRow.Item("clc_code_t_bdgt_hrs") = _clc_code_t_bdgt_hrs
			If _clc_code_t_bdgt_fees_fix_add.HasValue Then objRow.Item("clc_code_t_bdgt_fees_fix_add") = _clc_code_t_bdgt_fees_fix_add
			If _clc_code_t_bdgt_hrs_add.HasValue Then objRow.Item("clc_code_t_bdgt_hrs_add") = _clc_code_t_bdgt_hrs_add
			If _clc_code_t_bgt_rate.HasValue Then objRow.Item("clc_code_t_bgt_rate") = _clc_code_t_bgt_rate
			If _clc_code_t_bdgt_rate_add.HasValue Then objRow.Item("clc_code_t_bdgt_rate_add") = _clc_code_t_bdgt_rate_add
			If _clc_code_t_inv_fees.HasValue Then objRow.Item("clc_code_t_inv_fees") = _clc_code_t_inv_fees
			If _clc_code_t_inv_hrs.HasValue Then objRow.Item("clc_code_t_inv_hrs") = _clc_code_t_inv_hrs
			If _clc_code_t_inv_fees_add.HasValue Then objRow.Item("clc_code_t_inv_fees_add") = _clc_code_t_inv_fees_add
			If _clc_code_t_inv_hrs_add.HasValue Then objRow.Item("clc_code_t_inv_hrs_add") = _clc_code_t_inv_hrs_add
			If _clc_code_t_inv_prcnt.HasValue Then objRow.Item("clc_code_t_inv_prcnt") = _clc_code_t_inv_prcnt
			If _clc_code_t_inv_prcnt_add.HasValue Then objRow.Item("clc_code_t_inv_prcnt_add") = _clc_code_t_inv_prcnt_add
			If _clc_code_t_inv_remng.HasValue Then objRow.Item("clc_code_t_inv_remng") = _clc_code_t_inv_remng
			If _clc_code_t_inv_remng_add.HasValue Then objRow.Item("clc_code_t_inv_remng_add") = _clc_code_t_inv_remng_add
			If _clc_flag_draft_invoice_exists.HasValue Then objRow.Item("clc_flag_draft_invoice_exists") = _clc_flag_draft_invoice_exists
			If _clc_inv_t_bill_fees.HasValue Then objRow.Item("clc_inv_t_bill_fees") = _clc_inv_t_bill_fees
			If _clc_inv_t_bill_prcnt.HasValue Then objRow.Item("clc_inv_t_bill_prcnt") = _clc_inv_t_bill_prcnt
			If _clc_phase_t_act_fees.HasValue Then objRow.Item("clc_phase_t_act_fees") = _clc_phase_t_act_fees
			If _clc_phase_t_act_hrs.HasValue Then objRow.Item("clc_phase_t_act_hrs") = _clc_phase_t_act_hrs
			If _clc_phase_t_act_prcnt.HasValue Then objRow.Item("clc_phase_t_act_prcnt") = _clc_phase_t_act_prcnt
			If _clc_phase_t_act_rate.HasValue Then objRow.Item("clc_phase_t_act_rate") = _clc_phase_t_act_rate
			If _clc_t_prcnt_phase_compl.HasValue Then objRow.Item("clc_t_prcnt_phase_compl") = _clc_t_prcnt_phase_compl
			If _clc_phase_t_bgt_fees_fix.HasValue Then objRow.Item("clc_phase_t_bgt_fees_fix") = _clc_phase_t_bgt_fees_fix
			If _clc_phase_t_bgt_fees_hrly.HasValue Then objRow.Item("clc_phase_t_bgt_fees_hrly") = _clc_phase_t_bgt_fees_hrly
			If _clc_phase_t_bgt_fees_t.HasValue Then objRow.Item("clc_phase_t_bgt_fees_t") = _clc_phase_t_bgt_fees_t
			If _clc_phase_t_bgt_hrs.HasValue Then objRow.Item("clc_phase_t_bgt_hrs") = _clc_phase_t_bgt_hrs
			If _clc_phase_t_bgt_prcnt.HasValue Then objRow.Item("clc_phase_t_bgt_prcnt") = _clc_phase_t_bgt_prcnt
			If _clc_phase_t_bdgt_rate.HasValue Then objRow.Item("clc_phase_t_bdgt_rate") = _clc_phase_t_bdgt_rate
			If _clc_phase_t_inv_fees_fix.HasValue Then objRow.Item("clc_phase_t_inv_fees_fix") = _clc_phase_t_inv_fees_fix
			If _clc_phase_t_inv_fees_hrly.HasValue Then objRow.Item("clc_phase_t_inv_fees_hrly") = _clc_phase_t_inv_fees_hrly
			If _clc_phase_t_inv_fees_remng.HasValue Then objRow.Item("clc_phase_t_inv_fees_remng") = _clc_phase_t_inv_fees_remng
			If _clc_phase_t_inv_fees_remng_fix.HasValue Then objRow.Item("clc_phase_t_inv_fees_remng_fix") = _clc_phase_t_inv_fees_remng_fix
			If _clc_phase_t_inv_fees_t.HasValue Then objRow.Item("clc_phase_t_inv_fees_t") = _clc_phase_t_inv_fees_t
			If _clc_phase_t_inv_prcnt.HasValue Then objRow.Item("clc_phase_t_inv_prcnt") = _clc_phase_t_inv_prcnt
			If _clc_project_retainer_balance.HasValue Then objRow.Item("clc_project_retainer_balance") = _clc_project_retainer_balance
			If _clc_t_cost.HasValue Then objRow.Item("clc_t_cost") = _clc_t_cost
			If _clc_t_invoiced.HasValue Then objRow.Item("clc_t_invoiced") = _clc_t_invoiced
			If _clc_t_net.HasValue Then objRow.Item("clc_t_net") = _clc_t_net
			If _clc_t_profit_accrued.HasValue Then objRow.Item("clc_t_profit_accrued") = _clc_t_profit_accrued
			If _clc_t_profit_cash.HasValue Then objRow.Item("clc_t_profit_cash") = _clc_t_profit_cash
			If _clc_t_profitability.HasValue Then objRow.Item("clc_t_profitability") = _clc_t_profitability
			If _clc_last_inv_amnt.HasValue Then objRow.Item("clc_last_inv_amnt") = _clc_last_inv_amnt
			' A MinValue last-invoice date is treated as unset and not written.
			If Not _clc_last_inv_date = Nothing Then objRow.Item("clc_last_inv_date") = _clc_last_inv_date
			If _clc_t_paid.HasValue Then objRow.Item("clc_t_paid") = _clc_t_paid
			If _clc_t_project_balance.HasValue Then objRow.Item("clc_t_project_balance") = _clc_t_project_balance
			If _clc_phase_t_act_fees_cap.HasValue Then objRow.Item("clc_phase_t_act_fees_cap") = _clc_phase_t_act_fees_cap
			If _clc_phase_t_act_hrs_cap.HasValue Then objRow.Item("clc_phase_t_act_hrs_cap") = _clc_phase_t_act_hrs_cap
			If _clc_phase_t_act_prcnt_cap.HasValue Then objRow.Item("clc_phase_t_act_prcnt_cap") = _clc_phase_t_act_prcnt_cap
			If _clc_phase_t_act_rate_cap.HasValue Then objRow.Item("clc_phase_t_act_rate_cap") = _clc_phase_t_act_rate_cap
			If Not _qb_job_name Is Nothing Then objRow.Item("qb_job_name") = _qb_job_name
			If Not _project_folder_path Is Nothing Then objRow.Item("project_folder_path") = _project_folder_path
			If _clc_phase_t_bdgt_prcnt_fix.HasValue Then objRow.Item("clc_phase_t_bdgt_prcnt_fix") = _clc_phase_t_bdgt_prcnt_fix
			If _clc_t_credit.HasValue Then objRow.Item("clc_t_credit") = _clc_t_credit
			If _clc_phase_t_act_prcnt_t.HasValue Then objRow.Item("clc_phase_t_act_prcnt_t") = _clc_phase_t_act_prcnt_t
			If _clc_phase_t_act_hrs_t.HasValue Then objRow.Item("clc_phase_t_act_hrs_t") = _clc_phase_t_act_hrs_t
			If _clc_phase_t_act_rate_t.HasValue Then objRow.Item("clc_phase_t_act_rate_t") = _clc_phase_t_act_rate_t
			If _clc_phase_t_act_fees_t.HasValue Then objRow.Item("clc_phase_t_act_fees_t") = _clc_phase_t_act_fees_t
			If _clc_phase_t_exps.HasValue Then objRow.Item("clc_phase_t_exps") = _clc_phase_t_exps
			If Not _qblinkid Is Nothing Then objRow.Item("qblinkid") = _qblinkid
			If _clc_phase_t_inv_prcnt_fix.HasValue Then objRow.Item("clc_phase_t_inv_prcnt_fix") = _clc_phase_t_inv_prcnt_fix
			If _invoice_output.HasValue Then objRow.Item("invoice_output") = _invoice_output
			If _flag_use_estimated_progress.HasValue Then objRow.Item("flag_use_estimated_progress") = _flag_use_estimated_progress
			objRow.EndEdit()
			' Adding the row marks it as Added, which makes the adapter's Update send the INSERT
			' built by the command builder.
			_ds_project.Tables(0).Rows.Add(objRow)
			' Update sends the INSERT through the session connection. If a required column or key
			' value is missing, the database error is caught below and turned into False.
			_da_project.Update(_ds_project)
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	'update row
    Public Function Update_project(ByVal p_id As Guid, Optional ByVal isRequestFromProject As Boolean = False) As Boolean

		' Loads the row for p_id, overlays every field that counts as set, and writes it back
		' through a builder-generated UPDATE. It returns False only when no row matches; there is
		' no Try block, so database errors reach the caller. The builder can generate the UPDATE
		' only if the selected columns include a primary key or unique column.
		_da_project = New SqlDataAdapter("SELECT * FROM project WHERE project_id = '" & p_id.ToString & "';", CType(HttpContext.Current.Session("cnGlobal"), SqlConnection))
		_ds_project = New DataSet
		_da_project.Fill(_ds_project)

		_cmdBuilder = New System.Data.SqlClient.SqlCommandBuilder(_da_project)

		' An unknown id ends the call here, before any edit is attempted.
		If _ds_project.Tables(0).Rows.Count = 0 Then Return False

		Dim objRow As DataRow
		objRow = _ds_project.Tables(0).Rows(0)

		objRow.BeginEdit()
		If Not _project_name Is Nothing Then objRow.Item("project_name") = _project_name
		' When isRequestFromProject is True, an empty leader, originator or principle id clears
		' the column to NULL; otherwise an empty id leaves the stored value alone. No other column
		' can be cleared this way.
		If Not _project_leader_id = Nothing Then
            objRow.Item("project_leader_id") = _project_leader_id
        ElseIf isRequestFromProject Then
            objRow.Item("project_leader_id") = DBNull.Value
        End If

		' Unlike the three columns handled above, an empty contact id keeps the stored contact
		' even when isRequestFromProject is True.
		If Not _contact_id = Nothing Then objRow.Item("contact_id") = _contact_id
		If Not _status Is Nothing Then objRow.Item("status") = _status
		If Not _project_number Is Nothing Then objRow.Item("project_number") = _project_number
		' If _project_id is set, its value is also written into the project_id column of the
		' loaded row.
		If Not _project_id = Nothing Then objRow.Item("project_id") = _project_id
		If _ol_client_id.HasValue Then objRow.Item("ol_client_id") = _ol_client_id
		If Not _color Is Nothing Then objRow.Item("color") = _color
		If Not _create_date = Nothing Then objRow.Item("create_date") = _create_date
		If Not _modify_date = Nothing Then objRow.Item("modify_date") = _modify_date
		If _flag_internal.HasValue Then objRow.Item("flag_internal") = _flag_internal
        If Not _originator_id = Nothing Then
            objRow.Item("originator_id") = _originator_id
        ElseIf isRequestFromProject Then
            objRow.Item("originator_id") = DBNull.Value
        End If
        If Not _principle_id = Nothing Then
            objRow.Item("principle_id") = _principle_id
        ElseIf isRequestFromProject Then
            objRow.Item("principle_id") = DBNull.Value
        End If
		If _flag_published.HasValue Then objRow.Item("flag_published") = _flag_published
		If _flag_rfp.HasValue Then objRow.Item("flag_rfp") = _flag_rfp
		If _flag_selected_project.HasValue Then objRow.Item("flag_selected_project") = _flag_selected_project
		If _flag_slip_approval.HasValue Then objRow.Item("flag_slip_approval") = _flag_slip_approval
		If _sequence_nr.HasValue Then objRow.Item("sequence_nr") = _sequence_nr
		If Not _clc_category Is Nothing Then objRow.Item("clc_category") = _clc_category
		If _flag_billable.HasValue Then objRow.Item("flag_billable") = _flag_billable
		If Not _created_by_id = Nothing Then objRow.Item("created_by_id") = _created_by_id
		If Not _modified_by_id = Nothing Then objRow.Item("modified_by_id") = _modified_by_id
		If Not _project_type_id = Nothing Then objRow.Item("project_type_id") = _project_type_id
		If Not _clc_contact_name Is Nothing Then objRow.Item("clc_contact_name") = _clc_contact_name
		If Not _clc_project_leader_name Is Nothing Then objRow.Item("clc_project_leader_name") = _clc_project_leader_name
		If Not _clc_project_type_name Is Nothing Then objRow.Item("clc_project_type_name") = _clc_project_type_name
		If Not _clc_project_principle_name Is Nothing Then objRow.Item("clc_project_principle_name") = _clc_project_principle_name
		If Not _clc_project_name_full Is Nothing Then objRow.Item("clc_project_name_full") = _clc_project_name_full
		If _flag_use_tasks_for_time.HasValue Then objRow.Item("flag_use_tasks_for_time") = _flag_use_tasks_for_time
		If _flag_inherit_job_code_phases.HasValue Then objRow.Item("flag_inherit_job_code_phases") = _flag_inherit_job_code_phases
		If Not _flag_set_budget_by_percent Is Nothing Then objRow.Item("flag_set_budget_by_percent") = _flag_set_budget_by_percent
		If _user_total_budget_fees.HasValue Then objRow.Item("user_total_budget_fees") = _user_total_budget_fees
		If _flag_set_rate.HasValue Then objRow.Item("flag_set_rate") = _flag_set_rate
		If Not _folder Is Nothing Then objRow.Item("folder") = _folder
		If Not _clc_slip_status_icon Is Nothing Then objRow.Item("clc_slip_status_icon") = _clc_slip_status_icon
		If _flag_slips_unbilled.HasValue Then objRow.Item("flag_slips_unbilled") = _flag_slips_unbilled
		If _flag_slips_unapproved.HasValue Then objRow.Item("flag_slips_unapproved") = _flag_slips_unapproved
		If _flag_slips_onhold.HasValue Then objRow.Item("flag_slips_onhold") = _flag_slips_onhold
		If Not _clc_inv_mthd Is Nothing Then objRow.Item("clc_inv_mthd") = _clc_inv_mthd
		If _flag_slips_incomplete.HasValue Then objRow.Item("flag_slips_incomplete") = _flag_slips_incomplete
		If Not _quickview_type Is Nothing Then objRow.Item("quickview_type") = _quickview_type
		If Not _quickview_services Is Nothing Then objRow.Item("quickview_services") = _quickview_services
		If Not _department Is Nothing Then objRow.Item("department") = _department
		If Not _project_type_display Is Nothing Then objRow.Item("project_type_display") = _project_type_display
		If _clc_code_t_act_fees.HasValue Then objRow.Item("clc_code_t_act_fees") = _clc_code_t_act_fees
		If _clc_code_t_act_hrs.HasValue Then objRow.Item("clc_code_t_act_hrs") = _clc_code_t_act_hrs
		If _clc_code_t_act_fees_add.HasValue Then objRow.Item("clc_code_t_act_fees_add") = _clc_code_t_act_fees_add
		If _clc_code_t_act_hrs_add.HasValue Then objRow.Item("clc_code_t_act_hrs_add") = _clc_code_t_act_hrs_add
		If _clc_code_t_act_prcntg.HasValue Then objRow.Item("clc_code_t_act_prcntg") = _clc_code_t_act_prcntg
		If _clc_code_t_act_prcntg_add.HasValue Then objRow.Item("clc_code_t_act_prcntg_add") = _clc_code_t_act_prcntg_add
		If _clc_code_t_act_rate.HasValue Then objRow.Item("clc_code_t_act_rate") = _clc_code_t_act_rate
		If _clc_code_tot_act_rate_add.HasValue Then objRow.Item("clc_code_tot_act_rate_add") = _clc_code_tot_act_rate_add
		If _clc_code_t_bgt_fees_fix.HasValue Then objRow.Item("clc_code_t_bgt_fees_fix") = _clc_code_t_bgt_fees_fix
		If _clc_code_t_bdgt_hrs.HasValue Then objRow.Item("clc_code_t_bdgt_hrs") = _clc_code_t_bdgt_hrs
		If _clc_code_t_bdgt_fees_fix_add.HasValue Then objRow.Item("clc_code_t_bdgt_fees_fix_add") = _clc_code_t_bdgt_fees_fix_add
		If _clc_code_t_bdgt_hrs_add.HasValue Then objRow.Item("clc_code_t_bdgt_hrs_add") = _clc_code_t_bdgt_hrs_add
		If _clc_code_t_bgt_rate.HasValue Then objRow.Item("clc_code_t_bgt_rate") = _clc_code_t_bgt_rate
		If _clc_code_t_bdgt_rate_add.HasValue Then objRow.Item("clc_code_t_bdgt_rate_add") = _clc_code_t_bdgt_rate_add
		If _clc_code_t_inv_fees.HasValue Then objRow.Item("clc_code_t_inv_fees") = _clc_code_t_inv_fees
		If _clc_code_t_inv_hrs.HasValue Then objRow.Item("clc_code_t_inv_hrs") = _clc_code_t_inv_hrs
		If _clc_code_t_inv_fees_add.HasValue Then objRow.Item("clc_code_t_inv_fees_add") = _clc_code_t_inv_fees_add
		If _clc_code_t_inv_hrs_add.HasValue Then objRow.Item("clc_code_t_inv_hrs_add") = _clc_code_t_inv_hrs_add
		If _clc_code_t_inv_prcnt.HasValue Then objRow.Item("clc_code_t_inv_prcnt") = _clc_code_t_inv_prcnt
		If _clc_code_t_inv_prcnt_add.HasValue Then objRow.Item("clc_code_t_inv_prcnt_add") = _clc_code_t_inv_prcnt_add
		If _clc_code_t_inv_remng.HasValue Then objRow.Item("clc_code_t_inv_remng") = _clc_code_t_inv_remng
		If _clc_code_t_inv_remng_add.HasValue Then objRow.Item("clc_code_t_inv_remng_add") = _clc_code_t_inv_remng_add
		If _clc_flag_draft_invoice_exists.HasValue Then objRow.Item("clc_flag_draft_invoice_exists") = _clc_flag_draft_invoice_exists
		If _clc_inv_t_bill_fees.HasValue Then objRow.Item("clc_inv_t_bill_fees") = _clc_inv_t_bill_fees
		If _clc_inv_t_bill_prcnt.HasValue Then objRow.Item("clc_inv_t_bill_prcnt") = _clc_inv_t_bill_prcnt
		If _clc_phase_t_act_fees.HasValue Then objRow.Item("clc_phase_t_act_fees") = _clc_phase_t_act_fees
		If _clc_phase_t_act_hrs.HasValue Then objRow.Item("clc_phase_t_act_hrs") = _clc_phase_t_act_hrs
		If _clc_phase_t_act_prcnt.HasValue Then objRow.Item("clc_phase_t_act_prcnt") = _clc_phase_t_act_prcnt
		If _clc_phase_t_act_rate.HasValue Then objRow.Item("clc_phase_t_act_rate") = _clc_phase_t_act_rate
		If _clc_t_prcnt_phase_compl.HasValue Then objRow.Item("clc_t_prcnt_phase_compl") = _clc_t_prcnt_phase_compl
		If _clc_phase_t_bgt_fees_fix.HasValue Then objRow.Item("clc_phase_t_bgt_fees_fix") = _clc_phase_t_bgt_fees_fix
		If _clc_phase_t_bgt_fees_hrly.HasValue Then objRow.Item("clc_phase_t_bgt_fees_hrly") = _clc_phase_t_bgt_fees_hrly
		If _clc_phase_t_bgt_fees_t.HasValue Then objRow.Item("clc_phase_t_bgt_fees_t") = _clc_phase_t_bgt_fees_t
		If _clc_phase_t_bgt_hrs.HasValue Then objRow.Item("clc_phase_t_bgt_hrs") = _clc_phase_t_bgt_hrs
		If _clc_phase_t_bgt_prcnt.HasValue Then objRow.Item("clc_phase_t_bgt_prcnt") = _clc_phase_t_bgt_prcnt
		If _clc_phase_t_bdgt_rate.HasValue Then objRow.Item("clc_phase_t_bdgt_rate") = _clc_phase_t_bdgt_rate
		If _clc_phase_t_inv_fees_fix.HasValue Then objRow.Item("clc_phase_t_inv_fees_fix") = _clc_phase_t_inv_fees_fix
		If _clc_phase_t_inv_fees_hrly.HasValue Then objRow.Item("clc_phase_t_inv_fees_hrly") = _clc_phase_t_inv_fees_hrly
		If _clc_phase_t_inv_fees_remng.HasValue Then objRow.Item("clc_phase_t_inv_fees_remng") = _clc_phase_t_inv_fees_remng
		If _clc_phase_t_inv_fees_remng_fix.HasValue Then objRow.Item("clc_phase_t_inv_fees_remng_fix") = _clc_phase_t_inv_fees_remng_fix
		If _clc_phase_t_inv_fees_t.HasValue Then objRow.Item("clc_phase_t_inv_fees_t") = _clc_phase_t_inv_fees_t
		If _clc_phase_t_inv_prcnt.HasValue Then objRow.Item("clc_phase_t_inv_prcnt") = _clc_phase_t_inv_prcnt
		If _clc_project_retainer_balance.HasValue Then objRow.Item("clc_project_retainer_balance") = _clc_project_retainer_balance
		If _clc_t_cost.HasValue Then objRow.Item("clc_t_cost") = _clc_t_cost
		If _clc_t_invoiced.HasValue Then objRow.Item("clc_t_invoiced") = _clc_t_invoiced
		If _clc_t_net.HasValue Then objRow.Item("clc_t_net") = _clc_t_net
		If _clc_t_profit_accrued.HasValue Then objRow.Item("clc_t_profit_accrued") = _clc_t_profit_accrued
		If _clc_t_profit_cash.HasValue Then objRow.Item("clc_t_profit_cash") = _clc_t_profit_cash
		If _clc_t_profitability.HasValue Then objRow.Item("clc_t_profitability") = _clc_t_profitability
		If _clc_last_inv_amnt.HasValue Then objRow.Item("clc_last_inv_amnt") = _clc_last_inv_amnt
		If Not _clc_last_inv_date = Nothing Then objRow.Item("clc_last_inv_date") = _clc_last_inv_date
		If _clc_t_paid.HasValue Then objRow.Item("clc_t_paid") = _clc_t_paid
		If _clc_t_project_balance.HasValue Then objRow.Item("clc_t_project_balance") = _clc_t_project_balance
		If _clc_phase_t_act_fees_cap.HasValue Then objRow.Item("clc_phase_t_act_fees_cap") = _clc_phase_t_act_fees_cap
		If _clc_phase_t_act_hrs_cap.HasValue Then objRow.Item("clc_phase_t_act_hrs_cap") = _clc_phase_t_act_hrs_cap
		If _clc_phase_t_act_prcnt_cap.HasValue Then objRow.Item("clc_phase_t_act_prcnt_cap") = _clc_phase_t_act_prcnt_cap
		If _clc_phase_t_act_rate_cap.HasValue Then objRow.Item("clc_phase_t_act_rate_cap") = _clc_phase_t_act_rate_cap
		If Not _qb_job_name Is Nothing Then objRow.Item("qb_job_name") = _qb_job_name
		If Not _project_folder_path Is Nothing Then objRow.Item("project_folder_path") = _project_folder_path
		If _clc_phase_t_bdgt_prcnt_fix.HasValue Then objRow.Item("clc_phase_t_bdgt_prcnt_fix") = _clc_phase_t_bdgt_prcnt_fix
		If _clc_t_credit.HasValue Then objRow.Item("clc_t_credit") = _clc_t_credit
		If _clc_phase_t_act_prcnt_t.HasValue Then objRow.Item("clc_phase_t_act_prcnt_t") = _clc_phase_t_act_prcnt_t
		If _clc_phase_t_act_hrs_t.HasValue Then objRow.Item("clc_phase_t_act_hrs_t") = _clc_phase_t_act_hrs_t
		If _clc_phase_t_act_rate_t.HasValue Then objRow.Item("clc_phase_t_act_rate_t") = _clc_phase_t_act_rate_t
		If _clc_phase_t_act_fees_t.HasValue Then objRow.Item("clc_phase_t_act_fees_t") = _clc_phase_t_act_fees_t
		If _clc_phase_t_exps.HasValue Then objRow.Item("clc_phase_t_exps") = _clc_phase_t_exps
		If Not _qblinkid Is Nothing Then objRow.Item("qblinkid") = _qblinkid
		If _clc_phase_t_inv_prcnt_fix.HasValue Then objRow.Item("clc_phase_t_inv_prcnt_fix") = _clc_phase_t_inv_prcnt_fix
		If _invoice_output.HasValue Then objRow.Item("invoice_output") = _invoice_output
        If _flag_use_estimated_progress.HasValue Then objRow.Item("flag_use_estimated_progress") = _flag_use_estimated_progress
		objRow.EndEdit()
		' By default the builder's UPDATE compares the row's original column values in its WHERE
		' clause. If the row changed in the database since it was loaded, no row matches and
		' Update throws a DBConcurrencyException.
		_da_project.Update(_ds_project)
		Return True
	End Function

    ''' <summary>
    ''' Deletes the project row alone through SQLNative.ExecuteSql; rows in other tables that
    ''' reference the project are not touched here. The result is whatever ExecuteSql reports.
    ''' </summary>
    Public Function Delete_project(ByVal p_id As Guid) As Boolean
		Dim _ssql As String
        _ssql = "DELETE FROM project WHERE project_id = '" & p_id.ToString & "';"

        Dim objSQL As New SQLNative
        Return objSQL.ExecuteSql(_ssql, False)
    End Function

    ''' <summary>
    ''' Checks whether a project may be deleted, returning False as soon as it finds time_expense
    ''' rows, transactions or invoices for it. When none exist, it stores the id in
    ''' Session("projecttobedeletedID") and returns True; it deletes nothing itself.
    ''' </summary>
    Public Shared Function gf_DeleteAllProjectDetails(ByVal projectId As Guid) As Boolean
        Dim _SSQL As New SQLNative
        Using _con As New SqlConnection(_SSQL.ConnectionString)

            Dim _strsql As String
            ' COUNT always returns one row, so CInt below gets a number, which is 0 when nothing
            ' matches.
            _strsql = "SELECT COUNT(project_id)FROM time_expense WHERE project_id='" & projectId.ToString & "'"
            _strsql = gf_ExecuteQueryScalar(_strsql, HttpContext.Current.Session("cnGlobal"))
            If CInt(_strsql) > 0 Then
                Return False
            End If

            _strsql = "SELECT COUNT(project_id)FROM transaction_table WHERE project_id='" & projectId.ToString & "'"
            _strsql = gf_ExecuteQueryScalar(_strsql, HttpContext.Current.Session("cnGlobal"))
            If CInt(_strsql) > 0 Then
                Return False
            End If

            _strsql = "SELECT COUNT(project_id)FROM invoice WHERE project_id='" & projectId.ToString & "'"
            _strsql = gf_ExecuteQueryScalar(_strsql, HttpContext.Current.Session("cnGlobal"))
            If CInt(_strsql) > 0 Then
                Return False
            End If

            HttpContext.Current.Session("projecttobedeletedID") = projectId
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Deletes the project's rows from every table that has a project_id column. It then removes
    ''' orphaned note, drawing, submittal and rfi rows with their contact links, the project's
    ''' documents, and task types left without a phase. Any exception stops the sequence and returns
    ''' False, and the deletes already done are kept.
    ''' </summary>
    Public Shared Function gf_DeleteAllProject(ByVal projectId As Guid) As Boolean
        Try
            Dim _ssql As String
            Dim _dtAllTables As DataTable
            ' information_schema.columns lists tables and views alike, so every object with a
            ' project_id column becomes a DELETE target, in the order the query returns them.
            _ssql = "SELECT TABLE_NAME FROM information_schema.columns WHERE column_name='project_id';"

            _dtAllTables = New DataTable
            _dtAllTables = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), _ssql)

            Dim cmd As SqlCommand

            For i As Integer = 0 To _dtAllTables.Rows.Count - 1

                _ssql = "DELETE FROM " & _dtAllTables.Rows(i)("TABLE_NAME") & " WHERE project_id = '" & projectId.ToString & "';"

                ' The session connection is used directly, so it must already be open;
                ' ExecuteNonQuery throws on a closed connection, and the function then returns
                ' False.
                cmd = New SqlCommand(_ssql, HttpContext.Current.Session("cnGlobal"))
                cmd.ExecuteNonQuery()
            Next

            ' These cleanup statements are not limited to this project: they delete every note,
            ' drawing, submittal or rfi row that no longer has any project link. Each contact
            ' cleanup runs after its parent table, so it sees the rows just removed.
            _ssql = "DELETE FROM note WHERE note_id NOT IN(SELECT note_id FROM note_project);"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

            _ssql = "DELETE FROM note_contact WHERE note_id NOT IN(SELECT note_id FROM note);"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

            _ssql = "DELETE FROM drawing WHERE drawing_id NOT IN(SELECT drawing_id FROM drawing_project);"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

            _ssql = "DELETE FROM drawing_contact WHERE drawing_id NOT IN(SELECT drawing_id FROM drawing);"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

            _ssql = "DELETE FROM submittal WHERE submittal_id NOT IN(SELECT submittal_id FROM submittal_project);"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

            _ssql = "DELETE FROM submittal_contact WHERE submittal_id NOT IN(SELECT submittal_id FROM submittal);"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

            _ssql = "DELETE FROM rfi WHERE rfi_id NOT IN(SELECT rfi_id FROM rfi_project);"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

            _ssql = "DELETE FROM rfi_contact WHERE rfi_id NOT IN(SELECT rfi_id FROM rfi);"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

            ' Document contacts are deleted before the documents because the subquery finds them
            ' through the documents' clc_project_id.
            _ssql = "DELETE FROM  document_contact WHERE document_id IN(SELECT document_id from document where clc_project_id='" + projectId.ToString + "');"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

            _ssql = "DELETE FROM document WHERE clc_project_id='" + projectId.ToString + "';"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)


            ' The LEFT JOIN with IS NULL selects exactly the task types whose phase no longer
            ' exists.
            _ssql = "DELETE FROM project_task_type WHERE project_task_type_id IN( SELECT project_task_type_id FROM project_task_type P LEFT JOIN project_phase PP ON P.project_phase_id = PP.project_phase_id WHERE PP.project_phase_id IS NULL)"
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), _ssql)

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' purpose : To search project based on search text
    Public Shared Function gf_ProjectQuickSearch(ByVal projectId As String, ByVal pSearchString As String) As DataTable
        ' Searches the project table by prefix on seven columns, one query per column, and merges
        ' the hits. Only single quotes are doubled in the search text, so % and _ typed by the
        ' user still act as LIKE wildcards. It returns Nothing on any exception, and an empty
        ' table with the project columns when nothing matches.
        Try
            Dim _ssql As String
            Dim _dtProject As DataTable

            Dim _search_columns As String() = {"project_number", "project_name", "clc_contact_name", "clc_project_leader_name",
                                        "project_type_display", "clc_project_type_name", "status"}

            Dim _rowList As New List(Of DataRow)

            _dtProject = New DataTable
            For Index As Integer = 0 To _search_columns.Count - 1 Step 1
                ' The N prefix makes the pattern a Unicode literal, and the trailing % turns the
                ' search into "starts with".
                _ssql = "SELECT * FROM project  WHERE " & _search_columns(Index) & " LIKE N'" & Replace(pSearchString, "'", "''") & "%';"

                _dtProject = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), _ssql)

                If Not _dtProject Is Nothing Then
                    If _dtProject.Rows.Count > 0 Then
                        ' A project that matches in two columns is added twice here; the
                        ' duplicates are removed after the loop.
                        _rowList.AddRange(_dtProject.Rows.OfType(Of DataRow)())
                    End If

                End If

            Next

            If _rowList.ToList.Count > 0 Then

                _dtProject = _rowList.CopyToDataTable
                ' ToTable(True) compares all columns, so a project found through both number
                ' "1005" and name "10th Street" by the search "10" collapses to one row.
                _dtProject = _dtProject.DefaultView.ToTable(True) 'call to remove duplicate rows
                Return _dtProject
            Else
                ' WHERE 1=2 returns the table's columns with no rows, so callers can still bind to
                ' the expected schema.
                _ssql = "SELECT * FROM project  WHERE 1=2;"

                _dtProject = gf_GetDataTable2(HttpContext.Current.Session("cnGlobal"), _ssql)

                Return _dtProject
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Project Value from projectID and selectcolumn name in a query 
    ''' </summary>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function gf_GetProjectColumnValue(ByVal selectcolumnlist As List(Of String), ByVal projectid As Guid, ByVal olclientID As Int16, ByVal contactid As Nullable(Of Guid), ByVal _con As SqlClient.SqlConnection) As DataTable
        ' Returns the requested columns of one project. When contactid has a value the project
        ' must belong to that contact, and olclientID is ignored; otherwise it must belong to the
        ' given ol_client_id. Column names are joined into the SELECT as given, so an empty list
        ' produces invalid SQL and a SqlException. Fill uses the caller's connection when it is
        ' open and opens it temporarily when it is closed.
        Dim _cmdProject As SqlCommand = _con.CreateCommand()
        With _cmdProject
            .CommandText = "SELECT " + String.Join(",", selectcolumnlist.ToArray) _
                                   + "       FROM  project I  WHERE  I.project_id = @project_id AND " + If(contactid.HasValue, "I.contact_id =@contact_id", " I.ol_client_id = @ol_client_id  ")
            .CommandType = CommandType.Text
            .Transaction = Nothing
            .Parameters.Clear()
            .Parameters.Add(New SqlParameter("@project_id", SqlDbType.UniqueIdentifier)).Value = projectid
            ' The parameter added here must match the condition chosen in the WHERE clause above;
            ' both test contactid.HasValue.
            If Not contactid.HasValue Then
                .Parameters.Add(New SqlParameter("@ol_client_id", SqlDbType.Int)).Value = olclientID
            Else
                .Parameters.Add(New SqlParameter("@contact_id", SqlDbType.UniqueIdentifier)).Value = contactid
            End If

        End With
        Dim _dtProject As New DataTable("project _total")
        Dim _daProject As New SqlDataAdapter(_cmdProject)
        _daProject.Fill(_dtProject)
        Return _dtProject
    End Function


    ''' <summary>
    ''' Returns the total paid on a project, rounding each item to 2 decimals. A first query decides
    ''' whether refunds are subtracted by taking overpayments minus refunds. If that is positive or
    ''' exactly 0, refunds count negative; if it is negative or NULL, they are left out. Examples:
    ''' overpayments 100 and refunds 40 give 60, so refunds are subtracted. 50 and 50 give 0,
    ''' treated as 1, so they are subtracted. 30 and 50 give −20, and with no overpayment the result
    ''' is NULL; both leave refunds out.
    ''' </summary>
    Public Shared Function gf_ProjectTotalPaid(ByVal projectid As Guid, ByVal olclientID As Int16) As Decimal
        Dim _sSql As New SQLNative

        ' The connection is disposed in the Finally block rather than through Using, with the same
        ' effect.
        Dim _sqlcon = New SqlConnection(_sSql.ConnectionString)

        Try
            If _sqlcon.State <> ConnectionState.Open Then _sqlcon.Open()
            Dim _cmd1 As SqlCommand = _sqlcon.CreateCommand()
            With _cmd1
                ' A SUM over a CASE with no ELSE is NULL when no row matches, and NULL minus
                ' anything stays NULL.
                .CommandText = "SELECT SUM(CASE WHEN T.trans_type = 'Overpayment' THEN T.amount END) - SUM(CASE WHEN T.trans_type = 'Refund' THEN T.amount END) AS REM FROM [transaction_items] T WHERE T.project_id = @project_id AND T.ol_client_id = @ol_client_id"
                .Parameters.Add(New SqlParameter("@project_id", SqlDbType.UniqueIdentifier)).Value = projectid
                .Parameters.Add(New SqlParameter("@ol_client_id", SqlDbType.Int)).Value = olclientID
                .Transaction = Nothing
            End With


            ' The aggregate always yields one row, so ExecuteScalar is not Nothing; a NULL result
            ' converts to an empty string.
            Dim checkRemain As String = _cmd1.ExecuteScalar().ToString

            ' A non-numeric (empty) result becomes "0"; the integer is converted implicitly into
            ' the String variable.
            If Not IsNumeric(checkRemain) Then
                checkRemain = 0
            Else
                ' A difference of exactly 0 is turned into "1", so refunds are still included
                ' below.
                If CDbl(checkRemain) = 0 Then
                    checkRemain = 1
                End If

            End If


            With _cmd1
                ' Reuses the same command and its two parameters; only the text changes. Payments,
                ' overpayments and credits count positive. Retainer items count only when drawn
                ' with flag_payment_from_retainer = 1 and not marked as a retainer refund.
                .CommandText = "SELECT    SUM   ( ROUND( CASE  WHEN T.trans_type = 'Payment' THEN T.amount " _
                           & " WHEN T.trans_type = 'Overpayment' THEN T.amount  WHEN T.trans_type = 'Credit' THEN T.amount "
                If CDbl(checkRemain) > 0 Then
                    .CommandText &= " WHEN T.trans_type = 'Refund' THEN T.amount * -1 "

                End If
                .CommandText &= " WHEN T.trans_type = 'Retainer' AND T1.flag_payment_from_retainer = 1 " _
                           & " AND (t.flag_retainer_refund IS NULL OR t.flag_retainer_refund = 0) THEN T.amount " _
                           & " ELSE NULL  END,2)) AS 'Payment' FROM [transaction_items] T LEFT JOIN [transaction_table] t1 ON t.trans_id = t1.trans_id " _
                           & "WHERE  T.project_id = @project_id AND T.ol_client_id = @ol_client_id"
                .CommandType = CommandType.Text
                .Transaction = Nothing


            End With
            Dim _obj = _cmd1.ExecuteScalar()

            ' A NULL sum, when no items match, concatenates to an empty string, and the function
            ' returns 0.
            If _obj & "" <> "" Then Return Decimal.Parse(_obj.ToString)
            Return Decimal.Zero
        Finally
            If _sqlcon IsNot Nothing Then _sqlcon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Sums invoice amounts for a project, rounding each to 2 decimals first and treating NULL
    ''' amounts as 0. is_finalized selects invoices whose flag_finalized is exactly 1 or exactly 0,
    ''' so invoices with a NULL flag are counted in neither. No matching invoice gives 0.
    ''' </summary>
    Public Shared Function gf_ProjectTotalInvoiced(ByVal projectid As Guid, ByVal olclientID As Int16, ByVal is_finalized As Boolean) As Decimal
        Dim _SSQL As New SQLNative
        Using _con As New SqlConnection(_SSQL.ConnectionString)
            If _con.State <> ConnectionState.Open Then _con.Open()
            Dim _cmd As SqlCommand = _con.CreateCommand()
            With _cmd
                .CommandText = "SELECT  SUM(ROUND( isnull( I.invoice_amount,0),2))  FROM 	invoice I  WHERE " _
                             & " I.project_id = @project_id AND  I.ol_client_id = @ol_client_id AND I.flag_finalized =@flag_finalized "
                .CommandType = CommandType.Text
                .Transaction = Nothing


                .Parameters.Clear()
                .Parameters.Add(New SqlParameter("@project_id", SqlDbType.UniqueIdentifier)).Value = projectid
                .Parameters.Add(New SqlParameter("@ol_client_id", SqlDbType.Int)).Value = olclientID
                .Parameters.Add(New SqlParameter("@flag_finalized", SqlDbType.Int)).Value = If(is_finalized = True, 1, 0)

            End With

            Dim _obj = _cmd.ExecuteScalar()
            ' The sum is NULL when no invoice matches; concatenating it with "" gives an empty
            ' string, and the function returns 0.
            If _obj & "" <> String.Empty Then
                Return Decimal.Parse(_obj.ToString)
            Else
                Return Decimal.Zero
            End If
        End Using
    End Function
    ''' <summary>
    ''' Looks up the pref_project_types_id whose description equals the display name and returns it
    ''' as text. An unknown name and any exception both fall back to the same fixed id.
    ''' </summary>
    Public Shared Function gfgetProjectType(ByVal projectDisplayName As String) As String
        Try
            Dim _ssql1 As String = "SELECT pref_project_types_id FROM pref_project_types where description='" + Replace(projectDisplayName, "'", "''") + "';"
            _ssql1 = gf_ExecuteQueryScalar(_ssql1, HttpContext.Current.Session("cnGlobal"))
            If _ssql1 <> "" Then Return _ssql1
            ' If projecttype id is not available in the database return DEFAULT project type pref_project_types_id.
            Return "00000001-0000-0000-0000-000000000000"
        Catch ex As Exception
            Return "00000001-0000-0000-0000-000000000000" 'When exception set as default project type
        End Try
    End Function

    ''' <summary>
    ''' To get complete date and time
    ''' </summary>
    ''' <param name="_columnName"></param>
    ''' <param name="_tableName"></param>
    ''' <param name="_searchby"></param>
    ''' <param name="_pid"></param>
    ''' <param name="_createDate"></param>
    ''' <returns>returns date with time</returns>
    ''' <remarks></remarks>
    Public Shared Function gf_getCompleteDate(ByVal _columnName As String, ByVal _tableName As String, ByVal _searchby As String, ByVal _pid As String, ByVal _createDate As String) As DateTime
        ' Reads one value from the given table and column and keeps its time of day. It adds that
        ' time to the date converted from _createDate, or from the current time when _createDate
        ' is empty. Column, table and search column are inserted verbatim into the SQL, so they
        ' must be valid identifiers; only _pid has its quotes doubled. It returns New DateTime
        ' (DateTime.MinValue) when nothing is found or anything fails.
        Try
            Dim _ssql As String = "SELECT " & _columnName & " FROM " & _tableName & " WHERE " & _searchby & "='" & Replace(_pid, "'", "''") & "';"
            Dim _result As String = gf_ExecuteQueryScalar(_ssql, HttpContext.Current.Session("cnGlobal"))
            If _result <> "" Then
                ' DateTime.Parse reads the stored value's text using the current culture.
                Dim _dateWTd As DateTime = DateTime.Parse(_result)
                ' DateTime.Now is converted implicitly to a String here and then handed to
                ' AOCulture.gf_ConvertToSystemDate.
                If _createDate = "" Then _createDate = DateTime.Now

                Dim _modifdate As DateTime = AOCulture.gf_ConvertToSystemDate(_createDate)
                Dim _time = _dateWTd.TimeOfDay
                ' A stored time of 14:30:05 added to a converted date at midnight gives that date
                ' at 14:30:05. If the converted date already carries a time, the two times are
                ' added together.
                Dim _oldDate As DateTime = _modifdate.Add(_time)
                Return _oldDate
            Else
                Return New DateTime
            End If
        Catch ex As Exception
            Return New DateTime

        End Try
    End Function

End Class
