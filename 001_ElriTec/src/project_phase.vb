Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

''' <summary>
''' Represents one row of the project_phase table and holds the shared routines that keep that
''' table's derived columns consistent. An instance carries nullable values. Insert_project_phase
''' and Update_project_phase copy each value that is set into a DataRow and save it through a
''' SqlDataAdapter with a SqlCommandBuilder. Insert then refreshes the display name and the
''' ordering. Phases form a tree through parent_id, which drives display-name paths, depth-first
''' invoice ordering, progress roll-up to ancestors and subtree deletion. Most SQL runs on the
''' session connection "cnGlobal"; a few methods open their own connection from SQLNative.
''' </summary>
Public Class project_phase
    ''' <summary>
    ''' Primary key of the row. Guid.Empty means not set, and Insert_project_phase then leaves the
    ''' column unassigned in the new DataRow. gf_UpdatePhaseNames and the invoice total in
    ''' Update_project_phase both look the row up by this field, so it must hold the real id for
    ''' those steps to reach it.
    ''' </summary>
    Private _project_phase_id As System.Guid
    ''' <summary>
    ''' Every Nullable and String field follows one rule: a field with no value is skipped by
    ''' Insert_project_phase and Update_project_phase. On insert the new DataRow keeps DBNull for
    ''' that column, and on update the stored value stays. Neither method can therefore write NULL
    ''' into a column that already has a value.
    ''' </summary>
    Private _flag_active As System.Nullable(Of Short)
    Private _hourly_fee As System.Nullable(Of Double)
    Private _flag_hourly_cap As System.Nullable(Of Short)
    ''' <summary>
    ''' 1 marks a phase billed by the hour. The SQL in this class reads NULL as 0, and
    ''' gf_ResetBudget and Update_project_phase use this flag to choose between budget_fees_hourly
    ''' and budget_fees_fixed.
    ''' </summary>
    Private _flag_hourly_fee As System.Nullable(Of Short)
    Private _phase_name As String
    ''' <summary>
    ''' Guid.Empty is skipped on insert and update. Insert_project_phase passes this value to
    ''' fp_UpdateSortOrder, so it must be set for the renumbering to find the project's rows.
    ''' </summary>
    Private _project_id As System.Guid
    Private _flag_show_on_invoice As System.Nullable(Of Short)
    Private _sort_order As System.Nullable(Of Short)
    Private _shuffle As System.Nullable(Of Short)
    Private _phase_type As String
    ''' <summary>
    ''' gf_getFixedFees returns only rows where this equals 1, so a phase with any other value never
    ''' appears in that billing list.
    ''' </summary>
    Private _ol_client_id As System.Nullable(Of Short)
    ''' <summary>
    ''' Links the phase to its parent phase. Guid.Empty means no parent and is never written, so an
    ''' update cannot move a phase back to the top level. gf_getFixedFees and gf_getProjectPhase
    ''' accept NULL or Guid.Empty as top level, while fp_UpdateSortOrder and gf_UpdatePhaseNames
    ''' treat only NULL as a root.
    ''' </summary>
    Private _parent_id As System.Guid
    Private _pref_phase_id As System.Guid
    Private _flag_tasks_loaded As System.Nullable(Of Short)
    Private _budget_fees_hourly As System.Nullable(Of Double)
    Private _budget_fees_fixed As System.Nullable(Of Double)
    Private _budget_hours As System.Nullable(Of Double)
    Private _clc_actual_fees_total As System.Nullable(Of Double)
    Private _clc_actual_hours As System.Nullable(Of Double)
    Private _clc_budget_hours As System.Nullable(Of Double)
    Private _clc_variance_hours As System.Nullable(Of Double)
    Private _clc_variance_fees_total As System.Nullable(Of Double)
    Private _clc_budget_fees_fixed As System.Nullable(Of Double)
    Private _node_expanded As System.Nullable(Of Short)
    Private _node_last_child As System.Nullable(Of Short)
    ''' <summary>
    ''' gf_getProjectPhase returns this as haschild for tree binding. delete_PhasesTasksCodes resets
    ''' it to NULL on a parent whose last child was removed.
    ''' </summary>
    Private _node_has_children As System.Nullable(Of Short)
    Private _node_is_parent As System.Nullable(Of Short)
    Private _clc_actual_percent As System.Nullable(Of Double)
    Private _clc_actual_rate As System.Nullable(Of Double)
    Private _clc_budget_fees_hourly As System.Nullable(Of Double)
    Private _clc_budget_percent As System.Nullable(Of Double)
    Private _clc_invoiced_fees_fixed As System.Nullable(Of Double)
    Private _clc_invoiced_fees_hourly As System.Nullable(Of Double)
    ''' <summary>
    ''' Update_project_phase recomputes this from the budget minus invoice line items whenever a
    ''' budget fee is set on the object, and copies this field only when neither budget fee is set.
    ''' </summary>
    Private _clc_invoiced_fees_remaining As System.Nullable(Of Double)
    Private _clc_invoiced_percent As System.Nullable(Of Double)
    Private _clc_budget_rate As System.Nullable(Of Double)
    Private _clc_node_symbol As String
    Private _clc_node_type As System.Nullable(Of Short)
    Private _clc_budget_fees_total As System.Nullable(Of Double)
    ''' <summary>
    ''' gf_ResetBudget multiplies this directly by a new project total: 0.25 with a total of 40000
    ''' yields 10000 in the fixed or hourly budget column.
    ''' </summary>
    Private _budget_percent As System.Nullable(Of Double)
    Private _budget_rate As System.Nullable(Of Double)
    Private _invoice_bill_percent As System.Nullable(Of Double)
    Private _invoice_bill_fees As System.Nullable(Of Double)
    Private _clc_invoiced_fees_remaining_t As System.Nullable(Of Double)
    Private _clc_invoice_bill_fees As System.Nullable(Of Double)
    Private _clc_invoice_bill_percent As System.Nullable(Of Double)
    ''' <summary>
    ''' When a parent has this set to 1, gf_getFixedFees also lists that parent's direct children
    ''' alongside the top-level phases.
    ''' </summary>
    Private _node_expanded_for_billing As System.Nullable(Of Short)
    Private _clc_qv_cost As System.Nullable(Of Double)
    Private _clc_qv_remaining As System.Nullable(Of Double)
    Private _clc_qv_billed As System.Nullable(Of Double)
    Private _clc_actual_hours_cap As System.Nullable(Of Double)
    Private _clc_tasks_actual_hours As System.Nullable(Of Double)
    Private _clc_tasks_budget_hours As System.Nullable(Of Double)
    ''' <summary>
    ''' Written by fp_CalcProgress for a phase with tasks, and by updateParentProgress as the plain
    ''' average of the children's values.
    ''' </summary>
    Private _clc_tasks_percent As System.Nullable(Of Double)
    Private _clc_actual_fees_total_cap As System.Nullable(Of Double)
    Private _clc_budget_percent_fixed As System.Nullable(Of Double)
    Private _clc_quickview_bars As String
    Private _clc_expenses As System.Nullable(Of Double)
    Private _clc_t_bdgt_hrs_compl_tsks As System.Nullable(Of Double)
    Private _invoiced_amount_matrix As System.Nullable(Of Double)
    Private _invoiced_amount_time As System.Nullable(Of Double)
    Private _clc_actual_percent_cap As System.Nullable(Of Double)
    ''' <summary>
    ''' Only Insert_project_phase writes this column; Update_project_phase has no step that copies
    ''' it.
    ''' </summary>
    Private _qblinkid As String
    ''' <summary>
    ''' A colon-separated path of phase names from the root, maintained by gf_UpdatePhaseNames. For
    ''' example, a phase named Drawings under Design holds "Design:Drawings". gf_getFixedFees
    ''' returns this value under the name phase_name.
    ''' </summary>
    Private _clc_display_phasename As String
    Private _clc_actual_fees_cap_hrly As System.Nullable(Of Double)
    Private _clc_actual_hours_cap_hrly As System.Nullable(Of Double)
    Private _clc_actual_percent_cap_hrly As System.Nullable(Of Double)
    Private _parent_id_copy As System.Nullable(Of Short)
    Private _clc_expenses_reimb As System.Nullable(Of Double)
    Private _clc_invoiced_fees_add As System.Nullable(Of Double)
    Private _modify_date As System.Nullable(Of Double)
    ''' <summary>
    ''' This field and _node_level are computed by fp_UpdateSortOrder. Update_project_phase copies
    ''' them when they are set, but Insert_project_phase does not.
    ''' </summary>
    Private _invoice_sort_order As System.Nullable(Of Short)
    Private _node_level As System.Nullable(Of Short)
    ''' <summary>
    ''' _ds_project_phase, _da_project_phase and _cmdBuilder are recreated at the start of each
    ''' Insert_project_phase and Update_project_phase call. Together they form the adapter that
    ''' saves the row, and the builder derives its INSERT or UPDATE from the adapter's single-table
    ''' SELECT.
    ''' </summary>
    Private _ds_project_phase As DataSet
    Private _da_project_phase As SqlDataAdapter
    Private _cmdBuilder As SqlCommandBuilder

    ''' <summary>
    ''' The properties below only store and return their fields, with no check or conversion, so
    ''' every range and null rule is enforced by the callers and by the SQL in this class.
    ''' </summary>
    Public Property project_phase_id() As System.Guid
        Get
            Return _project_phase_id
        End Get
        Set(ByVal value As System.Guid)
            _project_phase_id = value
        End Set
    End Property

    Public Property flag_active() As System.Nullable(Of Short)
        Get
            Return _flag_active
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _flag_active = value
        End Set
    End Property

    Public Property hourly_fee() As System.Nullable(Of Double)
        Get
            Return _hourly_fee
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _hourly_fee = value
        End Set
    End Property

    Public Property flag_hourly_cap() As System.Nullable(Of Short)
        Get
            Return _flag_hourly_cap
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _flag_hourly_cap = value
        End Set
    End Property

    Public Property flag_hourly_fee() As System.Nullable(Of Short)
        Get
            Return _flag_hourly_fee
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _flag_hourly_fee = value
        End Set
    End Property

    Public Property phase_name() As String
        Get
            Return _phase_name
        End Get
        Set(ByVal value As String)
            _phase_name = value
        End Set
    End Property

    Public Property project_id() As System.Guid
        Get
            Return _project_id
        End Get
        Set(ByVal value As System.Guid)
            _project_id = value
        End Set
    End Property

    Public Property flag_show_on_invoice() As System.Nullable(Of Short)
        Get
            Return _flag_show_on_invoice
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _flag_show_on_invoice = value
        End Set
    End Property

    Public Property sort_order() As System.Nullable(Of Short)
        Get
            Return _sort_order
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _sort_order = value
        End Set
    End Property

    Public Property shuffle() As System.Nullable(Of Short)
        Get
            Return _shuffle
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _shuffle = value
        End Set
    End Property

    Public Property phase_type() As String
        Get
            Return _phase_type
        End Get
        Set(ByVal value As String)
            _phase_type = value
        End Set
    End Property

    Public Property ol_client_id() As System.Nullable(Of Short)
        Get
            Return _ol_client_id
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _ol_client_id = value
        End Set
    End Property

    ''' <summary>
    ''' Set this before calling Insert_project_phase when the phase is a child, because the
    ''' display-name refresh after insert runs only when this is not Guid.Empty.
    ''' </summary>
    Public Property parent_id() As System.Guid
        Get
            Return _parent_id
        End Get
        Set(ByVal value As System.Guid)
            _parent_id = value
        End Set
    End Property

    Public Property pref_phase_id() As System.Guid
        Get
            Return _pref_phase_id
        End Get
        Set(ByVal value As System.Guid)
            _pref_phase_id = value
        End Set
    End Property

    Public Property flag_tasks_loaded() As System.Nullable(Of Short)
        Get
            Return _flag_tasks_loaded
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _flag_tasks_loaded = value
        End Set
    End Property

    Public Property budget_fees_hourly() As System.Nullable(Of Double)
        Get
            Return _budget_fees_hourly
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _budget_fees_hourly = value
        End Set
    End Property

    Public Property budget_fees_fixed() As System.Nullable(Of Double)
        Get
            Return _budget_fees_fixed
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _budget_fees_fixed = value
        End Set
    End Property

    Public Property budget_hours() As System.Nullable(Of Double)
        Get
            Return _budget_hours
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _budget_hours = value
        End Set
    End Property

    Public Property clc_actual_fees_total() As System.Nullable(Of Double)
        Get
            Return _clc_actual_fees_total
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_actual_fees_total = value
        End Set
    End Property

    Public Property clc_actual_hours() As System.Nullable(Of Double)
        Get
            Return _clc_actual_hours
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_actual_hours = value
        End Set
    End Property

    Public Property clc_budget_hours() As System.Nullable(Of Double)
        Get
            Return _clc_budget_hours
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_budget_hours = value
        End Set
    End Property

    Public Property clc_variance_hours() As System.Nullable(Of Double)
        Get
            Return _clc_variance_hours
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_variance_hours = value
        End Set
    End Property

    Public Property clc_variance_fees_total() As System.Nullable(Of Double)
        Get
            Return _clc_variance_fees_total
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_variance_fees_total = value
        End Set
    End Property

    Public Property clc_budget_fees_fixed() As System.Nullable(Of Double)
        Get
            Return _clc_budget_fees_fixed
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_budget_fees_fixed = value
        End Set
    End Property

    Public Property node_expanded() As System.Nullable(Of Short)
        Get
            Return _node_expanded
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _node_expanded = value
        End Set
    End Property

    Public Property node_last_child() As System.Nullable(Of Short)
        Get
            Return _node_last_child
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _node_last_child = value
        End Set
    End Property

    Public Property node_has_children() As System.Nullable(Of Short)
        Get
            Return _node_has_children
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _node_has_children = value
        End Set
    End Property

    Public Property node_is_parent() As System.Nullable(Of Short)
        Get
            Return _node_is_parent
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _node_is_parent = value
        End Set
    End Property

    Public Property clc_actual_percent() As System.Nullable(Of Double)
        Get
            Return _clc_actual_percent
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_actual_percent = value
        End Set
    End Property

    Public Property clc_actual_rate() As System.Nullable(Of Double)
        Get
            Return _clc_actual_rate
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_actual_rate = value
        End Set
    End Property

    Public Property clc_budget_fees_hourly() As System.Nullable(Of Double)
        Get
            Return _clc_budget_fees_hourly
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_budget_fees_hourly = value
        End Set
    End Property

    Public Property clc_budget_percent() As System.Nullable(Of Double)
        Get
            Return _clc_budget_percent
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_budget_percent = value
        End Set
    End Property

    Public Property clc_invoiced_fees_fixed() As System.Nullable(Of Double)
        Get
            Return _clc_invoiced_fees_fixed
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_invoiced_fees_fixed = value
        End Set
    End Property

    Public Property clc_invoiced_fees_hourly() As System.Nullable(Of Double)
        Get
            Return _clc_invoiced_fees_hourly
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_invoiced_fees_hourly = value
        End Set
    End Property

    Public Property clc_invoiced_fees_remaining() As System.Nullable(Of Double)
        Get
            Return _clc_invoiced_fees_remaining
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_invoiced_fees_remaining = value
        End Set
    End Property

    Public Property clc_invoiced_percent() As System.Nullable(Of Double)
        Get
            Return _clc_invoiced_percent
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_invoiced_percent = value
        End Set
    End Property

    Public Property clc_budget_rate() As System.Nullable(Of Double)
        Get
            Return _clc_budget_rate
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_budget_rate = value
        End Set
    End Property

    Public Property clc_node_symbol() As String
        Get
            Return _clc_node_symbol
        End Get
        Set(ByVal value As String)
            _clc_node_symbol = value
        End Set
    End Property

    Public Property clc_node_type() As System.Nullable(Of Short)
        Get
            Return _clc_node_type
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _clc_node_type = value
        End Set
    End Property

    Public Property clc_budget_fees_total() As System.Nullable(Of Double)
        Get
            Return _clc_budget_fees_total
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_budget_fees_total = value
        End Set
    End Property

    Public Property budget_percent() As System.Nullable(Of Double)
        Get
            Return _budget_percent
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _budget_percent = value
        End Set
    End Property

    Public Property budget_rate() As System.Nullable(Of Double)
        Get
            Return _budget_rate
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _budget_rate = value
        End Set
    End Property

    Public Property invoice_bill_percent() As System.Nullable(Of Double)
        Get
            Return _invoice_bill_percent
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _invoice_bill_percent = value
        End Set
    End Property

    Public Property invoice_bill_fees() As System.Nullable(Of Double)
        Get
            Return _invoice_bill_fees
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _invoice_bill_fees = value
        End Set
    End Property

    Public Property clc_invoiced_fees_remaining_t() As System.Nullable(Of Double)
        Get
            Return _clc_invoiced_fees_remaining_t
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_invoiced_fees_remaining_t = value
        End Set
    End Property

    Public Property clc_invoice_bill_fees() As System.Nullable(Of Double)
        Get
            Return _clc_invoice_bill_fees
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_invoice_bill_fees = value
        End Set
    End Property

    Public Property clc_invoice_bill_percent() As System.Nullable(Of Double)
        Get
            Return _clc_invoice_bill_percent
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_invoice_bill_percent = value
        End Set
    End Property

    Public Property node_expanded_for_billing() As System.Nullable(Of Short)
        Get
            Return _node_expanded_for_billing
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _node_expanded_for_billing = value
        End Set
    End Property

    Public Property clc_qv_cost() As System.Nullable(Of Double)
        Get
            Return _clc_qv_cost
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_qv_cost = value
        End Set
    End Property

    Public Property clc_qv_remaining() As System.Nullable(Of Double)
        Get
            Return _clc_qv_remaining
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_qv_remaining = value
        End Set
    End Property

    Public Property clc_qv_billed() As System.Nullable(Of Double)
        Get
            Return _clc_qv_billed
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_qv_billed = value
        End Set
    End Property

    Public Property clc_actual_hours_cap() As System.Nullable(Of Double)
        Get
            Return _clc_actual_hours_cap
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_actual_hours_cap = value
        End Set
    End Property

    Public Property clc_tasks_actual_hours() As System.Nullable(Of Double)
        Get
            Return _clc_tasks_actual_hours
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_tasks_actual_hours = value
        End Set
    End Property

    Public Property clc_tasks_budget_hours() As System.Nullable(Of Double)
        Get
            Return _clc_tasks_budget_hours
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_tasks_budget_hours = value
        End Set
    End Property

    Public Property clc_tasks_percent() As System.Nullable(Of Double)
        Get
            Return _clc_tasks_percent
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_tasks_percent = value
        End Set
    End Property

    Public Property clc_actual_fees_total_cap() As System.Nullable(Of Double)
        Get
            Return _clc_actual_fees_total_cap
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_actual_fees_total_cap = value
        End Set
    End Property

    Public Property clc_budget_percent_fixed() As System.Nullable(Of Double)
        Get
            Return _clc_budget_percent_fixed
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_budget_percent_fixed = value
        End Set
    End Property

    Public Property clc_quickview_bars() As String
        Get
            Return _clc_quickview_bars
        End Get
        Set(ByVal value As String)
            _clc_quickview_bars = value
        End Set
    End Property

    Public Property clc_expenses() As System.Nullable(Of Double)
        Get
            Return _clc_expenses
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_expenses = value
        End Set
    End Property

    Public Property clc_t_bdgt_hrs_compl_tsks() As System.Nullable(Of Double)
        Get
            Return _clc_t_bdgt_hrs_compl_tsks
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_t_bdgt_hrs_compl_tsks = value
        End Set
    End Property

    Public Property invoiced_amount_matrix() As System.Nullable(Of Double)
        Get
            Return _invoiced_amount_matrix
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _invoiced_amount_matrix = value
        End Set
    End Property

    Public Property invoiced_amount_time() As System.Nullable(Of Double)
        Get
            Return _invoiced_amount_time
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _invoiced_amount_time = value
        End Set
    End Property

    Public Property clc_actual_percent_cap() As System.Nullable(Of Double)
        Get
            Return _clc_actual_percent_cap
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_actual_percent_cap = value
        End Set
    End Property

    Public Property qblinkid() As String
        Get
            Return _qblinkid
        End Get
        Set(ByVal value As String)
            _qblinkid = value
        End Set
    End Property

    Public Property clc_display_phasename() As String
        Get
            Return _clc_display_phasename
        End Get
        Set(ByVal value As String)
            _clc_display_phasename = value
        End Set
    End Property

    Public Property clc_actual_fees_cap_hrly() As System.Nullable(Of Double)
        Get
            Return _clc_actual_fees_cap_hrly
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_actual_fees_cap_hrly = value
        End Set
    End Property

    Public Property clc_actual_hours_cap_hrly() As System.Nullable(Of Double)
        Get
            Return _clc_actual_hours_cap_hrly
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_actual_hours_cap_hrly = value
        End Set
    End Property

    Public Property clc_actual_percent_cap_hrly() As System.Nullable(Of Double)
        Get
            Return _clc_actual_percent_cap_hrly
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_actual_percent_cap_hrly = value
        End Set
    End Property

    Public Property parent_id_copy() As System.Nullable(Of Short)
        Get
            Return _parent_id_copy
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _parent_id_copy = value
        End Set
    End Property

    Public Property clc_expenses_reimb() As System.Nullable(Of Double)
        Get
            Return _clc_expenses_reimb
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_expenses_reimb = value
        End Set
    End Property

    Public Property clc_invoiced_fees_add() As System.Nullable(Of Double)
        Get
            Return _clc_invoiced_fees_add
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _clc_invoiced_fees_add = value
        End Set
    End Property

    Public Property modify_date() As System.Nullable(Of Double)
        Get
            Return _modify_date
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            _modify_date = value
        End Set
    End Property

    Public Property invoice_sort_order() As System.Nullable(Of Short)
        Get
            Return _invoice_sort_order
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _invoice_sort_order = value
        End Set
    End Property

    Public Property node_level() As System.Nullable(Of Short)
        Get
            Return _node_level
        End Get
        Set(ByVal value As System.Nullable(Of Short))
            _node_level = value
        End Set
    End Property

    ' Enums
    Public Enum Phases
        ''' <summary>
        ''' The members take the values 0 through 3 in declaration order, from All to Children.
        ''' </summary>
        All
        GrandParents
        Parents
        Children
    End Enum

    ''' <summary>
    ''' Rebuilds clc_display_phasename for pPhaseId and, unless pGoUp is True, rewrites the paths of
    ''' its descendants. Returns True when every statement ran and False on the first exception.
    ''' Statements already executed stay applied, since no transaction wraps them.
    ''' </summary>
    Public Shared Function gf_UpdatePhaseNames(ByVal pOldName As String, ByVal pNewName As String, ByVal pPhaseId As String, Optional pGoUp As Boolean = False) As Boolean
        Dim sSQL As String

        ' Single quotes are doubled because all three values are spliced into SQL string literals.
        ' The doubled id is also the form compared against project_phase_id below.
        pOldName = Replace(pOldName, "'", "''")
        pNewName = Replace(pNewName, "'", "''")
        pPhaseId = Replace(pPhaseId, "'", "''")

        Try
            ' A top-level phase's path is just its own name. This statement matches nothing when
            ' the phase has a parent.
            sSQL = "UPDATE project_phase SET clc_display_phasename = phase_name WHERE project_phase_id ='" & pPhaseId & "' AND parent_id IS NULL"
            gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), sSQL)

            ' A child's path is its parent's stored path plus ':' and its own name, so the
            ' parent's clc_display_phasename must already be current. A parent path "Design" and
            ' the name "Drawings" give "Design:Drawings". This matches nothing for a top-level
            ' phase, so the two statements together cover either case.
            sSQL = "UPDATE pp1 SET pp1.clc_display_phasename = pp2.clc_display_phasename + ':' + pp1.phase_name " & _
                    "FROM project_phase PP1 INNER JOIN project_phase PP2 ON pp1.parent_id=pp2.project_phase_id " & _
                    "WHERE pp1.project_phase_id ='" & pPhaseId & "'"
            gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), sSQL)

            ' Descendant paths are patched by text replacement rather than rebuilt. The nested
            ' subqueries select the children, grandchildren and great-grandchildren of pPhaseId,
            ' excluding the phase itself, so deeper levels keep the old text. REPLACE changes
            ' every occurrence of pOldName in a path: renaming Design to Concept turns
            ' "Design:Drawings" into "Concept:Drawings" and "Design Review" into "Concept Review".
            If Not pGoUp Then
                sSQL = "UPDATE project_phase SET clc_display_phasename = REPLACE(clc_display_phasename, '" + pOldName + "', '" + pNewName + "') " + _
                    "WHERE project_phase_id IN " + _
                    "(SELECT project_phase_id from project_phase " + _
                    "WHERE parent_id IN ( SELECT project_phase_id from project_phase " + _
                    "WHERE parent_id IN( SELECT project_phase_id from project_phase " + _
                    "WHERE parent_id ='" & pPhaseId & "') " + _
                    "OR project_phase_id IN ( SELECT project_phase_id from project_phase " + _
                    "WHERE parent_id ='" & pPhaseId & "') ) " + _
                    "OR project_phase_id IN (SELECT project_phase_id from project_phase " + _
                    "WHERE parent_id IN( SELECT project_phase_id from project_phase " + _
                    "WHERE parent_id ='" & pPhaseId & "') " + _
                    "OR project_phase_id IN ( SELECT project_phase_id from project_phase " + _
                    "WHERE parent_id ='" & pPhaseId & "')))"

            End If

            ' When pGoUp is True the If block is skipped and sSQL still holds the parent-join
            ' statement, so this call repeats that statement with the same result.
            ' Insert_project_phase uses this mode with empty names.
            gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), sSQL)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Get project phases</summary>
    ''' <remarks>Used in Invoice Setup-Billing screen</remarks>
    Public Shared Function Get_Project_phases(ByVal sSQL As String) As DataTable
        ' Fills a DataTable named "project_phase" from whatever SELECT the caller passes. The text
        ' runs unchanged, so the caller is responsible for its quoting.
        Dim dt As New DataTable("project_phase")
        Dim n As New SQLNative
        Dim cn As New SqlConnection()

        Try
            ' Uses the shared session connection and opens it when closed. The Finally block
            ' closes it again, so every call leaves "cnGlobal" closed, even if it was open on
            ' entry.
            cn = System.Web.HttpContext.Current.Session("cnGlobal")
            If cn.State = ConnectionState.Closed Then cn.Open()
            Dim da As SqlDataAdapter
            da = New SqlDataAdapter(sSQL, cn)
            da.Fill(dt)
            Return dt
        Catch oEx As Exception
            ' Errors propagate to the caller; only the close in Finally is certain to run.
            Throw oEx
        Finally
            cn.Close()
        End Try
    End Function

    ''' <summary>Get project phases which are not hourly fee</summary>
    ''' <remarks>Used in Next Invoice Prep - Worksheet- Regular Billing</remarks>
    Public Shared Function gf_getFixedFees(ByVal _projctID As Guid) As DataTable
        ' Lists the phases of one project that are not billed hourly and are shown on invoices,
        ' ordered by sort_order. Each row carries budget, already-invoiced and remaining amounts.
        Dim dt As New DataTable("project_phase")
        Dim n As New SQLNative
        Dim cn As New SqlConnection()

        Try
            Dim strSQL As String
            cn = System.Web.HttpContext.Current.Session("cnGlobal")
            ' A row qualifies when ol_client_id is 1, flag_hourly_fee is 0 or NULL and
            ' flag_show_on_invoice is 1. It must also be top level (parent NULL or Guid.Empty) or
            ' have a direct parent with node_expanded_for_billing = 1 in the same project. Only
            ' the direct parent is checked. PreviousInvoicedPercent is invoiced over budgeted
            ' fixed fees, for example 2500 / 10000 = 0.25. It falls back to 0 when the budget is
            ' 0, negative or NULL, which keeps the division from running on zero.
            strSQL = " Select  PP.project_phase_id, " & _
                       " PP.clc_display_phasename as phase_name, " & _
                       " PP.clc_budget_percent as clc_budget_percent, " & _
                       " COALESCE(PP.clc_budget_fees_fixed,0) AS clc_budget_fees_fixed, " & _
                       " Case " & _
                       " WHEN clc_budget_fees_fixed > 0 THEN PP.clc_invoiced_fees_fixed " & _
                       " / PP.clc_budget_fees_fixed  " & _
                       " ELSE 0 " & _
                       " END  AS PreviousInvoicedPercent, " & _
                       " COALESCE(PP.clc_invoiced_fees_fixed,0) AS PreviousInvoiced, " & _
                       " PP.clc_invoice_bill_percent, " & _
                       " COALESCE(PP.invoice_bill_fees,0) as clc_invoice_bill_fees, " & _
                       " COALESCE(PP.clc_invoiced_fees_remaining,0) AS Remaining, " & _
                       " PP.project_id " & _
                       " FROM " & _
                       " project_phase PP " & _
                       " WHERE PP.ol_client_id = 1 AND " & _
                       " PP.project_id = @project_id AND " & _
                       " (PP.flag_hourly_fee = 0 OR PP.flag_hourly_fee IS NULL) AND " & _
                       " ((PP.flag_show_on_invoice = 1 AND (PP.parent_id IS NULL OR PP.parent_id = '00000000-0000-0000-0000-000000000000')) " & _
                       " OR " & _
                       " (PP.flag_show_on_invoice = 1 AND PP.parent_id IS NOT NULL AND PP.parent_id IN " & _
                       " (SELECT PP2.project_phase_id FROM project_phase PP2 WHERE PP2.node_expanded_for_billing = 1 and PP2.project_id = @project_id AND PP2.ol_client_id = 1)))" & _
                       " ORDER BY PP.sort_order ASC"
            If cn.State = ConnectionState.Closed Then cn.Open()
            Dim cmd As New SqlCommand(strSQL, cn)
            ' One parameter serves both @project_id references in the text. Binding it as
            ' UniqueIdentifier keeps the Guid out of the SQL string.
            cmd.Parameters.Add(New SqlParameter("@project_id", SqlDbType.UniqueIdentifier)).Value = _projctID
            Dim da As SqlDataAdapter
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)
            Return dt
        Catch oEx As Exception
            Throw oEx
        Finally
            ' Closes the shared session connection whether or not the fill succeeded.
            cn.Close()
        End Try
    End Function

    ''' <summary>Get active project phases</summary>
    ''' <remarks>Used in leftnav treeview or dropdowns</remarks>
    Public Shared Function gf_getProjectPhase(ByVal project_id As Guid _
                                            , Optional ByVal getsubphase As Boolean = False _
                                            , Optional ByVal parent_id As Nullable(Of Guid) = Nothing _
                                             ) As DataTable

        ' Returns the active phases (flag_active = 1) of a project as text, value, haschild and
        ' sort_order columns, for binding to a tree or list. With getsubphase True and a
        ' parent_id, it returns that parent's direct children. In every other case, including
        ' getsubphase True with no parent_id, it returns top-level phases.
        Dim SqlData As SQLNative = New SQLNative()

        ' Opens its own connection from SQLNative's connection string instead of the session one.
        ' Using disposes it when the method returns or throws, after the table has been filled.
        Using Connection As SqlConnection = New SqlConnection(SqlData.ConnectionString())
            If Connection.State <> ConnectionState.Open Then
                Connection.Open()
            End If

            Dim SqlCmd As SqlCommand = Connection.CreateCommand()
            With SqlCmd
                .CommandText = "SELECT distinct phase_name as text, project_phase_id as value,node_has_children as haschild,sort_order From project_phase " &
                                "WHERE flag_active=1 and project_id = @project_id  "
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Clear()
                ' Both branches bind @parent_id, so the parameter list always matches the text.
                ' The else branch binds Guid.Empty so that top-level rows stored with an empty
                ' Guid instead of NULL are also returned.
                If getsubphase AndAlso parent_id.HasValue Then
                    .CommandText += " and parent_id=@parent_id"
                    .Parameters.Add(New SqlParameter("@parent_id", SqlDbType.UniqueIdentifier)).Value = parent_id.Value
                Else
                    .CommandText += " and (parent_id is null or parent_id=@parent_id)"
                    .Parameters.Add(New SqlParameter("@parent_id", SqlDbType.UniqueIdentifier)).Value = System.Guid.Empty
                End If
                .Parameters.Add(New SqlParameter("@project_id", SqlDbType.UniqueIdentifier)).Value = project_id
                ' ORDER BY is appended after whichever WHERE branch was added, so it stays at the
                ' end of the statement. Phases with equal sort_order fall back to name order.
                .CommandText += " order by sort_order,phase_name"
            End With
            Dim dtPhases As DataTable = New DataTable("project_Phase")
            Dim daPhases As SqlDataAdapter = New SqlDataAdapter(SqlCmd)
            daPhases.Fill(dtPhases)
            Return (dtPhases)
        End Using

    End Function

    ' Sub to set actual hours, based on timesheet entries
    Public Shared Function gf_SetPhaseActualHours(ByVal phaseid As System.Guid) As Short
        ' Recomputes two totals for one phase from time_expense: clc_actual_hours from slips with
        ' slip_type_id 1, and clc_expenses from slips with slip_type_id 2. The function has no
        ' Return, so callers always receive the Short default 0.
        Dim dn As SQLNative = New SQLNative()
        Using Connection As SqlConnection = New SqlConnection(dn.ConnectionString)
            If Connection.State <> ConnectionState.Open Then
                Connection.Open()
            End If
            Dim SqlCMD As SqlCommand = Connection.CreateCommand()
            With SqlCMD
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Clear()
                ' The single @phase_id parameter is bound once and reused by both statements,
                ' since only CommandText changes between them.
                .Parameters.Add(New SqlParameter("@phase_id", SqlDbType.UniqueIdentifier)).Value = phaseid
                ' SUM over no matching slips yields NULL, so a phase without type-1 slips gets
                ' NULL here, not 0.
                Dim strSQL As String = "update project_phase set clc_actual_hours= " + _
                                    "(select sum(hours) from time_expense where slip_type_id = 1 AND time_expense.phase_id=@phase_id) " + _
                                    "where project_phase_id= @phase_id"
                .CommandText = strSQL
                .ExecuteNonQuery()
                ' Expenses are priced per slip as bill_rate times hours, so slips of 3 × 40 and 1
                ' × 25 give 145. A NULL in either operand makes that product NULL, and SUM then
                ' leaves the slip out.
                strSQL = "update project_phase set clc_expenses= " + _
                                    "(select sum(bill_rate * hours) from time_expense where slip_type_id = 2 AND time_expense.phase_id=@phase_id) " + _
                                    "where project_phase_id= @phase_id"
                .CommandText = strSQL
                .ExecuteNonQuery()
            End With

        End Using
    End Function

    ''' <summary>
    ''' Spreads a new project budget total over the phases of the project in Session("pid")
    ''' according to their budget_percent. It then stores the fixed part and the total on the
    ''' project row. Returns True whenever it finishes, whether or not anything changed.
    ''' </summary>
    Public Shared Function gf_ResetBudget(ByVal pNewTotal As Double, Optional ByVal pIsPOC As Boolean = True) As Boolean
        Dim sSQL As String
        Dim dResult As String
        Dim dtData As New DataTable
        Dim dn As New SQLNative

        ' The current total comes from project_bill: poc_fees_clc when pIsPOC is True, otherwise
        ' unit_cost_rate × unit_cost_size, with NULL read as 0. A rate of 50 and a size of 200
        ' give 10000.
        If pIsPOC Then
            sSQL = "SELECT ISNULL(poc_fees_clc, 0) FROM project_bill WHERE project_id = '" & System.Web.HttpContext.Current.Session("pid") & "'"
        Else
            sSQL = "SELECT ISNULL(unit_cost_rate, 0) * ISNULL(unit_cost_size, 0) FROM project_bill WHERE project_id = '" & System.Web.HttpContext.Current.Session("pid") & "'"
        End If

        dResult = dn.ExecuteScalar(sSQL)

        ' Nothing is changed when the stored total is not numeric or already equals pNewTotal.
        ' OrElse checks IsNumeric first, so CDbl only ever sees a numeric value.
        If Not IsNumeric(dResult) OrElse CDbl(dResult) = pNewTotal Then
            Return True
        End If

        ' ***** Update totals
        sSQL = "UPDATE project_phase SET budget_fees_fixed = " & _
               "CASE WHEN ISNULL(flag_hourly_fee, 0) = 0 THEN ISNULL(budget_percent, 0) * " & CStr(pNewTotal) & " END, " & _
               "budget_fees_hourly = " & _
               "CASE WHEN ISNULL(flag_hourly_fee, 0) = 1 THEN ISNULL(budget_percent, 0) * " & CStr(pNewTotal) & " END " & _
               "WHERE project_id = '" & System.Web.HttpContext.Current.Session("pid").ToString & "'"

        ' Each phase gets a value in exactly one of the two budget columns, because a CASE without
        ' ELSE yields NULL. A fixed-fee phase (flag_hourly_fee 0 or NULL) gets budget_percent ×
        ' total in budget_fees_fixed and NULL in budget_fees_hourly; an hourly phase gets the
        ' reverse. With budget_percent 0.25 and a total of 40000, the filled column holds 10000.
        dn.ExecuteSql(sSQL, False)

        ' Get hourly total (all of it can be set on project)
        sSQL = "SELECT ISNULL(SUM(ISNULL(budget_fees_hourly, 0)), 0) FROM project_phase WHERE ISNULL(flag_hourly_fee, 0) = 1 " & _
            "AND project_id = '" & System.Web.HttpContext.Current.Session("pid").ToString & "'"
        ' Sums the hourly budgets just written. The outer ISNULL makes a project without hourly
        ' phases return 0 instead of NULL.
        dResult = dn.ExecuteScalar(sSQL)

        ' The fixed budget is what remains after the hourly phases: a total of 40000 with 8000
        ' hourly stores 32000 in clc_phase_t_bgt_fees_fix, and 40000 itself in
        ' user_total_budget_fees.
        sSQL = "UPDATE project SET clc_phase_t_bgt_fees_fix = " & CStr(pNewTotal - CDbl(dResult)) & ", " & _
               "user_total_budget_fees = " & CStr(pNewTotal) & " WHERE project_id = '" & System.Web.HttpContext.Current.Session("pid").ToString & "'"
        dn.ExecuteSql(sSQL, False)

        Return True
    End Function
    ' Sub to set task budget hours, based on task entries
    Public Shared Function gf_SetPhaseTaskBudHours(ByVal phaseid As System.Guid) As Short

        ' Sets clc_tasks_budget_hours to the sum of budget_hours over the phase's tasks whose
        ' parent_id is NULL; subtasks are not summed. A phase without such tasks gets NULL, since
        ' SUM over no rows is NULL even with ISNULL inside.
        Dim dn As SQLNative = New SQLNative()
        Using Connection As SqlConnection = New SqlConnection(dn.ConnectionString)
            If Connection.State <> ConnectionState.Open Then
                Connection.Open()
            End If
            Dim SqlCMD As SqlCommand = Connection.CreateCommand()
            With SqlCMD
                Dim strSQL As String = "update project_phase set clc_tasks_budget_hours = (select SUM(ISNULL(project_task.budget_hours,0)) from project_task where project_task.phase_id=@phase_id and project_task.parent_id is null) " + _
                                       "where project_phase_id= @phase_id"
                .CommandText = strSQL
                .CommandType = CommandType.Text
                .Transaction = Nothing
                .Parameters.Clear()
                .Parameters.Add(New SqlParameter("@phase_id", SqlDbType.UniqueIdentifier)).Value = phaseid
                ' Returns the affected row count as a Short: 1 when the phase row exists, 0 when
                ' it does not.
                Return CShort(.ExecuteNonQuery())
            End With
        End Using
    End Function

    ''' <summary>
    ''' Computes two progress ratios for a phase from its leaf tasks (node_has_children = 0) and
    ''' stores them in clc_tasks_percent and clc_tasks_percent_estimated. It then rolls the result
    ''' up through the ancestors via updateParentProgress. Tasks are weighted by budget hours, so a
    ''' task with no budget hours adds nothing.
    ''' </summary>
    Public Shared Function fp_CalcProgress(ByVal pPhaseId As String) As Boolean
        Dim dtTasks As New DataTable
        Dim dBudgetCompleted As Decimal
        Dim dBudgetPCE As Decimal
        Dim dBudgetPC As Decimal
        Dim dValue As String

        pPhaseId = Replace(pPhaseId, "'", "''")

        ' Budget completed and budget total
        Dim sSQL As String = "SELECT ISNULL(status, '') As status, ISNULL(budget_hours, 0) As budget_hours, parent_id, " & _
                             "CASE WHEN status = 'Completed' THEN 0 ELSE ISNULL(percent_complete_estimated, 0) * ISNULL(budget_hours, 0) END As PCE, " & _
                             "ISNULL(node_has_children, 0) AS node_has_children " & _
                             "From Project_Task " & _
                             "Where phase_id ='" & pPhaseId & "'"

        ' PCE per task is 0 for a Completed task and percent_complete_estimated × budget_hours
        ' otherwise, with NULL read as 0. status and node_has_children are also defaulted, so the
        ' Compute filters below never meet NULL.
        dtTasks = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), sSQL)

        ' Compute returns DBNull when no row matches, which ToString turns into an empty string;
        ' the If then substitutes 0. The same pattern protects each sum below.
        dValue = dtTasks.Compute("SUM(budget_hours)", "node_has_children = 0").ToString
        dBudgetPC = If(dValue <> String.Empty, dValue, 0)
        ' With no leaf budget hours, both ratios are set to 0 and the method returns before the
        ' parent roll-up. This also keeps the divisions below from running on zero.
        If dBudgetPC = 0 Then
            sSQL = "update project_phase set clc_tasks_percent = 0 ,clc_tasks_percent_estimated = 0  " & _
                   "where project_phase_id = '" & pPhaseId & "'"
            gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), sSQL)
            Return True
        End If

        ' The query already gave every Completed task a PCE of 0, so this is the budget of the
        ' completed leaves.
        dValue = dtTasks.Compute("SUM(budget_hours)", "status='Completed' AND PCE = 0 AND node_has_children = 0").ToString
        dBudgetCompleted = If(dValue <> String.Empty, dValue, 0)

        ' Adds the estimated portions of the leaves that are not completed.
        dValue = dtTasks.Compute("SUM(PCE)", "PCE > 0 AND node_has_children = 0").ToString
        dBudgetPCE = If(dValue <> String.Empty, dValue, 0)

        ' PC + PCE
        dBudgetPCE = dBudgetCompleted + dBudgetPCE

        ' PC + PCE / total
        dBudgetPCE = dBudgetPCE / dBudgetPC

        ' % completed
        dValue = dtTasks.Compute("SUM(budget_hours)", "status='Completed' AND node_has_children = 0").ToString
        dBudgetCompleted = If(dValue <> String.Empty, dValue, 0)
        ' For example, with leaves A (Completed, 10 h), B (20 h at 0.5 estimated, PCE 10) and C
        ' (10 h, no estimate): the total is 40. The estimated ratio is (10 + 10) / 40 = 0.5, and
        ' the completed ratio is 10 / 40 = 0.25.
        dBudgetCompleted = dBudgetCompleted / dBudgetPC

        ' Update tasks completed percent and estimated
        sSQL = "update project_phase set clc_tasks_percent = " & dBudgetCompleted & ", clc_tasks_percent_estimated = " & dBudgetPCE & " " & _
               " where project_phase_id = '" & pPhaseId & "'"
        ' Both ratios are written into the SQL text from Decimal values. The phase id was
        ' quote-doubled at the top of the method.
        gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), sSQL)

        ' Update Parent
        sSQL = "SELECT parent_id FROM project_phase WHERE project_phase_id = '" & pPhaseId & "'"
        ' An empty result means a top-level phase, and the roll-up stops there. Otherwise
        ' updateParentProgress averages the siblings into the parent and keeps climbing.
        dValue = gf_ExecuteQueryScalar(sSQL, System.Web.HttpContext.Current.Session("cnGlobal"))
        If dValue <> String.Empty Then updateParentProgress(dValue)

        Return True
    End Function

    ''' <summary>
    ''' Renumbers every phase of a project in depth-first order, visiting siblings by sort_order.
    ''' invoice_sort_order counts 1, 2, 3 and so on through the tree, and node_level records depth
    ''' from 0 at the roots. Example: roots A and B, where A has children A1 (with child A1a) and
    ''' A2, give A 1/0, A1 2/1, A1a 3/2, A2 4/1, B 5/0.
    ''' </summary>
    Public Shared Sub fp_UpdateSortOrder(ByVal pProjectId As String)
        Dim k As Integer
        Dim dtTemp As New DataTable
        Dim dParentRows() As DataRow
        Dim dChildRows() As DataRow

        pProjectId = Replace(pProjectId, "'", "''")

        Try
            Dim sSQL = "SELECT * FROM project_phase WHERE project_id = '" & pProjectId & "'"
            ' Loads all phases of the project once. Numbering happens in memory on this DataTable,
            ' and the results are written back at the end.
            dtTemp = gf_GetDataTable2(System.Web.HttpContext.Current.Session("cnGlobal"), sSQL)

            ' A project without phases returns without writing anything.
            If dtTemp Is Nothing OrElse dtTemp.Rows.Count = 0 Then Return

            ' Only parent_id IS NULL counts as a root here. A phase whose parent_id is Guid.Empty
            ' is neither a root nor anyone's child, so it is not renumbered.
            dParentRows = dtTemp.Select("parent_id IS NULL", "sort_order")
            If dParentRows.Length > 0 Then
                For Each drGrandParent As DataRow In dParentRows
                    k = k + 1
                    ' The Select finds the same row as drGrandParent, since both come from dtTemp.
                    ' k is passed ByRef to the recursive helper, so numbering continues across
                    ' subtrees without gaps or repeats.
                    dtTemp.Select("project_phase_id = '" & drGrandParent("project_phase_id").ToString & "'")(0)("invoice_sort_order") = k
                    dtTemp.Select("project_phase_id = '" & drGrandParent("project_phase_id").ToString & "'")(0)("node_level") = 0

                    ' For Each evaluates dChildRows once, so reassigning the variable inside the
                    ' loop to fetch grandchildren does not change which children this loop visits.
                    dChildRows = dtTemp.Select("parent_id = '" & drGrandParent("project_phase_id").ToString & "'", "sort_order")

                    If dChildRows.Length > 0 Then
                        For Each drParent As DataRow In dChildRows
                            k = k + 1
                            dtTemp.Select("project_phase_id = '" & drParent("project_phase_id").ToString & "'")(0)("invoice_sort_order") = k
                            dtTemp.Select("project_phase_id = '" & drParent("project_phase_id").ToString & "'")(0)("node_level") = 1

                            dChildRows = dtTemp.Select("parent_id = '" & drParent("project_phase_id").ToString & "'", "sort_order")

                            If dChildRows.Length > 0 Then
                                ' Grandchildren are handed over with level 1; the helper raises
                                ' the level to 2 for them and recurses to any depth.
                                fp_UpdateChildSortOrder(dtTemp, dChildRows, drParent("project_phase_id").ToString, k, 1)
                            End If
                        Next
                    End If
                Next

                ' Writes each row back with its own UPDATE after all numbers are assigned. No
                ' transaction wraps these statements, so an error part way leaves the earlier rows
                ' updated, and the Catch rethrows it unchanged.
                For Each dr As DataRow In dtTemp.Rows
                    sSQL = "UPDATE project_phase SET invoice_sort_order = " & dr("invoice_sort_order").ToString & _
                           ", node_level = " & dr("node_level").ToString & _
                           " WHERE project_phase_id = '" & dr("project_phase_id").ToString & "'"
                    gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), sSQL)
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Numbers one group of siblings and, depth-first, all their descendants. k is ByRef, so each
    ''' number taken here is seen by the caller and by later siblings. pNodeLevel is ByVal and
    ''' raised once per call, so every sibling in the group shares level parent + 1.
    ''' </summary>
    Private Shared Sub fp_UpdateChildSortOrder(ByRef dtTemp As DataTable, ByVal dChildRows() As DataRow, ByVal pPhaseId As String, ByRef k As Integer, ByVal pNodeLevel As Integer)
        ' Any exception inside is discarded. Numbering of the rest of this subtree stops, and the
        ' caller goes on with its next sibling, keeping the k reached so far.
        Try
            If dChildRows.Length > 0 Then
                pNodeLevel = pNodeLevel + 1

                For Each drChild As DataRow In dChildRows
                    k = k + 1
                    dtTemp.Select("project_phase_id = '" & drChild("project_phase_id").ToString & "'")(0)("invoice_sort_order") = k
                    dtTemp.Select("project_phase_id = '" & drChild("project_phase_id").ToString & "'")(0)("node_level") = pNodeLevel

                    ' As in the caller, reassigning dChildRows does not affect the For Each
                    ' already running over the original siblings.
                    dChildRows = dtTemp.Select("parent_id = '" & drChild("project_phase_id").ToString & "'", "sort_order")

                    If dChildRows.Length > 0 Then
                        fp_UpdateChildSortOrder(dtTemp, dChildRows, drChild("project_phase_id").ToString, k, pNodeLevel)
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Deletes a phase and its descendants down to great-grandchildren, together with each one's
    ''' tasks and job codes. It then clears node_has_children on the former parent if that parent
    ''' has no children left. Returns True, or False on the first exception, with earlier deletions
    ''' kept. The function declares no return type, so its result is an Object.
    ''' </summary>
    Public Function delete_PhasesTasksCodes(ByVal pPhaseId As String)
        Dim o_phase As New project_phase
        Dim o_task As New project_task
        Dim o_jobcode As New project_phase_job_code
        Dim sSQL As String
        Dim dtTemp As DataTable
        Dim drTemp As DataRow

        pPhaseId = Replace(pPhaseId, "'", "''")

        Try
            ' The nested sets build outward from the phase: first the phase and its children, then
            ' their children, then one level more. The result is the phase plus three levels below
            ' it. parent_id is read here, before anything is deleted, because the parent check
            ' after the loop needs it.
            sSQL = "SELECT project_phase_id, parent_id FROM project_phase WHERE project_phase_id IN" & _
                   "( SELECT project_phase_id FROM project_phase WHERE project_phase_id IN " & _
                   "( select project_phase_id from project_phase WHERE project_phase_id = '" + pPhaseId + "' OR parent_id = '" + pPhaseId + "') " & _
                   "OR parent_id IN (select project_phase_id from project_phase " & _
                   "WHERE project_phase_id = '" + pPhaseId + "' OR parent_id = '" + pPhaseId + "') " & _
                   "OR parent_id IN (SELECT project_phase_id FROM project_phase WHERE project_phase_id IN " & _
                   "( select project_phase_id from project_phase WHERE project_phase_id = '" + pPhaseId + "'  OR parent_id = '" + pPhaseId + "') " & _
                   "OR parent_id IN (select project_phase_id from project_phase " & _
                   "WHERE project_phase_id = '" + pPhaseId + "'  OR parent_id = '" + pPhaseId + "')))"

            dtTemp = New DataTable
            dtTemp = gf_GetDataTable2(CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection), sSQL)

            If dtTemp IsNot Nothing AndAlso dtTemp.Rows.Count > 0 Then
                For Each drTemp In dtTemp.Rows
                    ' pUpdateSort False skips renumbering for each row, and this method never
                    ' calls fp_UpdateSortOrder, so the remaining phases keep their old
                    ' invoice_sort_order values.
                    o_phase.Delete_project_phase(drTemp("project_phase_id"), False)
                    o_task.Delete_project_phase_tasks(drTemp("project_phase_id"))
                    o_jobcode.Delete_project_phase_job_code_By_PhaseID(drTemp("project_phase_id"), System.Guid.Empty, False)
                Next

                ' Only a phase that had a parent gets this check. The parent keeps
                ' node_has_children while other children remain; when none do, the column is set
                ' to NULL, not 0.
                If dtTemp.Select("project_phase_id = '" & pPhaseId & "' AND parent_id IS NOT NULL").Length > 0 Then
                    sSQL = "SELECT COUNT(*) FROM project_phase WHERE parent_id = '" & dtTemp.Select("project_phase_id = '" & pPhaseId & "'")(0)("parent_id").ToString & "'"
                    If gf_ExecuteQueryScalar(sSQL, System.Web.HttpContext.Current.Session("cnGlobal")) = "0" Then
                        sSQL = "UPDATE project_phase SET node_has_children = NULL WHERE project_phase_id = '" & dtTemp.Select("project_phase_id = '" & pPhaseId & "'")(0)("parent_id").ToString & "'"
                        gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), sSQL)
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tells whether any time_expense row points at the phase or at its descendants down to
    ''' great-grandchildren, using the same nested set as delete_PhasesTasksCodes. Returns True when
    ''' the count is above 0. Otherwise execution reaches End Function and returns the Boolean
    ''' default, False.
    ''' </summary>
    Public Shared Function validateIfPhasehasSlips(ByVal pPhaseId As String) As Boolean
        Dim sSql As String
        Dim dPhaseSlipsCount As String

        pPhaseId = Replace(pPhaseId, "'", "''")

        Try
            sSql = "select count(phase_id) from time_expense where phase_id in(SELECT project_phase_id FROM project_phase WHERE project_phase_id IN" & _
                   "( SELECT project_phase_id FROM project_phase WHERE project_phase_id IN " & _
                   "( select project_phase_id from project_phase WHERE project_phase_id = '" + pPhaseId + "' OR parent_id = '" + pPhaseId + "') " & _
                   "OR parent_id IN (select project_phase_id from project_phase " & _
                   "WHERE project_phase_id = '" + pPhaseId + "' OR parent_id = '" + pPhaseId + "') " & _
                   "OR parent_id IN (SELECT project_phase_id FROM project_phase WHERE project_phase_id IN " & _
                   "( select project_phase_id from project_phase WHERE project_phase_id = '" + pPhaseId + "'  OR parent_id = '" + pPhaseId + "') " & _
                   "OR parent_id IN (select project_phase_id from project_phase " & _
                   "WHERE project_phase_id = '" + pPhaseId + "'  OR parent_id = '" + pPhaseId + "'))))"


            dPhaseSlipsCount = gf_ExecuteQueryScalar(sSql, System.Web.HttpContext.Current.Session("cnGlobal"))

            ' An empty scalar result is read as 0, so CInt always receives a number.
            If dPhaseSlipsCount = "" Then
                dPhaseSlipsCount = "0"
            End If

            If CInt(dPhaseSlipsCount) > 0 Then
                Return True
            End If

        Catch ex As Exception
            ' Query errors propagate to the caller unchanged.
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Sets a phase's clc_tasks_percent and clc_tasks_percent_estimated to the plain average of its
    ''' direct children's values, with NULL counted as 0. It then repeats for each ancestor until it
    ''' reaches a phase without a parent. Children weigh equally whatever their budgets, so 0.25,
    ''' 0.75 and 0 average to 0.3333.
    ''' </summary>
    Private Shared Function updateParentProgress(ByVal pPhaseId As String)
        Dim dt As DataTable
        Dim dr As SqlClient.SqlDataReader
        Dim dValue As Decimal
        Dim dEstimated As Decimal
        Dim sSQL As String
        Dim dn As SQLNative = New SQLNative()

        pPhaseId = Replace(pPhaseId, "'", "''")

        Try
            ' Update phase
            sSQL = "SELECT SUM(ISNULL(clc_tasks_percent, 0)) AS TPercent, SUM(ISNULL(clc_tasks_percent_estimated, 0)) AS TEstimated, COUNT(project_phase_id) AS CCount " & _
                   "FROM project_phase WHERE parent_id = '" & pPhaseId & "'"

            ' The aggregate query returns exactly one row even when there are no children. CCount
            ' is then 0, both values stay at their initial 0, and 0 is written.
            dr = dn.ExecuteSqlReader(sSQL)

            If dr.HasRows Then
                Do While dr.Read
                    If dr("CCount") > 0 Then dValue = dr("TPercent") / dr("CCount")
                    If dr("CCount") > 0 Then dEstimated = dr("TEstimated") / dr("CCount")
                Loop
            End If

            dr.Close()

            sSQL = "update project_phase set clc_tasks_percent = " & dValue & ", clc_tasks_percent_estimated = " & dEstimated & " " & _
                   " where project_phase_id = '" & pPhaseId & "'"
            gf_ExecuteQuery(System.Web.HttpContext.Current.Session("cnGlobal"), sSQL)

            ' Update Parent
            sSQL = "SELECT parent_id FROM project_phase WHERE project_phase_id = '" & pPhaseId & "'"
            ' pPhaseId is reused to hold the parent id. An empty result means a top-level phase
            ' and ends the recursion.
            pPhaseId = gf_ExecuteQueryScalar(sSQL, System.Web.HttpContext.Current.Session("cnGlobal"))
            If pPhaseId <> String.Empty Then updateParentProgress(pPhaseId)

        Catch ex As Exception
            ' Exceptions are discarded after the reader is closed, so a failure stops the climb
            ' without notice, and fp_CalcProgress still returns True.
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then dr.Close()
        End Try
    End Function

#Region "Data Access"

    ''' <summary>
    ''' Inserts this object as a new project_phase row, then refreshes the display name and the
    ''' project's ordering. Pass pIsLastPhase False while adding several phases and True on the last
    ''' one, so fp_UpdateSortOrder runs once. Returns True when it finishes; database errors
    ''' propagate.
    ''' </summary>
    Public Function Insert_project_phase(Optional pIsLastPhase As Boolean = True) As Boolean

        ' WHERE 1=2 returns no rows but gives the DataSet the table's schema. SqlCommandBuilder
        ' derives the INSERT statement from this SELECT.
        _da_project_phase = New SqlDataAdapter("SELECT * FROM project_phase WHERE 1=2;", CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_project_phase = New DataSet
        _da_project_phase.Fill(_ds_project_phase)
        _cmdBuilder = New SqlCommandBuilder(_da_project_phase)

        Dim dr_project_phase As DataRow
        dr_project_phase = _ds_project_phase.Tables(0).NewRow
        dr_project_phase.BeginEdit()

        If project_phase_id <> System.Guid.Empty Then
            dr_project_phase("project_phase_id") = project_phase_id
        End If

        ' IsNothing on a Nullable without a value sees Nothing after boxing. These tests therefore
        ' skip unset fields but copy set ones, including a value of 0.
        If Not IsNothing(flag_active) Then
            dr_project_phase("flag_active") = flag_active
        End If

        If Not IsNothing(hourly_fee) Then
            dr_project_phase("hourly_fee") = hourly_fee
        End If

        If Not IsNothing(flag_hourly_cap) Then
            dr_project_phase("flag_hourly_cap") = flag_hourly_cap
        End If

        If Not IsNothing(flag_hourly_fee) Then
            dr_project_phase("flag_hourly_fee") = flag_hourly_fee
        End If

        If Not IsNothing(phase_name) Then
            dr_project_phase("phase_name") = phase_name
        End If

        If project_id <> System.Guid.Empty Then
            dr_project_phase("project_id") = project_id
        End If

        If Not IsNothing(flag_show_on_invoice) Then
            dr_project_phase("flag_show_on_invoice") = flag_show_on_invoice
        End If

        If Not IsNothing(sort_order) Then
            dr_project_phase("sort_order") = sort_order
        End If

        If Not IsNothing(shuffle) Then
            dr_project_phase("shuffle") = shuffle
        End If

        If Not IsNothing(phase_type) Then
            dr_project_phase("phase_type") = phase_type
        End If

        If Not IsNothing(ol_client_id) Then
            dr_project_phase("ol_client_id") = ol_client_id
        End If

        If parent_id <> System.Guid.Empty Then
            dr_project_phase("parent_id") = parent_id
        End If

        If pref_phase_id <> System.Guid.Empty Then
            dr_project_phase("pref_phase_id") = pref_phase_id
        End If

        If Not IsNothing(flag_tasks_loaded) Then
            dr_project_phase("flag_tasks_loaded") = flag_tasks_loaded
        End If

        If Not IsNothing(budget_fees_hourly) Then
            dr_project_phase("budget_fees_hourly") = budget_fees_hourly
        End If

        If Not IsNothing(budget_fees_fixed) Then
            dr_project_phase("budget_fees_fixed") = budget_fees_fixed
        End If

        If Not IsNothing(budget_hours) Then
            dr_project_phase("budget_hours") = budget_hours
        End If

        If Not IsNothing(clc_actual_fees_total) Then
            dr_project_phase("clc_actual_fees_total") = clc_actual_fees_total
        End If

        If Not IsNothing(clc_actual_hours) Then
            dr_project_phase("clc_actual_hours") = clc_actual_hours
        End If

        If Not IsNothing(clc_budget_hours) Then
            dr_project_phase("clc_budget_hours") = clc_budget_hours
        End If

        If Not IsNothing(clc_variance_hours) Then
            dr_project_phase("clc_variance_hours") = clc_variance_hours
        End If

        If Not IsNothing(clc_variance_fees_total) Then
            dr_project_phase("clc_variance_fees_total") = clc_variance_fees_total
        End If

        If Not IsNothing(clc_budget_fees_fixed) Then
            dr_project_phase("clc_budget_fees_fixed") = clc_budget_fees_fixed
        End If

        If Not IsNothing(node_expanded) Then
            dr_project_phase("node_expanded") = node_expanded
        End If

        If Not IsNothing(node_last_child) Then
            dr_project_phase("node_last_child") = node_last_child
        End If

        If Not IsNothing(node_has_children) Then
            dr_project_phase("node_has_children") = node_has_children
        End If

        If Not IsNothing(node_is_parent) Then
            dr_project_phase("node_is_parent") = node_is_parent
        End If

        If Not IsNothing(clc_actual_percent) Then
            dr_project_phase("clc_actual_percent") = clc_actual_percent
        End If

        If Not IsNothing(clc_actual_rate) Then
            dr_project_phase("clc_actual_rate") = clc_actual_rate
        End If

        If Not IsNothing(clc_budget_fees_hourly) Then
            dr_project_phase("clc_budget_fees_hourly") = clc_budget_fees_hourly
        End If

        If Not IsNothing(clc_budget_percent) Then
            dr_project_phase("clc_budget_percent") = clc_budget_percent
        End If

        If Not IsNothing(clc_invoiced_fees_fixed) Then
            dr_project_phase("clc_invoiced_fees_fixed") = clc_invoiced_fees_fixed
        End If

        If Not IsNothing(clc_invoiced_fees_hourly) Then
            dr_project_phase("clc_invoiced_fees_hourly") = clc_invoiced_fees_hourly
        End If

        If Not IsNothing(clc_invoiced_fees_remaining) Then
            dr_project_phase("clc_invoiced_fees_remaining") = clc_invoiced_fees_remaining
        End If

        If Not IsNothing(clc_invoiced_percent) Then
            dr_project_phase("clc_invoiced_percent") = clc_invoiced_percent
        End If

        If Not IsNothing(clc_budget_rate) Then
            dr_project_phase("clc_budget_rate") = clc_budget_rate
        End If

        If Not IsNothing(clc_node_symbol) Then
            dr_project_phase("clc_node_symbol") = clc_node_symbol
        End If

        If Not IsNothing(clc_node_type) Then
            dr_project_phase("clc_node_type") = clc_node_type
        End If

        If Not IsNothing(clc_budget_fees_total) Then
            dr_project_phase("clc_budget_fees_total") = clc_budget_fees_total
        End If

        If Not IsNothing(budget_percent) Then
            dr_project_phase("budget_percent") = budget_percent
        End If

        If Not IsNothing(budget_rate) Then
            dr_project_phase("budget_rate") = budget_rate
        End If

        If Not IsNothing(invoice_bill_percent) Then
            dr_project_phase("invoice_bill_percent") = invoice_bill_percent
        End If

        If Not IsNothing(invoice_bill_fees) Then
            dr_project_phase("invoice_bill_fees") = invoice_bill_fees
        End If

        If Not IsNothing(clc_invoiced_fees_remaining_t) Then
            dr_project_phase("clc_invoiced_fees_remaining_t") = clc_invoiced_fees_remaining_t
        End If

        If Not IsNothing(clc_invoice_bill_fees) Then
            dr_project_phase("clc_invoice_bill_fees") = clc_invoice_bill_fees
        End If

        If Not IsNothing(clc_invoice_bill_percent) Then
            dr_project_phase("clc_invoice_bill_percent") = clc_invoice_bill_percent
        End If

        If Not IsNothing(node_expanded_for_billing) Then
            dr_project_phase("node_expanded_for_billing") = node_expanded_for_billing
        End If

        If Not IsNothing(clc_qv_cost) Then
            dr_project_phase("clc_qv_cost") = clc_qv_cost
        End If

        If Not IsNothing(clc_qv_remaining) Then
            dr_project_phase("clc_qv_remaining") = clc_qv_remaining
        End If

        If Not IsNothing(clc_qv_billed) Then
            dr_project_phase("clc_qv_billed") = clc_qv_billed
        End If

        If Not IsNothing(clc_actual_hours_cap) Then
            dr_project_phase("clc_actual_hours_cap") = clc_actual_hours_cap
        End If

        If Not IsNothing(clc_tasks_actual_hours) Then
            dr_project_phase("clc_tasks_actual_hours") = clc_tasks_actual_hours
        End If

        If Not IsNothing(clc_tasks_budget_hours) Then
            dr_project_phase("clc_tasks_budget_hours") = clc_tasks_budget_hours
        End If

        If Not IsNothing(clc_tasks_percent) Then
            dr_project_phase("clc_tasks_percent") = clc_tasks_percent
        End If

        If Not IsNothing(clc_actual_fees_total_cap) Then
            dr_project_phase("clc_actual_fees_total_cap") = clc_actual_fees_total_cap
        End If

        If Not IsNothing(clc_budget_percent_fixed) Then
            dr_project_phase("clc_budget_percent_fixed") = clc_budget_percent_fixed
        End If

        If Not IsNothing(clc_quickview_bars) Then
            dr_project_phase("clc_quickview_bars") = clc_quickview_bars
        End If

        If Not IsNothing(clc_expenses) Then
            dr_project_phase("clc_expenses") = clc_expenses
        End If

        If Not IsNothing(clc_t_bdgt_hrs_compl_tsks) Then
            dr_project_phase("clc_t_bdgt_hrs_compl_tsks") = clc_t_bdgt_hrs_compl_tsks
        End If

        If Not IsNothing(invoiced_amount_matrix) Then
            dr_project_phase("invoiced_amount_matrix") = invoiced_amount_matrix
        End If

        If Not IsNothing(invoiced_amount_time) Then
            dr_project_phase("invoiced_amount_time") = invoiced_amount_time
        End If

        If Not IsNothing(clc_actual_percent_cap) Then
            dr_project_phase("clc_actual_percent_cap") = clc_actual_percent_cap
        End If

        If Not IsNothing(qblinkid) Then
            dr_project_phase("qblinkid") = qblinkid
        End If

        If Not IsNothing(clc_display_phasename) Then
            dr_project_phase("clc_display_phasename") = clc_display_phasename
        End If

        If Not IsNothing(clc_actual_fees_cap_hrly) Then
            dr_project_phase("clc_actual_fees_cap_hrly") = clc_actual_fees_cap_hrly
        End If

        If Not IsNothing(clc_actual_hours_cap_hrly) Then
            dr_project_phase("clc_actual_hours_cap_hrly") = clc_actual_hours_cap_hrly
        End If

        If Not IsNothing(clc_actual_percent_cap_hrly) Then
            dr_project_phase("clc_actual_percent_cap_hrly") = clc_actual_percent_cap_hrly
        End If

        If Not IsNothing(parent_id_copy) Then
            dr_project_phase("parent_id_copy") = parent_id_copy
        End If

        If Not IsNothing(clc_expenses_reimb) Then
            dr_project_phase("clc_expenses_reimb") = clc_expenses_reimb
        End If

        If Not IsNothing(clc_invoiced_fees_add) Then
            dr_project_phase("clc_invoiced_fees_add") = clc_invoiced_fees_add
        End If

        If Not IsNothing(modify_date) Then
            dr_project_phase("modify_date") = modify_date
        End If


        dr_project_phase.EndEdit()

        _ds_project_phase.Tables(0).Rows.Add(dr_project_phase)
        ' Sends the single added row as an INSERT through the generated command.
        _da_project_phase.Update(_ds_project_phase)

        ' A child's path is built from its parent's path by gf_UpdatePhaseNames in its go-up mode.
        ' That call finds the row by project_phase_id, so the id must have been set on this object
        ' before the insert. A top-level phase keeps whatever clc_display_phasename was set on the
        ' object.
        If parent_id <> System.Guid.Empty Then
            gf_UpdatePhaseNames("", "", project_phase_id.ToString, True)
        End If

        ' Renumbers the whole project, which also assigns invoice_sort_order and node_level to the
        ' new row.
        If pIsLastPhase Then
            fp_UpdateSortOrder(project_id.ToString)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Loads the row whose key is p_id, overwrites each column whose field is set, recomputes
    ''' clc_invoiced_fees_remaining when a budget fee was given, and saves. Returns False when no
    ''' such row exists, and True after saving.
    ''' </summary>
    Public Function Update_project_phase(ByVal p_id As Guid) As Boolean

        _da_project_phase = New SqlDataAdapter("SELECT * FROM project_phase " & _
                "WHERE project_phase_id = '" & p_id.ToString & "';", _
                CType(System.Web.HttpContext.Current.Session("cnGlobal"), SqlConnection))
        _ds_project_phase = New DataSet
        _da_project_phase.Fill(_ds_project_phase)
        _cmdBuilder = New SqlCommandBuilder(_da_project_phase)
        Dim b_InvoiceCalc As Boolean

        If _ds_project_phase.Tables(0).Rows.Count = 0 Then
            Return False
        End If

        Dim dr_project_phase As DataRow = _ds_project_phase.Tables(0).Rows(0)
        dr_project_phase.BeginEdit()
        Dim stTempN As String
        Dim stTempO As String
        Dim dTotal As String
        ' project_phase_id is copied too when set, so a value different from p_id changes the key
        ' that is saved.
        If project_phase_id <> System.Guid.Empty Then
            dr_project_phase("project_phase_id") = project_phase_id
        End If

        If Not IsNothing(flag_active) Then
            dr_project_phase("flag_active") = flag_active
        End If

        If Not IsNothing(hourly_fee) Then
            dr_project_phase("hourly_fee") = hourly_fee
        End If

        If Not IsNothing(flag_hourly_cap) Then
            dr_project_phase("flag_hourly_cap") = flag_hourly_cap
        End If

        If Not IsNothing(flag_hourly_fee) Then
            dr_project_phase("flag_hourly_fee") = flag_hourly_fee
        End If

        If Not IsNothing(phase_name) Then
            stTempO = dr_project_phase("phase_name").ToString
            stTempN = phase_name
            dr_project_phase("phase_name") = phase_name
        End If

        If project_id <> System.Guid.Empty Then
            dr_project_phase("project_id") = project_id
        End If

        If Not IsNothing(flag_show_on_invoice) Then
            dr_project_phase("flag_show_on_invoice") = flag_show_on_invoice
        End If

        If Not IsNothing(sort_order) Then
            dr_project_phase("sort_order") = sort_order
        End If

        If Not IsNothing(shuffle) Then
            dr_project_phase("shuffle") = shuffle
        End If

        If Not IsNothing(phase_type) Then
            dr_project_phase("phase_type") = phase_type
        End If

        If Not IsNothing(ol_client_id) Then
            dr_project_phase("ol_client_id") = ol_client_id
        End If

        If parent_id <> System.Guid.Empty Then
            dr_project_phase("parent_id") = parent_id
        End If

        If pref_phase_id <> System.Guid.Empty Then
            dr_project_phase("pref_phase_id") = pref_phase_id
        End If

        If Not IsNothing(flag_tasks_loaded) Then
            dr_project_phase("flag_tasks_loaded") = flag_tasks_loaded
        End If

        ' Setting either budget fee turns on the remaining-fee calculation below. That calculation
        ' replaces any clc_invoiced_fees_remaining set on the object.
        If Not IsNothing(budget_fees_hourly) Then
            dr_project_phase("budget_fees_hourly") = budget_fees_hourly
            b_InvoiceCalc = True
        End If

        If Not IsNothing(budget_fees_fixed) Then
            dr_project_phase("budget_fees_fixed") = budget_fees_fixed
            b_InvoiceCalc = True
        End If

        If Not IsNothing(budget_hours) Then
            dr_project_phase("budget_hours") = budget_hours
        End If

        If Not IsNothing(clc_actual_fees_total) Then
            dr_project_phase("clc_actual_fees_total") = clc_actual_fees_total
        End If

        If Not IsNothing(clc_actual_hours) Then
            dr_project_phase("clc_actual_hours") = clc_actual_hours
        End If

        If Not IsNothing(clc_budget_hours) Then
            dr_project_phase("clc_budget_hours") = clc_budget_hours
        End If

        If Not IsNothing(clc_variance_hours) Then
            dr_project_phase("clc_variance_hours") = clc_variance_hours
        End If

        If Not IsNothing(clc_variance_fees_total) Then
            dr_project_phase("clc_variance_fees_total") = clc_variance_fees_total
        End If

        If Not IsNothing(clc_budget_fees_fixed) Then
            dr_project_phase("clc_budget_fees_fixed") = clc_budget_fees_fixed
        End If

        If Not IsNothing(node_expanded) Then
            dr_project_phase("node_expanded") = node_expanded
        End If

        If Not IsNothing(node_last_child) Then
            dr_project_phase("node_last_child") = node_last_child
        End If

        If Not IsNothing(node_has_children) Then
            dr_project_phase("node_has_children") = node_has_children
        End If

        If Not IsNothing(node_is_parent) Then
            dr_project_phase("node_is_parent") = node_is_parent
        End If

        If Not IsNothing(clc_actual_percent) Then
            dr_project_phase("clc_actual_percent") = clc_actual_percent
        End If

        If Not IsNothing(clc_actual_rate) Then
            dr_project_phase("clc_actual_rate") = clc_actual_rate
        End If

        If Not IsNothing(clc_budget_fees_hourly) Then
            dr_project_phase("clc_budget_fees_hourly") = clc_budget_fees_hourly
        End If

        If Not IsNothing(clc_budget_percent) Then
            dr_project_phase("clc_budget_percent") = clc_budget_percent
        End If

        If Not IsNothing(clc_invoiced_fees_fixed) Then
            dr_project_phase("clc_invoiced_fees_fixed") = clc_invoiced_fees_fixed
        End If

        If Not IsNothing(clc_invoiced_fees_hourly) Then
            dr_project_phase("clc_invoiced_fees_hourly") = clc_invoiced_fees_hourly
        End If


        If Not IsNothing(clc_invoiced_percent) Then
            dr_project_phase("clc_invoiced_percent") = clc_invoiced_percent
        End If

        If Not IsNothing(clc_budget_rate) Then
            dr_project_phase("clc_budget_rate") = clc_budget_rate
        End If

        If Not IsNothing(clc_node_symbol) Then
            dr_project_phase("clc_node_symbol") = clc_node_symbol
        End If

        If Not IsNothing(clc_node_type) Then
            dr_project_phase("clc_node_type") = clc_node_type
        End If

        If Not IsNothing(clc_budget_fees_total) Then
            dr_project_phase("clc_budget_fees_total") = clc_budget_fees_total
        End If

        If Not IsNothing(budget_percent) Then
            dr_project_phase("budget_percent") = budget_percent
        End If

        If Not IsNothing(budget_rate) Then
            dr_project_phase("budget_rate") = budget_rate
        End If

        If Not IsNothing(invoice_bill_percent) Then
            dr_project_phase("invoice_bill_percent") = invoice_bill_percent
        End If

        If Not IsNothing(invoice_bill_fees) Then
            dr_project_phase("invoice_bill_fees") = invoice_bill_fees
        End If

        If Not IsNothing(clc_invoiced_fees_remaining_t) Then
            dr_project_phase("clc_invoiced_fees_remaining_t") = clc_invoiced_fees_remaining_t
        End If

        If Not IsNothing(clc_invoice_bill_fees) Then
            dr_project_phase("clc_invoice_bill_fees") = clc_invoice_bill_fees
        End If

        If Not IsNothing(clc_invoice_bill_percent) Then
            dr_project_phase("clc_invoice_bill_percent") = clc_invoice_bill_percent
        End If

        If Not IsNothing(node_expanded_for_billing) Then
            dr_project_phase("node_expanded_for_billing") = node_expanded_for_billing
        End If

        If Not IsNothing(clc_qv_cost) Then
            dr_project_phase("clc_qv_cost") = clc_qv_cost
        End If

        If Not IsNothing(clc_qv_remaining) Then
            dr_project_phase("clc_qv_remaining") = clc_qv_remaining
        End If

        If Not IsNothing(clc_qv_billed) Then
            dr_project_phase("clc_qv_billed") = clc_qv_billed
        End If

        If Not IsNothing(clc_actual_hours_cap) Then
            dr_project_phase("clc_actual_hours_cap") = clc_actual_hours_cap
        End If

        If Not IsNothing(clc_tasks_actual_hours) Then
            dr_project_phase("clc_tasks_actual_hours") = clc_tasks_actual_hours
        End If

        If Not IsNothing(clc_tasks_budget_hours) Then
            dr_project_phase("clc_tasks_budget_hours") = clc_tasks_budget_hours
        End If

        If Not IsNothing(clc_tasks_percent) Then
            dr_project_phase("clc_tasks_percent") = clc_tasks_percent
        End If

        If Not IsNothing(clc_actual_fees_total_cap) Then
            dr_project_phase("clc_actual_fees_total_cap") = clc_actual_fees_total_cap
        End If

        If Not IsNothing(clc_budget_percent_fixed) Then
            dr_project_phase("clc_budget_percent_fixed") = clc_budget_percent_fixed
        End If

        If Not IsNothing(clc_quickview_bars) Then
            dr_project_phase("clc_quickview_bars") = clc_quickview_bars
        End If

        If Not IsNothing(clc_expenses) Then
            dr_project_phase("clc_expenses") = clc_expenses
        End If

        If Not IsNothing(clc_t_bdgt_hrs_compl_tsks) Then
            dr_project_phase("clc_t_bdgt_hrs_compl_tsks") = clc_t_bdgt_hrs_compl_tsks
        End If

        If Not IsNothing(invoiced_amount_matrix) Then
            dr_project_phase("invoiced_amount_matrix") = invoiced_amount_matrix
        End If

        If Not IsNothing(invoiced_amount_time) Then
            dr_project_phase("invoiced_amount_time") = invoiced_amount_time
        End If

        If Not IsNothing(clc_actual_percent_cap) Then
            dr_project_phase("clc_actual_percent_cap") = clc_actual_percent_cap
        End If

        If Not IsNothing(clc_display_phasename) Then
            dr_project_phase("clc_display_phasename") = clc_display_phasename
        End If

        If Not IsNothing(clc_actual_fees_cap_hrly) Then
            dr_project_phase("clc_actual_fees_cap_hrly") = clc_actual_fees_cap_hrly
        End If

        If Not IsNothing(clc_actual_hours_cap_hrly) Then
            dr_project_phase("clc_actual_hours_cap_hrly") = clc_actual_hours_cap_hrly
        End If

        If Not IsNothing(clc_actual_percent_cap_hrly) Then
            dr_project_phase("clc_actual_percent_cap_hrly") = clc_actual_percent_cap_hrly
        End If

        If Not IsNothing(parent_id_copy) Then
            dr_project_phase("parent_id_copy") = parent_id_copy
        End If

        If Not IsNothing(clc_expenses_reimb) Then
            dr_project_phase("clc_expenses_reimb") = clc_expenses_reimb
        End If

        If Not IsNothing(clc_invoiced_fees_add) Then
            dr_project_phase("clc_invoiced_fees_add") = clc_invoiced_fees_add
        End If

        If Not IsNothing(modify_date) Then
            dr_project_phase("modify_date") = modify_date
        End If

        If Not IsNothing(invoice_sort_order) Then
            dr_project_phase("invoice_sort_order") = invoice_sort_order
        End If

        If Not IsNothing(node_level) Then
            dr_project_phase("node_level") = node_level
        End If

        ' Remaining is the budget for the phase's billing type minus all invoice_lineitems amounts
        ' for project_phase_id, which is this object's field, not p_id. A fixed budget of 10000
        ' with 2500 invoiced leaves 7500.
        If b_InvoiceCalc Then
            dTotal = "SELECT SUM(ISNULL(amount, 0)) As amount FROM [invoice_lineitems] WHERE project_phase_id = '" + project_phase_id.ToString + "'"
            dTotal = gf_ExecuteQueryScalar(dTotal, System.Web.HttpContext.Current.Session("cnGlobal"))

            ' A non-numeric scalar, such as an empty result, is read as 0.
            If Not IsNumeric(dTotal) Then
                dTotal = 0
            End If

            ' An unset budget fee is read as 0. This assigns the object's own property, so the
            ' caller sees 0 there afterwards.
            If Not IsNumeric(budget_fees_hourly) Then
                budget_fees_hourly = 0
            End If

            If Not IsNumeric(budget_fees_fixed) Then
                budget_fees_fixed = 0
            End If

            ' An unset flag_hourly_fee makes the comparison Nothing, which If treats as False, so
            ' the fixed budget is used. This matches the SQL in this class, which reads NULL as
            ' not hourly.
            If flag_hourly_fee <> 0 Then
                dr_project_phase("clc_invoiced_fees_remaining") = budget_fees_hourly - dTotal
            Else
                dr_project_phase("clc_invoiced_fees_remaining") = budget_fees_fixed - dTotal
            End If

        Else
            ' Without a budget change, a remaining amount set on the object is copied unchanged.
            If Not IsNothing(clc_invoiced_fees_remaining) Then
                dr_project_phase("clc_invoiced_fees_remaining") = clc_invoiced_fees_remaining
            End If
        End If

        dr_project_phase.EndEdit()
        ' Sends the modified row as an UPDATE built by the command builder from the row's loaded
        ' key values.
        _da_project_phase.Update(_ds_project_phase)

        Return True
    End Function

    ''' <summary>
    ''' Deletes the single project_phase row p_id and leaves its children, tasks and job codes
    ''' alone; delete_PhasesTasksCodes handles a whole subtree. Returns 0 without deleting when the
    ''' row is not found. Otherwise returns the value from ExecuteSql converted to Integer.
    ''' </summary>
    Public Function Delete_project_phase(ByVal p_id As Guid, Optional ByVal pUpdateSort As Boolean = True) As Integer
        Dim sSQL As String
        Dim dResult As String
        Dim dn As New SQLNative
        Dim dProjectId As String

        sSQL = "SELECT project_id from project_phase WHERE project_phase_id = '" & p_id.ToString & "'"
        ' The project id is read before the delete because fp_UpdateSortOrder needs it afterwards,
        ' when the row no longer exists.
        dProjectId = gf_ExecuteQueryScalar(sSQL, System.Web.HttpContext.Current.Session("cnGlobal"))

        If dProjectId = "" Then
            Return 0
        End If

        sSQL = "DELETE FROM project_phase WHERE project_phase_id = '" & p_id.ToString & "';"
        dResult = dn.ExecuteSql(sSQL, False)

        ' With pUpdateSort False renumbering is skipped, as delete_PhasesTasksCodes does for each
        ' row of a subtree.
        If pUpdateSort Then fp_UpdateSortOrder(dProjectId)

        Return CInt(dResult)
    End Function

#End Region

End Class
