-- AO2014_CreateTables.sql: schema and start-up rows of a new company database.
--
-- Run inside the new, empty database (AONewDB creates the database first). Batches are separated by
-- lines that hold only GO; send each batch as one command. The script has no placeholders: the company
-- name is written afterwards by frmNewdatabase.fp_updateCompanyTable, which finds the ol_client and
-- user_table rows below and only updates company_name and eo_version.
--
-- Tables and columns are those the code uses. Keys are uniqueidentifier <table>_id columns set by the
-- code, except event.event_id (int IDENTITY; event_temp is the converter's rebuild target). Columns
-- are nullable unless they are keys. Column order matters where the code reads or inserts by
-- position: address, contact, communications, contact_misc (LoadFromReader, information_schema
-- defaults), security_privilege, security_group_privilege, user_security_privilege (the converter's
-- INSERT ... VALUES). The columns added by DeployDatabaseChanges are already here, and
-- ol_client.minor_version is 121, the last patch threshold, so no patch runs at the first login.

CREATE TABLE [account_code] (
    account_code_id uniqueidentifier NOT NULL,
    account_type nvarchar(255) NULL,
    code nvarchar(255) NULL,
    cost_rate float NULL,
    default_amount float NULL,
    default_quantity int NULL,
    emp_reimbursable int NULL,
    mark_up int NULL,
    modify_date datetime NULL,
    name nvarchar(255) NULL,
    ol_client_id int NULL,
    qblinkid nvarchar(255) NULL,
    PRIMARY KEY (account_code_id)
)
GO

CREATE TABLE [accounting] (
    accounting_id uniqueidentifier NOT NULL,
    account_memo_format nvarchar(max) NULL,
    account_name_format nvarchar(255) NULL,
    account_name_format_sample nvarchar(255) NULL,
    export_type nvarchar(255) NULL,
    ol_client_id int NULL,
    qblinkid nvarchar(255) NULL,
    unlock_accounting_process int NULL,
    use_qbooks_sync int NULL,
    PRIMARY KEY (accounting_id)
)
GO

CREATE TABLE [address] (
    mailing_flag int NULL,
    contact_id uniqueidentifier NULL,
    ol_client_id int NULL,
    tab_number int NULL,
    address_id uniqueidentifier NOT NULL,
    address1 nvarchar(55) NULL,
    modify_date datetime NULL,
    billing_flag int NULL,
    zip nvarchar(255) NULL,
    city nvarchar(255) NULL,
    tab_name nvarchar(255) NULL,
    create_date datetime NULL,
    address2 nvarchar(55) NULL,
    directory_flag int NULL,
    sync_flag int NULL,
    first_name nvarchar(255) NULL,
    last_name nvarchar(255) NULL,
    middle_initial nvarchar(255) NULL,
    company_name nvarchar(255) NULL,
    created_by_id uniqueidentifier NULL,
    modified_by_id uniqueidentifier NULL,
    salutation nvarchar(255) NULL,
    country nvarchar(255) NULL,
    state nvarchar(255) NULL,
    qblinkid nvarchar(255) NULL,
    PRIMARY KEY (address_id)
)
GO

CREATE TABLE [aostable] (
    paramName nvarchar(255) NOT NULL,
    PRIMARY KEY (paramName)
)
GO

CREATE TABLE [calendar_category] (
    calendar_category_id uniqueidentifier NOT NULL,
    PRIMARY KEY (calendar_category_id)
)
GO

CREATE TABLE [chart] (
    chart_id uniqueidentifier NOT NULL,
    chart_category nvarchar(255) NULL,
    chart_name nvarchar(255) NULL,
    chart_type nvarchar(255) NULL,
    user_id uniqueidentifier NULL,
    PRIMARY KEY (chart_id)
)
GO

CREATE TABLE [chart_categories] (
    chart_category_id uniqueidentifier NOT NULL,
    flag_system int NULL,
    name nvarchar(255) NULL,
    ol_client_id int NULL,
    shuffle int NULL,
    sort_order int NULL,
    PRIMARY KEY (chart_category_id)
)
GO

CREATE TABLE [chart_series] (
    series_id uniqueidentifier NOT NULL,
    chart_id uniqueidentifier NULL,
    series_label nvarchar(255) NULL,
    series_sql_query nvarchar(max) NULL,
    PRIMARY KEY (series_id)
)
GO

CREATE TABLE [chart_series_param] (
    chart_series_param_id uniqueidentifier NOT NULL,
    PRIMARY KEY (chart_series_param_id)
)
GO

CREATE TABLE [chartfilters] (
    chart_filter_id uniqueidentifier NOT NULL,
    chart_id uniqueidentifier NULL,
    dateFrom datetime NULL,
    dateTo datetime NULL,
    departmentfilter nvarchar(255) NULL,
    filter_range nvarchar(255) NULL,
    flagActiveProjects int NULL,
    flagExcludeCurMonth bit NULL,
    form_name nvarchar(255) NULL,
    user_id uniqueidentifier NULL,
    userfilter nvarchar(255) NULL,
    ol_client_id int NULL,
    reimbStatus nvarchar(255) NULL,
    chargeStatus nvarchar(255) NULL,
    PRIMARY KEY (chart_filter_id)
)
GO

CREATE TABLE [communications] (
    communication_id uniqueidentifier NOT NULL,
    ol_Client_ID int NULL,
    description nvarchar(max) NULL,
    extension nvarchar(255) NULL,
    communication_type_id uniqueidentifier NULL,
    sort_order int NULL,
    shuffle int NULL,
    address_id uniqueidentifier NULL,
    contact_id uniqueidentifier NULL,
    system_type_id int NULL,
    qblinkid nvarchar(255) NULL,
    PRIMARY KEY (communication_id)
)
GO

CREATE TABLE [contact] (
    contact_name nvarchar(255) NULL,
    ol_client_id int NULL,
    company_name nvarchar(255) NULL,
    contact_id uniqueidentifier NOT NULL,
    category nvarchar(255) NULL,
    user_id uniqueidentifier NULL,
    terms uniqueidentifier NULL,
    account_number nvarchar(255) NULL,
    job_title nvarchar(255) NULL,
    clc_primarycommunication nvarchar(255) NULL,
    first_name nvarchar(255) NULL,
    last_name nvarchar(255) NULL,
    salutation nvarchar(255) NULL,
    name_suffix nvarchar(255) NULL,
    middle_initial nvarchar(255) NULL,
    clc_flag_active int NULL,
    clc_flag_sync int NULL,
    flag_lock int NULL,
    clc_contact_name_display nvarchar(255) NULL,
    clc_sync_method nvarchar(255) NULL,
    misc_comments nvarchar(max) NULL,
    misc_keywords nvarchar(255) NULL,
    misc_referred nvarchar(255) NULL,
    misc_assignedto uniqueidentifier NULL,
    misc_image nvarchar(max) NULL,
    create_date datetime NULL,
    modify_date datetime NULL,
    created_by_id uniqueidentifier NULL,
    modified_by_id uniqueidentifier NULL,
    clc_flag_billing nvarchar(max) NULL,
    qb_id nvarchar(255) NULL,
    clc_account_balance float NULL,
    contact_type nvarchar(255) NULL,
    old_fmp_id uniqueidentifier NULL,
    qblinkid nvarchar(255) NULL,
    clc_primary_communication nvarchar(255) NULL,
    clc_retainer_balance float NULL,
    PRIMARY KEY (contact_id)
)
GO

CREATE TABLE [contact_checkbox] (
    contact_check_box_id uniqueidentifier NOT NULL,
    contact_id uniqueidentifier NULL,
    is_selected int NULL,
    is_visible int NULL,
    ol_client_id int NULL,
    sort_order int NULL,
    vl_values_id uniqueidentifier NULL,
    PRIMARY KEY (contact_check_box_id)
)
GO

CREATE TABLE [contact_misc] (
    contacts_misc_id uniqueidentifier NOT NULL,
    field_name nvarchar(255) NULL,
    field_value nvarchar(255) NULL,
    sort_order int NULL,
    shuffle int NULL,
    image nvarchar(max) NULL,
    ol_client_id int NULL,
    contact_id uniqueidentifier NULL,
    notes_secure nvarchar(255) NULL,
    PRIMARY KEY (contacts_misc_id)
)
GO

CREATE TABLE [dev] (
    dev_id uniqueidentifier NOT NULL,
    PRIMARY KEY (dev_id)
)
GO

CREATE TABLE [document] (
    document_id uniqueidentifier NOT NULL,
    clc_contact_name nvarchar(255) NULL,
    clc_file_ext nvarchar(255) NULL,
    clc_file_size int NULL,
    clc_file_type nvarchar(255) NULL,
    clc_file_type_icon nvarchar(255) NULL,
    clc_file_type_icon_fullsize nvarchar(255) NULL,
    clc_file_type_id uniqueidentifier NULL,
    clc_project_folder nvarchar(255) NULL,
    clc_project_id uniqueidentifier NULL,
    clc_project_name nvarchar(255) NULL,
    clc_project_name_full nvarchar(255) NULL,
    clc_project_number nvarchar(255) NULL,
    create_date datetime NULL,
    create_key nvarchar(255) NULL,
    created_by_id uniqueidentifier NULL,
    default_contact_id uniqueidentifier NULL,
    description nvarchar(max) NULL,
    doc_path nvarchar(255) NULL,
    document_date datetime NULL,
    document_status nvarchar(255) NULL,
    file_name nvarchar(255) NULL,
    file_storage_structure nvarchar(255) NULL,
    file_unc_path nvarchar(255) NULL,
    flag_use int NULL,
    is_attachment int NULL,
    is_email int NULL,
    is_folder int NULL,
    is_link int NULL,
    last_viewed_by_id uniqueidentifier NULL,
    last_viewed_date datetime NULL,
    lock_status int NULL,
    modified_by_id uniqueidentifier NULL,
    modify_date datetime NULL,
    ol_client_id smallint NULL,
    parent_id uniqueidentifier NULL,
    pref_document_template_id uniqueidentifier NULL,
    pref_document_type_id uniqueidentifier NULL,
    proposal_use_flag int NULL,
    record_type nvarchar(255) NULL,
    sequence_nr int NULL,
    shuffle int NULL,
    sort_order int NULL,
    source nvarchar(255) NULL,
    temp_internal int NULL,
    thumbnail nvarchar(255) NULL,
    title nvarchar(255) NULL,
    use_v9filepath int NULL,
    zip_password nvarchar(255) NULL,
    PRIMARY KEY (document_id)
)
GO

CREATE TABLE [document_access] (
    document_access_id uniqueidentifier NOT NULL,
    PRIMARY KEY (document_access_id)
)
GO

CREATE TABLE [document_contact] (
    document_contact_id uniqueidentifier NOT NULL,
    contact_id uniqueidentifier NULL,
    document_id uniqueidentifier NULL,
    is_default_contact int NULL,
    ol_client_id int NULL,
    PRIMARY KEY (document_contact_id)
)
GO

CREATE TABLE [document_project] (
    document_project_id uniqueidentifier NOT NULL,
    contact_id uniqueidentifier NULL,
    document_id uniqueidentifier NULL,
    ol_client_id int NULL,
    project_id uniqueidentifier NULL,
    PRIMARY KEY (document_project_id)
)
GO

CREATE TABLE [document_security] (
    document_security_id uniqueidentifier NOT NULL,
    PRIMARY KEY (document_security_id)
)
GO

CREATE TABLE [document_security_group] (
    document_security_group_id uniqueidentifier NOT NULL,
    PRIMARY KEY (document_security_group_id)
)
GO

CREATE TABLE [drawing] (
    drawing_id uniqueidentifier NOT NULL,
    clc_contact_name nvarchar(255) NULL,
    clc_created_by_name nvarchar(255) NULL,
    clc_project_name nvarchar(255) NULL,
    clc_project_name_full nvarchar(255) NULL,
    clc_project_number nvarchar(255) NULL,
    comments nvarchar(max) NULL,
    create_date datetime NULL,
    created_by_id uniqueidentifier NULL,
    date_issued datetime NULL,
    drawing_nr nvarchar(255) NULL,
    latest_revision nvarchar(255) NULL,
    modified_by_id uniqueidentifier NULL,
    modify_date datetime NULL,
    ol_client_id smallint NULL,
    status_id uniqueidentifier NULL,
    title nvarchar(255) NULL,
    PRIMARY KEY (drawing_id)
)
GO

CREATE TABLE [drawing_contact] (
    drawing_contact_id uniqueidentifier NOT NULL,
    contact_id uniqueidentifier NULL,
    drawing_id uniqueidentifier NULL,
    ol_client_id smallint NULL,
    PRIMARY KEY (drawing_contact_id)
)
GO

CREATE TABLE [drawing_document] (
    drawing_document_id uniqueidentifier NOT NULL,
    document_id uniqueidentifier NULL,
    drawing_id uniqueidentifier NULL,
    ol_client_id smallint NULL,
    PRIMARY KEY (drawing_document_id)
)
GO

CREATE TABLE [drawing_project] (
    drawing_project_id uniqueidentifier NOT NULL,
    drawing_id uniqueidentifier NULL,
    ol_client_id smallint NULL,
    project_id uniqueidentifier NULL,
    PRIMARY KEY (drawing_project_id)
)
GO

CREATE TABLE [email] (
    email_id uniqueidentifier NOT NULL,
    category nvarchar(255) NULL,
    clc_project_name nvarchar(255) NULL,
    create_date datetime NULL,
    created_by_id uniqueidentifier NULL,
    document_id uniqueidentifier NULL,
    email_bcc nvarchar(255) NULL,
    email_cc nvarchar(255) NULL,
    email_date datetime NULL,
    email_format_type nvarchar(255) NULL,
    email_from nvarchar(255) NULL,
    email_html_body nvarchar(max) NULL,
    email_path nvarchar(255) NULL,
    email_sent_on datetime NULL,
    email_status nvarchar(255) NULL,
    email_subject nvarchar(255) NULL,
    email_text_body nvarchar(max) NULL,
    email_to nvarchar(255) NULL,
    modified_by_id uniqueidentifier NULL,
    modify_date datetime NULL,
    ol_client_id int NULL,
    receive_date datetime NULL,
    PRIMARY KEY (email_id)
)
GO

CREATE TABLE [email_attachment] (
    email_attachment_id uniqueidentifier NOT NULL,
    create_date datetime NULL,
    created_by_id uniqueidentifier NULL,
    document_id uniqueidentifier NULL,
    email_id uniqueidentifier NULL,
    filename_encoded nvarchar(255) NULL,
    filename_original nvarchar(255) NULL,
    filename_used nvarchar(255) NULL,
    filepath nvarchar(255) NULL,
    modified_by_id uniqueidentifier NULL,
    modify_date datetime NULL,
    ol_client_id int NULL,
    PRIMARY KEY (email_attachment_id)
)
GO

CREATE TABLE [event] (
    event_id int IDENTITY(1,1) NOT NULL,
    all_day_event int NULL,
    clc_assigned_contact nvarchar(255) NULL,
    clc_assigned_user nvarchar(255) NULL,
    clc_duration float NULL,
    clc_event_conflict int NULL,
    clc_eventstatus nvarchar(255) NULL,
    clc_flag_outlook smallint NULL,
    clc_project_name nvarchar(255) NULL,
    clc_project_number nvarchar(255) NULL,
    comments nvarchar(max) NULL,
    create_date datetime NULL,
    created_by_id uniqueidentifier NULL,
    csi_description nvarchar(255) NULL,
    csi_id uniqueidentifier NULL,
    description nvarchar(max) NULL,
    duration float NULL,
    end_datetime datetime NULL,
    end_time datetime NULL,
    event_date datetime NULL,
    event_recurrence_id uniqueidentifier NULL,
    event_type nvarchar(255) NULL,
    event_type_id uniqueidentifier NULL,
    flag_all_day_event int NULL,
    flag_progress_done int NULL,
    flag_repeating_event int NULL,
    GUIDevent_id uniqueidentifier NULL,
    modified_by_id uniqueidentifier NULL,
    modify_date datetime NULL,
    name nvarchar(255) NULL,
    ol_client_id int NULL,
    pref_milestone_id uniqueidentifier NULL,
    progress_done_date datetime NULL,
    project_id uniqueidentifier NULL,
    Recurrence_id uniqueidentifier NULL,
    rfi_id uniqueidentifier NULL,
    sort_order int NULL,
    start_datetime datetime NULL,
    start_time datetime NULL,
    submittal_id uniqueidentifier NULL,
    task_id uniqueidentifier NULL,
    user_ids nvarchar(max) NULL,
    clc_project_name_full nvarchar(255) NULL,
    clc_user nvarchar(255) NULL,
    PRIMARY KEY (event_id)
)
GO

CREATE TABLE [event_temp] (
    event_id int IDENTITY(1,1) NOT NULL,
    all_day_event int NULL,
    clc_assigned_contact nvarchar(255) NULL,
    clc_assigned_user nvarchar(255) NULL,
    clc_duration float NULL,
    clc_event_conflict int NULL,
    clc_eventstatus nvarchar(255) NULL,
    clc_flag_outlook smallint NULL,
    clc_project_name nvarchar(255) NULL,
    clc_project_number nvarchar(255) NULL,
    comments nvarchar(max) NULL,
    create_date datetime NULL,
    created_by_id uniqueidentifier NULL,
    csi_description nvarchar(255) NULL,
    csi_id uniqueidentifier NULL,
    description nvarchar(max) NULL,
    duration float NULL,
    end_datetime datetime NULL,
    end_time datetime NULL,
    event_date datetime NULL,
    event_recurrence_id uniqueidentifier NULL,
    event_type nvarchar(255) NULL,
    event_type_id uniqueidentifier NULL,
    flag_all_day_event int NULL,
    flag_progress_done int NULL,
    flag_repeating_event int NULL,
    GUIDevent_id uniqueidentifier NULL,
    modified_by_id uniqueidentifier NULL,
    modify_date datetime NULL,
    name nvarchar(255) NULL,
    ol_client_id int NULL,
    pref_milestone_id uniqueidentifier NULL,
    progress_done_date datetime NULL,
    project_id uniqueidentifier NULL,
    Recurrence_id uniqueidentifier NULL,
    rfi_id uniqueidentifier NULL,
    sort_order int NULL,
    start_datetime datetime NULL,
    start_time datetime NULL,
    submittal_id uniqueidentifier NULL,
    task_id uniqueidentifier NULL,
    user_ids nvarchar(max) NULL,
    clc_project_name_full nvarchar(255) NULL,
    clc_user nvarchar(255) NULL,
    PRIMARY KEY (event_id)
)
GO

CREATE TABLE [event_attendee] (
    event_attendee_id uniqueidentifier NOT NULL,
    clc_event_conflict int NULL,
    clc_user_name nvarchar(255) NULL,
    contact_id uniqueidentifier NULL,
    description nvarchar(255) NULL,
    event_id int NULL,
    ol_client_id smallint NULL,
    user_id uniqueidentifier NULL,
    username nvarchar(255) NULL,
    PRIMARY KEY (event_attendee_id)
)
GO

CREATE TABLE [event_document] (
    event_document_id uniqueidentifier NOT NULL,
    document_id uniqueidentifier NULL,
    event_id int NULL,
    ol_client_id smallint NULL,
    PRIMARY KEY (event_document_id)
)
GO

CREATE TABLE [event_recurrence] (
    event_recurrence_id uniqueidentifier NOT NULL,
    dayofmonth int NULL,
    days_of_week nvarchar(255) NULL,
    frequency int NULL,
    monthofyear int NULL,
    number_of_occurrences int NULL,
    occurrence_end_by datetime NULL,
    pattern nvarchar(255) NULL,
    pattern_type int NULL,
    qualifier nvarchar(255) NULL,
    range_type int NULL,
    Recurrence_id uniqueidentifier NULL,
    start_datetime datetime NULL,
    stop_datetime datetime NULL,
    PRIMARY KEY (event_recurrence_id)
)
GO

CREATE TABLE [event_type] (
    event_type_id uniqueidentifier NOT NULL,
    color nvarchar(255) NULL,
    name nvarchar(255) NULL,
    sort_order int NULL,
    PRIMARY KEY (event_type_id)
)
GO

CREATE TABLE [file_assets] (
    file_assets_id uniqueidentifier NOT NULL,
    PRIMARY KEY (file_assets_id)
)
GO

CREATE TABLE [home] (
    home_id uniqueidentifier NOT NULL,
    flag_system int NULL,
    home_desc nvarchar(255) NULL,
    home_divider_location int NULL,
    home_master_formname nvarchar(255) NULL,
    home_master_id uniqueidentifier NULL,
    home_name nvarchar(255) NULL,
    ol_client_id int NULL,
    user_id uniqueidentifier NULL,
    PRIMARY KEY (home_id)
)
GO

CREATE TABLE [home_elements] (
    home_element_id uniqueidentifier NOT NULL,
    chart_id uniqueidentifier NULL,
    element_desc nvarchar(255) NULL,
    element_form_id nvarchar(255) NULL,
    element_form_name nvarchar(255) NULL,
    element_name nvarchar(255) NULL,
    element_type nvarchar(255) NULL,
    home_id uniqueidentifier NULL,
    master_item_id uniqueidentifier NULL,
    shuffle int NULL,
    sort_order int NULL,
    PRIMARY KEY (home_element_id)
)
GO

CREATE TABLE [home_master] (
    home_master_id uniqueidentifier NOT NULL,
    description nvarchar(255) NULL,
    form_name nvarchar(255) NULL,
    PRIMARY KEY (home_master_id)
)
GO

CREATE TABLE [home_master_items] (
    home_master_item_id uniqueidentifier NOT NULL,
    description nvarchar(max) NULL,
    form_name nvarchar(255) NULL,
    item_type nvarchar(255) NULL,
    shuffle int NULL,
    sort_order int NULL,
    PRIMARY KEY (home_master_item_id)
)
GO

CREATE TABLE [home_master_tabs] (
    home_master_id uniqueidentifier NULL,
    nr_windows float NULL
)
GO

CREATE TABLE [import_destination] (
    import_destination_id uniqueidentifier NOT NULL,
    field_name nvarchar(255) NULL,
    field_type nvarchar(255) NULL,
    import_type_id int NULL,
    PRIMARY KEY (import_destination_id)
)
GO

CREATE TABLE [import_source] (
    import_source_id uniqueidentifier NOT NULL,
    field_name nvarchar(255) NULL,
    import_destination_id uniqueidentifier NULL,
    import_template_id uniqueidentifier NULL,
    import_type_id uniqueidentifier NULL,
    ol_client_id int NULL,
    shuffle int NULL,
    sort_order int NULL,
    PRIMARY KEY (import_source_id)
)
GO

CREATE TABLE [import_template] (
    import_template_id uniqueidentifier NOT NULL,
    description nvarchar(max) NULL,
    import_type_id uniqueidentifier NULL,
    ol_client_id int NULL,
    sort_order int NULL,
    title nvarchar(255) NULL,
    PRIMARY KEY (import_template_id)
)
GO

CREATE TABLE [invoice] (
    invoice_id uniqueidentifier NOT NULL,
    account_balance float NULL,
    adjust_credit_payments float NULL,
    adjust_payments_received float NULL,
    adjust_previous_balance float NULL,
    adjust_refund_amount float NULL,
    adjust_total_charges float NULL,
    alt_invoice_number nvarchar(255) NULL,
    billoptexpmarkuptype nvarchar(255) NULL,
    billoptexpmarkupvalue nvarchar(255) NULL,
    cap_amount float NULL,
    clc_balance_due float NULL,
    clc_contact_name nvarchar(255) NULL,
    clc_days_past_due int NULL,
    clc_due_date datetime NULL,
    clc_last_invoice_amount float NULL,
    clc_last_invoice_date datetime NULL,
    clc_leader_name nvarchar(255) NULL,
    clc_outstanding float NULL,
    clc_principle_name nvarchar(255) NULL,
    clc_project_name nvarchar(255) NULL,
    clc_project_name_full nvarchar(255) NULL,
    clc_project_number nvarchar(255) NULL,
    clc_total_adjustment float NULL,
    clc_total_adjustments float NULL,
    clc_total_tax float NULL,
    contact_id uniqueidentifier NULL,
    create_date datetime NULL,
    created_by_id uniqueidentifier NULL,
    credit_payment float NULL,
    cutoff_date datetime NULL,
    expense_amount float NULL,
    expense_markup_amount float NULL,
    expense_tax_percent float NULL,
    flag_accounting_export int NULL,
    flag_draft int NULL,
    flag_finalized int NULL,
    flag_fully_paid int NULL,
    flag_selected_invoice int NULL,
    interest float NULL,
    invoice_amount float NULL,
    invoice_date datetime NULL,
    invoice_filename nvarchar(255) NULL,
    invoice_method nvarchar(255) NULL,
    invoice_number nvarchar(255) NULL,
    invoice_paid float NULL,
    invoice_remaining float NULL,
    invoice_system_message nvarchar(255) NULL,
    invoice_title nvarchar(255) NULL,
    is_legacy_invoice int NULL,
    modified_by_id uniqueidentifier NULL,
    modify_date datetime NULL,
    no_cap_amount float NULL,
    ol_client_id int NULL,
    payment_received float NULL,
    payment_terms uniqueidentifier NULL,
    previous_balance float NULL,
    principle_id uniqueidentifier NULL,
    project_id uniqueidentifier NULL,
    project_number nvarchar(255) NULL,
    qb_id nvarchar(255) NULL,
    qblinkid nvarchar(255) NULL,
    refund_amount float NULL,
    remit_date datetime NULL,
    retainer_balance float NULL,
    retainer_payment_from float NULL,
    retainer_payment_to float NULL,
    retainer_refund float NULL,
    service_tax_percent float NULL,
    tax_amount1 float NULL,
    tax_amount2 float NULL,
    terms uniqueidentifier NULL,
    time_amount float NULL,
    user_id uniqueidentifier NULL,
    PRIMARY KEY (invoice_id)
)
GO

CREATE TABLE [invoice_defaults] (
    invoice_defaults_id uniqueidentifier NOT NULL,
    billing_eff_target_prcnt float NULL,
    billing_period_timespan nvarchar(255) NULL,
    expense_markup float NULL,
    expense_markup_use_percent int NULL,
    flag_inv_incmplt_slips_expense int NULL,
    flag_inv_incmplt_slips_time int NULL,
    flag_show_header_footer int NULL,
    interest_terms_days int NULL,
    invoice_balance_due int NULL,
    invoice_number nvarchar(255) NULL,
    invoice_output_method nvarchar(255) NULL,
    invoice_report uniqueidentifier NULL,
    invoices_path_mac nvarchar(255) NULL,
    invoices_path_pc nvarchar(255) NULL,
    ol_client_id int NULL,
    payment_terms_days uniqueidentifier NULL,
    pref_invoice_output int NULL,
    slips_require_approval int NULL,
    start_of_week_day_number int NULL,
    timer_round_to_minutes int NULL,
    PRIMARY KEY (invoice_defaults_id)
)
GO

CREATE TABLE [invoice_lineitems] (
    invoice_lineitem_id uniqueidentifier NOT NULL,
    amount float NULL,
    clc_actual_percent money NULL,
    clc_budget_fees_fixed float NULL,
    clc_budget_percent money NULL,
    clc_invoiced_fees_fixed float NULL,
    clc_invoiced_fees_remaining money NULL,
    clc_invoiced_percent money NULL,
    flag_cap int NULL,
    flag_show_on_invoice int NULL,
    invoice_bill_fees money NULL,
    invoice_bill_percent money NULL,
    invoice_id uniqueidentifier NULL,
    modify_date datetime NULL,
    node_expanded_for_billing int NULL,
    ol_client_id int NULL,
    project_id uniqueidentifier NULL,
    project_jobcode_id uniqueidentifier NULL,
    project_phase_id uniqueidentifier NULL,
    qblinkid nvarchar(255) NULL,
    PRIMARY KEY (invoice_lineitem_id)
)
GO

CREATE TABLE [invoice_options] (
    invoice_options_id uniqueidentifier NOT NULL,
    flag_show_retainer int NULL,
    Flag_Show_Task int NULL,
    invoice_id uniqueidentifier NULL,
    invoice_output smallint NULL,
    invoice_report uniqueidentifier NULL,
    project_id uniqueidentifier NULL,
    ol_client_id int NULL,
    date_range_from datetime NULL,
    date_range_to datetime NULL,
    adjustment_amount float NULL,
    adjustment_apply_to smallint NULL,
    adjustment_by smallint NULL,
    adjustment_description nvarchar(max) NULL,
    adjustment_type smallint NULL,
    charge_status nvarchar(255) NULL,
    dsedpe_rate float NULL,
    dsedpe_type nvarchar(255) NULL,
    expense_markup_amount float NULL,
    expense_markup_by smallint NULL,
    flag_cap smallint NULL,
    flag_compound_interest smallint NULL,
    flag_include_statement smallint NULL,
    flag_invoice_exp smallint NULL,
    flag_invoice_exp_qtyrate smallint NULL,
    flag_invoice_msg_top smallint NULL,
    flag_invoice_time smallint NULL,
    flag_invoice_time_showhrs smallint NULL,
    flag_invoice_time_showrate smallint NULL,
    flag_show_fee_calc smallint NULL,
    hourly_cap_amount float NULL,
    interest_rate float NULL,
    interest_terms uniqueidentifier NULL,
    invoice_balance_due smallint NULL,
    invoice_exp_method smallint NULL,
    invoice_method nvarchar(255) NULL,
    invoice_summarize_by smallint NULL,
    invoice_time_method smallint NULL,
    last_invoice_amount float NULL,
    last_invoice_date datetime NULL,
    last_invoice_no nvarchar(255) NULL,
    payment_terms uniqueidentifier NULL,
    poc_fees_clc float NULL,
    poc_percent float NULL,
    poc_value float NULL,
    previous_balance float NULL,
    project_balance_adjustment float NULL,
    show_optional_report smallint NULL,
    tax_method nvarchar(255) NULL,
    tax_rate1 float NULL,
    tax_rate2 float NULL,
    tax_rate_exp float NULL,
    tax_rate_time float NULL,
    unit_cost_rate float NULL,
    unit_cost_size float NULL,
    unit_cost_units nvarchar(255) NULL,
    PRIMARY KEY (invoice_options_id)
)
GO

CREATE TABLE [note] (
    note_id uniqueidentifier NOT NULL,
    clc_contact_name nvarchar(255) NULL,
    clc_note_type nvarchar(255) NULL,
    clc_project_id uniqueidentifier NULL,
    clc_project_name nvarchar(255) NULL,
    clc_project_name_full nvarchar(255) NULL,
    clc_project_number nvarchar(255) NULL,
    create_date datetime NULL,
    created_by_id uniqueidentifier NULL,
    modified_by_id uniqueidentifier NULL,
    modify_date datetime NULL,
    note_comment nvarchar(max) NULL,
    ol_client_id smallint NULL,
    pref_note_type_id uniqueidentifier NULL,
    PRIMARY KEY (note_id)
)
GO

CREATE TABLE [note_contact] (
    note_contact_id uniqueidentifier NOT NULL,
    clc_contact_fullname nvarchar(255) NULL,
    contact_id uniqueidentifier NULL,
    note_id uniqueidentifier NULL,
    ol_client_id smallint NULL,
    PRIMARY KEY (note_contact_id)
)
GO

CREATE TABLE [note_document] (
    note_document_id uniqueidentifier NOT NULL,
    document_id uniqueidentifier NULL,
    note_id uniqueidentifier NULL,
    ol_client_id smallint NULL,
    PRIMARY KEY (note_document_id)
)
GO

CREATE TABLE [note_project] (
    note_project_id uniqueidentifier NOT NULL,
    note_id uniqueidentifier NULL,
    note_id_old nvarchar(255) NULL,
    ol_client_id smallint NULL,
    project_id uniqueidentifier NULL,
    PRIMARY KEY (note_project_id)
)
GO

CREATE TABLE [ol_client] (
    id uniqueidentifier NOT NULL,
    address1 nvarchar(255) NULL,
    address2 nvarchar(255) NULL,
    backup_daily_hour int NULL,
    backup_flag_active int NULL,
    backup_hourly_end_hour int NULL,
    backup_hourly_frequency int NULL,
    backup_hourly_start_hour int NULL,
    backup_hourly_weekdays nvarchar(255) NULL,
    backup_path nvarchar(255) NULL,
    backup_server nvarchar(255) NULL,
    backup_type int NULL,
    calcs_run_after_data_load int NULL,
    city nvarchar(255) NULL,
    company_name nvarchar(255) NULL,
    country nvarchar(255) NULL,
    eff_control_hrs int NULL,
    eff_emp_avg_last_wk float NULL,
    eff_emp_avg_last_yr float NULL,
    eff_threshold float NULL,
    email nvarchar(255) NULL,
    eo_version int NULL,
    fax nvarchar(255) NULL,
    flag_secure_login int NULL,
    home_logo image NULL,
    invoice_footer image NULL,
    invoice_header image NULL,
    license nvarchar(255) NULL,
    license_count int NULL,
    major_version int NULL,
    minor_version int NULL,
    ol_client_id int NULL,
    phone nvarchar(255) NULL,
    ProductCode nvarchar(255) NULL,
    report_footer image NULL,
    report_header image NULL,
    state nvarchar(255) NULL,
    update_version_run int NULL,
    url nvarchar(255) NULL,
    vl_cache nvarchar(255) NULL,
    zip nvarchar(255) NULL,
    PRIMARY KEY (id)
)
GO

CREATE TABLE [pref_address_tab] (
    description nvarchar(255) NULL
)
GO

CREATE TABLE [pref_bill_label] (
    pref_bill_label_id uniqueidentifier NOT NULL,
    description nvarchar(255) NULL,
    display_label nvarchar(255) NULL,
    ol_client_id int NULL,
    paramname nvarchar(255) NULL,
    paramvalue nvarchar(max) NULL,
    rep_section nvarchar(255) NULL,
    shuffle int NULL,
    sort_order int NULL,
    PRIMARY KEY (pref_bill_label_id)
)
GO

CREATE TABLE [pref_communication_types] (
    communication_type_id uniqueidentifier NOT NULL,
    addflag int NULL,
    description nvarchar(max) NULL,
    is_system_type int NULL,
    item_image int NULL,
    ol_client_id int NULL,
    shuffle int NULL,
    sort_order int NULL,
    system_type_id int NULL,
    PRIMARY KEY (communication_type_id)
)
GO

CREATE TABLE [pref_contact_custom_checkbox] (
    pref_contact_custom_checkbox_id uniqueidentifier NOT NULL,
    PRIMARY KEY (pref_contact_custom_checkbox_id)
)
GO

CREATE TABLE [pref_document_template] (
    pref_document_template_id uniqueidentifier NOT NULL,
    add_to_projects int NULL,
    clc_file_type_id uniqueidentifier NULL,
    create_date datetime NULL,
    create_file_type_id uniqueidentifier NULL,
    created_by_id uniqueidentifier NULL,
    file_description nvarchar(max) NULL,
    file_name nvarchar(255) NULL,
    file_path_mac nvarchar(255) NULL,
    file_path_pc nvarchar(255) NULL,
    file_title nvarchar(255) NULL,
    file_unc_path nvarchar(255) NULL,
    folder_level int NULL,
    invoice_report_file_join_id uniqueidentifier NULL,
    is_envelope int NULL,
    is_invoice int NULL,
    is_label int NULL,
    is_new_doc_folder int NULL,
    is_project_data_report int NULL,
    is_project_report int NULL,
    is_project_summary_report int NULL,
    is_quick_doc int NULL,
    is_sequenced int NULL,
    is_system_file int NULL,
    is_system_folder int NULL,
    is_top_level int NULL,
    macro_created_file int NULL,
    modified_by_id uniqueidentifier NULL,
    modify_date datetime NULL,
    ol_client_id int NULL,
    parent_id uniqueidentifier NULL,
    pref_document_type_id uniqueidentifier NULL,
    requires_contact_data int NULL,
    requires_project_data int NULL,
    restrict_users int NULL,
    root_level_id uniqueidentifier NULL,
    sequence_number int NULL,
    shuffle int NULL,
    sort_order int NULL,
    temp_internal int NULL,
    unique_for_project int NULL,
    PRIMARY KEY (pref_document_template_id)
)
GO

CREATE TABLE [pref_document_template_filter] (
    pref_document_template_filter_id uniqueidentifier NOT NULL,
    is_quick_doc int NULL,
    name_contains nvarchar(255) NULL,
    name_filter_and_or nvarchar(255) NULL,
    name_starts_with nvarchar(255) NULL,
    ol_client_id int NULL,
    pref_doc_template_filter_id uniqueidentifier NULL,
    pref_document_type_id uniqueidentifier NULL,
    use_filter int NULL,
    user_id uniqueidentifier NULL,
    PRIMARY KEY (pref_document_template_filter_id)
)
GO

CREATE TABLE [pref_document_type] (
    pref_document_type_id uniqueidentifier NOT NULL,
    clc_image_scaled nvarchar(255) NULL,
    ext_mac nvarchar(255) NULL,
    ext_pc nvarchar(255) NULL,
    ext_type nvarchar(255) NULL,
    ol_client_id int NULL,
    image nvarchar(max) NULL,
    PRIMARY KEY (pref_document_type_id)
)
GO

CREATE TABLE [pref_job_codes] (
    pref_job_code_id uniqueidentifier NOT NULL,
    active_flag int NULL,
    add_flag int NULL,
    bill_rate float NULL,
    cap_flag int NULL,
    description nvarchar(max) NULL,
    modify_date datetime NULL,
    ol_client_id int NULL,
    parent_id uniqueidentifier NULL,
    pref_project_types_id uniqueidentifier NULL,
    qblinkid nvarchar(255) NULL,
    shuffle int NULL,
    sort_order int NULL,
    tax_rate_percent float NULL,
    use_tax_rate_1 int NULL,
    use_tax_rate_2 int NULL,
    PRIMARY KEY (pref_job_code_id)
)
GO

CREATE TABLE [pref_milestones] (
    pref_milestone_id uniqueidentifier NOT NULL,
    add_flag int NULL,
    description nvarchar(max) NULL,
    ol_client_id int NULL,
    pref_project_types_id uniqueidentifier NULL,
    shuffle int NULL,
    sort_order int NULL,
    PRIMARY KEY (pref_milestone_id)
)
GO

CREATE TABLE [pref_note_type] (
    pref_note_type_id uniqueidentifier NOT NULL,
    PRIMARY KEY (pref_note_type_id)
)
GO

CREATE TABLE [pref_phases] (
    pref_phase_id uniqueidentifier NOT NULL,
    active_flag int NULL,
    add_flag int NULL,
    allocated int NULL,
    description nvarchar(255) NULL,
    hourly_flag int NULL,
    ol_client_id int NULL,
    parent_id uniqueidentifier NULL,
    pref_project_types_id uniqueidentifier NULL,
    shuffle int NULL,
    sort_order int NULL,
    PRIMARY KEY (pref_phase_id)
)
GO

CREATE TABLE [pref_phases_job_codes] (
    pref_phase_job_code_id uniqueidentifier NOT NULL,
    ol_client_id int NULL,
    pref_job_code_id uniqueidentifier NULL,
    pref_phase_id uniqueidentifier NULL,
    PRIMARY KEY (pref_phase_job_code_id)
)
GO

CREATE TABLE [pref_project_custom_field] (
    pref_project_custom_field_id uniqueidentifier NOT NULL,
    field_name nvarchar(255) NULL,
    flag_use int NULL,
    ol_client_id int NULL,
    shuffle int NULL,
    sort_order int NULL,
    PRIMARY KEY (pref_project_custom_field_id)
)
GO

CREATE TABLE [pref_project_team] (
    pref_project_team_id uniqueidentifier NOT NULL,
    add_to_project int NULL,
    description nvarchar(max) NULL,
    is_active int NULL,
    ol_client_id int NULL,
    shuffle int NULL,
    sort_order int NULL,
    PRIMARY KEY (pref_project_team_id)
)
GO

CREATE TABLE [pref_project_team_member] (
    pref_project_team_member_id uniqueidentifier NOT NULL,
    billing_rate float NULL,
    flag_active int NULL,
    flag_approve_slips int NULL,
    ol_client_id int NULL,
    pref_project_team_id uniqueidentifier NULL,
    role_id uniqueidentifier NULL,
    shuffle int NULL,
    sort_order int NULL,
    user_id uniqueidentifier NULL,
    PRIMARY KEY (pref_project_team_member_id)
)
GO

CREATE TABLE [pref_project_types] (
    pref_project_types_id uniqueidentifier NOT NULL,
    description nvarchar(255) NULL,
    ol_client_id smallint NULL,
    PRIMARY KEY (pref_project_types_id)
)
GO

CREATE TABLE [pref_task] (
    pref_task_id uniqueidentifier NOT NULL,
    budget_hours float NULL,
    description nvarchar(max) NULL,
    ol_client_id int NULL,
    parent_id uniqueidentifier NULL,
    pref_project_type_id uniqueidentifier NULL,
    pref_task_type_id uniqueidentifier NULL,
    sort_order int NULL,
    task_comment nvarchar(max) NULL,
    PRIMARY KEY (pref_task_id)
)
GO

CREATE TABLE [pref_task_type] (
    pref_task_type_id uniqueidentifier NOT NULL,
    description nvarchar(max) NULL,
    ol_client_id int NULL,
    pref_phase_id uniqueidentifier NULL,
    pref_project_type_id uniqueidentifier NULL,
    PRIMARY KEY (pref_task_type_id)
)
GO

CREATE TABLE [pref_task_user] (
    pref_task_user_id uniqueidentifier NOT NULL,
    ol_client_id int NULL,
    pref_task_id uniqueidentifier NULL,
    user_id uniqueidentifier NULL,
    PRIMARY KEY (pref_task_user_id)
)
GO

CREATE TABLE [preferences] (
    pref_id uniqueidentifier NOT NULL,
    contact_document_prefix nvarchar(255) NULL,
    data_template nvarchar(255) NULL,
    default_area_unit_of_measure nvarchar(255) NULL,
    department nvarchar(255) NULL,
    doc_filename_sequence_number int NULL,
    doc_link_path_mac nvarchar(255) NULL,
    doc_link_path_win nvarchar(255) NULL,
    doc_storage_path_mac nvarchar(255) NULL,
    doc_storage_path_win nvarchar(255) NULL,
    flag_csi_format int NULL,
    flag_use_tasks_for_time int NULL,
    ol_client_id int NULL,
    preferences_locale_id uniqueidentifier NULL,
    preferences_printer_id int NULL,
    project_document_prefix nvarchar(255) NULL,
    project_folder_prefix nvarchar(255) NULL,
    project_number nvarchar(255) NULL,
    rfp_number nvarchar(255) NULL,
    summary_template nvarchar(255) NULL,
    use_contact_address int NULL,
    use_contact_address_rfp int NULL,
    PRIMARY KEY (pref_id)
)
GO

CREATE TABLE [preferences_locale] (
    preferences_locale_id uniqueidentifier NOT NULL,
    contact_name_display_format nvarchar(255) NULL,
    currency_format nvarchar(255) NULL,
    currency_locale nvarchar(255) NULL,
    date_format nvarchar(255) NULL,
    flag_use_no_phone_format int NULL,
    ol_client_id int NULL,
    phone_number_format nvarchar(255) NULL,
    phone_number_split_extension int NULL,
    test_currency_format float NULL,
    test_date_format datetime NULL,
    test_first_name nvarchar(255) NULL,
    test_last_name nvarchar(255) NULL,
    test_login_name nvarchar(255) NULL,
    test_middle_initial nvarchar(255) NULL,
    test_phone_format nvarchar(255) NULL,
    test_time_format_hours int NULL,
    test_time_format_minutes int NULL,
    time_format nvarchar(255) NULL,
    user_name_display_format nvarchar(255) NULL,
    PRIMARY KEY (preferences_locale_id)
)
GO

CREATE TABLE [preferences_printer] (
    preferences_printer_id uniqueidentifier NOT NULL,
    ol_client_id int NULL,
    standard_envelope nvarchar(255) NULL,
    standard_label nvarchar(255) NULL,
    standard_paper nvarchar(255) NULL,
    PRIMARY KEY (preferences_printer_id)
)
GO

CREATE TABLE [preferences_tree] (
    preferences_tree_id uniqueidentifier NOT NULL,
    PRIMARY KEY (preferences_tree_id)
)
GO

CREATE TABLE [preferences_user] (
    preferences_user_id uniqueidentifier NOT NULL,
    user_id uniqueidentifier NULL,
    ol_client_id int NULL,
    PRIMARY KEY (preferences_user_id)
)
GO

CREATE TABLE [preferences_user_defaults] (
    preferences_user_default_id uniqueidentifier NOT NULL,
    auto_assign_workgroup int NULL,
    charge_rate float NULL,
    cost_rate float NULL,
    dpe_salary float NULL,
    dse_salary float NULL,
    ol_client_id int NULL,
    use_skype int NULL,
    PRIMARY KEY (preferences_user_default_id)
)
GO

CREATE TABLE [preferences_web] (
    preferences_web_id uniqueidentifier NOT NULL,
    default_preferences_web_map_id uniqueidentifier NULL,
    extranet_password nvarchar(255) NULL,
    extranet_username nvarchar(255) NULL,
    flash_help_url nvarchar(255) NULL,
    ol_client_id int NULL,
    pdf_help_url nvarchar(255) NULL,
    PRIMARY KEY (preferences_web_id)
)
GO

CREATE TABLE [project] (
    project_id uniqueidentifier NOT NULL,
    clc_category nvarchar(255) NULL,
    clc_code_t_act_fees float NULL,
    clc_code_t_act_fees_add float NULL,
    clc_code_t_act_hrs float NULL,
    clc_code_t_act_hrs_add float NULL,
    clc_code_t_act_prcntg float NULL,
    clc_code_t_act_prcntg_add float NULL,
    clc_code_t_act_rate float NULL,
    clc_code_t_bdgt_fees_fix_add float NULL,
    clc_code_t_bdgt_hrs float NULL,
    clc_code_t_bdgt_hrs_add float NULL,
    clc_code_t_bdgt_rate_add float NULL,
    clc_code_t_bgt_fees_fix float NULL,
    clc_code_t_bgt_rate float NULL,
    clc_code_t_inv_fees float NULL,
    clc_code_t_inv_fees_add float NULL,
    clc_code_t_inv_hrs float NULL,
    clc_code_t_inv_hrs_add float NULL,
    clc_code_t_inv_prcnt float NULL,
    clc_code_t_inv_prcnt_add float NULL,
    clc_code_t_inv_remng float NULL,
    clc_code_t_inv_remng_add float NULL,
    clc_code_tot_act_rate_add float NULL,
    clc_contact_name nvarchar(255) NULL,
    clc_flag_draft_invoice_exists smallint NULL,
    clc_inv_mthd nvarchar(255) NULL,
    clc_inv_t_bill_fees float NULL,
    clc_inv_t_bill_prcnt float NULL,
    clc_last_inv_amnt float NULL,
    clc_last_inv_date datetime NULL,
    clc_phase_t_act_fees float NULL,
    clc_phase_t_act_fees_cap float NULL,
    clc_phase_t_act_fees_t float NULL,
    clc_phase_t_act_hrs float NULL,
    clc_phase_t_act_hrs_cap float NULL,
    clc_phase_t_act_hrs_t float NULL,
    clc_phase_t_act_prcnt float NULL,
    clc_phase_t_act_prcnt_cap float NULL,
    clc_phase_t_act_prcnt_t float NULL,
    clc_phase_t_act_rate float NULL,
    clc_phase_t_act_rate_cap float NULL,
    clc_phase_t_act_rate_t float NULL,
    clc_phase_t_bdgt_prcnt_fix float NULL,
    clc_phase_t_bdgt_rate float NULL,
    clc_phase_t_bgt_fees_fix float NULL,
    clc_phase_t_bgt_fees_hrly float NULL,
    clc_phase_t_bgt_fees_t float NULL,
    clc_phase_t_bgt_hrs float NULL,
    clc_phase_t_bgt_prcnt float NULL,
    clc_phase_t_exps float NULL,
    clc_phase_t_inv_fees_fix float NULL,
    clc_phase_t_inv_fees_hrly float NULL,
    clc_phase_t_inv_fees_remng float NULL,
    clc_phase_t_inv_fees_remng_fix float NULL,
    clc_phase_t_inv_fees_t float NULL,
    clc_phase_t_inv_prcnt float NULL,
    clc_phase_t_inv_prcnt_fix float NULL,
    clc_project_leader_name nvarchar(255) NULL,
    clc_project_name_full nvarchar(255) NULL,
    clc_project_principle_name nvarchar(255) NULL,
    clc_project_retainer_balance float NULL,
    clc_project_type_name nvarchar(255) NULL,
    clc_slip_status_icon nvarchar(255) NULL,
    clc_t_cost float NULL,
    clc_t_credit float NULL,
    clc_t_invoiced float NULL,
    clc_t_net float NULL,
    clc_t_paid float NULL,
    clc_t_prcnt_phase_compl float NULL,
    clc_t_profit_accrued float NULL,
    clc_t_profit_cash float NULL,
    clc_t_profitability float NULL,
    clc_t_project_balance float NULL,
    color nvarchar(255) NULL,
    contact_id uniqueidentifier NULL,
    create_date datetime NULL,
    created_by_id uniqueidentifier NULL,
    department nvarchar(255) NULL,
    flag_billable smallint NULL,
    flag_inherit_job_code_phases smallint NULL,
    flag_internal smallint NULL,
    flag_published smallint NULL,
    flag_rfp smallint NULL,
    flag_selected_project smallint NULL,
    flag_set_budget_by_percent nvarchar(255) NULL,
    flag_set_rate smallint NULL,
    flag_slip_approval smallint NULL,
    flag_slips_incomplete smallint NULL,
    flag_slips_onhold smallint NULL,
    flag_slips_unapproved smallint NULL,
    flag_slips_unbilled smallint NULL,
    flag_use_estimated_progress smallint NULL,
    flag_use_tasks_for_time smallint NULL,
    folder nvarchar(255) NULL,
    invoice_bill_fees float NULL,
    invoice_bill_percent float NULL,
    invoice_output smallint NULL,
    modified_by_id uniqueidentifier NULL,
    modify_date datetime NULL,
    ol_client_id int NULL,
    originator_id uniqueidentifier NULL,
    principle_id uniqueidentifier NULL,
    project_folder_path nvarchar(255) NULL,
    project_leader_id uniqueidentifier NULL,
    project_name nvarchar(255) NULL,
    project_number nvarchar(255) NULL,
    project_type_display nvarchar(255) NULL,
    project_type_id uniqueidentifier NULL,
    ProjectName nvarchar(255) NULL,
    qb_job_name nvarchar(255) NULL,
    qblinkid nvarchar(255) NULL,
    quickview_services nvarchar(255) NULL,
    quickview_type nvarchar(255) NULL,
    sequence_nr smallint NULL,
    status nvarchar(255) NULL,
    user_total_budget_fees float NULL,
    PRIMARY KEY (project_id)
)
GO

CREATE TABLE [project_address] (
    project_address_id uniqueidentifier NOT NULL,
    ol_client_id smallint NULL,
    project_address1 nvarchar(255) NULL,
    project_address2 nvarchar(255) NULL,
    project_city nvarchar(255) NULL,
    project_country nvarchar(255) NULL,
    project_id uniqueidentifier NULL,
    project_state nvarchar(255) NULL,
    project_status nvarchar(255) NULL,
    project_zip nvarchar(255) NULL,
    PRIMARY KEY (project_address_id)
)
GO

CREATE TABLE [project_award] (
    project_award_id uniqueidentifier NOT NULL,
    award_image nvarchar(255) NULL,
    award_year smallint NULL,
    create_by_id uniqueidentifier NULL,
    create_date datetime NULL,
    description nvarchar(max) NULL,
    flag_use smallint NULL,
    modified_by_id uniqueidentifier NULL,
    modify_date datetime NULL,
    name nvarchar(255) NULL,
    ol_client_id smallint NULL,
    project_id uniqueidentifier NULL,
    shuffle smallint NULL,
    sort_order smallint NULL,
    PRIMARY KEY (project_award_id)
)
GO

CREATE TABLE [project_bill] (
    project_bill_id uniqueidentifier NOT NULL,
    adjustment_amount float NULL,
    adjustment_apply_to smallint NULL,
    adjustment_by smallint NULL,
    adjustment_description nvarchar(max) NULL,
    adjustment_type smallint NULL,
    charge_status nvarchar(255) NULL,
    dsedpe_rate float NULL,
    dsedpe_type nvarchar(255) NULL,
    expense_markup_amount float NULL,
    expense_markup_by smallint NULL,
    flag_cap smallint NULL,
    flag_compound_interest smallint NULL,
    flag_include_statement smallint NULL,
    flag_invoice_exp smallint NULL,
    flag_invoice_exp_qtyrate smallint NULL,
    flag_invoice_msg_top smallint NULL,
    flag_invoice_time smallint NULL,
    flag_invoice_time_showhrs smallint NULL,
    flag_invoice_time_showrate smallint NULL,
    flag_show_fee_calc smallint NULL,
    flag_show_retainer smallint NULL,
    Flag_Show_Task int NULL,
    hourly_cap_amount float NULL,
    interest_rate float NULL,
    interest_terms uniqueidentifier NULL,
    invoice_balance_due smallint NULL,
    invoice_exp_method smallint NULL,
    invoice_message nvarchar(255) NULL,
    invoice_method nvarchar(255) NULL,
    invoice_output smallint NULL,
    invoice_report uniqueidentifier NULL,
    invoice_summarize_by smallint NULL,
    invoice_time_method smallint NULL,
    invoice_title nvarchar(255) NULL,
    last_invoice_amount float NULL,
    last_invoice_date datetime NULL,
    last_invoice_no nvarchar(255) NULL,
    ol_client_id smallint NULL,
    payment_terms uniqueidentifier NULL,
    poc_fees_clc float NULL,
    poc_percent float NULL,
    poc_value float NULL,
    previous_balance float NULL,
    project_balance_adjustment float NULL,
    project_id uniqueidentifier NULL,
    show_optional_report smallint NULL,
    tax_method nvarchar(255) NULL,
    tax_rate1 float NULL,
    tax_rate2 float NULL,
    tax_rate_exp float NULL,
    tax_rate_time float NULL,
    unit_cost_rate float NULL,
    unit_cost_size float NULL,
    unit_cost_units nvarchar(255) NULL,
    PRIMARY KEY (project_bill_id)
)
GO

CREATE TABLE [project_contact] (
    project_contact_id uniqueidentifier NOT NULL,
    contact_id uniqueidentifier NULL,
    contact_role nvarchar(255) NULL,
    is_active smallint NULL,
    is_default smallint NULL,
    ol_client_id smallint NULL,
    project_id uniqueidentifier NULL,
    project_number nvarchar(255) NULL,
    qblinkid nvarchar(255) NULL,
    role_id uniqueidentifier NULL,
    shuffle smallint NULL,
    sort_order smallint NULL,
    PRIMARY KEY (project_contact_id)
)
GO

CREATE TABLE [project_custom_field] (
    pref_project_custom_field_id uniqueidentifier NOT NULL,
    project_id uniqueidentifier NOT NULL,
    field_value nvarchar(max) NULL,
    ol_client_id smallint NULL,
    sort_order smallint NULL,
    PRIMARY KEY (project_id, pref_project_custom_field_id)
)
GO

CREATE TABLE [project_function_codes] (
    project_function_code_id uniqueidentifier NOT NULL,
    function_code_id uniqueidentifier NULL,
    ol_client_id smallint NULL,
    project_id uniqueidentifier NULL,
    PRIMARY KEY (project_function_code_id)
)
GO

CREATE TABLE [project_job_code] (
    project_job_code_id uniqueidentifier NOT NULL,
    bill_rate float NULL,
    budget_fees float NULL,
    budget_hours float NULL,
    budget_rate float NULL,
    clc_actual_fees float NULL,
    clc_actual_hours float NULL,
    clc_actual_percent float NULL,
    clc_actual_rate float NULL,
    clc_budget_fees float NULL,
    clc_budget_hours float NULL,
    clc_budget_rate float NULL,
    clc_display_jobcodename nvarchar(255) NULL,
    clc_invoiced_fees float NULL,
    clc_invoiced_percent float NULL,
    clc_invoiced_remaining float NULL,
    clc_quickview_bars nvarchar(255) NULL,
    clc_qv_billed float NULL,
    clc_qv_cost float NULL,
    clc_qv_remaining float NULL,
    flag_active smallint NULL,
    flag_cap smallint NULL,
    job_code_name nvarchar(255) NULL,
    modify_date datetime NULL,
    node_expanded smallint NULL,
    node_has_children smallint NULL,
    node_is_parent smallint NULL,
    node_last_child smallint NULL,
    ol_client_id smallint NULL,
    parent_id uniqueidentifier NULL,
    parent_id_copy smallint NULL,
    pref_job_code_id uniqueidentifier NULL,
    project_id uniqueidentifier NULL,
    QBAccountId1 nvarchar(255) NULL,
    QBAccountId2 nvarchar(255) NULL,
    qblinkid nvarchar(255) NULL,
    shuffle smallint NULL,
    sort_order smallint NULL,
    tax_slipspecific_rate float NULL,
    tax_tworates_userate1 smallint NULL,
    tax_tworates_userate2 smallint NULL,
    PRIMARY KEY (project_job_code_id)
)
GO

CREATE TABLE [project_member] (
    project_member_id uniqueidentifier NOT NULL,
    bill_rate float NULL,
    clc_total_amount_expense float NULL,
    clc_total_amount_time float NULL,
    clc_total_hours_expense float NULL,
    clc_total_hours_time float NULL,
    create_date datetime NULL,
    created_by_id uniqueidentifier NULL,
    flag_active int NULL,
    flag_approve_slips int NULL,
    flag_use_for_proposal int NULL,
    member_role nvarchar(255) NULL,
    modified_by_id uniqueidentifier NULL,
    modify_date datetime NULL,
    ol_client_id int NULL,
    project_id uniqueidentifier NULL,
    project_team_id uniqueidentifier NULL,
    qblinkid nvarchar(255) NULL,
    role_id uniqueidentifier NULL,
    shuffle int NULL,
    sort_order int NULL,
    user_bio nvarchar(max) NULL,
    user_id uniqueidentifier NULL,
    user_photo nvarchar(255) NULL,
    PRIMARY KEY (project_member_id)
)
GO

CREATE TABLE [project_misc] (
    project_misc_id uniqueidentifier NOT NULL,
    completed_year int NULL,
    completion_date datetime NULL,
    construction_cost float NULL,
    construction_measure float NULL,
    construction_unit nvarchar(255) NULL,
    description_long nvarchar(max) NULL,
    description_short nvarchar(max) NULL,
    misc nvarchar(255) NULL,
    notes_secure nvarchar(255) NULL,
    ol_client_id int NULL,
    photo_folder_id uniqueidentifier NULL,
    project_id uniqueidentifier NULL,
    sitework_measurement float NULL,
    sitework_unit nvarchar(255) NULL,
    start_date datetime NULL,
    PRIMARY KEY (project_misc_id)
)
GO

CREATE TABLE [project_phase] (
    project_phase_id uniqueidentifier NOT NULL,
    budget_fees_fixed float NULL,
    budget_fees_hourly float NULL,
    budget_hours float NULL,
    budget_percent float NULL,
    budget_rate float NULL,
    clc_actual_fees_cap_hrly float NULL,
    clc_actual_fees_total float NULL,
    clc_actual_fees_total_cap float NULL,
    clc_actual_hours float NULL,
    clc_actual_hours_cap float NULL,
    clc_actual_hours_cap_hrly float NULL,
    clc_actual_percent float NULL,
    clc_actual_percent_cap float NULL,
    clc_actual_percent_cap_hrly float NULL,
    clc_actual_rate float NULL,
    clc_budget_fees_fixed float NULL,
    clc_budget_fees_hourly float NULL,
    clc_budget_fees_total float NULL,
    clc_budget_hours float NULL,
    clc_budget_percent float NULL,
    clc_budget_percent_fixed float NULL,
    clc_budget_rate float NULL,
    clc_display_phasename nvarchar(255) NULL,
    clc_expenses float NULL,
    clc_expenses_reimb float NULL,
    clc_invoice_bill_fees float NULL,
    clc_invoice_bill_percent float NULL,
    clc_invoiced_fees_add float NULL,
    clc_invoiced_fees_fixed float NULL,
    clc_invoiced_fees_hourly float NULL,
    clc_invoiced_fees_remaining float NULL,
    clc_invoiced_fees_remaining_t float NULL,
    clc_invoiced_percent float NULL,
    clc_node_symbol nvarchar(255) NULL,
    clc_node_type smallint NULL,
    clc_quickview_bars nvarchar(255) NULL,
    clc_qv_billed float NULL,
    clc_qv_cost float NULL,
    clc_qv_remaining float NULL,
    clc_t_bdgt_hrs_compl_tsks float NULL,
    clc_tasks_actual_hours float NULL,
    clc_tasks_budget_hours float NULL,
    clc_tasks_percent float NULL,
    clc_tasks_percent_estimated int NULL,
    clc_variance_fees_total float NULL,
    clc_variance_hours float NULL,
    flag_active smallint NULL,
    flag_hourly_cap smallint NULL,
    flag_hourly_fee smallint NULL,
    flag_show_on_invoice smallint NULL,
    flag_tasks_loaded smallint NULL,
    hourly_fee float NULL,
    invoice_bill_fees float NULL,
    invoice_bill_percent float NULL,
    invoice_sort_order smallint NULL,
    invoiced_amount_matrix float NULL,
    invoiced_amount_time float NULL,
    modify_date float NULL,
    node_expanded smallint NULL,
    node_expanded_for_billing smallint NULL,
    node_has_children smallint NULL,
    node_is_parent smallint NULL,
    node_last_child smallint NULL,
    node_level smallint NULL,
    ol_client_id smallint NULL,
    parent_id uniqueidentifier NULL,
    parent_id_copy smallint NULL,
    phase_id uniqueidentifier NULL,
    phase_name nvarchar(255) NULL,
    phase_type nvarchar(255) NULL,
    pref_phase_id uniqueidentifier NULL,
    project_id uniqueidentifier NULL,
    qblinkid nvarchar(255) NULL,
    shuffle smallint NULL,
    sort_order smallint NULL,
    PRIMARY KEY (project_phase_id)
)
GO

CREATE TABLE [project_phase_job_code] (
    project_phase_job_code_id uniqueidentifier NOT NULL,
    ol_client_id smallint NULL,
    project_job_code_id uniqueidentifier NULL,
    project_phase_id uniqueidentifier NULL,
    PRIMARY KEY (project_phase_job_code_id)
)
GO

CREATE TABLE [project_profile_code] (
    project_profile_code_id uniqueidentifier NOT NULL,
    ol_client_id smallint NULL,
    profile_code_id uniqueidentifier NULL,
    project_id uniqueidentifier NULL,
    PRIMARY KEY (project_profile_code_id)
)
GO

CREATE TABLE [project_publication] (
    project_publication_id uniqueidentifier NOT NULL,
    author nvarchar(255) NULL,
    create_date datetime NULL,
    created_by_id uniqueidentifier NULL,
    description nvarchar(max) NULL,
    flag_use smallint NULL,
    modified_by_id uniqueidentifier NULL,
    modify_date datetime NULL,
    ol_client_id smallint NULL,
    page_number nvarchar(255) NULL,
    project_id uniqueidentifier NULL,
    publication_name nvarchar(255) NULL,
    publication_year smallint NULL,
    shuffle smallint NULL,
    sort_order smallint NULL,
    title nvarchar(255) NULL,
    url nvarchar(255) NULL,
    PRIMARY KEY (project_publication_id)
)
GO

CREATE TABLE [project_task] (
    project_task_id uniqueidentifier NOT NULL,
    budget_amount float NULL,
    budget_complete_date datetime NULL,
    budget_hours float NULL,
    budget_start_date datetime NULL,
    childcount int NULL,
    clc_actual_amount float NULL,
    clc_actual_complete_date datetime NULL,
    clc_actual_hours float NULL,
    clc_actual_start_date datetime NULL,
    clc_node_symbol nvarchar(255) NULL,
    clc_node_type smallint NULL,
    clc_percent_complete_actual float NULL,
    clc_variance_amount float NULL,
    clc_variance_complete_date float NULL,
    clc_variance_hours float NULL,
    clc_variance_start_date float NULL,
    completed_by_id uniqueidentifier NULL,
    create_date datetime NULL,
    created_by_id uniqueidentifier NULL,
    dependency_offset_hrs float NULL,
    dependency_task_id uniqueidentifier NULL,
    dependency_type_id uniqueidentifier NULL,
    modified_by_id uniqueidentifier NULL,
    modify_date datetime NULL,
    node_expanded smallint NULL,
    node_has_children smallint NULL,
    node_is_parent smallint NULL,
    node_last_child smallint NULL,
    ol_client_id smallint NULL,
    parent_id uniqueidentifier NULL,
    percent_complete_estimated float NULL,
    phase_id uniqueidentifier NULL,
    pref_task_id uniqueidentifier NULL,
    project_id uniqueidentifier NULL,
    project_task_type_id uniqueidentifier NULL,
    shuffle smallint NULL,
    sort_order smallint NULL,
    status nvarchar(255) NULL,
    task nvarchar(255) NULL,
    task_comment nvarchar(max) NULL,
    PRIMARY KEY (project_task_id)
)
GO

CREATE TABLE [project_task_contact] (
    project_task_contact_id uniqueidentifier NOT NULL,
    contact_id uniqueidentifier NULL,
    ol_client_id smallint NULL,
    task_id uniqueidentifier NULL,
    PRIMARY KEY (project_task_contact_id)
)
GO

CREATE TABLE [project_task_type] (
    project_task_type_id uniqueidentifier NOT NULL,
    description nvarchar(max) NULL,
    ol_client_id smallint NULL,
    pref_task_type_id uniqueidentifier NULL,
    project_phase_id uniqueidentifier NULL,
    PRIMARY KEY (project_task_type_id)
)
GO

CREATE TABLE [project_task_user] (
    project_task_user_id uniqueidentifier NOT NULL,
    ol_client_id smallint NULL,
    task_id uniqueidentifier NULL,
    user_id uniqueidentifier NULL,
    PRIMARY KEY (project_task_user_id)
)
GO

CREATE TABLE [qbprojectaccounts] (
    qbprojectaccounts_id uniqueidentifier NOT NULL,
    PRIMARY KEY (qbprojectaccounts_id)
)
GO

CREATE TABLE [report] (
    report_id uniqueidentifier NOT NULL,
    base_table_name nvarchar(255) NULL,
    code nvarchar(255) NULL,
    description nvarchar(max) NULL,
    embedded_eval nvarchar(255) NULL,
    find_array nvarchar(255) NULL,
    find_array_dataproviders nvarchar(255) NULL,
    find_array_nrelements int NULL,
    find_array_nrrecords int NULL,
    flag_active int NULL,
    flag_default int NULL,
    flag_public int NULL,
    flag_system int NULL,
    footer_path nvarchar(255) NULL,
    foundset_pks nvarchar(255) NULL,
    foundset_size int NULL,
    foundset_use int NULL,
    header_path nvarchar(255) NULL,
    IsCustom int NULL,
    mreports_param01 nvarchar(255) NULL,
    mreports_param02 nvarchar(255) NULL,
    mreports_param03 nvarchar(255) NULL,
    mreports_param04 nvarchar(255) NULL,
    mreports_param05 nvarchar(255) NULL,
    mreports_param06 nvarchar(255) NULL,
    mreports_param07 nvarchar(255) NULL,
    mreports_param08 nvarchar(255) NULL,
    mreports_param09 nvarchar(255) NULL,
    mreports_param10 nvarchar(255) NULL,
    mreports_param11 nvarchar(255) NULL,
    name nvarchar(255) NULL,
    ol_client_id int NULL,
    output_format nvarchar(255) NULL,
    parent_id uniqueidentifier NULL,
    preview_image nvarchar(255) NULL,
    query_from nvarchar(max) NULL,
    query_order nvarchar(max) NULL,
    query_order_display nvarchar(max) NULL,
    query_select nvarchar(max) NULL,
    query_where nvarchar(max) NULL,
    report_category_id nvarchar(255) NULL,
    report_file_join_id uniqueidentifier NULL,
    report_type nvarchar(255) NULL,
    shuffle int NULL,
    sort_order int NULL,
    sql_query nvarchar(max) NULL,
    tab_id uniqueidentifier NULL,
    tab_msg nvarchar(255) NULL,
    title nvarchar(255) NULL,
    user_id uniqueidentifier NULL,
    PRIMARY KEY (report_id)
)
GO

CREATE TABLE [report_category] (
    report_category_id uniqueidentifier NOT NULL,
    name nvarchar(255) NULL,
    PRIMARY KEY (report_category_id)
)
GO

CREATE TABLE [report_file] (
    report_file_id uniqueidentifier NOT NULL,
    is_caller int NULL,
    name nvarchar(255) NULL,
    report_file nvarchar(255) NULL,
    report_file_join_id uniqueidentifier NULL,
    report_id uniqueidentifier NULL,
    PRIMARY KEY (report_file_id)
)
GO

CREATE TABLE [report_file_join] (
    report_file_join_id uniqueidentifier NOT NULL,
    description nvarchar(max) NULL,
    PRIMARY KEY (report_file_join_id)
)
GO

CREATE TABLE [report_param_values] (
    report_param_values_id uniqueidentifier NOT NULL,
    PRIMARY KEY (report_param_values_id)
)
GO

CREATE TABLE [report_params] (
    report_params_id uniqueidentifier NOT NULL,
    PRIMARY KEY (report_params_id)
)
GO

CREATE TABLE [report_pref] (
    report_pref_id uniqueidentifier NOT NULL,
    PRIMARY KEY (report_pref_id)
)
GO

CREATE TABLE [report_tab_param] (
    report_tab_param_id uniqueidentifier NOT NULL,
    PRIMARY KEY (report_tab_param_id)
)
GO

CREATE TABLE [report_tabs] (
    report_tabs_id uniqueidentifier NOT NULL,
    PRIMARY KEY (report_tabs_id)
)
GO

CREATE TABLE [rfi] (
    rfi_id uniqueidentifier NOT NULL,
    clc_contact_name nvarchar(255) NULL,
    clc_due_date datetime NULL,
    clc_event_id_Selected smallint NULL,
    clc_project_name_full nvarchar(255) NULL,
    clc_project_number nvarchar(255) NULL,
    create_date datetime NULL,
    create_time nvarchar(255) NULL,
    created_by uniqueidentifier NULL,
    created_by_id uniqueidentifier NULL,
    date_received datetime NULL,
    date_returned datetime NULL,
    description nvarchar(max) NULL,
    event_id int NULL,
    modified_by uniqueidentifier NULL,
    modified_by_id uniqueidentifier NULL,
    modify_date datetime NULL,
    modify_time nvarchar(255) NULL,
    ol_client_id smallint NULL,
    user_id uniqueidentifier NULL,
    PRIMARY KEY (rfi_id)
)
GO

CREATE TABLE [rfi_contact] (
    rfi_contact_id uniqueidentifier NOT NULL,
    contact_id uniqueidentifier NULL,
    ol_client_id smallint NULL,
    rfi_id uniqueidentifier NULL,
    PRIMARY KEY (rfi_contact_id)
)
GO

CREATE TABLE [rfi_project] (
    rfi_project_id uniqueidentifier NOT NULL,
    ol_client_id smallint NULL,
    project_id uniqueidentifier NULL,
    rfi_id uniqueidentifier NULL,
    PRIMARY KEY (rfi_project_id)
)
GO

CREATE TABLE [search_criteria] (
    search_criteria_id uniqueidentifier NOT NULL,
    PRIMARY KEY (search_criteria_id)
)
GO

CREATE TABLE [search_parameters] (
    search_parameters_id uniqueidentifier NOT NULL,
    PRIMARY KEY (search_parameters_id)
)
GO

CREATE TABLE [security_group] (
    security_group_id uniqueidentifier NOT NULL,
    description nvarchar(max) NULL,
    is_default int NULL,
    name nvarchar(255) NULL,
    ol_client_id int NULL,
    shuffle int NULL,
    sort_order int NULL,
    PRIMARY KEY (security_group_id)
)
GO

CREATE TABLE [security_group_privilege] (
    security_group_privilege_id uniqueidentifier NOT NULL,
    security_group_id uniqueidentifier NULL,
    security_privilege_id uniqueidentifier NULL,
    is_allowed int NULL,
    ol_client_id int NULL,
    PRIMARY KEY (security_group_privilege_id)
)
GO

CREATE TABLE [security_group_report] (
    security_group_report_id uniqueidentifier NOT NULL,
    is_allowed int NULL,
    ol_client_id int NULL,
    report_id uniqueidentifier NULL,
    security_group_id uniqueidentifier NULL,
    PRIMARY KEY (security_group_report_id)
)
GO

CREATE TABLE [security_privilege] (
    security_privilege_id uniqueidentifier NOT NULL,
    security_privilege_category_id uniqueidentifier NULL,
    name nvarchar(255) NULL,
    code nvarchar(255) NULL,
    PRIMARY KEY (security_privilege_id)
)
GO

CREATE TABLE [security_privilege_category] (
    security_privilege_category_id uniqueidentifier NOT NULL,
    name nvarchar(255) NULL,
    PRIMARY KEY (security_privilege_category_id)
)
GO

CREATE TABLE [slider_user] (
    slider_user_id uniqueidentifier NOT NULL,
    PRIMARY KEY (slider_user_id)
)
GO

CREATE TABLE [submittal] (
    submittal_id uniqueidentifier NOT NULL,
    clc_contact_name nvarchar(255) NULL,
    clc_event_date datetime NULL,
    clc_event_description nvarchar(max) NULL,
    clc_project_name nvarchar(255) NULL,
    clc_project_name_full nvarchar(255) NULL,
    clc_project_number nvarchar(255) NULL,
    color_selected nvarchar(255) NULL,
    comments nvarchar(max) NULL,
    create_date datetime NULL,
    created_by_id uniqueidentifier NULL,
    csi_nr nvarchar(255) NULL,
    date_referred datetime NULL,
    date_returned datetime NULL,
    date_returned_to_gc datetime NULL,
    event_id int NULL,
    material_selected nvarchar(255) NULL,
    modified_by_id uniqueidentifier NULL,
    modify_date datetime NULL,
    note_id uniqueidentifier NULL,
    nr_copies_rcvd smallint NULL,
    nr_copies_referred smallint NULL,
    nr_copies_returned smallint NULL,
    nr_copies_returned_to_gc smallint NULL,
    ol_client_id smallint NULL,
    planned_submittal_date datetime NULL,
    project_id uniqueidentifier NULL,
    referred_to nvarchar(255) NULL,
    responsible_user_id uniqueidentifier NULL,
    status_date datetime NULL,
    status_id uniqueidentifier NULL,
    submittal_nr nvarchar(255) NULL,
    submittal_type_id uniqueidentifier NULL,
    submitted_by nvarchar(255) NULL,
    user_id uniqueidentifier NULL,
    PRIMARY KEY (submittal_id)
)
GO

CREATE TABLE [submittal_contact] (
    submittal_contact_id uniqueidentifier NOT NULL,
    contact_id uniqueidentifier NULL,
    ol_client_id smallint NULL,
    submittal_id uniqueidentifier NULL,
    PRIMARY KEY (submittal_contact_id)
)
GO

CREATE TABLE [submittal_project] (
    submittal_project_id uniqueidentifier NOT NULL,
    ol_client_id smallint NULL,
    project_id uniqueidentifier NULL,
    submittal_id uniqueidentifier NULL,
    PRIMARY KEY (submittal_project_id)
)
GO

CREATE TABLE [submittal_status_history] (
    submittal_status_history_id uniqueidentifier NOT NULL,
    is_system smallint NULL,
    ol_client_id smallint NULL,
    status_date datetime NULL,
    status_id uniqueidentifier NULL,
    submittal_id uniqueidentifier NULL,
    temp_internal smallint NULL,
    user_id uniqueidentifier NULL,
    PRIMARY KEY (submittal_status_history_id)
)
GO

CREATE TABLE [sync_deleted_items] (
    sync_deleted_item_id uniqueidentifier NOT NULL,
    contact_id uniqueidentifier NULL,
    delete_date datetime NULL,
    delete_time nvarchar(255) NULL,
    item_type nvarchar(255) NULL,
    ol_client_id int NULL,
    PATH nvarchar(255) NULL,
    sync_id_apple nvarchar(255) NULL,
    sync_id_entourage nvarchar(255) NULL,
    sync_id_outlook nvarchar(255) NULL,
    syncid nvarchar(255) NULL,
    user_id uniqueidentifier NULL,
    event_id int NULL,
    PRIMARY KEY (sync_deleted_item_id)
)
GO

CREATE TABLE [tax] (
    tax_id uniqueidentifier NOT NULL,
    expense_slip_rate_is_default int NULL,
    expense_slip_rate_percent float NULL,
    federal_tax_id_number nvarchar(255) NULL,
    flat_rate_percent float NULL,
    modify_date datetime NULL,
    ol_client_id int NULL,
    qblinkid nvarchar(255) NULL,
    rate1_percent float NULL,
    rate2_percent float NULL,
    state_tax_id_number nvarchar(255) NULL,
    tax_label1 nvarchar(255) NULL,
    tax_label2 nvarchar(255) NULL,
    tax_method nvarchar(255) NULL,
    time_slip_rate_is_default int NULL,
    time_slip_rate_percent float NULL,
    PRIMARY KEY (tax_id)
)
GO

CREATE TABLE [temp_user_document_project_folder] (
    temp_user_document_project_folder_id uniqueidentifier NOT NULL,
    PRIMARY KEY (temp_user_document_project_folder_id)
)
GO

CREATE TABLE [temp_user_document_project_folder_filtered] (
    temp_user_document_project_folder_filtered_id uniqueidentifier NOT NULL,
    PRIMARY KEY (temp_user_document_project_folder_filtered_id)
)
GO

CREATE TABLE [temp_user_document_project_folder_tree] (
    temp_user_document_project_folder_tree_id uniqueidentifier NOT NULL,
    PRIMARY KEY (temp_user_document_project_folder_tree_id)
)
GO

CREATE TABLE [time_expense] (
    time_expense_id uniqueidentifier NOT NULL,
    account_code_id uniqueidentifier NULL,
    acid nvarchar(255) NULL,
    approved_by_id uniqueidentifier NULL,
    approved_date datetime NULL,
    bill_rate float NULL,
    charge_status_id int NULL,
    clc_completion_image nvarchar(255) NULL,
    clc_display_jobcodename nvarchar(max) NULL,
    clc_display_phasename nvarchar(max) NULL,
    clc_display_receipt_attached nvarchar(255) NULL,
    clc_display_role_name nvarchar(max) NULL,
    clc_display_slip_value nvarchar(max) NULL,
    clc_display_taskname nvarchar(max) NULL,
    clc_display_user_name nvarchar(max) NULL,
    clc_exp_qty int NULL,
    clc_invoice_number nvarchar(max) NULL,
    clc_project_name nvarchar(max) NULL,
    clc_project_number nvarchar(max) NULL,
    clc_project_principle int NULL,
    clc_project_requires_approval int NULL,
    clc_project_status nvarchar(max) NULL,
    clc_project_type int NULL,
    clc_slip_code nvarchar(max) NULL,
    clc_total int NULL,
    completion_image nvarchar(255) NULL,
    cost_rate float NULL,
    create_date datetime NULL,
    created_by_id uniqueidentifier NULL,
    description nvarchar(max) NULL,
    document_id uniqueidentifier NULL,
    employee_role nvarchar(max) NULL,
    end_datetime datetime NULL,
    end_time datetime NULL,
    end_time_entry nvarchar(max) NULL,
    flag_approved int NULL,
    flag_employee_paid_out int NULL,
    flag_employee_reimbursable int NULL,
    flag_markup int NULL,
    flag_receipt int NULL,
    flag_reimbursable int NULL,
    flag_tax1 int NULL,
    flag_tax2 int NULL,
    hours float NULL,
    invoice_id uniqueidentifier NULL,
    invoiced_amount float NULL,
    job_code_id uniqueidentifier NULL,
    markup float NULL,
    modified_by_id uniqueidentifier NULL,
    modify_date datetime NULL,
    notes nvarchar(max) NULL,
    ol_client_id int NULL,
    phase_id uniqueidentifier NULL,
    project_id uniqueidentifier NULL,
    qblinkid nvarchar(max) NULL,
    rate_type_id int NULL,
    role_id uniqueidentifier NULL,
    slip_date datetime NULL,
    slip_type_id int NULL,
    start_datetime datetime NULL,
    start_time datetime NULL,
    start_time_entry nvarchar(max) NULL,
    task_id uniqueidentifier NULL,
    tax1 float NULL,
    tax2 float NULL,
    tax_type_id int NULL,
    total float NULL,
    user_id uniqueidentifier NULL,
    total_with_tax float NULL,
    tax_method nvarchar(255) NULL,
    task_percent_complete float NULL,
    clc_time_hours float NULL,
    clc_time_total float NULL,
    clc_exp_total float NULL,
    PRIMARY KEY (time_expense_id)
)
GO

CREATE TABLE [tmp_time_expense_summary] (
    tmp_time_expense_summary_id uniqueidentifier NOT NULL,
    PRIMARY KEY (tmp_time_expense_summary_id)
)
GO

CREATE TABLE [tmp_user_document_project_folder] (
    tmp_user_document_project_folder_id uniqueidentifier NOT NULL,
    PRIMARY KEY (tmp_user_document_project_folder_id)
)
GO

CREATE TABLE [tmp_user_document_project_folder_filtered] (
    tmp_user_document_project_folder_filtered_id uniqueidentifier NOT NULL,
    PRIMARY KEY (tmp_user_document_project_folder_filtered_id)
)
GO

CREATE TABLE [tmp_user_document_project_folder_tree] (
    tmp_user_document_project_folder_tree_id uniqueidentifier NOT NULL,
    PRIMARY KEY (tmp_user_document_project_folder_tree_id)
)
GO

CREATE TABLE [transaction_items] (
    transaction_item_id uniqueidentifier NOT NULL,
    account_code nvarchar(255) NULL,
    account_text nvarchar(max) NULL,
    amount float NULL,
    amount_refund float NULL,
    amount_refund_retainer float NULL,
    clc_credit float NULL,
    clc_payment float NULL,
    clc_refund float NULL,
    clc_retainer float NULL,
    clc_retainerrefund float NULL,
    contact_id uniqueidentifier NULL,
    create_date datetime NULL,
    created_by_id uniqueidentifier NULL,
    flag_adjustment int NULL,
    flag_credit int NULL,
    flag_export_overpaid int NULL,
    flag_exported_for_accounting int NULL,
    flag_payment int NULL,
    flag_refund int NULL,
    flag_retainer int NULL,
    flag_retainer_payment_to int NULL,
    flag_retainer_refund float NULL,
    invoice_id uniqueidentifier NULL,
    invoice_id_last uniqueidentifier NULL,
    invoice_id_on uniqueidentifier NULL,
    modified_by_id uniqueidentifier NULL,
    modify_date datetime NULL,
    notes nvarchar(255) NULL,
    ol_client_id int NULL,
    project_id uniqueidentifier NULL,
    qblinkid nvarchar(255) NULL,
    refund_id uniqueidentifier NULL,
    temp_project_number nvarchar(255) NULL,
    tran_item_date datetime NULL,
    trans_id uniqueidentifier NULL,
    trans_type nvarchar(255) NULL,
    PRIMARY KEY (transaction_item_id)
)
GO

CREATE TABLE [transaction_table] (
    trans_id uniqueidentifier NOT NULL,
    account_code nvarchar(255) NULL,
    account_name nvarchar(255) NULL,
    amount float NULL,
    clc_account_balance float NULL,
    clc_amount_remaining float NULL,
    clc_contact_name nvarchar(255) NULL,
    clc_credit float NULL,
    clc_payment float NULL,
    clc_project_name nvarchar(255) NULL,
    clc_project_number nvarchar(255) NULL,
    clc_refund float NULL,
    clc_retainer float NULL,
    clc_retainer_balance float NULL,
    clc_transaction_type nvarchar(255) NULL,
    contact_id uniqueidentifier NULL,
    create_date datetime NULL,
    created_by_id uniqueidentifier NULL,
    credit_amount float NULL,
    flag_credit int NULL,
    flag_exported_to_accounting int NULL,
    flag_payment int NULL,
    flag_payment_from_retainer int NULL,
    flag_payment_to_retainer int NULL,
    flag_refund int NULL,
    flag_refund_retainer int NULL,
    flag_retainer int NULL,
    last_bill_id int NULL,
    modified_by_id uniqueidentifier NULL,
    modify_date datetime NULL,
    notes nvarchar(255) NULL,
    ol_client_id int NULL,
    project_id uniqueidentifier NULL,
    project_number nvarchar(255) NULL,
    qblinkid nvarchar(255) NULL,
    retainer_amount float NULL,
    temp_project_number nvarchar(255) NULL,
    trans_no int NULL,
    transaction_date datetime NULL,
    transfer_trans_id uniqueidentifier NULL,
    PRIMARY KEY (trans_id)
)
GO

CREATE TABLE [user_chart_categories] (
    user_chart_categorie_id uniqueidentifier NOT NULL,
    chart_category_id uniqueidentifier NULL,
    ol_client_id int NULL,
    user_id uniqueidentifier NULL,
    PRIMARY KEY (user_chart_categorie_id)
)
GO

CREATE TABLE [user_contact] (
    user_contact_id uniqueidentifier NOT NULL,
    contact_id uniqueidentifier NULL,
    ol_client_id int NULL,
    user_id uniqueidentifier NULL,
    PRIMARY KEY (user_contact_id)
)
GO

CREATE TABLE [user_document_filter] (
    user_document_filter_id uniqueidentifier NOT NULL,
    PRIMARY KEY (user_document_filter_id)
)
GO

CREATE TABLE [user_document_filter_params] (
    user_document_filter_params_id uniqueidentifier NOT NULL,
    PRIMARY KEY (user_document_filter_params_id)
)
GO

CREATE TABLE [user_home_master_items] (
    user_home_master_item_id uniqueidentifier NOT NULL,
    home_master_item_id uniqueidentifier NULL,
    ol_client_id int NULL,
    user_id uniqueidentifier NULL,
    PRIMARY KEY (user_home_master_item_id)
)
GO

CREATE TABLE [user_hr] (
    user_hr_id uniqueidentifier NOT NULL,
    bill_rate float NULL,
    bio nvarchar(max) NULL,
    birth_date datetime NULL,
    comments nvarchar(max) NULL,
    cost_rate float NULL,
    dpe_salary float NULL,
    dse_salary float NULL,
    employee_number nvarchar(255) NULL,
    hourly_date_of_adjustment datetime NULL,
    hourly_wage float NULL,
    is_hourly int NULL,
    is_te_prefilled int NULL,
    modify_date datetime NULL,
    ol_client_id int NULL,
    overhead_tag int NULL,
    picture_image nvarchar(255) NULL,
    qblinkid nvarchar(255) NULL,
    req_hours1 float NULL,
    req_hours2 float NULL,
    req_hours3 float NULL,
    req_hours4 float NULL,
    req_hours5 float NULL,
    req_hours6 float NULL,
    req_hours7 float NULL,
    salary_annual float NULL,
    salary_date_of_adjustment datetime NULL,
    ssn nvarchar(255) NULL,
    start_date datetime NULL,
    termination_date datetime NULL,
    time_expense_slip_date_option nvarchar(255) NULL,
    time_expense_slip_emp_option nvarchar(255) NULL,
    time_expense_slip_proj_option nvarchar(255) NULL,
    time_expense_slip_type_option nvarchar(255) NULL,
    user_id uniqueidentifier NULL,
    PRIMARY KEY (user_hr_id)
)
GO

CREATE TABLE [user_list_filter] (
    user_list_filter_id uniqueidentifier NOT NULL,
    PRIMARY KEY (user_list_filter_id)
)
GO

CREATE TABLE [user_pref_document_template_filter] (
    user_pref_document_template_filter_id uniqueidentifier NOT NULL,
    PRIMARY KEY (user_pref_document_template_filter_id)
)
GO

CREATE TABLE [user_registry] (
    module_name nvarchar(255) NULL,
    selected_tab nvarchar(255) NULL,
    selectedID nvarchar(255) NULL,
    user_id uniqueidentifier NULL
)
GO

CREATE TABLE [user_security_privilege] (
    user_security_privilege_id uniqueidentifier NOT NULL,
    security_privilege_id uniqueidentifier NULL,
    is_allowed int NULL,
    user_id uniqueidentifier NULL,
    ol_client_id int NULL,
    is_custom int NULL,
    PRIMARY KEY (user_security_privilege_id)
)
GO

CREATE TABLE [user_security_report] (
    users_security_report_id uniqueidentifier NOT NULL,
    is_allowed int NULL,
    is_custom int NULL,
    ol_client_id int NULL,
    report_id uniqueidentifier NULL,
    user_id uniqueidentifier NULL,
    PRIMARY KEY (users_security_report_id)
)
GO

CREATE TABLE [user_stats] (
    user_stats_id uniqueidentifier NOT NULL,
    user_id uniqueidentifier NULL,
    ol_client_id int NULL,
    PRIMARY KEY (user_stats_id)
)
GO

CREATE TABLE [user_sync_contact] (
    user_sync_contact_id uniqueidentifier NOT NULL,
    contact_id uniqueidentifier NULL,
    flag_for_search int NULL,
    ol_client_id smallint NULL,
    sync_id_apple nvarchar(255) NULL,
    sync_id_entourage nvarchar(255) NULL,
    sync_id_outlook nvarchar(255) NULL,
    user_id uniqueidentifier NULL,
    PRIMARY KEY (user_sync_contact_id)
)
GO

CREATE TABLE [user_sync_email] (
    user_sync_email_id uniqueidentifier NOT NULL,
    email_id uniqueidentifier NULL,
    ol_client_id smallint NULL,
    sync_id_apple nvarchar(255) NULL,
    sync_id_entourage nvarchar(255) NULL,
    sync_id_outlook nvarchar(255) NULL,
    user_id uniqueidentifier NULL,
    PRIMARY KEY (user_sync_email_id)
)
GO

CREATE TABLE [user_sync_event] (
    user_sync_event_id uniqueidentifier NOT NULL,
    event_id int NULL,
    flag_for_search int NULL,
    ol_client_id smallint NULL,
    sync_id_apple nvarchar(255) NULL,
    sync_id_entourage nvarchar(255) NULL,
    sync_id_outlook nvarchar(255) NULL,
    user_id uniqueidentifier NULL,
    PRIMARY KEY (user_sync_event_id)
)
GO

CREATE TABLE [user_sync_options] (
    user_sync_options_id uniqueidentifier NOT NULL,
    days_to_sync int NULL,
    email_default_type nvarchar(255) NULL,
    email_show_new_message int NULL,
    email_signature nvarchar(255) NULL,
    email_signature_type nvarchar(255) NULL,
    flag_attachments_encoded int NULL,
    flag_attachments_orig int NULL,
    flag_auto_sync_emails int NOT NULL DEFAULT 1,
    flag_upload_attachment_on_server int NULL,
    last_sync_contacts datetime NULL,
    last_sync_emails datetime NULL,
    last_sync_events datetime NULL,
    mac_contacts_client nvarchar(255) NULL,
    mac_email_client nvarchar(255) NULL,
    mac_events_client nvarchar(255) NULL,
    mac_tasks_client nvarchar(255) NULL,
    ol_client_ID int NULL,
    outlook_folder nvarchar(255) NULL,
    pc_client nvarchar(255) NULL,
    personal_mail_folder nvarchar(255) NULL,
    qblinkid nvarchar(255) NULL,
    sync_contacts_flag int NULL,
    sync_emails_flag int NULL,
    sync_events_flag int NULL,
    sync_folder nvarchar(255) NULL,
    sync_tasks_flag int NULL,
    use_sync_flag int NULL,
    user_id uniqueidentifier NULL,
    PRIMARY KEY (user_sync_options_id)
)
GO

CREATE TABLE [user_table] (
    user_id uniqueidentifier NOT NULL,
    cache_serialized nvarchar(255) NULL,
    calendar_set_assigned int NULL,
    calendar_view nvarchar(255) NULL,
    chart_filter_restriction int NULL,
    clc_below_eff_target int NULL,
    clc_lastwk_billable_hrs float NULL,
    clc_lastwk_efficiency float NULL,
    clc_lastyr_billable_hrs float NULL,
    clc_lastyr_efficiency float NULL,
    clc_user_name nvarchar(255) NULL,
    color nvarchar(255) NULL,
    comments nvarchar(max) NULL,
    contact_id uniqueidentifier NULL,
    create_date datetime NULL,
    created_by_id uniqueidentifier NULL,
    custom_security_options int NULL,
    flag_maintain_state smallint NULL,
    flag_show_on_eff_report int NULL,
    flag_update_check int NULL,
    help_web_option nvarchar(255) NULL,
    home_screen_id uniqueidentifier NULL,
    Initials nvarchar(255) NULL,
    is_active int NULL,
    is_deleted int NULL,
    is_licensed int NULL,
    modified_by_id uniqueidentifier NULL,
    modify_date datetime NULL,
    nSlip nvarchar(255) NULL,
    ol_client_id int NULL,
    onlineactid nvarchar(255) NULL,
    principal_flag int NULL,
    privilege nvarchar(255) NULL,
    project_default nvarchar(255) NULL,
    qblinkid nvarchar(255) NULL,
    security_group_id uniqueidentifier NULL,
    simple_help_flag int NULL,
    skype_default_option int NULL,
    slip_date_default nvarchar(255) NULL,
    slip_employee_default nvarchar(255) NULL,
    status nvarchar(255) NULL,
    tab_number int NULL,
    time_project_vl_format int NULL,
    time_slip_type_default nvarchar(255) NULL,
    todo_look_ahead int NULL,
    user_hr_id uniqueidentifier NULL,
    user_logon nvarchar(255) NULL,
    user_password nvarchar(255) NULL,
    user_sync_options_id uniqueidentifier NULL,
    web_map_url_id uniqueidentifier NULL,
    window_height int NULL,
    window_width int NULL,
    window_x int NULL,
    window_y int NULL,
    PRIMARY KEY (user_id)
)
GO

CREATE TABLE [value_lists] (
    vl_id int NOT NULL,
    description nvarchar(255) NULL,
    ol_client_id int NULL,
    PRIMARY KEY (vl_id)
)
GO

CREATE TABLE [value_lists_values] (
    vl_values_id uniqueidentifier NOT NULL,
    addflag int NULL,
    category nvarchar(255) NULL,
    code nvarchar(255) NULL,
    description nvarchar(max) NULL,
    is_active int NULL,
    is_default int NULL,
    is_system int NULL,
    name nvarchar(255) NULL,
    ol_client_id int NULL,
    qb_type nvarchar(255) NULL,
    shuffle int NULL,
    sort_order int NULL,
    tmp_id int NULL,
    vl_id int NULL,
    PRIMARY KEY (vl_values_id)
)
GO
-- Stored procedures the code calls (parameters as Contact.vb, ContactCommunicationDetails.vb,
-- Transaction.vb and Invoice.FinalizeAndDelete.vb pass them)
CREATE PROCEDURE sp_ContactCheckBox_INS_byPK
    @contact_check_box_id uniqueidentifier,
    @contact_id uniqueidentifier,
    @is_selected int,
    @is_visible int,
    @ol_client_id int,
    @sort_order int,
    @vl_values_id uniqueidentifier
AS
INSERT INTO contact_checkbox (contact_check_box_id, contact_id, is_selected, is_visible, ol_client_id, sort_order, vl_values_id)
VALUES (@contact_check_box_id, @contact_id, @is_selected, @is_visible, @ol_client_id, @sort_order, @vl_values_id)
GO

CREATE PROCEDURE sp_ContactCheckBox_UPDATE_byPK
    @contact_check_box_id uniqueidentifier,
    @contact_id uniqueidentifier,
    @is_selected int,
    @is_visible int,
    @ol_client_id int,
    @sort_order int,
    @vl_values_id uniqueidentifier
AS
UPDATE contact_checkbox
SET contact_id = @contact_id, is_selected = @is_selected, is_visible = @is_visible, ol_client_id = @ol_client_id,
    sort_order = @sort_order, vl_values_id = @vl_values_id
WHERE contact_check_box_id = @contact_check_box_id
GO

CREATE PROCEDURE sp_ContactCommunicationDetailsRevised_INS_byPK
    @communication_id uniqueidentifier,
    @communication_type_id uniqueidentifier,
    @description nvarchar(max),
    @extension nvarchar(255),
    @contact_id uniqueidentifier,
    @ol_client_id int,
    @address_id uniqueidentifier,
    @sort_order int,
    @shuffle int,
    @system_type_id int,
    @qblinkid nvarchar(255)
AS
INSERT INTO communications (communication_id, ol_Client_ID, description, extension, communication_type_id, sort_order, shuffle,
    address_id, contact_id, system_type_id, qblinkid)
VALUES (@communication_id, @ol_client_id, @description, @extension, @communication_type_id, @sort_order, @shuffle,
    @address_id, @contact_id, @system_type_id, @qblinkid)
GO

CREATE PROCEDURE sp_ContactCommunicationDetailsRevised_UPDATE_byPK
    @communication_id uniqueidentifier,
    @communication_type_id uniqueidentifier,
    @description nvarchar(max),
    @extension nvarchar(255),
    @contact_id uniqueidentifier,
    @ol_client_id int,
    @address_id uniqueidentifier,
    @sort_order int,
    @shuffle int,
    @system_type_id int,
    @qblinkid nvarchar(255)
AS
UPDATE communications
SET ol_Client_ID = @ol_client_id, description = @description, extension = @extension, communication_type_id = @communication_type_id,
    sort_order = @sort_order, shuffle = @shuffle, address_id = @address_id, contact_id = @contact_id,
    system_type_id = @system_type_id, qblinkid = @qblinkid
WHERE communication_id = @communication_id
GO

-- Recalculates the previous balance of every invoice of one project after an invoice or a payment is
-- deleted. A new invoice takes as previous_balance the account_balance of the project's latest invoice
-- (Invoice.LineItemsAndBalances.vb calculatePreviousBalance), so account_balance - previous_balance is the invoice's own
-- share. Each invoice's previous balance becomes the sum of the own shares of the invoices before it
-- (by invoice_date, then create_date), and its account_balance moves by the same amount. Both SET
-- expressions read the values from before the UPDATE.
CREATE PROCEDURE Recal_Inv_Previous_Balance
    @in_proj uniqueidentifier
AS
UPDATE invoice
SET account_balance = ISNULL(account_balance, 0) - ISNULL(previous_balance, 0)
        + ISNULL((SELECT SUM(ISNULL(i2.account_balance, 0) - ISNULL(i2.previous_balance, 0)) FROM invoice i2
                  WHERE i2.project_id = invoice.project_id
                    AND (i2.invoice_date < invoice.invoice_date
                         OR (i2.invoice_date = invoice.invoice_date AND i2.create_date < invoice.create_date))), 0),
    previous_balance = ISNULL((SELECT SUM(ISNULL(i2.account_balance, 0) - ISNULL(i2.previous_balance, 0)) FROM invoice i2
                  WHERE i2.project_id = invoice.project_id
                    AND (i2.invoice_date < invoice.invoice_date
                         OR (i2.invoice_date = invoice.invoice_date AND i2.create_date < invoice.create_date))), 0)
WHERE project_id = @in_proj
GO
-- ol_client: one row. minor_version 121 is the last threshold in DeployDatabaseChanges.ApplySchemaPatches,
-- so no schema patch runs at the first login. company_name stays empty: frmNewdatabase.fp_updateCompanyTable
-- fills it from the company name the user typed.
INSERT INTO [ol_client] (id, company_name, ol_client_id, eo_version, major_version, minor_version, flag_secure_login, license_count) VALUES
    ('00000001-0000-0000-0000-000000000000', N'', 1, 0, 2014, 121, 0, 0)
GO
-- Admin user (password Admin, stored as plain text as the login and frmNewdatabase compare and insert it)
INSERT INTO [contact] (contact_id, contact_name, clc_contact_name_display, first_name, last_name, company_name, user_id, ol_client_id, clc_flag_active, clc_flag_sync, flag_lock, contact_type, create_date, modify_date) VALUES
    ('00000001-0000-0000-0000-000000000000', N'Admin', N'Admin', N'Admin', N'', N'', '00000001-0000-0000-0000-000000000000', 1, 1, 0, 0, N'Employee', GETDATE(), GETDATE())
GO
INSERT INTO [user_table] (user_id, user_logon, user_password, clc_user_name, Initials, is_active, is_deleted, is_licensed, status, ol_client_id, contact_id, security_group_id, user_hr_id, user_sync_options_id, principal_flag, create_date, modify_date) VALUES
    ('00000001-0000-0000-0000-000000000000', N'Admin', N'Admin', N'Admin', N'AD', 1, 0, 1, N'Active', 1, '00000001-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', 1, GETDATE(), GETDATE())
GO
INSERT INTO [user_hr] (user_hr_id, user_id, ol_client_id, is_hourly, bill_rate, cost_rate) VALUES
    ('00000001-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', 1, 0, 0, 0)
GO
INSERT INTO [user_sync_options] (user_sync_options_id, user_id, ol_client_ID, flag_auto_sync_emails, use_sync_flag) VALUES
    ('00000001-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', 1, 1, 0)
GO
-- security privilege categories and privileges (ids 00000001.. in the converter's numbering; 7 = Project Tasks, 0A = Time & Expense)
INSERT INTO [security_privilege_category] (security_privilege_category_id, name) VALUES
    ('00000001-0000-0000-0000-000000000000', N'System'),
    ('00000002-0000-0000-0000-000000000000', N'Contacts'),
    ('00000003-0000-0000-0000-000000000000', N'Documents'),
    ('00000004-0000-0000-0000-000000000000', N'Calendar'),
    ('00000005-0000-0000-0000-000000000000', N'Notes'),
    ('00000006-0000-0000-0000-000000000000', N'Projects'),
    ('00000007-0000-0000-0000-000000000000', N'Project Tasks'),
    ('00000008-0000-0000-0000-000000000000', N'Billing & Payments'),
    ('00000009-0000-0000-0000-000000000000', N'Reports'),
    ('0000000A-0000-0000-0000-000000000000', N'Time & Expense'),
    ('0000000B-0000-0000-0000-000000000000', N'RFIs'),
    ('0000000C-0000-0000-0000-000000000000', N'Submittals'),
    ('0000000D-0000-0000-0000-000000000000', N'Drawings'),
    ('0000000E-0000-0000-0000-000000000000', N'Charts'),
    ('0000000F-0000-0000-0000-000000000000', N'Preferances')
GO
INSERT INTO [security_privilege] (security_privilege_id, security_privilege_category_id, name, code) VALUES
    ('00000001-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', N'System: Accounting', N'accounting'),
    ('00000002-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', N'System: Preferences', N'preferences'),
    ('00000003-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', N'System: Support', N'support'),
    ('00000004-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', N'Contacts: Access invoices', N'access_invoices'),
    ('00000005-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', N'Contacts: Access transactions', N'access_transactions'),
    ('00000006-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', N'Contacts: Delete', N'delete'),
    ('00000007-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', N'Contacts: Delete all', N'delete_all'),
    ('00000008-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', N'Contacts: Lock', N'lock'),
    ('00000009-0000-0000-0000-000000000000', '00000003-0000-0000-0000-000000000000', N'Documents: Delete', N'delete'),
    ('0000000A-0000-0000-0000-000000000000', '00000003-0000-0000-0000-000000000000', N'Documents: Link files', N'link_files'),
    ('0000000B-0000-0000-0000-000000000000', '00000003-0000-0000-0000-000000000000', N'Documents: Restricted', N'restricted'),
    ('0000000C-0000-0000-0000-000000000000', '00000003-0000-0000-0000-000000000000', N'Documents: Secure', N'secure'),
    ('0000000D-0000-0000-0000-000000000000', '00000003-0000-0000-0000-000000000000', N'Documents: Show', N'show'),
    ('0000000E-0000-0000-0000-000000000000', '00000004-0000-0000-0000-000000000000', N'Calendar: Assign users', N'assign_users'),
    ('0000000F-0000-0000-0000-000000000000', '00000004-0000-0000-0000-000000000000', N'Calendar: Delete', N'delete'),
    ('00000010-0000-0000-0000-000000000000', '00000004-0000-0000-0000-000000000000', N'Calendar: Delete all', N'delete_all'),
    ('00000011-0000-0000-0000-000000000000', '00000004-0000-0000-0000-000000000000', N'Calendar: Delete contacts', N'delete_contacts'),
    ('00000012-0000-0000-0000-000000000000', '00000004-0000-0000-0000-000000000000', N'Calendar: Delete docs', N'delete_docs'),
    ('00000013-0000-0000-0000-000000000000', '00000004-0000-0000-0000-000000000000', N'Calendar: Edit', N'edit'),
    ('00000014-0000-0000-0000-000000000000', '00000004-0000-0000-0000-000000000000', N'Calendar: Edit all', N'edit_all'),
    ('00000015-0000-0000-0000-000000000000', '00000004-0000-0000-0000-000000000000', N'Calendar: Show', N'show'),
    ('00000016-0000-0000-0000-000000000000', '00000004-0000-0000-0000-000000000000', N'Calendar: View', N'view'),
    ('00000017-0000-0000-0000-000000000000', '00000004-0000-0000-0000-000000000000', N'Calendar: View all', N'view_all'),
    ('00000018-0000-0000-0000-000000000000', '00000005-0000-0000-0000-000000000000', N'Notes: Assign contacts', N'assign_contacts'),
    ('00000019-0000-0000-0000-000000000000', '00000005-0000-0000-0000-000000000000', N'Notes: Assign docs', N'assign_docs'),
    ('0000001A-0000-0000-0000-000000000000', '00000005-0000-0000-0000-000000000000', N'Notes: Create', N'create'),
    ('0000001B-0000-0000-0000-000000000000', '00000005-0000-0000-0000-000000000000', N'Notes: Delete', N'delete'),
    ('0000001C-0000-0000-0000-000000000000', '00000005-0000-0000-0000-000000000000', N'Notes: Delete all', N'delete_all'),
    ('0000001D-0000-0000-0000-000000000000', '00000005-0000-0000-0000-000000000000', N'Notes: Delete contacts', N'delete_contacts'),
    ('0000001E-0000-0000-0000-000000000000', '00000005-0000-0000-0000-000000000000', N'Notes: Delete docs', N'delete_docs'),
    ('0000001F-0000-0000-0000-000000000000', '00000005-0000-0000-0000-000000000000', N'Notes: Edit', N'edit'),
    ('00000020-0000-0000-0000-000000000000', '00000005-0000-0000-0000-000000000000', N'Notes: Edit all', N'edit_all'),
    ('00000021-0000-0000-0000-000000000000', '00000005-0000-0000-0000-000000000000', N'Notes: Show', N'show'),
    ('00000022-0000-0000-0000-000000000000', '00000005-0000-0000-0000-000000000000', N'Notes: View', N'view'),
    ('00000023-0000-0000-0000-000000000000', '00000005-0000-0000-0000-000000000000', N'Notes: View all', N'view_all'),
    ('00000024-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Access billing', N'access_billing'),
    ('00000025-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Access billing budget', N'access_billing_budget'),
    ('00000026-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Access billing invoices', N'access_billing_invoices'),
    ('00000027-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Access billing option', N'access_billing_option'),
    ('00000028-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Access billing transaction', N'access_billing_transaction'),
    ('00000029-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Access general quickview', N'access_general_quickview'),
    ('0000002A-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Assign users', N'assign_users'),
    ('0000002B-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Create', N'create'),
    ('0000002C-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Create folder', N'create_folder'),
    ('0000002D-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Create job code', N'create_job_code'),
    ('0000002E-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Create phase', N'create_phase'),
    ('0000002F-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Create task', N'create_task'),
    ('00000030-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Delete', N'delete'),
    ('00000031-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Delete job code', N'delete_job_code'),
    ('00000032-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Delete phase', N'delete_phase'),
    ('00000033-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Delete task', N'delete_task'),
    ('00000034-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Duplicate', N'duplicate'),
    ('00000035-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Edit details', N'edit_details'),
    ('00000036-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Edit job code', N'edit_job_code'),
    ('00000037-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Edit job code rate', N'edit_job_code_rate'),
    ('00000038-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Edit phase', N'edit_phase'),
    ('00000039-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Edit project number', N'edit_project_number'),
    ('0000003A-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Edit task', N'edit_task'),
    ('0000003B-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Edit team', N'edit_team'),
    ('0000003C-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Edit team rate', N'edit_team_rate'),
    ('0000003D-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Publish', N'publish'),
    ('0000003E-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: Reassign contact', N'reassign_contact'),
    ('0000003F-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: View charts', N'view_charts'),
    ('00000040-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: View notes', N'view_notes'),
    ('00000041-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', N'Projects: View rate', N'view_rate'),
    ('00000042-0000-0000-0000-000000000000', '00000007-0000-0000-0000-000000000000', N'Project Tasks: Complete', N'complete'),
    ('00000043-0000-0000-0000-000000000000', '00000007-0000-0000-0000-000000000000', N'Project Tasks: Create', N'create'),
    ('00000044-0000-0000-0000-000000000000', '00000007-0000-0000-0000-000000000000', N'Project Tasks: Delete', N'delete'),
    ('00000045-0000-0000-0000-000000000000', '00000007-0000-0000-0000-000000000000', N'Project Tasks: Edit', N'edit'),
    ('00000046-0000-0000-0000-000000000000', '00000007-0000-0000-0000-000000000000', N'Project Tasks: Edit team', N'edit_team'),
    ('00000047-0000-0000-0000-000000000000', '00000008-0000-0000-0000-000000000000', N'Billing & Payments: Access billing', N'access_billing'),
    ('00000048-0000-0000-0000-000000000000', '00000008-0000-0000-0000-000000000000', N'Billing & Payments: Create invoice', N'create_invoice'),
    ('00000049-0000-0000-0000-000000000000', '00000008-0000-0000-0000-000000000000', N'Billing & Payments: Create nonapproved', N'create_nonapproved'),
    ('0000004A-0000-0000-0000-000000000000', '00000008-0000-0000-0000-000000000000', N'Billing & Payments: Create transaction', N'create_transaction'),
    ('0000004B-0000-0000-0000-000000000000', '00000008-0000-0000-0000-000000000000', N'Billing & Payments: Delete invoice', N'delete_invoice'),
    ('0000004C-0000-0000-0000-000000000000', '00000008-0000-0000-0000-000000000000', N'Billing & Payments: Delete transaction', N'delete_transaction'),
    ('0000004D-0000-0000-0000-000000000000', '00000008-0000-0000-0000-000000000000', N'Billing & Payments: Edit invoice', N'edit_invoice'),
    ('0000004E-0000-0000-0000-000000000000', '00000008-0000-0000-0000-000000000000', N'Billing & Payments: Edit transaction', N'edit_transaction'),
    ('0000004F-0000-0000-0000-000000000000', '00000008-0000-0000-0000-000000000000', N'Billing & Payments: Print invoice', N'print_invoice'),
    ('00000050-0000-0000-0000-000000000000', '00000008-0000-0000-0000-000000000000', N'Billing & Payments: Print transaction', N'print_transaction'),
    ('00000051-0000-0000-0000-000000000000', '00000008-0000-0000-0000-000000000000', N'Billing & Payments: View invoice', N'view_invoice'),
    ('00000052-0000-0000-0000-000000000000', '00000008-0000-0000-0000-000000000000', N'Billing & Payments: View transaction', N'view_transaction'),
    ('00000053-0000-0000-0000-000000000000', '00000009-0000-0000-0000-000000000000', N'Reports: Edit', N'edit'),
    ('00000054-0000-0000-0000-000000000000', '00000009-0000-0000-0000-000000000000', N'Reports: Export', N'export'),
    ('00000055-0000-0000-0000-000000000000', '00000009-0000-0000-0000-000000000000', N'Reports: Save', N'save'),
    ('00000056-0000-0000-0000-000000000000', '00000009-0000-0000-0000-000000000000', N'Reports: Share', N'share'),
    ('00000057-0000-0000-0000-000000000000', '00000009-0000-0000-0000-000000000000', N'Reports: View shared', N'view_shared'),
    ('00000058-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'Delete Time/Expense Slip(s)', N'delete'),
    ('00000059-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'View Slip Values', N'view_values'),
    ('0000005A-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'No Change Employee Warning', N'no_change'),
    ('0000005B-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'Mark Slip(s) as Unbilled', N'mark_unbilled'),
    ('0000005C-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'Mark Slip(s) as Billed', N'mark_billed'),
    ('0000005D-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'Mark Slip(s) as Employee Reimbursable', N'mark_reimbursable'),
    ('0000005E-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'Mark Slip(s) as Approved', N'mark_approved'),
    ('0000005F-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'Select Project Team Members to Approve Slips', N'edit_team'),
    ('00000060-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'Edit Time/Expense Slip Tax', N'edit_tax'),
    ('00000061-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'Edit Time Slip(s) Bill Rate', N'edit_time_rate'),
    ('00000062-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'Edit Time Slip(s) Cost Rate', N'edit_time_cost'),
    ('00000063-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'Edit Expense Slip(s) Cost Rate', N'edit_expense_cost'),
    ('00000064-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'Edit All User Slips', N'edit_all'),
    ('00000065-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'Mark Slip(s) as Non Reimbursable', N'edit_charge'),
    ('00000066-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'Mark as Paid Out to Employee', N'mark_paid_out'),
    ('00000067-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'Apply Markup', N'mark_apply_markup'),
    ('00000068-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'Change Phase & Code', N'change_phase_code'),
    ('00000069-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'Delete Slips (others)', N'delete_all'),
    ('0000006A-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'Delete Slips (entire foundset)', N'delete_list'),
    ('0000006B-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'View Slips (others)', N'view_all'),
    ('0000006C-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'View Hours (others)', N'view_hours_all'),
    ('0000006D-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'Edit slip(s) Charge Status', N'edit_charge_status'),
    ('0000006E-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'Edit Expense Slip(s) Bill Rate', N'edit_expense_rate'),
    ('0000006F-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'Mark Slip(s) as Employee Reimbursable After Approval/Billed', N'mark_reimbursable_after_AB'),
    ('00000070-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', N'Mark Slip(s) as Employee Paid Out After Approval/Billed', N'mark_paid_out_after_AB'),
    ('00000071-0000-0000-0000-000000000000', '0000000B-0000-0000-0000-000000000000', N'RFIs: Assign contacts', N'assign_contacts'),
    ('00000072-0000-0000-0000-000000000000', '0000000B-0000-0000-0000-000000000000', N'RFIs: Assign docs', N'assign_docs'),
    ('00000073-0000-0000-0000-000000000000', '0000000B-0000-0000-0000-000000000000', N'RFIs: Create', N'create'),
    ('00000074-0000-0000-0000-000000000000', '0000000B-0000-0000-0000-000000000000', N'RFIs: Delete', N'delete'),
    ('00000075-0000-0000-0000-000000000000', '0000000B-0000-0000-0000-000000000000', N'RFIs: Delete all', N'delete_all'),
    ('00000076-0000-0000-0000-000000000000', '0000000B-0000-0000-0000-000000000000', N'RFIs: Delete contacts', N'delete_contacts'),
    ('00000077-0000-0000-0000-000000000000', '0000000B-0000-0000-0000-000000000000', N'RFIs: Delete docs', N'delete_docs'),
    ('00000078-0000-0000-0000-000000000000', '0000000B-0000-0000-0000-000000000000', N'RFIs: Edit', N'edit'),
    ('00000079-0000-0000-0000-000000000000', '0000000B-0000-0000-0000-000000000000', N'RFIs: Edit all', N'edit_all'),
    ('0000007A-0000-0000-0000-000000000000', '0000000B-0000-0000-0000-000000000000', N'RFIs: Show', N'show'),
    ('0000007B-0000-0000-0000-000000000000', '0000000B-0000-0000-0000-000000000000', N'RFIs: View', N'view'),
    ('0000007C-0000-0000-0000-000000000000', '0000000B-0000-0000-0000-000000000000', N'RFIs: View all', N'view_all'),
    ('0000007D-0000-0000-0000-000000000000', '0000000C-0000-0000-0000-000000000000', N'Submittals: Assign contacts', N'assign_contacts'),
    ('0000007E-0000-0000-0000-000000000000', '0000000C-0000-0000-0000-000000000000', N'Submittals: Assign docs', N'assign_docs'),
    ('0000007F-0000-0000-0000-000000000000', '0000000C-0000-0000-0000-000000000000', N'Submittals: Change status', N'change_status'),
    ('00000080-0000-0000-0000-000000000000', '0000000C-0000-0000-0000-000000000000', N'Submittals: Create', N'create'),
    ('00000081-0000-0000-0000-000000000000', '0000000C-0000-0000-0000-000000000000', N'Submittals: Delete', N'delete'),
    ('00000082-0000-0000-0000-000000000000', '0000000C-0000-0000-0000-000000000000', N'Submittals: Delete all', N'delete_all'),
    ('00000083-0000-0000-0000-000000000000', '0000000C-0000-0000-0000-000000000000', N'Submittals: Delete contacts', N'delete_contacts'),
    ('00000084-0000-0000-0000-000000000000', '0000000C-0000-0000-0000-000000000000', N'Submittals: Delete docs', N'delete_docs'),
    ('00000085-0000-0000-0000-000000000000', '0000000C-0000-0000-0000-000000000000', N'Submittals: Delete status', N'delete_status'),
    ('00000086-0000-0000-0000-000000000000', '0000000C-0000-0000-0000-000000000000', N'Submittals: Edit', N'edit'),
    ('00000087-0000-0000-0000-000000000000', '0000000C-0000-0000-0000-000000000000', N'Submittals: Edit all', N'edit_all'),
    ('00000088-0000-0000-0000-000000000000', '0000000C-0000-0000-0000-000000000000', N'Submittals: Show', N'show'),
    ('00000089-0000-0000-0000-000000000000', '0000000C-0000-0000-0000-000000000000', N'Submittals: View', N'view'),
    ('0000008A-0000-0000-0000-000000000000', '0000000C-0000-0000-0000-000000000000', N'Submittals: View all', N'view_all'),
    ('0000008B-0000-0000-0000-000000000000', '0000000D-0000-0000-0000-000000000000', N'Drawings: Assign contacts', N'assign_contacts'),
    ('0000008C-0000-0000-0000-000000000000', '0000000D-0000-0000-0000-000000000000', N'Drawings: Assign docs', N'assign_docs'),
    ('0000008D-0000-0000-0000-000000000000', '0000000D-0000-0000-0000-000000000000', N'Drawings: Create', N'create'),
    ('0000008E-0000-0000-0000-000000000000', '0000000D-0000-0000-0000-000000000000', N'Drawings: Delete', N'delete'),
    ('0000008F-0000-0000-0000-000000000000', '0000000D-0000-0000-0000-000000000000', N'Drawings: Delete all', N'delete_all'),
    ('00000090-0000-0000-0000-000000000000', '0000000D-0000-0000-0000-000000000000', N'Drawings: Delete contacts', N'delete_contacts'),
    ('00000091-0000-0000-0000-000000000000', '0000000D-0000-0000-0000-000000000000', N'Drawings: Delete docs', N'delete_docs'),
    ('00000092-0000-0000-0000-000000000000', '0000000D-0000-0000-0000-000000000000', N'Drawings: Edit', N'edit'),
    ('00000093-0000-0000-0000-000000000000', '0000000D-0000-0000-0000-000000000000', N'Drawings: Edit all', N'edit_all'),
    ('00000094-0000-0000-0000-000000000000', '0000000D-0000-0000-0000-000000000000', N'Drawings: Show', N'show'),
    ('00000095-0000-0000-0000-000000000000', '0000000D-0000-0000-0000-000000000000', N'Drawings: View', N'view'),
    ('00000096-0000-0000-0000-000000000000', '0000000D-0000-0000-0000-000000000000', N'Drawings: View all', N'view_all'),
    ('00000097-0000-0000-0000-000000000000', '0000000E-0000-0000-0000-000000000000', N'Charts: Edit charts', N'edit_charts'),
    ('00000098-0000-0000-0000-000000000000', '0000000E-0000-0000-0000-000000000000', N'Charts: Use charts', N'use_charts')
GO
-- the Administrators group (00000001, guarded as the last admin group by pref_User_functions/UsersHR) and the Admin user get every privilege
INSERT INTO [security_group] (security_group_id, name, description, is_default, ol_client_id, sort_order, shuffle) VALUES
    ('00000001-0000-0000-0000-000000000000', N'Administrators', N'Full access', 0, 1, 1, 0),
    ('00000002-0000-0000-0000-000000000000', N'Users', N'Default group for new users', 1, 1, 2, 0)
GO
INSERT INTO [security_group_privilege] (security_group_privilege_id, security_group_id, security_privilege_id, is_allowed, ol_client_id) VALUES
    ('00000001-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', 1, 1),
    ('00000002-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', 1, 1),
    ('00000003-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000003-0000-0000-0000-000000000000', 1, 1),
    ('00000004-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000004-0000-0000-0000-000000000000', 1, 1),
    ('00000005-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000005-0000-0000-0000-000000000000', 1, 1),
    ('00000006-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', 1, 1),
    ('00000007-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000007-0000-0000-0000-000000000000', 1, 1),
    ('00000008-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000008-0000-0000-0000-000000000000', 1, 1),
    ('00000009-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000009-0000-0000-0000-000000000000', 1, 1),
    ('0000000A-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', 1, 1),
    ('0000000B-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000000B-0000-0000-0000-000000000000', 1, 1),
    ('0000000C-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000000C-0000-0000-0000-000000000000', 1, 1),
    ('0000000D-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000000D-0000-0000-0000-000000000000', 1, 1),
    ('0000000E-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000000E-0000-0000-0000-000000000000', 1, 1),
    ('0000000F-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000000F-0000-0000-0000-000000000000', 1, 1),
    ('00000010-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000010-0000-0000-0000-000000000000', 1, 1),
    ('00000011-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000011-0000-0000-0000-000000000000', 1, 1),
    ('00000012-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000012-0000-0000-0000-000000000000', 1, 1),
    ('00000013-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000013-0000-0000-0000-000000000000', 1, 1),
    ('00000014-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000014-0000-0000-0000-000000000000', 1, 1),
    ('00000015-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000015-0000-0000-0000-000000000000', 1, 1),
    ('00000016-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000016-0000-0000-0000-000000000000', 1, 1),
    ('00000017-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000017-0000-0000-0000-000000000000', 1, 1),
    ('00000018-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000018-0000-0000-0000-000000000000', 1, 1),
    ('00000019-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000019-0000-0000-0000-000000000000', 1, 1),
    ('0000001A-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000001A-0000-0000-0000-000000000000', 1, 1),
    ('0000001B-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000001B-0000-0000-0000-000000000000', 1, 1),
    ('0000001C-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000001C-0000-0000-0000-000000000000', 1, 1),
    ('0000001D-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000001D-0000-0000-0000-000000000000', 1, 1),
    ('0000001E-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000001E-0000-0000-0000-000000000000', 1, 1),
    ('0000001F-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000001F-0000-0000-0000-000000000000', 1, 1),
    ('00000020-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000020-0000-0000-0000-000000000000', 1, 1),
    ('00000021-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000021-0000-0000-0000-000000000000', 1, 1),
    ('00000022-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000022-0000-0000-0000-000000000000', 1, 1),
    ('00000023-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000023-0000-0000-0000-000000000000', 1, 1),
    ('00000024-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000024-0000-0000-0000-000000000000', 1, 1),
    ('00000025-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000025-0000-0000-0000-000000000000', 1, 1),
    ('00000026-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000026-0000-0000-0000-000000000000', 1, 1),
    ('00000027-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000027-0000-0000-0000-000000000000', 1, 1),
    ('00000028-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000028-0000-0000-0000-000000000000', 1, 1),
    ('00000029-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000029-0000-0000-0000-000000000000', 1, 1),
    ('0000002A-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000002A-0000-0000-0000-000000000000', 1, 1),
    ('0000002B-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000002B-0000-0000-0000-000000000000', 1, 1),
    ('0000002C-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000002C-0000-0000-0000-000000000000', 1, 1),
    ('0000002D-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000002D-0000-0000-0000-000000000000', 1, 1),
    ('0000002E-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000002E-0000-0000-0000-000000000000', 1, 1),
    ('0000002F-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000002F-0000-0000-0000-000000000000', 1, 1),
    ('00000030-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000030-0000-0000-0000-000000000000', 1, 1),
    ('00000031-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000031-0000-0000-0000-000000000000', 1, 1),
    ('00000032-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000032-0000-0000-0000-000000000000', 1, 1),
    ('00000033-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000033-0000-0000-0000-000000000000', 1, 1),
    ('00000034-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000034-0000-0000-0000-000000000000', 1, 1),
    ('00000035-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000035-0000-0000-0000-000000000000', 1, 1),
    ('00000036-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000036-0000-0000-0000-000000000000', 1, 1),
    ('00000037-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000037-0000-0000-0000-000000000000', 1, 1),
    ('00000038-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000038-0000-0000-0000-000000000000', 1, 1),
    ('00000039-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000039-0000-0000-0000-000000000000', 1, 1),
    ('0000003A-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000003A-0000-0000-0000-000000000000', 1, 1),
    ('0000003B-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000003B-0000-0000-0000-000000000000', 1, 1),
    ('0000003C-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000003C-0000-0000-0000-000000000000', 1, 1),
    ('0000003D-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000003D-0000-0000-0000-000000000000', 1, 1),
    ('0000003E-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000003E-0000-0000-0000-000000000000', 1, 1),
    ('0000003F-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000003F-0000-0000-0000-000000000000', 1, 1),
    ('00000040-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000040-0000-0000-0000-000000000000', 1, 1),
    ('00000041-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000041-0000-0000-0000-000000000000', 1, 1),
    ('00000042-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000042-0000-0000-0000-000000000000', 1, 1),
    ('00000043-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000043-0000-0000-0000-000000000000', 1, 1),
    ('00000044-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000044-0000-0000-0000-000000000000', 1, 1),
    ('00000045-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000045-0000-0000-0000-000000000000', 1, 1),
    ('00000046-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000046-0000-0000-0000-000000000000', 1, 1),
    ('00000047-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000047-0000-0000-0000-000000000000', 1, 1),
    ('00000048-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000048-0000-0000-0000-000000000000', 1, 1),
    ('00000049-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000049-0000-0000-0000-000000000000', 1, 1),
    ('0000004A-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000004A-0000-0000-0000-000000000000', 1, 1),
    ('0000004B-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000004B-0000-0000-0000-000000000000', 1, 1),
    ('0000004C-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000004C-0000-0000-0000-000000000000', 1, 1),
    ('0000004D-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000004D-0000-0000-0000-000000000000', 1, 1),
    ('0000004E-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000004E-0000-0000-0000-000000000000', 1, 1),
    ('0000004F-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000004F-0000-0000-0000-000000000000', 1, 1),
    ('00000050-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000050-0000-0000-0000-000000000000', 1, 1),
    ('00000051-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000051-0000-0000-0000-000000000000', 1, 1),
    ('00000052-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000052-0000-0000-0000-000000000000', 1, 1),
    ('00000053-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000053-0000-0000-0000-000000000000', 1, 1),
    ('00000054-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000054-0000-0000-0000-000000000000', 1, 1),
    ('00000055-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000055-0000-0000-0000-000000000000', 1, 1),
    ('00000056-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000056-0000-0000-0000-000000000000', 1, 1),
    ('00000057-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000057-0000-0000-0000-000000000000', 1, 1),
    ('00000058-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000058-0000-0000-0000-000000000000', 1, 1),
    ('00000059-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000059-0000-0000-0000-000000000000', 1, 1),
    ('0000005A-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000005A-0000-0000-0000-000000000000', 1, 1),
    ('0000005B-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000005B-0000-0000-0000-000000000000', 1, 1),
    ('0000005C-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000005C-0000-0000-0000-000000000000', 1, 1),
    ('0000005D-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000005D-0000-0000-0000-000000000000', 1, 1),
    ('0000005E-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000005E-0000-0000-0000-000000000000', 1, 1),
    ('0000005F-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000005F-0000-0000-0000-000000000000', 1, 1),
    ('00000060-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000060-0000-0000-0000-000000000000', 1, 1),
    ('00000061-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000061-0000-0000-0000-000000000000', 1, 1),
    ('00000062-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000062-0000-0000-0000-000000000000', 1, 1),
    ('00000063-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000063-0000-0000-0000-000000000000', 1, 1),
    ('00000064-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000064-0000-0000-0000-000000000000', 1, 1),
    ('00000065-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000065-0000-0000-0000-000000000000', 1, 1),
    ('00000066-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000066-0000-0000-0000-000000000000', 1, 1),
    ('00000067-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000067-0000-0000-0000-000000000000', 1, 1),
    ('00000068-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000068-0000-0000-0000-000000000000', 1, 1),
    ('00000069-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000069-0000-0000-0000-000000000000', 1, 1),
    ('0000006A-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000006A-0000-0000-0000-000000000000', 1, 1),
    ('0000006B-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000006B-0000-0000-0000-000000000000', 1, 1),
    ('0000006C-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000006C-0000-0000-0000-000000000000', 1, 1),
    ('0000006D-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000006D-0000-0000-0000-000000000000', 1, 1),
    ('0000006E-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000006E-0000-0000-0000-000000000000', 1, 1),
    ('0000006F-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000006F-0000-0000-0000-000000000000', 1, 1),
    ('00000070-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000070-0000-0000-0000-000000000000', 1, 1),
    ('00000071-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000071-0000-0000-0000-000000000000', 1, 1),
    ('00000072-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000072-0000-0000-0000-000000000000', 1, 1),
    ('00000073-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000073-0000-0000-0000-000000000000', 1, 1),
    ('00000074-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000074-0000-0000-0000-000000000000', 1, 1),
    ('00000075-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000075-0000-0000-0000-000000000000', 1, 1),
    ('00000076-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000076-0000-0000-0000-000000000000', 1, 1),
    ('00000077-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000077-0000-0000-0000-000000000000', 1, 1),
    ('00000078-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000078-0000-0000-0000-000000000000', 1, 1),
    ('00000079-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000079-0000-0000-0000-000000000000', 1, 1),
    ('0000007A-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000007A-0000-0000-0000-000000000000', 1, 1),
    ('0000007B-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000007B-0000-0000-0000-000000000000', 1, 1),
    ('0000007C-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000007C-0000-0000-0000-000000000000', 1, 1),
    ('0000007D-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000007D-0000-0000-0000-000000000000', 1, 1),
    ('0000007E-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000007E-0000-0000-0000-000000000000', 1, 1),
    ('0000007F-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000007F-0000-0000-0000-000000000000', 1, 1),
    ('00000080-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000080-0000-0000-0000-000000000000', 1, 1),
    ('00000081-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000081-0000-0000-0000-000000000000', 1, 1),
    ('00000082-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000082-0000-0000-0000-000000000000', 1, 1),
    ('00000083-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000083-0000-0000-0000-000000000000', 1, 1),
    ('00000084-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000084-0000-0000-0000-000000000000', 1, 1),
    ('00000085-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000085-0000-0000-0000-000000000000', 1, 1),
    ('00000086-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000086-0000-0000-0000-000000000000', 1, 1),
    ('00000087-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000087-0000-0000-0000-000000000000', 1, 1),
    ('00000088-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000088-0000-0000-0000-000000000000', 1, 1),
    ('00000089-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000089-0000-0000-0000-000000000000', 1, 1),
    ('0000008A-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000008A-0000-0000-0000-000000000000', 1, 1),
    ('0000008B-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000008B-0000-0000-0000-000000000000', 1, 1),
    ('0000008C-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000008C-0000-0000-0000-000000000000', 1, 1),
    ('0000008D-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000008D-0000-0000-0000-000000000000', 1, 1),
    ('0000008E-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000008E-0000-0000-0000-000000000000', 1, 1),
    ('0000008F-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000008F-0000-0000-0000-000000000000', 1, 1),
    ('00000090-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000090-0000-0000-0000-000000000000', 1, 1),
    ('00000091-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000091-0000-0000-0000-000000000000', 1, 1),
    ('00000092-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000092-0000-0000-0000-000000000000', 1, 1),
    ('00000093-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000093-0000-0000-0000-000000000000', 1, 1),
    ('00000094-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000094-0000-0000-0000-000000000000', 1, 1),
    ('00000095-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000095-0000-0000-0000-000000000000', 1, 1),
    ('00000096-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000096-0000-0000-0000-000000000000', 1, 1),
    ('00000097-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000097-0000-0000-0000-000000000000', 1, 1),
    ('00000098-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000098-0000-0000-0000-000000000000', 1, 1),
    ('00001001-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', 1, 1),
    ('00001002-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', 1, 1),
    ('00001003-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000003-0000-0000-0000-000000000000', 1, 1),
    ('00001004-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000004-0000-0000-0000-000000000000', 1, 1),
    ('00001005-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000005-0000-0000-0000-000000000000', 1, 1),
    ('00001006-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', 1, 1),
    ('00001007-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000007-0000-0000-0000-000000000000', 1, 1),
    ('00001008-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000008-0000-0000-0000-000000000000', 1, 1),
    ('00001009-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000009-0000-0000-0000-000000000000', 1, 1),
    ('0000100A-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', 1, 1),
    ('0000100B-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000000B-0000-0000-0000-000000000000', 1, 1),
    ('0000100C-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000000C-0000-0000-0000-000000000000', 1, 1),
    ('0000100D-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000000D-0000-0000-0000-000000000000', 1, 1),
    ('0000100E-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000000E-0000-0000-0000-000000000000', 1, 1),
    ('0000100F-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000000F-0000-0000-0000-000000000000', 1, 1),
    ('00001010-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000010-0000-0000-0000-000000000000', 1, 1),
    ('00001011-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000011-0000-0000-0000-000000000000', 1, 1),
    ('00001012-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000012-0000-0000-0000-000000000000', 1, 1),
    ('00001013-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000013-0000-0000-0000-000000000000', 1, 1),
    ('00001014-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000014-0000-0000-0000-000000000000', 1, 1),
    ('00001015-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000015-0000-0000-0000-000000000000', 1, 1),
    ('00001016-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000016-0000-0000-0000-000000000000', 1, 1),
    ('00001017-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000017-0000-0000-0000-000000000000', 1, 1),
    ('00001018-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000018-0000-0000-0000-000000000000', 1, 1),
    ('00001019-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000019-0000-0000-0000-000000000000', 1, 1),
    ('0000101A-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000001A-0000-0000-0000-000000000000', 1, 1),
    ('0000101B-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000001B-0000-0000-0000-000000000000', 1, 1),
    ('0000101C-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000001C-0000-0000-0000-000000000000', 1, 1),
    ('0000101D-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000001D-0000-0000-0000-000000000000', 1, 1),
    ('0000101E-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000001E-0000-0000-0000-000000000000', 1, 1),
    ('0000101F-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000001F-0000-0000-0000-000000000000', 1, 1),
    ('00001020-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000020-0000-0000-0000-000000000000', 1, 1),
    ('00001021-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000021-0000-0000-0000-000000000000', 1, 1),
    ('00001022-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000022-0000-0000-0000-000000000000', 1, 1),
    ('00001023-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000023-0000-0000-0000-000000000000', 1, 1),
    ('00001024-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000024-0000-0000-0000-000000000000', 1, 1),
    ('00001025-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000025-0000-0000-0000-000000000000', 1, 1),
    ('00001026-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000026-0000-0000-0000-000000000000', 1, 1),
    ('00001027-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000027-0000-0000-0000-000000000000', 1, 1),
    ('00001028-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000028-0000-0000-0000-000000000000', 1, 1),
    ('00001029-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000029-0000-0000-0000-000000000000', 1, 1),
    ('0000102A-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000002A-0000-0000-0000-000000000000', 1, 1),
    ('0000102B-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000002B-0000-0000-0000-000000000000', 1, 1),
    ('0000102C-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000002C-0000-0000-0000-000000000000', 1, 1),
    ('0000102D-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000002D-0000-0000-0000-000000000000', 1, 1),
    ('0000102E-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000002E-0000-0000-0000-000000000000', 1, 1),
    ('0000102F-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000002F-0000-0000-0000-000000000000', 1, 1),
    ('00001030-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000030-0000-0000-0000-000000000000', 1, 1),
    ('00001031-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000031-0000-0000-0000-000000000000', 1, 1),
    ('00001032-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000032-0000-0000-0000-000000000000', 1, 1),
    ('00001033-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000033-0000-0000-0000-000000000000', 1, 1),
    ('00001034-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000034-0000-0000-0000-000000000000', 1, 1),
    ('00001035-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000035-0000-0000-0000-000000000000', 1, 1),
    ('00001036-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000036-0000-0000-0000-000000000000', 1, 1),
    ('00001037-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000037-0000-0000-0000-000000000000', 1, 1),
    ('00001038-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000038-0000-0000-0000-000000000000', 1, 1),
    ('00001039-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000039-0000-0000-0000-000000000000', 1, 1),
    ('0000103A-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000003A-0000-0000-0000-000000000000', 1, 1),
    ('0000103B-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000003B-0000-0000-0000-000000000000', 1, 1),
    ('0000103C-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000003C-0000-0000-0000-000000000000', 1, 1),
    ('0000103D-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000003D-0000-0000-0000-000000000000', 1, 1),
    ('0000103E-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000003E-0000-0000-0000-000000000000', 1, 1),
    ('0000103F-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000003F-0000-0000-0000-000000000000', 1, 1),
    ('00001040-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000040-0000-0000-0000-000000000000', 1, 1),
    ('00001041-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000041-0000-0000-0000-000000000000', 1, 1),
    ('00001042-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000042-0000-0000-0000-000000000000', 1, 1),
    ('00001043-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000043-0000-0000-0000-000000000000', 1, 1),
    ('00001044-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000044-0000-0000-0000-000000000000', 1, 1),
    ('00001045-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000045-0000-0000-0000-000000000000', 1, 1),
    ('00001046-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000046-0000-0000-0000-000000000000', 1, 1),
    ('00001047-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000047-0000-0000-0000-000000000000', 1, 1),
    ('00001048-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000048-0000-0000-0000-000000000000', 1, 1),
    ('00001049-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000049-0000-0000-0000-000000000000', 1, 1),
    ('0000104A-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000004A-0000-0000-0000-000000000000', 1, 1),
    ('0000104B-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000004B-0000-0000-0000-000000000000', 1, 1),
    ('0000104C-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000004C-0000-0000-0000-000000000000', 1, 1),
    ('0000104D-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000004D-0000-0000-0000-000000000000', 1, 1),
    ('0000104E-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000004E-0000-0000-0000-000000000000', 1, 1),
    ('0000104F-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000004F-0000-0000-0000-000000000000', 1, 1),
    ('00001050-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000050-0000-0000-0000-000000000000', 1, 1),
    ('00001051-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000051-0000-0000-0000-000000000000', 1, 1),
    ('00001052-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000052-0000-0000-0000-000000000000', 1, 1),
    ('00001053-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000053-0000-0000-0000-000000000000', 1, 1),
    ('00001054-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000054-0000-0000-0000-000000000000', 1, 1),
    ('00001055-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000055-0000-0000-0000-000000000000', 1, 1),
    ('00001056-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000056-0000-0000-0000-000000000000', 1, 1),
    ('00001057-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000057-0000-0000-0000-000000000000', 1, 1),
    ('00001058-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000058-0000-0000-0000-000000000000', 1, 1),
    ('00001059-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000059-0000-0000-0000-000000000000', 1, 1),
    ('0000105A-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000005A-0000-0000-0000-000000000000', 1, 1),
    ('0000105B-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000005B-0000-0000-0000-000000000000', 1, 1),
    ('0000105C-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000005C-0000-0000-0000-000000000000', 1, 1),
    ('0000105D-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000005D-0000-0000-0000-000000000000', 1, 1),
    ('0000105E-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000005E-0000-0000-0000-000000000000', 1, 1),
    ('0000105F-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000005F-0000-0000-0000-000000000000', 1, 1),
    ('00001060-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000060-0000-0000-0000-000000000000', 1, 1),
    ('00001061-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000061-0000-0000-0000-000000000000', 1, 1),
    ('00001062-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000062-0000-0000-0000-000000000000', 1, 1),
    ('00001063-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000063-0000-0000-0000-000000000000', 1, 1),
    ('00001064-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000064-0000-0000-0000-000000000000', 1, 1),
    ('00001065-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000065-0000-0000-0000-000000000000', 1, 1),
    ('00001066-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000066-0000-0000-0000-000000000000', 1, 1),
    ('00001067-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000067-0000-0000-0000-000000000000', 1, 1),
    ('00001068-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000068-0000-0000-0000-000000000000', 1, 1),
    ('00001069-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000069-0000-0000-0000-000000000000', 1, 1),
    ('0000106A-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000006A-0000-0000-0000-000000000000', 1, 1),
    ('0000106B-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000006B-0000-0000-0000-000000000000', 1, 1),
    ('0000106C-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000006C-0000-0000-0000-000000000000', 1, 1),
    ('0000106D-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000006D-0000-0000-0000-000000000000', 1, 1),
    ('0000106E-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000006E-0000-0000-0000-000000000000', 1, 1),
    ('0000106F-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000006F-0000-0000-0000-000000000000', 1, 1),
    ('00001070-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000070-0000-0000-0000-000000000000', 1, 1),
    ('00001071-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000071-0000-0000-0000-000000000000', 1, 1),
    ('00001072-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000072-0000-0000-0000-000000000000', 1, 1),
    ('00001073-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000073-0000-0000-0000-000000000000', 1, 1),
    ('00001074-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000074-0000-0000-0000-000000000000', 1, 1),
    ('00001075-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000075-0000-0000-0000-000000000000', 1, 1),
    ('00001076-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000076-0000-0000-0000-000000000000', 1, 1),
    ('00001077-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000077-0000-0000-0000-000000000000', 1, 1),
    ('00001078-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000078-0000-0000-0000-000000000000', 1, 1),
    ('00001079-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000079-0000-0000-0000-000000000000', 1, 1),
    ('0000107A-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000007A-0000-0000-0000-000000000000', 1, 1),
    ('0000107B-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000007B-0000-0000-0000-000000000000', 1, 1),
    ('0000107C-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000007C-0000-0000-0000-000000000000', 1, 1),
    ('0000107D-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000007D-0000-0000-0000-000000000000', 1, 1),
    ('0000107E-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000007E-0000-0000-0000-000000000000', 1, 1),
    ('0000107F-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000007F-0000-0000-0000-000000000000', 1, 1),
    ('00001080-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000080-0000-0000-0000-000000000000', 1, 1),
    ('00001081-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000081-0000-0000-0000-000000000000', 1, 1),
    ('00001082-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000082-0000-0000-0000-000000000000', 1, 1),
    ('00001083-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000083-0000-0000-0000-000000000000', 1, 1),
    ('00001084-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000084-0000-0000-0000-000000000000', 1, 1),
    ('00001085-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000085-0000-0000-0000-000000000000', 1, 1),
    ('00001086-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000086-0000-0000-0000-000000000000', 1, 1),
    ('00001087-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000087-0000-0000-0000-000000000000', 1, 1),
    ('00001088-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000088-0000-0000-0000-000000000000', 1, 1),
    ('00001089-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000089-0000-0000-0000-000000000000', 1, 1),
    ('0000108A-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000008A-0000-0000-0000-000000000000', 1, 1),
    ('0000108B-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000008B-0000-0000-0000-000000000000', 1, 1),
    ('0000108C-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000008C-0000-0000-0000-000000000000', 1, 1),
    ('0000108D-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000008D-0000-0000-0000-000000000000', 1, 1),
    ('0000108E-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000008E-0000-0000-0000-000000000000', 1, 1),
    ('0000108F-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000008F-0000-0000-0000-000000000000', 1, 1),
    ('00001090-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000090-0000-0000-0000-000000000000', 1, 1),
    ('00001091-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000091-0000-0000-0000-000000000000', 1, 1),
    ('00001092-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000092-0000-0000-0000-000000000000', 1, 1),
    ('00001093-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000093-0000-0000-0000-000000000000', 1, 1),
    ('00001094-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000094-0000-0000-0000-000000000000', 1, 1),
    ('00001095-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000095-0000-0000-0000-000000000000', 1, 1),
    ('00001096-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000096-0000-0000-0000-000000000000', 1, 1),
    ('00001097-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000097-0000-0000-0000-000000000000', 1, 1),
    ('00001098-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000098-0000-0000-0000-000000000000', 1, 1)
GO
INSERT INTO [user_security_privilege] (user_security_privilege_id, security_privilege_id, is_allowed, user_id, ol_client_id, is_custom) VALUES
    ('00000001-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000002-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000003-0000-0000-0000-000000000000', '00000003-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000004-0000-0000-0000-000000000000', '00000004-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000005-0000-0000-0000-000000000000', '00000005-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000006-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000007-0000-0000-0000-000000000000', '00000007-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000008-0000-0000-0000-000000000000', '00000008-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000009-0000-0000-0000-000000000000', '00000009-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000000A-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000000B-0000-0000-0000-000000000000', '0000000B-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000000C-0000-0000-0000-000000000000', '0000000C-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000000D-0000-0000-0000-000000000000', '0000000D-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000000E-0000-0000-0000-000000000000', '0000000E-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000000F-0000-0000-0000-000000000000', '0000000F-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000010-0000-0000-0000-000000000000', '00000010-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000011-0000-0000-0000-000000000000', '00000011-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000012-0000-0000-0000-000000000000', '00000012-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000013-0000-0000-0000-000000000000', '00000013-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000014-0000-0000-0000-000000000000', '00000014-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000015-0000-0000-0000-000000000000', '00000015-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000016-0000-0000-0000-000000000000', '00000016-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000017-0000-0000-0000-000000000000', '00000017-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000018-0000-0000-0000-000000000000', '00000018-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000019-0000-0000-0000-000000000000', '00000019-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000001A-0000-0000-0000-000000000000', '0000001A-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000001B-0000-0000-0000-000000000000', '0000001B-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000001C-0000-0000-0000-000000000000', '0000001C-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000001D-0000-0000-0000-000000000000', '0000001D-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000001E-0000-0000-0000-000000000000', '0000001E-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000001F-0000-0000-0000-000000000000', '0000001F-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000020-0000-0000-0000-000000000000', '00000020-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000021-0000-0000-0000-000000000000', '00000021-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000022-0000-0000-0000-000000000000', '00000022-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000023-0000-0000-0000-000000000000', '00000023-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000024-0000-0000-0000-000000000000', '00000024-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000025-0000-0000-0000-000000000000', '00000025-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000026-0000-0000-0000-000000000000', '00000026-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000027-0000-0000-0000-000000000000', '00000027-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000028-0000-0000-0000-000000000000', '00000028-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000029-0000-0000-0000-000000000000', '00000029-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000002A-0000-0000-0000-000000000000', '0000002A-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000002B-0000-0000-0000-000000000000', '0000002B-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000002C-0000-0000-0000-000000000000', '0000002C-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000002D-0000-0000-0000-000000000000', '0000002D-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000002E-0000-0000-0000-000000000000', '0000002E-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000002F-0000-0000-0000-000000000000', '0000002F-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000030-0000-0000-0000-000000000000', '00000030-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000031-0000-0000-0000-000000000000', '00000031-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000032-0000-0000-0000-000000000000', '00000032-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000033-0000-0000-0000-000000000000', '00000033-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000034-0000-0000-0000-000000000000', '00000034-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000035-0000-0000-0000-000000000000', '00000035-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000036-0000-0000-0000-000000000000', '00000036-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000037-0000-0000-0000-000000000000', '00000037-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000038-0000-0000-0000-000000000000', '00000038-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000039-0000-0000-0000-000000000000', '00000039-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000003A-0000-0000-0000-000000000000', '0000003A-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000003B-0000-0000-0000-000000000000', '0000003B-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000003C-0000-0000-0000-000000000000', '0000003C-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000003D-0000-0000-0000-000000000000', '0000003D-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000003E-0000-0000-0000-000000000000', '0000003E-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000003F-0000-0000-0000-000000000000', '0000003F-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000040-0000-0000-0000-000000000000', '00000040-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000041-0000-0000-0000-000000000000', '00000041-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000042-0000-0000-0000-000000000000', '00000042-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000043-0000-0000-0000-000000000000', '00000043-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000044-0000-0000-0000-000000000000', '00000044-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000045-0000-0000-0000-000000000000', '00000045-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000046-0000-0000-0000-000000000000', '00000046-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000047-0000-0000-0000-000000000000', '00000047-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000048-0000-0000-0000-000000000000', '00000048-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000049-0000-0000-0000-000000000000', '00000049-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000004A-0000-0000-0000-000000000000', '0000004A-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000004B-0000-0000-0000-000000000000', '0000004B-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000004C-0000-0000-0000-000000000000', '0000004C-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000004D-0000-0000-0000-000000000000', '0000004D-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000004E-0000-0000-0000-000000000000', '0000004E-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000004F-0000-0000-0000-000000000000', '0000004F-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000050-0000-0000-0000-000000000000', '00000050-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000051-0000-0000-0000-000000000000', '00000051-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000052-0000-0000-0000-000000000000', '00000052-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000053-0000-0000-0000-000000000000', '00000053-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000054-0000-0000-0000-000000000000', '00000054-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000055-0000-0000-0000-000000000000', '00000055-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000056-0000-0000-0000-000000000000', '00000056-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000057-0000-0000-0000-000000000000', '00000057-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000058-0000-0000-0000-000000000000', '00000058-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000059-0000-0000-0000-000000000000', '00000059-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000005A-0000-0000-0000-000000000000', '0000005A-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000005B-0000-0000-0000-000000000000', '0000005B-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000005C-0000-0000-0000-000000000000', '0000005C-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000005D-0000-0000-0000-000000000000', '0000005D-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000005E-0000-0000-0000-000000000000', '0000005E-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000005F-0000-0000-0000-000000000000', '0000005F-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000060-0000-0000-0000-000000000000', '00000060-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000061-0000-0000-0000-000000000000', '00000061-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000062-0000-0000-0000-000000000000', '00000062-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000063-0000-0000-0000-000000000000', '00000063-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000064-0000-0000-0000-000000000000', '00000064-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000065-0000-0000-0000-000000000000', '00000065-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000066-0000-0000-0000-000000000000', '00000066-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000067-0000-0000-0000-000000000000', '00000067-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000068-0000-0000-0000-000000000000', '00000068-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000069-0000-0000-0000-000000000000', '00000069-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000006A-0000-0000-0000-000000000000', '0000006A-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000006B-0000-0000-0000-000000000000', '0000006B-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000006C-0000-0000-0000-000000000000', '0000006C-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000006D-0000-0000-0000-000000000000', '0000006D-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000006E-0000-0000-0000-000000000000', '0000006E-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000006F-0000-0000-0000-000000000000', '0000006F-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000070-0000-0000-0000-000000000000', '00000070-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000071-0000-0000-0000-000000000000', '00000071-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000072-0000-0000-0000-000000000000', '00000072-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000073-0000-0000-0000-000000000000', '00000073-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000074-0000-0000-0000-000000000000', '00000074-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000075-0000-0000-0000-000000000000', '00000075-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000076-0000-0000-0000-000000000000', '00000076-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000077-0000-0000-0000-000000000000', '00000077-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000078-0000-0000-0000-000000000000', '00000078-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000079-0000-0000-0000-000000000000', '00000079-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000007A-0000-0000-0000-000000000000', '0000007A-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000007B-0000-0000-0000-000000000000', '0000007B-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000007C-0000-0000-0000-000000000000', '0000007C-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000007D-0000-0000-0000-000000000000', '0000007D-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000007E-0000-0000-0000-000000000000', '0000007E-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000007F-0000-0000-0000-000000000000', '0000007F-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000080-0000-0000-0000-000000000000', '00000080-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000081-0000-0000-0000-000000000000', '00000081-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000082-0000-0000-0000-000000000000', '00000082-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000083-0000-0000-0000-000000000000', '00000083-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000084-0000-0000-0000-000000000000', '00000084-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000085-0000-0000-0000-000000000000', '00000085-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000086-0000-0000-0000-000000000000', '00000086-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000087-0000-0000-0000-000000000000', '00000087-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000088-0000-0000-0000-000000000000', '00000088-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000089-0000-0000-0000-000000000000', '00000089-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000008A-0000-0000-0000-000000000000', '0000008A-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000008B-0000-0000-0000-000000000000', '0000008B-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000008C-0000-0000-0000-000000000000', '0000008C-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000008D-0000-0000-0000-000000000000', '0000008D-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000008E-0000-0000-0000-000000000000', '0000008E-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('0000008F-0000-0000-0000-000000000000', '0000008F-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000090-0000-0000-0000-000000000000', '00000090-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000091-0000-0000-0000-000000000000', '00000091-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000092-0000-0000-0000-000000000000', '00000092-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000093-0000-0000-0000-000000000000', '00000093-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000094-0000-0000-0000-000000000000', '00000094-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000095-0000-0000-0000-000000000000', '00000095-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000096-0000-0000-0000-000000000000', '00000096-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000097-0000-0000-0000-000000000000', '00000097-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0),
    ('00000098-0000-0000-0000-000000000000', '00000098-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', 1, 0)
GO
-- locale: AOCulture.gf_Reset needs one row for ol_client_id 1 (currency_locale is a .NET culture name)
INSERT INTO [preferences_locale] (preferences_locale_id, ol_client_id, currency_locale, currency_format, date_format, time_format, phone_number_format, phone_number_split_extension, flag_use_no_phone_format, contact_name_display_format, user_name_display_format) VALUES
    ('00000001-0000-0000-0000-000000000000', 1, N'en-US', N'$#,##0.00', N'MM/dd/yyyy', N'hh:mm tt', N'(###) ###-####', 0, 0, N'{firstname} {lastname}', N'{firstname} {lastname}')
GO
-- preferences: the document paths stay empty until frmOtherSettings saves them; the RFP number has a separator,
-- as the new-project page steps only a number's part after one (or a plain number)
INSERT INTO [preferences] (pref_id, ol_client_id, preferences_locale_id, doc_storage_path_win, doc_link_path_win, doc_filename_sequence_number, project_number, rfp_number, project_folder_prefix, project_document_prefix, contact_document_prefix, flag_csi_format, flag_use_tasks_for_time, use_contact_address, use_contact_address_rfp, default_area_unit_of_measure, department) VALUES
    ('00000001-0000-0000-0000-000000000000', 1, '00000001-0000-0000-0000-000000000000', N'', N'', 1, N'1000', N'R-1000', N'', N'', N'', 0, 0, 0, 0, N'SF', N'Department')
GO
INSERT INTO [invoice_defaults] (invoice_defaults_id, ol_client_id, invoice_number, invoices_path_pc, invoice_output_method, payment_terms_days, interest_terms_days, invoice_balance_due, expense_markup, expense_markup_use_percent, slips_require_approval, start_of_week_day_number, timer_round_to_minutes, flag_inv_incmplt_slips_time, flag_inv_incmplt_slips_expense, flag_show_header_footer, billing_eff_target_prcnt) VALUES
    ('00000001-0000-0000-0000-000000000000', 1, N'1000', N'', N'PDF', '00000602-0000-0000-0000-000000000000', NULL, 0, 0, 1, 0, 1, 15, 0, 0, 1, 0)
GO
-- invoice labels the report code looks up by section (Preferences > Billing > Labels changes their text)
INSERT INTO [pref_bill_label] (pref_bill_label_id, rep_section, display_label, paramvalue, sort_order, ol_client_id) VALUES
    ('00000001-0b11-0000-0000-000000000000', N'InvoiceHeaderA', N'Date', N'Date', 1, 1),
    ('00000002-0b11-0000-0000-000000000000', N'InvoiceHeaderA', N'Invoice No', N'Invoice No', 2, 1),
    ('00000003-0b11-0000-0000-000000000000', N'InvoiceHeaderA', N'BALANCE DUE', N'BALANCE DUE', 3, 1),
    ('00000004-0b11-0000-0000-000000000000', N'InvoiceHeaderB', N'INVOICE NUMBER', N'INVOICE NUMBER', 4, 1),
    ('00000005-0b11-0000-0000-000000000000', N'InvoiceHeaderB', N'BALANCE DUE', N'BALANCE DUE', 5, 1),
    ('00000006-0b11-0000-0000-000000000000', N'InvoiceSlips', N'Date', N'Date', 6, 1),
    ('00000007-0b11-0000-0000-000000000000', N'InvoiceSlips', N'Hours', N'Hours', 7, 1),
    ('00000008-0b11-0000-0000-000000000000', N'InvoiceSlips', N'Code', N'Code', 8, 1),
    ('00000009-0b11-0000-0000-000000000000', N'InvoiceOutstanding', N'Outstanding Invoices', N'Outstanding Invoices', 9, 1),
    ('0000000A-0b11-0000-0000-000000000000', N'InvoiceOutstanding', N'Invoice Number', N'Invoice Number', 10, 1),
    ('0000000B-0b11-0000-0000-000000000000', N'InvoiceOutstanding', N'Invoice Date', N'Invoice Date', 11, 1),
    ('0000000C-0b11-0000-0000-000000000000', N'InvoiceOutstanding', N'Invoice Amount', N'Invoice Amount', 12, 1),
    ('0000000D-0b11-0000-0000-000000000000', N'InvoiceOutstanding', N'Paid', N'Paid', 13, 1),
    ('0000000E-0b11-0000-0000-000000000000', N'InvoiceOutstanding', N'Remaining', N'Remaining', 14, 1),
    ('0000000F-0b11-0000-0000-000000000000', N'InvoiceMatrix', N'Remaining', N'Remaining', 15, 1)
GO
INSERT INTO [tax] (tax_id, ol_client_id, tax_label1, tax_label2, rate1_percent, rate2_percent, flat_rate_percent, tax_method, time_slip_rate_is_default, expense_slip_rate_is_default, time_slip_rate_percent, expense_slip_rate_percent, modify_date) VALUES
    ('00000001-0000-0000-0000-000000000000', 1, N'Tax 1', N'Tax 2', 0, 0, 0, N'no_tax', 0, 0, 0, 0, GETDATE())
GO
INSERT INTO [preferences_web] (preferences_web_id, ol_client_id, default_preferences_web_map_id) VALUES
    ('00000001-0000-0000-0000-000000000000', 1, '00001601-0000-0000-0000-000000000000')
GO
INSERT INTO [preferences_user_defaults] (preferences_user_default_id, ol_client_id, auto_assign_workgroup, charge_rate, cost_rate, dpe_salary, dse_salary, use_skype) VALUES
    ('00000001-0000-0000-0000-000000000000', 1, 0, 0, 0, 0, 0, 0)
GO
-- fixed ids: 1 Billable, 2 RFP, 3 Internal (Default.aspx constants, ProjectAddNewProject)
INSERT INTO [pref_project_types] (pref_project_types_id, description, ol_client_id) VALUES
    ('00000001-0000-0000-0000-000000000000', N'Billable', 1),
    ('00000002-0000-0000-0000-000000000000', N'RFP', 1),
    ('00000003-0000-0000-0000-000000000000', N'Internal', 1)
GO
-- fixed ids: 1 milestone, 2 to-do, 3 appointment, 4 submittal, 5 RFI (Calendar hides 4 and 5)
INSERT INTO [event_type] (event_type_id, name, color, sort_order) VALUES
    ('00000001-0000-0000-0000-000000000000', N'Milestone', N'#E46E17', 1),
    ('00000002-0000-0000-0000-000000000000', N'To Do', N'#2F9143', 2),
    ('00000003-0000-0000-0000-000000000000', N'Appointment', N'#3D89C8', 3),
    ('00000004-0000-0000-0000-000000000000', N'Submittal', N'#96C440', 4),
    ('00000005-0000-0000-0000-000000000000', N'RFI', N'#28AAE6', 5)
GO
-- document types; 00000016 is the folder type (Session constant_DocumentTypeFolder)
INSERT INTO [pref_document_type] (pref_document_type_id, ext_type, ext_pc, ext_mac, clc_image_scaled, ol_client_id) VALUES
    ('00000016-0000-0000-0000-000000000000', N'Folder', N'', N'', N'', 1),
    ('00000001-0000-0000-0000-000000000000', N'Word Document', N'doc', N'doc', N'', 1),
    ('00000002-0000-0000-0000-000000000000', N'Excel Workbook', N'xls', N'xls', N'', 1),
    ('00000003-0000-0000-0000-000000000000', N'PDF Document', N'pdf', N'pdf', N'', 1),
    ('00000004-0000-0000-0000-000000000000', N'Image', N'jpg, jpeg, png, gif, bmp, tiff', N'jpg, jpeg, png, gif, bmp, tiff', N'', 1),
    ('00000005-0000-0000-0000-000000000000', N'Text', N'txt', N'txt', N'', 1),
    ('00000006-0000-0000-0000-000000000000', N'E-mail', N'msg', N'eml', N'', 1)
GO
-- The standard invoice template (Reports/Invoice.rpc), the one a project's billing options start with.
INSERT INTO [pref_document_template] (pref_document_template_id, file_title, file_name, is_invoice, is_system_folder, ol_client_id) VALUES
    ('00000001-0000-0000-0000-000000000000', N'Standard Invoice', N'Invoice', 1, 0, 1)
GO
-- the company's default invoice template (Billing > Defaults), which a new project's billing options copy
UPDATE [invoice_defaults] SET invoice_report = '00000001-0000-0000-0000-000000000000' WHERE ol_client_id = 1
GO
INSERT INTO [pref_communication_types] (communication_type_id, description, system_type_id, is_system_type, addflag, sort_order, shuffle, item_image, ol_client_id) VALUES
    ('00000001-0000-0000-0000-000000000000', N'Phone', 1, 1, 1, 1, 0, 0, 1),
    ('00000002-0000-0000-0000-000000000000', N'Mobile', 6, 1, 1, 2, 0, 0, 1),
    ('00000003-0000-0000-0000-000000000000', N'Fax', 2, 1, 1, 3, 0, 0, 1),
    ('00000004-0000-0000-0000-000000000000', N'E-mail', 4, 1, 1, 4, 0, 0, 1),
    ('00000005-0000-0000-0000-000000000000', N'Web Site', 3, 1, 1, 5, 0, 0, 1)
GO
-- value lists (value_lists_values.vl_id is read by number); 0003D61B is the status ProjectSubmittalDetailview gives new submittal events
INSERT INTO [value_lists] (vl_id, description, ol_client_id) VALUES
    (2, N'Contact Types', 1),
    (3, N'Project Types', 1),
    (4, N'Project Member Roles', 1),
    (5, N'Project Contact Roles', 1),
    (6, N'Payment Terms', 1),
    (7, N'Note Types', 1),
    (8, N'Salutations', 1),
    (10, N'States', 1),
    (11, N'Countries', 1),
    (12, N'Submittal Types', 1),
    (14, N'Drawing Status', 1),
    (15, N'Project Function Codes', 1),
    (16, N'Project Profile Codes', 1),
    (17, N'Submittal Status', 1),
    (19, N'Address Tabs', 1),
    (20, N'Contact Check Boxes', 1),
    (21, N'Phone Number Formats', 1),
    (22, N'Web Map URLs', 1),
    (23, N'Submittal Actions', 1),
    (24, N'Misc', 1),
    (26, N'Codes', 1)
GO
INSERT INTO [value_lists_values] (vl_values_id, vl_id, description, name, code, is_active, is_default, is_system, addflag, sort_order, shuffle, ol_client_id) VALUES
    ('00000201-0000-0000-0000-000000000000', 2, N'Client', N'Client', NULL, 1, 1, 1, 1, 1, 0, 1),
    ('00000202-0000-0000-0000-000000000000', 2, N'Consultant', N'Consultant', NULL, 1, 0, 1, 1, 2, 0, 1),
    ('00000203-0000-0000-0000-000000000000', 2, N'Vendor', N'Vendor', NULL, 1, 0, 1, 1, 3, 0, 1),
    ('00000204-0000-0000-0000-000000000000', 2, N'Employee', N'Employee', NULL, 1, 0, 1, 1, 4, 0, 1),
    ('00000001-0000-0000-0000-000000000000', 3, N'Billable', N'Billable', NULL, 1, 1, 1, 1, 1, 0, 1),
    ('00000002-0000-0000-0000-000000000000', 3, N'RFP', N'RFP', NULL, 1, 0, 1, 1, 2, 0, 1),
    ('00000003-0000-0000-0000-000000000000', 3, N'Internal', N'Internal', NULL, 1, 0, 1, 1, 3, 0, 1),
    ('00000401-0000-0000-0000-000000000000', 4, N'Principal', N'Principal', NULL, 1, 1, 1, 1, 1, 0, 1),
    ('00000402-0000-0000-0000-000000000000', 4, N'Project Manager', N'Project Manager', NULL, 1, 0, 1, 1, 2, 0, 1),
    ('00000403-0000-0000-0000-000000000000', 4, N'Designer', N'Designer', NULL, 1, 0, 1, 1, 3, 0, 1),
    ('00000501-0000-0000-0000-000000000000', 5, N'Owner', N'Owner', NULL, 1, 1, 1, 1, 1, 0, 1),
    ('00000502-0000-0000-0000-000000000000', 5, N'Architect', N'Architect', NULL, 1, 0, 1, 1, 2, 0, 1),
    ('00000503-0000-0000-0000-000000000000', 5, N'Contractor', N'Contractor', NULL, 1, 0, 1, 1, 3, 0, 1),
    ('00000601-0000-0000-0000-000000000000', 6, N'15', N'15', NULL, 1, 1, 1, 1, 1, 0, 1),
    ('00000602-0000-0000-0000-000000000000', 6, N'30', N'30', NULL, 1, 0, 1, 1, 2, 0, 1),
    ('00000603-0000-0000-0000-000000000000', 6, N'60', N'60', NULL, 1, 0, 1, 1, 3, 0, 1),
    ('00000701-0000-0000-0000-000000000000', 7, N'General', N'General', NULL, 1, 1, 1, 1, 1, 0, 1),
    ('00000702-0000-0000-0000-000000000000', 7, N'Phone Call', N'Phone Call', NULL, 1, 0, 1, 1, 2, 0, 1),
    ('00000703-0000-0000-0000-000000000000', 7, N'Meeting', N'Meeting', NULL, 1, 0, 1, 1, 3, 0, 1),
    ('00000801-0000-0000-0000-000000000000', 8, N'Mr.', N'Mr.', NULL, 1, 1, 1, 1, 1, 0, 1),
    ('00000802-0000-0000-0000-000000000000', 8, N'Ms.', N'Ms.', NULL, 1, 0, 1, 1, 2, 0, 1),
    ('00000803-0000-0000-0000-000000000000', 8, N'Dr.', N'Dr.', NULL, 1, 0, 1, 1, 3, 0, 1),
    ('00000A01-0000-0000-0000-000000000000', 10, N'CA', N'CA', NULL, 1, 1, 1, 1, 1, 0, 1),
    ('00000A02-0000-0000-0000-000000000000', 10, N'NY', N'NY', NULL, 1, 0, 1, 1, 2, 0, 1),
    ('00000A03-0000-0000-0000-000000000000', 10, N'TX', N'TX', NULL, 1, 0, 1, 1, 3, 0, 1),
    ('00000B01-0000-0000-0000-000000000000', 11, N'USA', N'USA', NULL, 1, 1, 1, 1, 1, 0, 1),
    ('00000B02-0000-0000-0000-000000000000', 11, N'Canada', N'Canada', NULL, 1, 0, 1, 1, 2, 0, 1),
    ('00000C01-0000-0000-0000-000000000000', 12, N'Shop Drawing', N'Shop Drawing', NULL, 1, 1, 1, 1, 1, 0, 1),
    ('00000C02-0000-0000-0000-000000000000', 12, N'Product Data', N'Product Data', NULL, 1, 0, 1, 1, 2, 0, 1),
    ('00000C03-0000-0000-0000-000000000000', 12, N'Sample', N'Sample', NULL, 1, 0, 1, 1, 3, 0, 1),
    ('00000E01-0000-0000-0000-000000000000', 14, N'Draft', N'Draft', NULL, 1, 1, 1, 1, 1, 0, 1),
    ('00000E02-0000-0000-0000-000000000000', 14, N'Issued', N'Issued', NULL, 1, 0, 1, 1, 2, 0, 1),
    ('00000E03-0000-0000-0000-000000000000', 14, N'Approved', N'Approved', NULL, 1, 0, 1, 1, 3, 0, 1),
    ('00000F01-0000-0000-0000-000000000000', 15, N'Architecture', N'Architecture', N'A', 1, 1, 1, 1, 1, 0, 1),
    ('00000F02-0000-0000-0000-000000000000', 15, N'Interiors', N'Interiors', N'I', 1, 0, 1, 1, 2, 0, 1),
    ('00001001-0000-0000-0000-000000000000', 16, N'Residential', N'Residential', N'RES', 1, 1, 1, 1, 1, 0, 1),
    ('00001002-0000-0000-0000-000000000000', 16, N'Commercial', N'Commercial', N'COM', 1, 0, 1, 1, 2, 0, 1),
    ('00001101-0000-0000-0000-000000000000', 17, N'Open', N'Open', NULL, 1, 1, 1, 1, 1, 0, 1),
    ('00001102-0000-0000-0000-000000000000', 17, N'Approved', N'Approved', NULL, 1, 0, 1, 1, 2, 0, 1),
    ('00001103-0000-0000-0000-000000000000', 17, N'Rejected', N'Rejected', NULL, 1, 0, 1, 1, 3, 0, 1),
    ('00001301-0000-0000-0000-000000000000', 19, N'Work', N'Work', NULL, 1, 1, 1, 1, 1, 0, 1),
    ('00001302-0000-0000-0000-000000000000', 19, N'Home', N'Home', NULL, 1, 0, 1, 1, 2, 0, 1),
    ('00001303-0000-0000-0000-000000000000', 19, N'Other', N'Other', NULL, 1, 0, 1, 1, 3, 0, 1),
    ('00001401-0000-0000-0000-000000000000', 20, N'Holiday Card', N'Holiday Card', NULL, 1, 1, 1, 1, 1, 0, 1),
    ('00001402-0000-0000-0000-000000000000', 20, N'Newsletter', N'Newsletter', NULL, 1, 0, 1, 1, 2, 0, 1),
    ('00001501-0000-0000-0000-000000000000', 21, N'(###) ###-####', N'(###) ###-####', NULL, 1, 1, 1, 1, 1, 0, 1),
    ('00001502-0000-0000-0000-000000000000', 21, N'###-###-####', N'###-###-####', NULL, 1, 0, 1, 1, 2, 0, 1),
    ('00001503-0000-0000-0000-000000000000', 21, N'###.###.####', N'###.###.####', NULL, 1, 0, 1, 1, 3, 0, 1),
    ('00001601-0000-0000-0000-000000000000', 22, N'https://maps.google.com/?q=', N'Google Maps', NULL, 1, 1, 1, 1, 1, 0, 1),
    ('00001701-0000-0000-0000-000000000000', 23, N'No Exception Taken', N'No Exception Taken', NULL, 1, 1, 1, 1, 1, 0, 1),
    ('00001702-0000-0000-0000-000000000000', 23, N'Revise and Resubmit', N'Revise and Resubmit', NULL, 1, 0, 1, 1, 2, 0, 1),
    ('00001703-0000-0000-0000-000000000000', 23, N'Rejected', N'Rejected', NULL, 1, 0, 1, 1, 3, 0, 1),
    ('00001801-0000-0000-0000-000000000000', 24, N'Other', N'Other', NULL, 1, 1, 1, 1, 1, 0, 1),
    ('00001A01-0000-0000-0000-000000000000', 26, N'General', N'General', N'01', 1, 1, 1, 1, 1, 0, 1),
    ('0003D61B-0000-0000-0000-000000000000', 17, N'Submitted', N'Submitted', NULL, 1, 0, 1, 1, 9, 0, 1)
GO
-- dashboard panels (home_name values Dashboard.aspx reads) and the Admin user's choice of them
INSERT INTO [home_master] (home_master_id, description, form_name) VALUES
    ('00000001-0000-0000-0000-000000000000', N'TimeExpense', N'TimeExpense'),
    ('00000002-0000-0000-0000-000000000000', N'Appointments', N'Appointments'),
    ('00000003-0000-0000-0000-000000000000', N'ToDo', N'ToDo'),
    ('00000004-0000-0000-0000-000000000000', N'News', N'News'),
    ('00000005-0000-0000-0000-000000000000', N'Contacts', N'Contacts'),
    ('00000006-0000-0000-0000-000000000000', N'Projects', N'Projects'),
    ('00000007-0000-0000-0000-000000000000', N'Invoicing', N'Invoicing'),
    ('00000008-0000-0000-0000-000000000000', N'Profitability', N'Profitability'),
    ('00000009-0000-0000-0000-000000000000', N'Realization', N'Realization'),
    ('0000000A-0000-0000-0000-000000000000', N'AccountsRecievable', N'AccountsRecievable'),
    ('0000000B-0000-0000-0000-000000000000', N'TEChart', N'TEChart'),
    ('0000000C-0000-0000-0000-000000000000', N'Hours', N'Hours'),
    ('0000000D-0000-0000-0000-000000000000', N'ProjecctPerformance', N'ProjecctPerformance')
GO
INSERT INTO [home] (home_id, home_name, home_master_id, user_id, flag_system, ol_client_id) VALUES
    ('00000001-0000-0000-0000-000000000000', N'TimeExpense', '00000001-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', 1, 1),
    ('00000002-0000-0000-0000-000000000000', N'Appointments', '00000002-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', 1, 1),
    ('00000003-0000-0000-0000-000000000000', N'ToDo', '00000003-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', 1, 1),
    ('00000004-0000-0000-0000-000000000000', N'News', '00000004-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', 0, 1),
    ('00000005-0000-0000-0000-000000000000', N'Contacts', '00000005-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', 0, 1),
    ('00000006-0000-0000-0000-000000000000', N'Projects', '00000006-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', 1, 1),
    ('00000007-0000-0000-0000-000000000000', N'Invoicing', '00000007-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', 0, 1),
    ('00000008-0000-0000-0000-000000000000', N'Profitability', '00000008-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', 0, 1),
    ('00000009-0000-0000-0000-000000000000', N'Realization', '00000009-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', 0, 1),
    ('0000000A-0000-0000-0000-000000000000', N'AccountsRecievable', '0000000A-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', 0, 1),
    ('0000000B-0000-0000-0000-000000000000', N'TEChart', '0000000B-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', 0, 1),
    ('0000000C-0000-0000-0000-000000000000', N'Hours', '0000000C-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', 0, 1),
    ('0000000D-0000-0000-0000-000000000000', N'ProjecctPerformance', '0000000D-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', 0, 1)
GO
INSERT INTO [chart_categories] (chart_category_id, name, flag_system, ol_client_id, sort_order, shuffle) VALUES
    ('00000001-0000-0000-0000-000000000000', N'Company', 1, 1, 1, 0)
GO
INSERT INTO [chart] (chart_id, chart_name, chart_category, user_id) VALUES
    ('3B3B98B5-875A-40C0-8699-CFB5E29BA0A7', N'Accounts Receivable', N'Company', NULL),
    ('8F517A2F-664D-493F-8126-39B14DEEB9BE', N'Hours', N'Company', NULL),
    ('DE8315BC-5331-4B88-BAF3-D5A51A4C8D3D', N'Invoiced', N'Company', NULL),
    ('969EA518-5D3C-4FC1-AAF7-629D435A1206', N'Profitability', N'Company', NULL),
    ('1987C174-A270-481B-851C-950A984BC779', N'Realization', N'Company', NULL),
    ('281CD783-2A42-4F31-ADAB-7F29CC6C61CA', N'Time & Expense', N'Company', NULL)
GO
INSERT INTO [chart_series] (series_id, chart_id, series_label, series_sql_query) VALUES
    ('00002811-0000-0000-0000-000000000000', '3B3B98B5-875A-40C0-8699-CFB5E29BA0A7', N'Current', N'SELECT ISNULL(ROUND(SUM(I.invoice_remaining), 2), 0) AS TOTAL FROM invoice I INNER JOIN project P ON I.project_id = P.project_id WHERE I.flag_finalized = 1 AND DATEDIFF(day, I.invoice_date, GETDATE()) BETWEEN 0 AND 30'),
    ('00002812-0000-0000-0000-000000000000', '3B3B98B5-875A-40C0-8699-CFB5E29BA0A7', N'31-60', N'SELECT ISNULL(ROUND(SUM(I.invoice_remaining), 2), 0) AS TOTAL FROM invoice I INNER JOIN project P ON I.project_id = P.project_id WHERE I.flag_finalized = 1 AND DATEDIFF(day, I.invoice_date, GETDATE()) BETWEEN 31 AND 60'),
    ('00002813-0000-0000-0000-000000000000', '3B3B98B5-875A-40C0-8699-CFB5E29BA0A7', N'61-90', N'SELECT ISNULL(ROUND(SUM(I.invoice_remaining), 2), 0) AS TOTAL FROM invoice I INNER JOIN project P ON I.project_id = P.project_id WHERE I.flag_finalized = 1 AND DATEDIFF(day, I.invoice_date, GETDATE()) BETWEEN 61 AND 90'),
    ('00002814-0000-0000-0000-000000000000', '3B3B98B5-875A-40C0-8699-CFB5E29BA0A7', N'>90', N'SELECT ISNULL(ROUND(SUM(I.invoice_remaining), 2), 0) AS TOTAL FROM invoice I INNER JOIN project P ON I.project_id = P.project_id WHERE I.flag_finalized = 1 AND DATEDIFF(day, I.invoice_date, GETDATE()) > 90'),
    ('00002821-0000-0000-0000-000000000000', '8F517A2F-664D-493F-8126-39B14DEEB9BE', N'UnionQuery', N'SELECT CONVERT(varchar(100), MONTH(TE.slip_date)) + ''-'' + CONVERT(varchar(100), YEAR(TE.slip_date)) AS MyMonthName, YEAR(TE.slip_date) AS MyYear, MONTH(TE.slip_date) AS MyMonth FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE TE.slip_type_id = 1 GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date) ORDER BY YEAR(TE.slip_date), MONTH(TE.slip_date)'),
    ('00002822-0000-0000-0000-000000000000', '8F517A2F-664D-493F-8126-39B14DEEB9BE', N'Charge', N'SELECT CONVERT(varchar(100), MONTH(TE.slip_date)) + ''-'' + CONVERT(varchar(100), YEAR(TE.slip_date)) AS MyMonthName, SUM(ISNULL(TE.hours, 0)) AS Hours FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE TE.slip_type_id = 1 AND ISNULL(P.flag_internal, 0) = 0 AND ISNULL(TE.total, 0) <> 0 GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date)'),
    ('00002823-0000-0000-0000-000000000000', '8F517A2F-664D-493F-8126-39B14DEEB9BE', N'No Charge', N'SELECT CONVERT(varchar(100), MONTH(TE.slip_date)) + ''-'' + CONVERT(varchar(100), YEAR(TE.slip_date)) AS MyMonthName, SUM(ISNULL(TE.hours, 0)) AS Hours FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE TE.slip_type_id = 1 AND ISNULL(P.flag_internal, 0) = 0 AND ISNULL(TE.total, 0) = 0 GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date)'),
    ('00002824-0000-0000-0000-000000000000', '8F517A2F-664D-493F-8126-39B14DEEB9BE', N'Internal', N'SELECT CONVERT(varchar(100), MONTH(TE.slip_date)) + ''-'' + CONVERT(varchar(100), YEAR(TE.slip_date)) AS MyMonthName, SUM(ISNULL(TE.hours, 0)) AS Hours FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE TE.slip_type_id = 1 AND ISNULL(P.flag_internal, 0) = 1 GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date)'),
    ('00002831-0000-0000-0000-000000000000', 'DE8315BC-5331-4B88-BAF3-D5A51A4C8D3D', N'Invoiced', N'SELECT CONVERT(varchar(100), MONTH(I.invoice_date)) + ''-'' + CONVERT(varchar(100), YEAR(I.invoice_date)) AS MyMonthName, SUM(ISNULL(I.invoice_amount, 0)) AS Amount FROM invoice I INNER JOIN project P ON I.project_id = P.project_id WHERE I.flag_finalized = 1 GROUP BY YEAR(I.invoice_date), MONTH(I.invoice_date) ORDER BY YEAR(I.invoice_date), MONTH(I.invoice_date)'),
    ('00002841-0000-0000-0000-000000000000', '969EA518-5D3C-4FC1-AAF7-629D435A1206', N'UnionQuery', N'SELECT CONVERT(varchar(100), MONTH(I.invoice_date)) + ''-'' + CONVERT(varchar(100), YEAR(I.invoice_date)) AS MyMonthName, YEAR(I.invoice_date) AS MyYear, MONTH(I.invoice_date) AS MyMonth FROM invoice I INNER JOIN project P ON I.project_id = P.project_id WHERE  I.ol_client_id = 1 AND I.flag_finalized = 1 UNION SELECT CONVERT(varchar(100), MONTH(TE.slip_date)) + ''-'' + CONVERT(varchar(100), YEAR(TE.slip_date)), YEAR(TE.slip_date), MONTH(TE.slip_date) FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE TE.ol_client_id = 1 AND TE.slip_type_id = 1 ORDER BY 2, 3'),
    ('00002842-0000-0000-0000-000000000000', '969EA518-5D3C-4FC1-AAF7-629D435A1206', N'Gross', N'SELECT CONVERT(varchar(100), MONTH(I.invoice_date)) + ''-'' + CONVERT(varchar(100), YEAR(I.invoice_date)) AS MyMonthName, SUM(ISNULL(I.invoice_amount, 0)) AS MyRevenue FROM invoice I INNER JOIN project P ON I.project_id = P.project_id WHERE I.flag_finalized = 1 GROUP BY YEAR(I.invoice_date), MONTH(I.invoice_date)'),
    ('00002843-0000-0000-0000-000000000000', '969EA518-5D3C-4FC1-AAF7-629D435A1206', N'Cost', N'SELECT CONVERT(varchar(100), MONTH(TE.slip_date)) + ''-'' + CONVERT(varchar(100), YEAR(TE.slip_date)) AS MyMonthName, SUM(ISNULL(TE.hours, 0) * ISNULL(TE.cost_rate, 0)) AS TOTALCOST FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE TE.slip_type_id = 1 GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date)'),
    ('00002851-0000-0000-0000-000000000000', '1987C174-A270-481B-851C-950A984BC779', N'UnionQuery', N'SELECT CONVERT(varchar(100), MONTH(TE.slip_date)) + ''-'' + CONVERT(varchar(100), YEAR(TE.slip_date)) AS MyMonthName, YEAR(TE.slip_date) AS MyYear, MONTH(TE.slip_date) AS MyMonth FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE  TE.ol_client_id = 1 AND TE.slip_type_id = 1 GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date) ORDER BY YEAR(TE.slip_date), MONTH(TE.slip_date)'),
    ('00002852-0000-0000-0000-000000000000', '1987C174-A270-481B-851C-950A984BC779', N'Charge', N'SELECT CONVERT(varchar(100), MONTH(TE.slip_date)) + ''-'' + CONVERT(varchar(100), YEAR(TE.slip_date)) AS MyMonthName, CASE WHEN MAX(TotSum) = 0 THEN ROUND (SUM(TE.hours), 3) *100 ELSE  ROUND (SUM(TE.hours)/MAX(TotSum), 3) *100 END  AS EFFICIENCY FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id INNER JOIN (SELECT YEAR(T.slip_date) AS TotYear, MONTH(T.slip_date) AS TotMonth, SUM(ISNULL(T.hours, 0)) AS TotSum FROM time_expense T INNER JOIN project P ON T.project_id = P.project_id WHERE  T.ol_client_id = 1 AND T.slip_type_id = 1 GROUP BY YEAR(T.slip_date), MONTH(T.slip_date)) TS ON TS.TotYear = YEAR(TE.slip_date) AND TS.TotMonth = MONTH(TE.slip_date) WHERE  TE.ol_client_id = 1 AND TE.slip_type_id = 1 AND ISNULL(TE.total, 0) <> 0 GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date)'),
    ('00002853-0000-0000-0000-000000000000', '1987C174-A270-481B-851C-950A984BC779', N'No Charge', N'SELECT CONVERT(varchar(100), MONTH(TE.slip_date)) + ''-'' + CONVERT(varchar(100), YEAR(TE.slip_date)) AS MyMonthName, CASE WHEN MAX(TotSum) = 0 THEN ROUND (SUM(TE.hours), 3) *100 ELSE  ROUND (SUM(TE.hours)/MAX(TotSum), 3) *100 END  AS EFFICIENCY FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id INNER JOIN (SELECT YEAR(T.slip_date) AS TotYear, MONTH(T.slip_date) AS TotMonth, SUM(ISNULL(T.hours, 0)) AS TotSum FROM time_expense T INNER JOIN project P ON T.project_id = P.project_id WHERE  T.ol_client_id = 1 AND T.slip_type_id = 1 GROUP BY YEAR(T.slip_date), MONTH(T.slip_date)) TS ON TS.TotYear = YEAR(TE.slip_date) AND TS.TotMonth = MONTH(TE.slip_date) WHERE  TE.ol_client_id = 1 AND TE.slip_type_id = 1 AND ISNULL(TE.total, 0) = 0 GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date)'),
    ('00002861-0000-0000-0000-000000000000', '281CD783-2A42-4F31-ADAB-7F29CC6C61CA', N'UnionQuery', N'SELECT CONVERT(varchar(100), MONTH(TE.slip_date)) + ''-'' + CONVERT(varchar(100), YEAR(TE.slip_date)) AS MyMonthName, YEAR(TE.slip_date) AS MyYear, MONTH(TE.slip_date) AS MyMonth FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE 1 = 1 GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date) ORDER BY YEAR(TE.slip_date), MONTH(TE.slip_date)'),
    ('00002862-0000-0000-0000-000000000000', '281CD783-2A42-4F31-ADAB-7F29CC6C61CA', N'Charge', N'SELECT CONVERT(varchar(100), MONTH(TE.slip_date)) + ''-'' + CONVERT(varchar(100), YEAR(TE.slip_date)) AS MyMonthName, SUM(ISNULL(TE.total, 0)) AS FEES FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE TE.slip_type_id = 1 AND ISNULL(P.flag_internal, 0) = 0 AND ISNULL(TE.total, 0) <> 0 GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date)'),
    ('00002863-0000-0000-0000-000000000000', '281CD783-2A42-4F31-ADAB-7F29CC6C61CA', N'No Charge', N'SELECT CONVERT(varchar(100), MONTH(TE.slip_date)) + ''-'' + CONVERT(varchar(100), YEAR(TE.slip_date)) AS MyMonthName, SUM(ISNULL(TE.total, 0)) AS FEES FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE TE.slip_type_id = 1 AND ISNULL(P.flag_internal, 0) = 0 AND ISNULL(TE.total, 0) = 0 GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date)'),
    ('00002864-0000-0000-0000-000000000000', '281CD783-2A42-4F31-ADAB-7F29CC6C61CA', N'Internal', N'SELECT CONVERT(varchar(100), MONTH(TE.slip_date)) + ''-'' + CONVERT(varchar(100), YEAR(TE.slip_date)) AS MyMonthName, SUM(ISNULL(TE.total, 0)) AS FEES FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE ISNULL(P.flag_internal, 0) = 1 GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date)'),
    ('00002865-0000-0000-0000-000000000000', '281CD783-2A42-4F31-ADAB-7F29CC6C61CA', N'Reimb. - Expenses', N'SELECT CONVERT(varchar(100), MONTH(TE.slip_date)) + ''-'' + CONVERT(varchar(100), YEAR(TE.slip_date)) AS MyMonthName, SUM(ISNULL(TE.total, 0)) AS FEES FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE TE.slip_type_id = 2 AND ISNULL(TE.flag_reimbursable, 0) = 1 GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date)'),
    ('00002866-0000-0000-0000-000000000000', '281CD783-2A42-4F31-ADAB-7F29CC6C61CA', N'Non-Reimb. - Expenses', N'SELECT CONVERT(varchar(100), MONTH(TE.slip_date)) + ''-'' + CONVERT(varchar(100), YEAR(TE.slip_date)) AS MyMonthName, SUM(ISNULL(TE.total, 0)) AS FEES FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE TE.slip_type_id = 2 AND ISNULL(TE.flag_reimbursable, 0) = 0 GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date)')
GO
-- reports: a small tree (headings have no sql_query); the report pages run ../Reports/<name>.rpt with sql_query
INSERT INTO [report] (report_id, parent_id, name, title, code, base_table_name, sql_query, flag_system, flag_active, flag_public, IsCustom, ol_client_id, sort_order) VALUES
    ('000002A0-0000-0000-0000-000000000000', NULL, N'Billing Reports', N'Billing Reports', N'Billing Reports', NULL, NULL, 1, 1, 1, 0, 1, 1),
    ('000002A1-0000-0000-0000-000000000000', NULL, N'Time & Expense Reports', N'Time & Expense Reports', N'Time & Expense Reports', NULL, NULL, 1, 1, 1, 0, 1, 2),
    ('000002A2-0000-0000-0000-000000000000', NULL, N'Project Reports', N'Project Reports', N'Project Reports', NULL, NULL, 1, 1, 1, 0, 1, 3),
    ('00000001-0000-0000-0000-000000000000', '000002A0-0000-0000-0000-000000000000', N'Collection Report', N'Collection Report', N'Collection Report', N'invoice', N'SELECT CONVERT(varchar(36), I.invoice_id) AS invoice_id, P.project_number, P.project_name, I.invoice_number, I.invoice_date, I.invoice_amount, I.invoice_paid, I.invoice_remaining, I.invoice_date AS INVDATE, (SELECT MAX(T.transaction_date) FROM transaction_table T WHERE T.project_id = I.project_id AND T.flag_payment = 1 AND ISNULL(I.invoice_remaining, 0) = 0) AS PAYDATE, P.status AS STATUS FROM invoice I INNER JOIN project P ON I.project_id = P.project_id WHERE 1 = 1', 1, 1, 1, 0, 1, 1),
    ('00000008-0000-0000-0000-000000000000', '000002A0-0000-0000-0000-000000000000', N'AR Detail Report', N'AR Detail Report', N'AR Detail Report', N'invoice', N'SELECT CONVERT(varchar(36), I.invoice_id) AS invoice_id, P.project_number, P.project_name, I.invoice_number, I.invoice_date, I.invoice_remaining, P.status AS STATUS FROM invoice I INNER JOIN project P ON I.project_id = P.project_id WHERE ISNULL(I.invoice_remaining, 0) <> 0', 1, 1, 1, 0, 1, 2),
    ('00000017-0000-0000-0000-000000000000', '000002A1-0000-0000-0000-000000000000', N'Expense Detail Report', N'Expense Detail Report', N'Expense Detail Report', N'time_expense', N'SELECT CONVERT(varchar(36), TE.time_expense_id) AS time_expense_id, P.project_number, P.project_name, TE.slip_date, TE.description, TE.total FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE TE.slip_type_id = 2', 1, 1, 1, 0, 1, 3),
    ('0000001D-0000-0000-0000-000000000000', '000002A1-0000-0000-0000-000000000000', N'Time Period Expense Report', N'Time Period Expense Report', N'Time Period Expense Report', N'time_expense', N'SELECT CONVERT(varchar(36), TE.time_expense_id) AS time_expense_id, P.project_number, P.project_name, TE.slip_date, TE.hours, TE.total, TE.slip_date AS INVDATE FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE 1 = 1', 1, 1, 1, 0, 1, 4),
    ('00000092-0000-0000-0000-000000000000', '000002A2-0000-0000-0000-000000000000', N'Project Schedule Summary Report', N'Project Schedule Summary Report', N'Project Schedule Summary Report', N'project', N'SELECT CONVERT(varchar(36), P.project_id) AS project_id, P.project_number, P.project_name, P.status, P.department FROM project P WHERE 1 = 1', 1, 1, 1, 0, 1, 5)
GO
-- the list reports that the result lists (ListForms/) print: their rows are the list's ids (NOTEID, DOCID, ...)
INSERT INTO [report] (report_id, parent_id, name, title, code, base_table_name, sql_query, flag_system, flag_active, flag_public, IsCustom, ol_client_id, sort_order) VALUES
    ('0000E101-0000-0000-0000-000000000000', '000002A2-0000-0000-0000-000000000000', N'Note List', N'Note List', N'Note List', N'note', N'SELECT CONVERT(varchar(36), N.note_id) AS NOTEID, N.create_date, P.project_number, P.project_name, N.clc_contact_name, N.note_comment FROM note N LEFT JOIN note_project NP ON NP.note_id = N.note_id LEFT JOIN project P ON P.project_id = NP.project_id WHERE 1 = 1', 1, 1, 1, 0, 1, 20),
    ('0000E102-0000-0000-0000-000000000000', '000002A2-0000-0000-0000-000000000000', N'Document List', N'Document List', N'Document List', N'document', N'SELECT CONVERT(varchar(36), D.document_id) AS DOCID, D.title, D.description, D.file_name, D.clc_file_type, D.create_date FROM document D WHERE 1 = 1', 1, 1, 1, 0, 1, 21),
    ('0000E103-0000-0000-0000-000000000000', '000002A0-0000-0000-0000-000000000000', N'Invoice List', N'Invoice List', N'Invoice List', N'invoice', N'SELECT CONVERT(varchar(36), I.invoice_id) AS INVID, I.invoice_number, I.invoice_date, P.project_number, P.project_name, I.invoice_amount FROM invoice I LEFT JOIN project P ON P.project_id = I.project_id WHERE 1 = 1', 1, 1, 1, 0, 1, 22),
    ('0000E104-0000-0000-0000-000000000000', '000002A2-0000-0000-0000-000000000000', N'Request for Information (RFI) Log', N'Request for Information (RFI) Log', N'Request for Information (RFI) Log', N'rfi', N'SELECT CONVERT(varchar(36), R.rfi_id) AS RFIID, P.project_number, P.project_name, R.description, R.date_received, R.clc_due_date, R.date_returned FROM rfi R LEFT JOIN rfi_project RP ON RP.rfi_id = R.rfi_id LEFT JOIN project P ON P.project_id = RP.project_id WHERE 1 = 1', 1, 1, 1, 0, 1, 23),
    ('0000E105-0000-0000-0000-000000000000', '000002A2-0000-0000-0000-000000000000', N'Submittal List', N'Submittal List', N'Submittal List', N'submittal', N'SELECT CONVERT(varchar(36), S.submittal_id) AS SUBMITTALID, S.submittal_nr, S.clc_event_description, P.project_number, P.project_name, S.date_returned FROM submittal S LEFT JOIN submittal_project SP ON SP.submittal_id = S.submittal_id LEFT JOIN project P ON P.project_id = SP.project_id WHERE 1 = 1', 1, 1, 1, 0, 1, 24),
    ('0000E106-0000-0000-0000-000000000000', '000002A2-0000-0000-0000-000000000000', N'Drawing Register', N'Drawing Register', N'Drawing Register', N'drawing', N'SELECT CONVERT(varchar(36), D.drawing_id) AS DRAWINGID, D.drawing_nr, D.title, D.latest_revision, D.date_issued, P.project_number, P.project_name FROM drawing D LEFT JOIN drawing_project DP ON DP.drawing_id = D.drawing_id LEFT JOIN project P ON P.project_id = DP.project_id WHERE 1 = 1', 1, 1, 1, 0, 1, 25),
    ('0000E107-0000-0000-0000-000000000000', '000002A2-0000-0000-0000-000000000000', N'Task List', N'Task List', N'Task List', N'project_task', N'SELECT CONVERT(varchar(36), T.project_task_id) AS TASKID, P.project_number, P.project_name, PH.phase_name, T.task, T.status FROM project_task T LEFT JOIN project_phase PH ON PH.project_phase_id = T.phase_id LEFT JOIN project P ON P.project_id = T.project_id WHERE 1 = 1', 1, 1, 1, 0, 1, 26),
    ('0000E108-0000-0000-0000-000000000000', '000002A0-0000-0000-0000-000000000000', N'Transaction List', N'Transaction List', N'Transaction List', N'transaction_table', N'SELECT CONVERT(varchar(36), T.trans_id) AS TRANSID, T.trans_no, T.transaction_date, T.clc_contact_name, T.clc_transaction_type, T.amount FROM transaction_table T WHERE 1 = 1', 1, 1, 1, 0, 1, 27);
GO
-- the reports the module pages print by name (lists by their ids CONID, PROJID, EVENTID; cards and statements by user, project, client);
-- 95 and 96 run with the week's first day (DATEFIRST), 28 takes @FromDate/@ToDate and 119 @PROJID (report.PrintReport)
INSERT INTO [report] (report_id, parent_id, name, title, code, base_table_name, sql_query, flag_system, flag_active, flag_public, IsCustom, ol_client_id, sort_order) VALUES
    ('00000D01-0000-0000-0000-000000000000', '000002A2-0000-0000-0000-000000000000', N'Contact List', N'Contact List', N'Contact List', N'contact', N'SELECT CONVERT(varchar(36), C.contact_id) AS CONID, C.last_name AS CONLAST, C.first_name AS CONFIRST, C.contact_name AS CONNAME, C.company_name AS COMPANY, C.contact_type, C.job_title, A.city AS CONCITY, A.state AS CONSTATE, A.zip AS CONZIP, A.tab_number AS TABNO FROM contact C LEFT JOIN address A ON A.contact_id = C.contact_id AND A.mailing_flag = 1 WHERE 1 = 1', 1, 1, 1, 0, 1, 30),
    ('00000D02-0000-0000-0000-000000000000', '000002A0-0000-0000-0000-000000000000', N'Invoice Statement by Client', N'Invoice Statement by Client', N'Invoice Statement by Client', N'invoice', N'SELECT CONVERT(varchar(36), I.invoice_id) AS invoice_id, CONVERT(varchar(36), I.contact_id) AS CONID, C.contact_name AS clc_contact_name, P.project_number AS PROJNO, P.project_name, I.invoice_number AS INVNO, I.invoice_date, I.invoice_amount, I.invoice_paid, I.invoice_remaining FROM invoice I INNER JOIN project P ON I.project_id = P.project_id LEFT JOIN contact C ON C.contact_id = I.contact_id WHERE I.flag_finalized = 1', 1, 1, 1, 0, 1, 31),
    ('00000D03-0000-0000-0000-000000000000', '000002A2-0000-0000-0000-000000000000', N'Project List', N'Project List', N'Project List', N'project', N'SELECT CONVERT(varchar(36), P.project_id) AS PROJID, P.project_number AS PROJNO, P.project_name AS PROJNAME, P.clc_project_type_name AS PROJTYPE, P.clc_project_principle_name AS PRINCLAST, P.clc_project_leader_name AS LEADER, P.clc_contact_name AS CONLAST, C.first_name AS CONFIRST, P.status FROM project P LEFT JOIN contact C ON C.contact_id = P.contact_id WHERE 1 = 1', 1, 1, 1, 0, 1, 32),
    ('00000D04-0000-0000-0000-000000000000', '000002A2-0000-0000-0000-000000000000', N'Event List', N'Event List', N'Event List', N'event', N'SELECT E.event_id AS EVENTID, E.start_datetime, E.name, E.event_type, P.project_number AS clc_project_number, P.project_name AS clc_project_name, (SELECT CASE COUNT(*) WHEN 0 THEN NULL WHEN 1 THEN MAX(A.clc_user_name) ELSE ''[Multiple]'' END FROM event_attendee A WHERE A.event_id = E.event_id AND A.user_id IS NOT NULL) AS clc_assigned_user FROM event E LEFT JOIN project P ON P.project_id = E.project_id WHERE 1 = 1', 1, 1, 1, 0, 1, 33),
    ('00000D05-0000-0000-0000-000000000000', '000002A2-0000-0000-0000-000000000000', N'Note Detail', N'Note Detail', N'Note Detail', N'note', N'SELECT CONVERT(varchar(36), N.note_id) AS NOTEID, N.create_date, N.clc_note_type, N.clc_contact_name, P.project_number, P.project_name, N.note_comment FROM note N LEFT JOIN note_project NP ON NP.note_id = N.note_id LEFT JOIN project P ON P.project_id = NP.project_id WHERE 1 = 1', 1, 1, 1, 0, 1, 34),
    ('00000D06-0000-0000-0000-000000000000', '000002A0-0000-0000-0000-000000000000', N'Invoice Statement', N'Invoice Statement', N'Invoice Statement', N'invoice', N'SELECT CONVERT(varchar(36), I.invoice_id) AS invoice_id, P.project_number AS PROJNO, P.project_name, I.clc_contact_name, I.invoice_number AS INVNO, I.invoice_date, I.invoice_amount, I.invoice_paid, I.invoice_remaining FROM invoice I INNER JOIN project P ON I.project_id = P.project_id WHERE I.flag_finalized = 1', 1, 1, 1, 0, 1, 35),
    ('00000D07-0000-0000-0000-000000000000', '000002A0-0000-0000-0000-000000000000', N'Print Summary', N'Print Summary', N'Print Summary', N'invoice', N'SELECT CONVERT(varchar(36), I.invoice_id) AS invoice_id, P.project_number AS PROJNO, P.project_name, I.invoice_number AS INVNO, I.invoice_amount AS invoiced, I.invoice_paid AS paid, I.invoice_remaining AS due FROM invoice I INNER JOIN project P ON I.project_id = P.project_id WHERE I.flag_finalized = 1', 1, 1, 1, 0, 1, 36),
    ('00000119-0000-0000-0000-000000000000', NULL, N'Project Summary', N'Project Summary', N'Project Summary', N'project_phase', N'SELECT P.project_number AS PROJNO, P.project_name, PH.phase_name, PH.budget_hours, (SELECT SUM(TE.hours) FROM time_expense TE WHERE TE.phase_id = PH.project_phase_id AND TE.slip_type_id = 1) AS actual_hours, (SELECT SUM(TE.total) FROM time_expense TE WHERE TE.phase_id = PH.project_phase_id AND TE.slip_type_id = 1) AS actual_fees, (SELECT SUM(TE.total) FROM time_expense TE WHERE TE.phase_id = PH.project_phase_id AND TE.slip_type_id = 2) AS expenses FROM project_phase PH INNER JOIN project P ON P.project_id = PH.project_id WHERE PH.project_id = @PROJID', 1, 1, 1, 2, 1, 37),
    ('00000095-0000-0000-0000-000000000000', '000002A1-0000-0000-0000-000000000000', N'Time Card', N'Time Card', N'Time Card', N'time_expense', N'SELECT CONVERT(varchar(36), TE.time_expense_id) AS time_expense_id, CONVERT(varchar(36), TE.user_id) AS USERID, U.clc_user_name, TE.slip_date AS SLIPDATE, P.project_number, P.project_name, TE.description, TE.hours, TE.total FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id LEFT JOIN user_table U ON U.user_id = TE.user_id WHERE TE.slip_type_id = 1', 1, 1, 1, 0, 1, 38),
    ('00000096-0000-0000-0000-000000000000', '000002A1-0000-0000-0000-000000000000', N'Expense Card', N'Expense Card', N'Expense Card', N'time_expense', N'SELECT CONVERT(varchar(36), TE.time_expense_id) AS time_expense_id, CONVERT(varchar(36), TE.user_id) AS USERID, U.clc_user_name, TE.slip_date AS SLIPDATE, P.project_number, P.project_name, TE.description, TE.total FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id LEFT JOIN user_table U ON U.user_id = TE.user_id WHERE TE.slip_type_id = 2', 1, 1, 1, 0, 1, 39),
    ('00000028-0000-0000-0000-000000000000', '000002A1-0000-0000-0000-000000000000', N'Employee Performance', N'Employee Performance', N'Employee Performance', N'time_expense', N'SELECT CONVERT(varchar(36), TE.time_expense_id) AS time_expense_id, CONVERT(varchar(36), U.user_id) AS USERID, U.clc_user_name, CASE WHEN ISNULL(P.flag_internal, 0) = 0 AND ISNULL(TE.total, 0) <> 0 THEN TE.hours ELSE 0 END AS chargeable, CASE WHEN ISNULL(P.flag_internal, 0) = 0 AND ISNULL(TE.total, 0) = 0 THEN TE.hours ELSE 0 END AS non_chargeable, CASE WHEN ISNULL(P.flag_internal, 0) = 1 THEN TE.hours ELSE 0 END AS internal, TE.hours AS total_hours FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id INNER JOIN user_table U ON U.user_id = TE.user_id WHERE TE.slip_type_id = 1 AND (@FromDate = '''' OR TE.slip_date >= @FromDate) AND (@ToDate = '''' OR TE.slip_date <= @ToDate)', 1, 1, 1, 0, 1, 40);
GO
-- report categories (the Reports pages of Users and WorkGroups list the reports of one category)
INSERT INTO [report_category] (report_category_id, name) VALUES
    ('000002b0-0000-0000-0000-000000000000', N'Billing'),
    ('000002b1-0000-0000-0000-000000000000', N'Time & Expense'),
    ('000002b2-0000-0000-0000-000000000000', N'Project');
GO
UPDATE [report] SET report_category_id = '000002b0-0000-0000-0000-000000000000' WHERE report_id = '000002A0-0000-0000-0000-000000000000' OR parent_id = '000002A0-0000-0000-0000-000000000000';
UPDATE [report] SET report_category_id = '000002b1-0000-0000-0000-000000000000' WHERE report_id = '000002A1-0000-0000-0000-000000000000' OR parent_id = '000002A1-0000-0000-0000-000000000000';
UPDATE [report] SET report_category_id = '000002b2-0000-0000-0000-000000000000' WHERE report_id = '000002A2-0000-0000-0000-000000000000' OR parent_id = '000002A2-0000-0000-0000-000000000000';
GO
INSERT INTO [security_group_report] (security_group_report_id, security_group_id, report_id, is_allowed, ol_client_id) VALUES
    ('00003001-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '000002A0-0000-0000-0000-000000000000', 1, 1),
    ('00003002-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '000002A1-0000-0000-0000-000000000000', 1, 1),
    ('00003003-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '000002A2-0000-0000-0000-000000000000', 1, 1),
    ('00003004-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', 1, 1),
    ('00003005-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000008-0000-0000-0000-000000000000', 1, 1),
    ('00003006-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000017-0000-0000-0000-000000000000', 1, 1),
    ('00003007-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000001D-0000-0000-0000-000000000000', 1, 1),
    ('00003008-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000092-0000-0000-0000-000000000000', 1, 1),
    ('00003009-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '000002A0-0000-0000-0000-000000000000', 1, 1),
    ('0000300A-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '000002A1-0000-0000-0000-000000000000', 1, 1),
    ('0000300B-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '000002A2-0000-0000-0000-000000000000', 1, 1),
    ('0000300C-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', 1, 1),
    ('0000300D-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000008-0000-0000-0000-000000000000', 1, 1),
    ('0000300E-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000017-0000-0000-0000-000000000000', 1, 1),
    ('0000300F-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '0000001D-0000-0000-0000-000000000000', 1, 1),
    ('00003010-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000092-0000-0000-0000-000000000000', 1, 1)
GO
INSERT INTO [user_security_report] (users_security_report_id, user_id, report_id, is_allowed, is_custom, ol_client_id) VALUES
    ('00003101-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '000002A0-0000-0000-0000-000000000000', 1, 0, 1),
    ('00003102-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '000002A1-0000-0000-0000-000000000000', 1, 0, 1),
    ('00003103-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '000002A2-0000-0000-0000-000000000000', 1, 0, 1),
    ('00003104-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', 1, 0, 1),
    ('00003105-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000008-0000-0000-0000-000000000000', 1, 0, 1),
    ('00003106-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000017-0000-0000-0000-000000000000', 1, 0, 1),
    ('00003107-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '0000001D-0000-0000-0000-000000000000', 1, 0, 1),
    ('00003108-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000092-0000-0000-0000-000000000000', 1, 0, 1)
GO
-- the module print reports above: allowed to the two groups and the administrator, as the seeded reports
INSERT INTO [security_group_report] (security_group_report_id, security_group_id, report_id, is_allowed, ol_client_id) VALUES
    ('00003021-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000D01-0000-0000-0000-000000000000', 1, 1),
    ('00003022-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000D02-0000-0000-0000-000000000000', 1, 1),
    ('00003023-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000D03-0000-0000-0000-000000000000', 1, 1),
    ('00003024-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000D04-0000-0000-0000-000000000000', 1, 1),
    ('00003025-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000D05-0000-0000-0000-000000000000', 1, 1),
    ('00003026-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000D06-0000-0000-0000-000000000000', 1, 1),
    ('00003027-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000D07-0000-0000-0000-000000000000', 1, 1),
    ('00003028-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000119-0000-0000-0000-000000000000', 1, 1),
    ('00003029-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000095-0000-0000-0000-000000000000', 1, 1),
    ('0000302A-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000096-0000-0000-0000-000000000000', 1, 1),
    ('0000302B-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000028-0000-0000-0000-000000000000', 1, 1),
    ('00003031-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000D01-0000-0000-0000-000000000000', 1, 1),
    ('00003032-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000D02-0000-0000-0000-000000000000', 1, 1),
    ('00003033-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000D03-0000-0000-0000-000000000000', 1, 1),
    ('00003034-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000D04-0000-0000-0000-000000000000', 1, 1),
    ('00003035-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000D05-0000-0000-0000-000000000000', 1, 1),
    ('00003036-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000D06-0000-0000-0000-000000000000', 1, 1),
    ('00003037-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000D07-0000-0000-0000-000000000000', 1, 1),
    ('00003038-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000119-0000-0000-0000-000000000000', 1, 1),
    ('00003039-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000095-0000-0000-0000-000000000000', 1, 1),
    ('0000303A-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000096-0000-0000-0000-000000000000', 1, 1),
    ('0000303B-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', '00000028-0000-0000-0000-000000000000', 1, 1)
GO
INSERT INTO [user_security_report] (users_security_report_id, user_id, report_id, is_allowed, is_custom, ol_client_id) VALUES
    ('00003121-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000D01-0000-0000-0000-000000000000', 1, 0, 1),
    ('00003122-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000D02-0000-0000-0000-000000000000', 1, 0, 1),
    ('00003123-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000D03-0000-0000-0000-000000000000', 1, 0, 1),
    ('00003124-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000D04-0000-0000-0000-000000000000', 1, 0, 1),
    ('00003125-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000D05-0000-0000-0000-000000000000', 1, 0, 1),
    ('00003126-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000D06-0000-0000-0000-000000000000', 1, 0, 1),
    ('00003127-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000D07-0000-0000-0000-000000000000', 1, 0, 1),
    ('00003128-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000119-0000-0000-0000-000000000000', 1, 0, 1),
    ('00003129-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000095-0000-0000-0000-000000000000', 1, 0, 1),
    ('0000312A-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000096-0000-0000-0000-000000000000', 1, 0, 1),
    ('0000312B-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', '00000028-0000-0000-0000-000000000000', 1, 0, 1)
GO
-- project defaults copied into new projects (add_flag = 1): phases, job codes, their pairing, milestones
INSERT INTO [pref_phases] (pref_phase_id, pref_project_types_id, description, parent_id, active_flag, add_flag, hourly_flag, allocated, sort_order, shuffle, ol_client_id) VALUES
    ('00000101-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', N'Schematic Design', NULL, 1, 1, 0, 0, 1, 0, 1),
    ('00000102-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', N'Design Development', NULL, 1, 1, 0, 0, 2, 0, 1),
    ('00000103-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', N'Construction Documents', NULL, 1, 1, 0, 0, 3, 0, 1),
    ('00000201-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', N'Proposal', NULL, 1, 1, 0, 0, 4, 0, 1)
GO
INSERT INTO [pref_job_codes] (pref_job_code_id, pref_project_types_id, description, parent_id, active_flag, add_flag, bill_rate, cap_flag, tax_rate_percent, use_tax_rate_1, use_tax_rate_2, sort_order, shuffle, ol_client_id, modify_date) VALUES
    ('00000101-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', N'Principal', NULL, 1, 1, 150, 0, 0, 0, 0, 1, 0, 1, GETDATE()),
    ('00000102-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', N'Project Manager', NULL, 1, 1, 120, 0, 0, 0, 0, 2, 0, 1, GETDATE()),
    ('00000103-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', N'Designer', NULL, 1, 1, 95, 0, 0, 0, 0, 3, 0, 1, GETDATE()),
    ('00000201-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', N'Proposal Preparation', NULL, 1, 1, 0, 0, 0, 0, 0, 4, 0, 1, GETDATE())
GO
INSERT INTO [pref_phases_job_codes] (pref_phase_job_code_id, pref_phase_id, pref_job_code_id, ol_client_id) VALUES
    ('00001011-0000-0000-0000-000000000000', '00000101-0000-0000-0000-000000000000', '00000101-0000-0000-0000-000000000000', 1),
    ('00001012-0000-0000-0000-000000000000', '00000101-0000-0000-0000-000000000000', '00000102-0000-0000-0000-000000000000', 1),
    ('00001013-0000-0000-0000-000000000000', '00000101-0000-0000-0000-000000000000', '00000103-0000-0000-0000-000000000000', 1),
    ('00001021-0000-0000-0000-000000000000', '00000102-0000-0000-0000-000000000000', '00000101-0000-0000-0000-000000000000', 1),
    ('00001022-0000-0000-0000-000000000000', '00000102-0000-0000-0000-000000000000', '00000102-0000-0000-0000-000000000000', 1),
    ('00001023-0000-0000-0000-000000000000', '00000102-0000-0000-0000-000000000000', '00000103-0000-0000-0000-000000000000', 1),
    ('00001031-0000-0000-0000-000000000000', '00000103-0000-0000-0000-000000000000', '00000101-0000-0000-0000-000000000000', 1),
    ('00001032-0000-0000-0000-000000000000', '00000103-0000-0000-0000-000000000000', '00000102-0000-0000-0000-000000000000', 1),
    ('00001033-0000-0000-0000-000000000000', '00000103-0000-0000-0000-000000000000', '00000103-0000-0000-0000-000000000000', 1),
    ('00002011-0000-0000-0000-000000000000', '00000201-0000-0000-0000-000000000000', '00000201-0000-0000-0000-000000000000', 1)
GO
INSERT INTO [pref_milestones] (pref_milestone_id, pref_project_types_id, description, add_flag, sort_order, shuffle, ol_client_id) VALUES
    ('00000101-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', N'Design Review', 1, 1, 0, 1),
    ('00000102-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', N'Permit Submission', 1, 2, 0, 1)
GO
