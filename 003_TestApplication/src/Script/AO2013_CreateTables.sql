-- AO2013_CreateTables.sql: the database the web application, the converter and the conversion tool expect,
-- in plain SQL Server T-SQL. AONewDB runs it batch by batch (batches are separated by lines holding only GO).
--
-- Layout:
--   1. Tables (types: *_id uniqueidentifier unless noted, flags int, dates datetime, amounts float).
--   2. Tables known only from the converter's copy list: their key column only.
--   3. Stored procedures called by the web application (contact check boxes).
--   4. Rows every database needs and the converter never copies: home_master (dashboard panels),
--      chart / chart_series (dashboard charts and their series SQL), report (system reports; the same rows
--      as Script/MasterDB.cdb, which the converter and the web start reload).
--   5. NEW DATABASE ONLY: rows of tables the converter copies from the source database (ol_client,
--      event_type, security_privilege_category, security_privilege, preferences_locale). A conversion gets
--      these rows from its source, so a database created for a conversion should skip this part (it starts
--      at the marker line "-- NEW DATABASE ONLY" below and runs to the end of the file).

-- ====================================================================================================
-- Firm, users and settings
-- ====================================================================================================
-- The firm. minor_version is the schema version: the build part of the web assembly file version.
CREATE TABLE ol_client (
    id uniqueidentifier NOT NULL PRIMARY KEY,
    ol_client_id int,
    major_version int,
    minor_version int,
    company_name varchar(100),
    eff_emp_avg_last_wk float,
    eff_emp_avg_last_yr float,
    eff_control_hrs float,
    eff_threshold float,
    logo varbinary(max)
)
GO
CREATE TABLE user_table (
    user_id uniqueidentifier NOT NULL PRIMARY KEY,
    contact_id uniqueidentifier,
    clc_user_name varchar(255),
    initials varchar(10),
    status varchar(20),
    is_active int,
    is_deleted int,
    is_licensed int,
    todo_look_ahead int,
    ol_client_id int
)
GO
-- Required hours per weekday (req_hours1 = Sunday ... req_hours7 = Saturday).
CREATE TABLE user_hr (
    user_hr_id uniqueidentifier NOT NULL PRIMARY KEY,
    user_id uniqueidentifier,
    req_hours1 float,
    req_hours2 float,
    req_hours3 float,
    req_hours4 float,
    req_hours5 float,
    req_hours6 float,
    req_hours7 float,
    ol_client_id int
)
GO
CREATE TABLE user_contact (
    user_contact_id uniqueidentifier NOT NULL PRIMARY KEY,
    user_id uniqueidentifier,
    contact_id uniqueidentifier,
    ol_client_id int
)
GO
CREATE TABLE user_sync_contact (
    user_sync_contact_id uniqueidentifier NOT NULL PRIMARY KEY,
    contact_id uniqueidentifier,
    user_id uniqueidentifier,
    sync_id_outlook varchar(255),
    sync_id_entourage varchar(255),
    sync_id_apple varchar(255),
    flag_for_search int,
    ol_client_id int
)
GO
CREATE TABLE user_sync_event (
    user_sync_event_id uniqueidentifier NOT NULL PRIMARY KEY,
    event_id int,
    user_id uniqueidentifier,
    sync_id_outlook varchar(255),
    sync_id_entourage varchar(255),
    sync_id_apple varchar(255),
    flag_for_search int,
    ol_client_id int
)
GO
CREATE TABLE user_sync_options (
    user_sync_options_id uniqueidentifier NOT NULL PRIMARY KEY,
    user_id uniqueidentifier,
    mac_contacts_client varchar(50),
    ol_client_id int
)
GO
-- Deleted contacts and events, for the sync clients (event_id: the deleted event, when the item is one).
CREATE TABLE sync_deleted_items (
    sync_deleted_item_id uniqueidentifier NOT NULL PRIMARY KEY,
    ol_client_id int,
    item_type varchar(50),
    sync_id_outlook varchar(255),
    sync_id_entourage varchar(255),
    sync_id_apple varchar(255),
    contact_id uniqueidentifier,
    delete_date datetime,
    user_id uniqueidentifier,
    event_id int
)
GO
-- User settings read and written by gf_GetSettings(user, key) / gf_WriteSettings(user, key, value):
-- one row per (user_id, setting_key). user_id is text because firm-wide keys use the user "".
CREATE TABLE tbl_Systemsettings (
    setting_id uniqueidentifier DEFAULT (newid()) NOT NULL PRIMARY KEY,
    user_id varchar(50),
    setting_key varchar(200),
    setting_value varchar(max)
)
GO
-- Page views written by AOCulture.gf_SaveUserPageView(page, module, name, recordId): module_name is the
-- SecModules name, view_name the page's name, record_id text ("" when the page has no record).
CREATE TABLE user_module_view (
    user_module_view_id uniqueidentifier DEFAULT (newid()) NOT NULL PRIMARY KEY,
    user_id uniqueidentifier,
    module_name varchar(50),
    view_name varchar(200),
    record_id varchar(50),
    page_url varchar(500),
    view_date datetime DEFAULT (getdate()),
    ol_client_id int
)
GO
CREATE TABLE preferences (
    preferences_id uniqueidentifier NOT NULL PRIMARY KEY,
    doc_storage_path_win varchar(500),
    doc_storage_path_mac varchar(500),
    doc_link_path_win varchar(500),
    doc_link_path_mac varchar(500),
    ol_client_id int
)
GO
-- date_format and the number settings are read by the locale helpers (date_format: "MM/DD/YYYY" or "DD/MM/YYYY").
CREATE TABLE preferences_locale (
    preferences_locale_id uniqueidentifier NOT NULL PRIMARY KEY,
    contact_name_display_format varchar(200),
    user_name_display_format varchar(200),
    date_format varchar(20),
    currency_symbol varchar(10),
    decimal_separator varchar(5),
    group_separator varchar(5),
    decimal_places int,
    ol_client_id int
)
GO
CREATE TABLE preferences_printer (
    preferences_printer_id uniqueidentifier NOT NULL PRIMARY KEY,
    standard_paper varchar(20),
    ol_client_id int
)
GO
CREATE TABLE pref_bill_label (
    pref_bill_label_id uniqueidentifier NOT NULL PRIMARY KEY,
    paramvalue varchar(255),
    display_label varchar(255),
    rep_section varchar(100),
    ol_client_id int
)
GO
CREATE TABLE pref_document_template (
    pref_document_template_id uniqueidentifier NOT NULL PRIMARY KEY,
    pref_document_type_id uniqueidentifier,
    clc_file_type_id uniqueidentifier,
    file_path_pc varchar(500),
    file_path_mac varchar(500),
    file_name varchar(255),
    file_title varchar(255),
    parent_id uniqueidentifier,
    file_unc_path varchar(700),
    is_invoice int,
    is_system_file int,
    ol_client_id int
)
GO
CREATE TABLE pref_communication_types (
    communication_type_id uniqueidentifier NOT NULL PRIMARY KEY,
    name varchar(100),
    system_type_id uniqueidentifier,
    ol_client_id int
)
GO
CREATE TABLE communications (
    communication_id uniqueidentifier NOT NULL PRIMARY KEY,
    contact_id uniqueidentifier,
    communication_type_id uniqueidentifier,
    system_type_id uniqueidentifier,
    value varchar(255),
    ol_client_id int
)
GO
CREATE TABLE tax (
    tax_id uniqueidentifier NOT NULL PRIMARY KEY,
    tax_label1 varchar(50),
    tax_label2 varchar(50),
    ol_client_id int
)
GO
CREATE TABLE value_lists (
    value_lists_id uniqueidentifier NOT NULL PRIMARY KEY,
    name varchar(100),
    ol_client_id int
)
GO
CREATE TABLE value_lists_values (
    vl_values_id uniqueidentifier NOT NULL PRIMARY KEY,
    value_lists_id uniqueidentifier,
    description varchar(255),
    sort_order int,
    ol_client_id int
)
GO
CREATE TABLE account_code (
    account_code_id uniqueidentifier NOT NULL PRIMARY KEY,
    name varchar(100),
    ol_client_id int
)
GO
-- ====================================================================================================
-- Security (privilege rows and the array scheme: see the seed part at the end)
-- ====================================================================================================
-- module_name is the Security.SecModules member name (Documents: the DocSec array).
CREATE TABLE security_privilege_category (
    security_privilege_category_id uniqueidentifier NOT NULL PRIMARY KEY,
    name varchar(100),
    module_name varchar(50),
    sort_order int
)
GO
-- Exactly these four columns, in this order: the converter inserts rows without a column list.
CREATE TABLE security_privilege (
    security_privilege_id uniqueidentifier NOT NULL PRIMARY KEY,
    security_privilege_category_id uniqueidentifier,
    name varchar(255),
    code varchar(100)
)
GO
CREATE TABLE security_group (
    security_group_id uniqueidentifier NOT NULL PRIMARY KEY,
    name varchar(100),
    ol_client_id int
)
GO
-- Five columns in this order (inserted without a column list).
CREATE TABLE security_group_privilege (
    security_group_privilege_id uniqueidentifier NOT NULL PRIMARY KEY,
    security_group_id uniqueidentifier,
    security_privilege_id uniqueidentifier,
    is_allowed int,
    ol_client_id int
)
GO
-- Six columns in this order (inserted without a column list).
CREATE TABLE user_security_privilege (
    user_security_privilege_id uniqueidentifier NOT NULL PRIMARY KEY,
    security_privilege_id uniqueidentifier,
    is_allowed int,
    user_id uniqueidentifier,
    ol_client_id int,
    is_custom int
)
GO
CREATE TABLE security_group_report (
    security_group_report_id uniqueidentifier NOT NULL PRIMARY KEY,
    report_id uniqueidentifier,
    security_group_id uniqueidentifier,
    is_allowed int,
    ol_client_id int
)
GO
CREATE TABLE user_security_report (
    users_security_report_id uniqueidentifier NOT NULL PRIMARY KEY,
    report_id uniqueidentifier,
    user_id uniqueidentifier,
    is_allowed int,
    ol_client_id int,
    is_custom int
)
GO
-- ====================================================================================================
-- Contacts
-- ====================================================================================================
-- Column order is read by position (Contact.LoadFromReader): keep it.
CREATE TABLE contact (
    contact_name varchar(255),
    ol_client_id int,
    company_name varchar(100),
    contact_id uniqueidentifier NOT NULL PRIMARY KEY,
    category varchar(100),
    user_id uniqueidentifier,
    terms uniqueidentifier,
    account_number varchar(50),
    job_title varchar(100),
    clc_primarycommunication varchar(255),
    first_name varchar(100),
    last_name varchar(100),
    salutation varchar(50),
    name_suffix varchar(50),
    middle_initial varchar(10),
    clc_flag_active int,
    clc_flag_sync int,
    flag_lock int,
    clc_contact_name_display varchar(255),
    clc_sync_method varchar(50),
    misc_comments varchar(max),
    misc_keywords varchar(max),
    misc_referred varchar(255),
    misc_assignedto uniqueidentifier,
    misc_image varchar(max),
    create_date datetime,
    modify_date datetime,
    created_by_id uniqueidentifier,
    modified_by_id uniqueidentifier,
    clc_flag_billing varchar(50),
    qb_id varchar(100),
    clc_account_balance float,
    contact_type varchar(50),
    old_fmp_id uniqueidentifier,
    qblinkid varchar(100),
    clc_primary_communication varchar(255),
    clc_retainer_balance float
)
GO
-- Column order is read by position (ContactAddressdetails), and the table has no column defaults:
-- SetDefaultValues copies information_schema.columns.column_default, row by row, into typed fields.
CREATE TABLE address (
    mailing_flag int,
    contact_id uniqueidentifier,
    ol_client_id int,
    tab_number int,
    address_id uniqueidentifier NOT NULL PRIMARY KEY,
    address1 varchar(255),
    modify_date datetime,
    billing_flag int,
    zip varchar(20),
    city varchar(100),
    tab_name varchar(100),
    create_date datetime,
    address2 varchar(255),
    directory_flag int,
    sync_flag int,
    first_name varchar(100),
    last_name varchar(100),
    middle_initial varchar(10),
    company_name varchar(100),
    created_by_id uniqueidentifier,
    modified_by_id uniqueidentifier,
    salutation varchar(50),
    country varchar(100),
    state varchar(50),
    qblinkid varchar(100)
)
GO
-- Column order is read by position (ContactMiscellaneousDetails).
CREATE TABLE contact_misc (
    contacts_misc_id uniqueidentifier NOT NULL PRIMARY KEY,
    field_name varchar(255),
    field_value varchar(max),
    sort_order int,
    shuffle int,
    image varchar(max),
    ol_client_id int,
    contact_id uniqueidentifier,
    notes_secure varchar(max)
)
GO
CREATE TABLE contact_checkbox (
    contact_check_box_id uniqueidentifier NOT NULL PRIMARY KEY,
    contact_id uniqueidentifier,
    vl_values_id uniqueidentifier,
    is_selected int,
    is_visible int,
    sort_order int,
    ol_client_id int
)
GO
-- ====================================================================================================
-- Projects
-- ====================================================================================================
CREATE TABLE project (
    project_id uniqueidentifier NOT NULL PRIMARY KEY,
    project_number varchar(50),
    project_name varchar(255),
    status varchar(50),
    department varchar(100),
    principle_id uniqueidentifier,
    project_type_id uniqueidentifier,
    project_type_display varchar(100),
    contact_id uniqueidentifier,
    ol_client_id int,
    clc_project_leader_name varchar(255),
    clc_contact_name varchar(255),
    flag_billable int,
    create_date datetime,
    modify_date datetime
)
GO
CREATE TABLE project_member (
    project_member_id uniqueidentifier NOT NULL PRIMARY KEY,
    project_team_id uniqueidentifier,
    role_id uniqueidentifier,
    ol_client_id int,
    shuffle int,
    sort_order int,
    bill_rate float,
    flag_active int,
    flag_approve_slips int,
    flag_use_for_proposal int,
    user_bio varchar(max),
    user_id uniqueidentifier,
    project_id uniqueidentifier,
    user_photo varchar(max),
    clc_total_amount_time float,
    clc_total_hours_time float,
    clc_total_amount_expense float,
    clc_total_hours_expense float,
    create_date datetime,
    modify_date datetime,
    created_by_id uniqueidentifier,
    modified_by_id uniqueidentifier,
    member_role varchar(100),
    qblinkid varchar(100)
)
GO
CREATE TABLE project_address (
    project_address_id uniqueidentifier NOT NULL PRIMARY KEY,
    project_id uniqueidentifier,
    ol_client_id int,
    project_address1 varchar(255),
    project_address2 varchar(255),
    project_city varchar(100),
    project_status varchar(50),
    project_zip varchar(20),
    project_state varchar(50),
    project_country varchar(100)
)
GO
CREATE TABLE project_award (
    project_award_id uniqueidentifier NOT NULL PRIMARY KEY,
    project_id uniqueidentifier,
    description varchar(max),
    name varchar(255),
    award_year int,
    sort_order int,
    shuffle int,
    ol_client_id int,
    flag_use int,
    award_image varchar(max),
    create_date datetime,
    modify_date datetime,
    create_by_id uniqueidentifier,
    modified_by_id uniqueidentifier
)
GO
CREATE TABLE project_publication (
    project_publication_id uniqueidentifier NOT NULL PRIMARY KEY,
    title varchar(255),
    author varchar(255),
    page_number varchar(50),
    project_id uniqueidentifier,
    url varchar(500),
    publication_year int,
    sort_order int,
    shuffle int,
    ol_client_id int,
    flag_use int,
    publication_name varchar(255),
    description varchar(max),
    create_date datetime,
    modify_date datetime,
    created_by_id uniqueidentifier,
    modified_by_id uniqueidentifier
)
GO
CREATE TABLE project_misc (
    project_misc_id uniqueidentifier NOT NULL PRIMARY KEY,
    project_id uniqueidentifier,
    ol_client_id int,
    completed_year int,
    completion_date datetime,
    construction_cost float,
    construction_measure float,
    description_long varchar(max),
    description_short varchar(max),
    sitework_measurement float,
    start_date datetime,
    misc varchar(max),
    sitework_unit varchar(50),
    construction_unit varchar(50),
    photo_folder_id uniqueidentifier,
    notes_secure varchar(max)
)
GO
CREATE TABLE project_custom_field (
    project_id uniqueidentifier NOT NULL,
    pref_project_custom_field_id uniqueidentifier NOT NULL,
    ol_client_id int,
    field_value varchar(max),
    sort_order int,
    PRIMARY KEY (project_id, pref_project_custom_field_id)
)
GO
-- Phases nest through parent_id; sort_order orders the phases of a project.
CREATE TABLE project_phase (
    project_phase_id uniqueidentifier NOT NULL PRIMARY KEY,
    project_id uniqueidentifier,
    parent_id uniqueidentifier,
    phase_name varchar(255),
    clc_display_phasename varchar(500),
    clc_budget_fees_fixed float,
    clc_tasks_percent float,
    clc_t_bdgt_hrs_compl_tsks float,
    clc_tasks_budget_hours float,
    clc_tasks_percent_estimated float,
    clc_actual_hours float,
    clc_expenses float,
    sort_order int,
    ol_client_id int
)
GO
-- flag_cap: 1 basic services, 0 additional services.
CREATE TABLE project_job_code (
    project_job_code_id uniqueidentifier NOT NULL PRIMARY KEY,
    project_id uniqueidentifier,
    phase_id uniqueidentifier,
    job_code_name varchar(255),
    flag_cap int,
    ol_client_id int
)
GO
-- sort_order orders the tasks of a phase (SETTASKSORT / SP_CORRECTTASKSORT).
CREATE TABLE project_task (
    project_task_id uniqueidentifier NOT NULL PRIMARY KEY,
    project_id uniqueidentifier,
    phase_id uniqueidentifier,
    task varchar(255),
    status varchar(50),
    budget_hours float,
    percent_complete_estimated float,
    sort_order int,
    ol_client_id int
)
GO
CREATE TABLE project_task_user (
    project_task_user_id uniqueidentifier NOT NULL PRIMARY KEY,
    task_id uniqueidentifier,
    user_id uniqueidentifier,
    ol_client_id int
)
GO
CREATE TABLE project_contact (
    project_contact_id uniqueidentifier NOT NULL PRIMARY KEY,
    project_id uniqueidentifier,
    contact_id uniqueidentifier,
    ol_client_id int,
    is_active int
)
GO
-- The billing options of a project; the converter copies them per invoice into invoice_options.
CREATE TABLE project_bill (
    project_bill_id uniqueidentifier NOT NULL PRIMARY KEY,
    project_id uniqueidentifier,
    ol_client_id int,
    charge_status int,
    flag_compound_interest int,
    interest_rate float,
    interest_terms int,
    last_invoice_amount float,
    last_invoice_date datetime,
    last_invoice_no varchar(50),
    payment_terms uniqueidentifier,
    previous_balance float,
    project_balance_adjustment float,
    invoice_method varchar(50),
    flag_cap int,
    hourly_cap_amount float,
    adjustment_type varchar(50),
    adjustment_by varchar(50),
    adjustment_amount float,
    adjustment_apply_to varchar(50),
    adjustment_description varchar(255),
    expense_markup_by varchar(50),
    expense_markup_amount float,
    show_optional_report int,
    flag_include_statement int,
    flag_show_retainer int,
    invoice_report varchar(255),
    invoice_message varchar(max),
    invoice_title varchar(255),
    flag_invoice_msg_top int,
    tax_rate1 float,
    tax_rate2 float,
    unit_cost_size float,
    unit_cost_rate float,
    unit_cost_units varchar(50),
    tax_method int,
    tax_rate_time float,
    tax_rate_exp float,
    flag_invoice_time int,
    flag_invoice_time_showrate int,
    flag_invoice_exp int,
    flag_invoice_time_showhrs int,
    invoice_time_method int,
    invoice_exp_method int,
    invoice_summarize_by int,
    flag_invoice_exp_qtyrate int,
    flag_show_fee_calc int,
    invoice_balance_due int,
    dsedpe_rate float,
    dsedpe_type varchar(50),
    poc_value float,
    poc_percent float,
    poc_fees_clc float,
    invoice_output varchar(50)
)
GO
-- ====================================================================================================
-- Time, billing and transactions
-- ====================================================================================================
-- slip_type_id 1 time, 2 expense; charge_status_id 1 charge, 0 no charge, -1 hold;
-- flag_reimbursable 0 = reimbursable expense, 1 = non-reimbursable (as the slip list updates it);
-- completion_image ../AO_Images/slip_incomplete|complete|approved|draft|billed.png.
CREATE TABLE time_expense (
    time_expense_id uniqueidentifier NOT NULL PRIMARY KEY,
    slip_date datetime,
    project_id uniqueidentifier,
    phase_id uniqueidentifier,
    job_code_id uniqueidentifier,
    task_id uniqueidentifier,
    user_id uniqueidentifier,
    account_code_id uniqueidentifier,
    invoice_id uniqueidentifier,
    hours float,
    bill_rate float,
    cost_rate float,
    total float,
    description varchar(max),
    completion_image varchar(255),
    clc_completion_image varchar(255),
    clc_slip_code varchar(100),
    clc_display_phasename varchar(500),
    clc_display_jobcodename varchar(255),
    clc_display_taskname varchar(255),
    slip_type_id int,
    charge_status_id int,
    flag_reimbursable int,
    flag_employee_reimbursable int,
    flag_employee_paid_out int,
    flag_markup int,
    ol_client_id int,
    create_date datetime,
    modify_date datetime,
    approved_date datetime,
    start_time datetime,
    end_time datetime,
    start_datetime datetime,
    end_datetime datetime,
    created_by_id uniqueidentifier,
    modified_by_id uniqueidentifier,
    qblinkid varchar(100)
)
GO
CREATE TABLE invoice (
    invoice_id uniqueidentifier NOT NULL PRIMARY KEY,
    invoice_number varchar(50),
    invoice_date datetime,
    remit_date datetime,
    project_id uniqueidentifier,
    contact_id uniqueidentifier,
    ol_client_id int,
    invoice_amount float,
    invoice_paid float,
    invoice_remaining float,
    tax_amount1 float,
    tax_amount2 float,
    payment_received float,
    retainer_payment_from float,
    credit_payment float,
    refund_amount float,
    is_legacy_invoice int,
    invoice_title varchar(255),
    invoice_method varchar(50),
    payment_terms uniqueidentifier,
    flag_finalized int,
    flag_fully_paid int,
    created_by_id uniqueidentifier
)
GO
-- sort_order orders the lines of an invoice (SETINVSORT).
CREATE TABLE invoice_lineitems (
    invoice_lineitem_id uniqueidentifier NOT NULL PRIMARY KEY,
    invoice_id uniqueidentifier,
    project_id uniqueidentifier,
    project_phase_id uniqueidentifier,
    ol_client_id int,
    amount float,
    clc_budget_fees_fixed float,
    clc_budget_percent float,
    clc_actual_percent float,
    clc_invoiced_fees_fixed float,
    clc_invoiced_percent float,
    clc_invoiced_fees_remaining float,
    invoice_bill_fees float,
    invoice_bill_percent float,
    flag_show_on_invoice int,
    node_expanded_for_billing int,
    sort_order int
)
GO
-- The billing options of one invoice (same option columns as project_bill).
CREATE TABLE invoice_options (
    invoice_options_id uniqueidentifier NOT NULL PRIMARY KEY,
    invoice_id uniqueidentifier,
    project_id uniqueidentifier,
    ol_client_id int,
    charge_status int,
    flag_compound_interest int,
    interest_rate float,
    interest_terms int,
    last_invoice_amount float,
    last_invoice_date datetime,
    last_invoice_no varchar(50),
    payment_terms uniqueidentifier,
    previous_balance float,
    project_balance_adjustment float,
    invoice_method varchar(50),
    flag_cap int,
    hourly_cap_amount float,
    adjustment_type varchar(50),
    adjustment_by varchar(50),
    adjustment_amount float,
    adjustment_apply_to varchar(50),
    adjustment_description varchar(255),
    expense_markup_by varchar(50),
    expense_markup_amount float,
    show_optional_report int,
    flag_include_statement int,
    flag_show_retainer int,
    invoice_report varchar(255),
    invoice_message varchar(max),
    invoice_title varchar(255),
    flag_invoice_msg_top int,
    tax_rate1 float,
    tax_rate2 float,
    unit_cost_size float,
    unit_cost_rate float,
    unit_cost_units varchar(50),
    tax_method int,
    tax_rate_time float,
    tax_rate_exp float,
    flag_invoice_time int,
    flag_invoice_time_showrate int,
    flag_invoice_exp int,
    flag_invoice_time_showhrs int,
    invoice_time_method int,
    invoice_exp_method int,
    invoice_summarize_by int,
    flag_invoice_exp_qtyrate int,
    flag_show_fee_calc int,
    invoice_balance_due int,
    dsedpe_rate float,
    dsedpe_type varchar(50),
    poc_value float,
    poc_percent float,
    poc_fees_clc float,
    invoice_output varchar(50)
)
GO
CREATE TABLE transaction_table (
    trans_id uniqueidentifier NOT NULL PRIMARY KEY,
    trans_no int,
    contact_id uniqueidentifier,
    project_id uniqueidentifier,
    transaction_date datetime,
    flag_payment_to_retainer int,
    flag_payment_from_retainer int,
    amount float,
    ol_client_id int,
    create_date datetime
)
GO
-- trans_type: Payment, Overpayment, Refund, Credit, Retainer.
CREATE TABLE transaction_items (
    trans_item_id uniqueidentifier NOT NULL PRIMARY KEY,
    trans_id uniqueidentifier,
    trans_type varchar(50),
    amount float,
    project_id uniqueidentifier,
    ol_client_id int,
    flag_retainer_refund int,
    notes varchar(max),
    invoice_id uniqueidentifier,
    invoice_id_on uniqueidentifier
)
GO
-- ====================================================================================================
-- Calendar
-- ====================================================================================================
-- event_id is an int IDENTITY; the 45 columns are in the order the converter copies them into event_temp.
CREATE TABLE event (
    ol_client_id int,
    create_date datetime,
    all_day_event int,
    event_id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    csi_id uniqueidentifier,
    duration float,
    end_time datetime,
    event_date datetime,
    description varchar(max),
    name varchar(255),
    user_ids varchar(max),
    start_time datetime,
    start_datetime datetime,
    submittal_id uniqueidentifier,
    task_id uniqueidentifier,
    modify_date datetime,
    project_id uniqueidentifier,
    event_type_id uniqueidentifier,
    end_datetime datetime,
    created_by_id uniqueidentifier,
    modified_by_id uniqueidentifier,
    rfi_id uniqueidentifier,
    clc_duration float,
    clc_project_name_full varchar(255),
    clc_user varchar(255),
    clc_project_name varchar(255),
    clc_project_number varchar(50),
    clc_assigned_user varchar(255),
    clc_assigned_contact varchar(255),
    flag_repeating_event int,
    flag_all_day_event int,
    flag_progress_done int,
    clc_flag_outlook int,
    clc_eventstatus varchar(50),
    event_type varchar(100),
    pref_milestone_id uniqueidentifier,
    event_recurrence_id uniqueidentifier,
    progress_done_date datetime,
    clc_event_conflict int,
    csi_description varchar(255),
    sort_order int,
    comments varchar(max),
    GUIDevent_id uniqueidentifier
)
GO
-- Same as event: the converter copies event into it, drops event and renames event_temp to event.
CREATE TABLE event_temp (
    ol_client_id int,
    create_date datetime,
    all_day_event int,
    event_id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    csi_id uniqueidentifier,
    duration float,
    end_time datetime,
    event_date datetime,
    description varchar(max),
    name varchar(255),
    user_ids varchar(max),
    start_time datetime,
    start_datetime datetime,
    submittal_id uniqueidentifier,
    task_id uniqueidentifier,
    modify_date datetime,
    project_id uniqueidentifier,
    event_type_id uniqueidentifier,
    end_datetime datetime,
    created_by_id uniqueidentifier,
    modified_by_id uniqueidentifier,
    rfi_id uniqueidentifier,
    clc_duration float,
    clc_project_name_full varchar(255),
    clc_user varchar(255),
    clc_project_name varchar(255),
    clc_project_number varchar(50),
    clc_assigned_user varchar(255),
    clc_assigned_contact varchar(255),
    flag_repeating_event int,
    flag_all_day_event int,
    flag_progress_done int,
    clc_flag_outlook int,
    clc_eventstatus varchar(50),
    event_type varchar(100),
    pref_milestone_id uniqueidentifier,
    event_recurrence_id uniqueidentifier,
    progress_done_date datetime,
    clc_event_conflict int,
    csi_description varchar(255),
    sort_order int,
    comments varchar(max),
    GUIDevent_id uniqueidentifier
)
GO
CREATE TABLE event_attendee (
    event_attendee_id uniqueidentifier NOT NULL PRIMARY KEY,
    event_id int,
    user_id uniqueidentifier,
    contact_id uniqueidentifier,
    description varchar(max),
    clc_user_name varchar(255),
    ol_client_id int,
    clc_event_conflict int
)
GO
CREATE TABLE event_document (
    event_document_id uniqueidentifier NOT NULL PRIMARY KEY,
    event_id int,
    document_id uniqueidentifier,
    ol_client_id int
)
GO
CREATE TABLE event_recurrence (
    event_recurrence_id uniqueidentifier NOT NULL PRIMARY KEY
)
GO
CREATE TABLE event_type (
    event_type_id uniqueidentifier NOT NULL PRIMARY KEY,
    name varchar(100),
    ol_client_id int
)
GO
-- ====================================================================================================
-- Documents
-- ====================================================================================================
CREATE TABLE document (
    document_id uniqueidentifier NOT NULL PRIMARY KEY,
    create_date datetime,
    modify_date datetime,
    document_date datetime,
    pref_document_type_id uniqueidentifier,
    pref_document_template_id uniqueidentifier,
    description varchar(max),
    title varchar(255),
    record_type varchar(50),
    parent_id uniqueidentifier,
    sort_order int,
    ol_client_id int,
    sequence_nr int,
    last_viewed_by_id uniqueidentifier,
    source varchar(255),
    proposal_use_flag int,
    last_viewed_date datetime,
    default_contact_id uniqueidentifier,
    clc_file_type_id uniqueidentifier,
    clc_file_type varchar(50),
    created_by_id uniqueidentifier,
    zip_password varchar(100),
    modified_by_id uniqueidentifier,
    clc_project_number varchar(50),
    clc_project_name varchar(255),
    clc_contact_name varchar(255),
    clc_project_id uniqueidentifier,
    clc_file_ext varchar(20),
    clc_file_size float,
    clc_project_name_full varchar(255),
    shuffle int,
    document_status varchar(50),
    doc_path varchar(1000),
    is_folder int,
    is_link int,
    create_key varchar(100),
    file_name varchar(255),
    is_email int,
    use_v9filepath int,
    is_attachment int,
    clc_project_folder varchar(255),
    lock_status int,
    file_storage_structure varchar(1000),
    flag_use int,
    temp_internal int,
    file_unc_path varchar(700),
    clc_file_type_icon varchar(255)
)
GO
CREATE TABLE document_project (
    document_project_id uniqueidentifier NOT NULL PRIMARY KEY,
    document_id uniqueidentifier,
    project_id uniqueidentifier,
    ol_client_id int
)
GO
CREATE TABLE document_contact (
    document_contact_id uniqueidentifier NOT NULL PRIMARY KEY,
    document_id uniqueidentifier,
    contact_id uniqueidentifier,
    ol_client_id int
)
GO
CREATE TABLE drawing_contact (
    drawing_contact_id uniqueidentifier NOT NULL PRIMARY KEY,
    drawing_id uniqueidentifier,
    contact_id uniqueidentifier,
    ol_client_id int
)
GO
CREATE TABLE note_contact (
    note_contact_id uniqueidentifier NOT NULL PRIMARY KEY,
    note_id uniqueidentifier,
    contact_id uniqueidentifier,
    ol_client_id int
)
GO
CREATE TABLE rfi_contact (
    rfi_contact_id uniqueidentifier NOT NULL PRIMARY KEY,
    rfi_id uniqueidentifier,
    contact_id uniqueidentifier,
    ol_client_id int
)
GO
CREATE TABLE submittal_contact (
    submittal_contact_id uniqueidentifier NOT NULL PRIMARY KEY,
    submittal_id uniqueidentifier,
    contact_id uniqueidentifier,
    ol_client_id int
)
GO
-- ====================================================================================================
-- Home page, charts and reports
-- ====================================================================================================
-- The dashboard panels; the converter gives every user one home row per home_master row.
CREATE TABLE home_master (
    home_master_id uniqueidentifier NOT NULL PRIMARY KEY,
    form_name varchar(50)
)
GO
-- flag_system 1 = the panel is shown.
CREATE TABLE home (
    home_id uniqueidentifier NOT NULL PRIMARY KEY,
    home_name varchar(50),
    home_master_id uniqueidentifier,
    user_id uniqueidentifier,
    flag_system int,
    ol_client_id int
)
GO
CREATE TABLE chart (
    chart_id uniqueidentifier NOT NULL PRIMARY KEY,
    chart_name varchar(100)
)
GO
-- One row per series of a chart; series_sql_query is run after the page splices its filters into it.
CREATE TABLE chart_series (
    chart_id uniqueidentifier,
    series_sql_query varchar(max),
    series_label varchar(100),
    chart_series_id uniqueidentifier NOT NULL PRIMARY KEY
)
GO
-- Saved chart filters, one row per user, form and chart.
CREATE TABLE ChartFilters (
    chart_filter_id uniqueidentifier NOT NULL PRIMARY KEY,
    user_id uniqueidentifier,
    form_name varchar(50),
    chart_id uniqueidentifier,
    filter_range varchar(50),
    dateFrom datetime,
    dateTo datetime,
    flagExcludeCurMonth int,
    userfilter varchar(max),
    departmentfilter varchar(max),
    flagActiveProjects int,
    ChargeStatus int,
    reimbStatus int,
    ol_client_id int
)
GO
-- Column order matters: the system rows are reloaded from MasterDB.cdb by position.
CREATE TABLE report (
    report_id uniqueidentifier NOT NULL PRIMARY KEY,
    ol_client_id int,
    name varchar(255),
    description varchar(max),
    sort_order int,
    code varchar(100),
    user_id uniqueidentifier,
    report_type varchar(50),
    flag_default int,
    query_select varchar(max),
    query_from varchar(max),
    query_where varchar(max),
    query_order varchar(max),
    parent_id uniqueidentifier,
    query_order_display varchar(max),
    base_table_name varchar(100),
    flag_system int,
    output_format varchar(50),
    preview_image varchar(255),
    report_category_id uniqueidentifier,
    header_path varchar(500),
    footer_path varchar(500),
    title varchar(255),
    sql_query varchar(max),
    tab_id uniqueidentifier,
    tab_msg varchar(max),
    mreports_param01 varchar(max),
    mreports_param02 varchar(max),
    mreports_param03 varchar(max),
    mreports_param04 varchar(max),
    mreports_param05 varchar(max),
    mreports_param06 varchar(max),
    mreports_param07 varchar(max),
    mreports_param08 varchar(max),
    mreports_param09 varchar(max),
    embedded_eval varchar(max),
    find_array_nrelements int,
    find_array_nrrecords int,
    foundset_size int,
    foundset_pks varchar(max),
    foundset_use int,
    report_file_join_id uniqueidentifier,
    flag_public int,
    find_array varchar(max),
    find_array_dataproviders varchar(max),
    shuffle int,
    flag_active int,
    IsCustom int
)
GO
-- ====================================================================================================
-- Tables known only from the converter's copy list (AOConvertMain.StartConversion): key column only.
-- ====================================================================================================
CREATE TABLE accounting (accounting_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE AOSTable (AOSTable_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE calendar_category (calendar_category_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE dev (dev_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE document_access (document_access_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE document_security (document_security_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE document_security_group (document_security_group_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE drawing (drawing_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE drawing_document (drawing_document_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE drawing_project (drawing_project_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE email (email_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE email_attachment (email_attachment_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE file_assets (file_assets_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE home_elements (home_elements_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE home_master_items (home_master_items_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE home_master_tabs (home_master_tabs_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE import_destination (import_destination_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE import_source (import_source_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE import_template (import_template_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE invoice_defaults (invoice_defaults_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE note (note_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE note_document (note_document_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE note_project (note_project_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE pref_address_tab (pref_address_tab_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE pref_contact_custom_checkbox (pref_contact_custom_checkbox_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE pref_document_template_filter (pref_document_template_filter_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE pref_document_type (pref_document_type_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE pref_job_codes (pref_job_codes_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE pref_milestones (pref_milestone_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE pref_note_type (pref_note_type_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE pref_phases (pref_phases_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE pref_phases_job_codes (pref_phases_job_codes_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE pref_project_custom_field (pref_project_custom_field_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE pref_project_team (pref_project_team_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE pref_project_team_member (pref_project_team_member_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE pref_project_types (pref_project_types_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE pref_task (pref_task_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE pref_task_type (pref_task_type_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE pref_task_user (pref_task_user_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE preferences_tree (preferences_tree_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE preferences_user (preferences_user_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE preferences_user_defaults (preferences_user_defaults_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE preferences_web (preferences_web_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE project_function_codes (project_function_codes_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE project_phase_job_code (project_phase_job_code_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE project_profile_code (project_profile_code_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE project_task_contact (project_task_contact_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE project_task_type (project_task_type_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE QBProjectAccounts (QBProjectAccounts_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE report_category (report_category_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE report_file (report_file_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE report_file_join (report_file_join_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE report_param_values (report_param_values_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE report_params (report_params_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE report_pref (report_pref_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE report_tab_param (report_tab_param_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE report_tabs (report_tabs_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE rfi (rfi_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE rfi_project (rfi_project_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE search_criteria (search_criteria_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE search_parameters (search_parameters_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE slider_user (slider_user_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE submittal (submittal_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE submittal_project (submittal_project_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE submittal_status_history (submittal_status_history_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE temp_user_document_project_folder (temp_user_document_project_folder_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE temp_user_document_project_folder_filtered (temp_user_document_project_folder_filtered_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE temp_user_document_project_folder_tree (temp_user_document_project_folder_tree_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE tmp_time_expense_summary (tmp_time_expense_summary_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE tmp_user_document_project_folder (tmp_user_document_project_folder_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE tmp_user_document_project_folder_filtered (tmp_user_document_project_folder_filtered_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE tmp_user_document_project_folder_tree (tmp_user_document_project_folder_tree_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE user_chart_categories (user_chart_categories_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE user_document_filter (user_document_filter_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE user_document_filter_params (user_document_filter_params_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE user_home_master_items (user_home_master_items_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE user_list_filter (user_list_filter_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE user_pref_document_template_filter (user_pref_document_template_filter_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE user_stats (user_stats_id uniqueidentifier NOT NULL PRIMARY KEY)
CREATE TABLE user_sync_email (user_sync_email_id uniqueidentifier NOT NULL PRIMARY KEY)
GO
-- ====================================================================================================
-- Stored procedures of the web application (Contact.InsertCheckBoxDetails / UpdateCheckBoxDetails).
-- ====================================================================================================
CREATE PROCEDURE sp_ContactCheckBox_INS_byPK
    @contact_check_box_id uniqueidentifier,
    @contact_id uniqueidentifier,
    @is_selected int,
    @is_visible int,
    @ol_client_id int,
    @sort_order int,
    @vl_values_id uniqueidentifier
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO contact_checkbox (contact_check_box_id, contact_id, vl_values_id, is_selected, is_visible, sort_order, ol_client_id)
    VALUES (@contact_check_box_id, @contact_id, @vl_values_id, @is_selected, @is_visible, @sort_order, @ol_client_id)
END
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
BEGIN
    SET NOCOUNT ON
    UPDATE contact_checkbox
    SET contact_id = @contact_id, vl_values_id = @vl_values_id, is_selected = @is_selected,
        is_visible = @is_visible, sort_order = @sort_order, ol_client_id = @ol_client_id
    WHERE contact_check_box_id = @contact_check_box_id
END
GO
-- ====================================================================================================
-- Dashboard panels (home names the dashboard reads; the converter copies them into home per user).
-- ====================================================================================================
INSERT INTO home_master (home_master_id, form_name) VALUES ('00000001-0000-0000-0000-000000000000', 'TimeExpense')
INSERT INTO home_master (home_master_id, form_name) VALUES ('00000002-0000-0000-0000-000000000000', 'Appointments')
INSERT INTO home_master (home_master_id, form_name) VALUES ('00000003-0000-0000-0000-000000000000', 'ToDo')
INSERT INTO home_master (home_master_id, form_name) VALUES ('00000004-0000-0000-0000-000000000000', 'News')
INSERT INTO home_master (home_master_id, form_name) VALUES ('00000005-0000-0000-0000-000000000000', 'Contacts')
INSERT INTO home_master (home_master_id, form_name) VALUES ('00000006-0000-0000-0000-000000000000', 'Projects')
INSERT INTO home_master (home_master_id, form_name) VALUES ('00000007-0000-0000-0000-000000000000', 'Invoicing')
INSERT INTO home_master (home_master_id, form_name) VALUES ('00000008-0000-0000-0000-000000000000', 'Profitability')
INSERT INTO home_master (home_master_id, form_name) VALUES ('00000009-0000-0000-0000-000000000000', 'Realization')
INSERT INTO home_master (home_master_id, form_name) VALUES ('0000000A-0000-0000-0000-000000000000', 'AccountsRecievable')
INSERT INTO home_master (home_master_id, form_name) VALUES ('0000000B-0000-0000-0000-000000000000', 'TEChart')
INSERT INTO home_master (home_master_id, form_name) VALUES ('0000000C-0000-0000-0000-000000000000', 'Hours')
INSERT INTO home_master (home_master_id, form_name) VALUES ('0000000D-0000-0000-0000-000000000000', 'ProjecctPerformance')
GO
-- ============================================================================================
-- Dashboard charts. The pages read chart.chart_id, chart.chart_name, chart_series.series_sql_query,
-- chart_series.series_label and pick each series by its label. Before running a series they splice their
-- filters into it by replacing text (case-sensitive, every occurrence), so each stored query:
--   * has exactly one upper-case WHERE (the profitability union query: one per branch), directly after its
--     FROM / JOIN clauses and followed by a condition, and no other upper-case "WHERE" anywhere;
--   * uses the aliases the splices name: TE = time_expense, I = invoice, P = project;
--   * returns MyMonthName (month/year text, e.g. '3/2025') ordered by year and month, and the value column the
--     page reads: FEES (time & expense), Hours (hours), MyRevenue / TOTALCOST (profitability), Amount
--     (invoicing), TOTAL (accounts receivable), EFFICIENCY (realization, percent);
--   * keeps the exact texts some splices look for: "WHERE  I.ol_client_id = 1 AND" and
--     "WHERE TE.ol_client_id = 1 AND" (profitability UnionQuery), "WHERE  TE.ol_client_id = 1" (realization).
-- A series' months are always a subset of its chart's UnionQuery months (same joins and conditions).
-- "Internal" = slips of projects whose project_type_display is 'Internal'; expenses with
-- flag_reimbursable 0 are reimbursable (as the slip list sets the flag).
-- Time & expense: time series FEES = hours x bill rate, expense series FEES = slip total.
-- Hours: every series returns Hours and FEES, both the hours (the page reads the Internal series through FEES).
-- Profitability: MyRevenue = finalized invoice amounts, TOTALCOST = hours x cost rate of all slips.
-- Accounts receivable: TOTAL = remaining amount of finalized invoices, by age of the invoice date in days.
-- Realization: EFFICIENCY = percent of the month's time-slip hours charged (Charge) and not charged (No Charge).
-- ============================================================================================
INSERT INTO chart (chart_id, chart_name) VALUES ('281CD783-2A42-4F31-ADAB-7F29CC6C61CA', 'Time & Expense')
INSERT INTO chart_series (chart_series_id, chart_id, series_label, series_sql_query) VALUES (newid(), '281CD783-2A42-4F31-ADAB-7F29CC6C61CA', 'UnionQuery',
    'SELECT CONVERT(varchar(2), MONTH(TE.slip_date)) + ''/'' + CONVERT(varchar(4), YEAR(TE.slip_date)) AS MyMonthName FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE TE.ol_client_id = 1 AND TE.slip_date IS NOT NULL GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date) ORDER BY YEAR(TE.slip_date), MONTH(TE.slip_date)')
INSERT INTO chart_series (chart_series_id, chart_id, series_label, series_sql_query) VALUES (newid(), '281CD783-2A42-4F31-ADAB-7F29CC6C61CA', 'Charge',
    'SELECT CONVERT(varchar(2), MONTH(TE.slip_date)) + ''/'' + CONVERT(varchar(4), YEAR(TE.slip_date)) AS MyMonthName, ISNULL(SUM(ISNULL(TE.hours, 0) * ISNULL(TE.bill_rate, 0)), 0) AS FEES FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE TE.ol_client_id = 1 AND TE.slip_type_id = 1 AND TE.charge_status_id = 1 AND ISNULL(P.project_type_display, '''') <> ''Internal'' AND TE.slip_date IS NOT NULL GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date) ORDER BY YEAR(TE.slip_date), MONTH(TE.slip_date)')
INSERT INTO chart_series (chart_series_id, chart_id, series_label, series_sql_query) VALUES (newid(), '281CD783-2A42-4F31-ADAB-7F29CC6C61CA', 'No Charge',
    'SELECT CONVERT(varchar(2), MONTH(TE.slip_date)) + ''/'' + CONVERT(varchar(4), YEAR(TE.slip_date)) AS MyMonthName, ISNULL(SUM(ISNULL(TE.hours, 0) * ISNULL(TE.bill_rate, 0)), 0) AS FEES FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE TE.ol_client_id = 1 AND TE.slip_type_id = 1 AND TE.charge_status_id = 0 AND ISNULL(P.project_type_display, '''') <> ''Internal'' AND TE.slip_date IS NOT NULL GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date) ORDER BY YEAR(TE.slip_date), MONTH(TE.slip_date)')
INSERT INTO chart_series (chart_series_id, chart_id, series_label, series_sql_query) VALUES (newid(), '281CD783-2A42-4F31-ADAB-7F29CC6C61CA', 'Internal',
    'SELECT CONVERT(varchar(2), MONTH(TE.slip_date)) + ''/'' + CONVERT(varchar(4), YEAR(TE.slip_date)) AS MyMonthName, ISNULL(SUM(ISNULL(TE.hours, 0) * ISNULL(TE.bill_rate, 0)), 0) AS FEES FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE TE.ol_client_id = 1 AND TE.slip_type_id = 1 AND P.project_type_display = ''Internal'' AND TE.slip_date IS NOT NULL GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date) ORDER BY YEAR(TE.slip_date), MONTH(TE.slip_date)')
INSERT INTO chart_series (chart_series_id, chart_id, series_label, series_sql_query) VALUES (newid(), '281CD783-2A42-4F31-ADAB-7F29CC6C61CA', 'Reimb. - Expenses',
    'SELECT CONVERT(varchar(2), MONTH(TE.slip_date)) + ''/'' + CONVERT(varchar(4), YEAR(TE.slip_date)) AS MyMonthName, ISNULL(SUM(ISNULL(TE.total, 0)), 0) AS FEES FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE TE.ol_client_id = 1 AND TE.slip_type_id = 2 AND ISNULL(TE.flag_reimbursable, 0) = 0 AND TE.slip_date IS NOT NULL GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date) ORDER BY YEAR(TE.slip_date), MONTH(TE.slip_date)')
INSERT INTO chart_series (chart_series_id, chart_id, series_label, series_sql_query) VALUES (newid(), '281CD783-2A42-4F31-ADAB-7F29CC6C61CA', 'Non-Reimb. - Expenses',
    'SELECT CONVERT(varchar(2), MONTH(TE.slip_date)) + ''/'' + CONVERT(varchar(4), YEAR(TE.slip_date)) AS MyMonthName, ISNULL(SUM(ISNULL(TE.total, 0)), 0) AS FEES FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE TE.ol_client_id = 1 AND TE.slip_type_id = 2 AND TE.flag_reimbursable = 1 AND TE.slip_date IS NOT NULL GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date) ORDER BY YEAR(TE.slip_date), MONTH(TE.slip_date)')
GO
INSERT INTO chart (chart_id, chart_name) VALUES ('8F517A2F-664D-493F-8126-39B14DEEB9BE', 'Hours')
INSERT INTO chart_series (chart_series_id, chart_id, series_label, series_sql_query) VALUES (newid(), '8F517A2F-664D-493F-8126-39B14DEEB9BE', 'UnionQuery',
    'SELECT CONVERT(varchar(2), MONTH(TE.slip_date)) + ''/'' + CONVERT(varchar(4), YEAR(TE.slip_date)) AS MyMonthName FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE TE.ol_client_id = 1 AND TE.slip_type_id = 1 AND TE.slip_date IS NOT NULL GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date) ORDER BY YEAR(TE.slip_date), MONTH(TE.slip_date)')
INSERT INTO chart_series (chart_series_id, chart_id, series_label, series_sql_query) VALUES (newid(), '8F517A2F-664D-493F-8126-39B14DEEB9BE', 'Charge',
    'SELECT CONVERT(varchar(2), MONTH(TE.slip_date)) + ''/'' + CONVERT(varchar(4), YEAR(TE.slip_date)) AS MyMonthName, ISNULL(SUM(TE.hours), 0) AS Hours, ISNULL(SUM(TE.hours), 0) AS FEES FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE TE.ol_client_id = 1 AND TE.slip_type_id = 1 AND TE.charge_status_id = 1 AND ISNULL(P.project_type_display, '''') <> ''Internal'' AND TE.slip_date IS NOT NULL GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date) ORDER BY YEAR(TE.slip_date), MONTH(TE.slip_date)')
INSERT INTO chart_series (chart_series_id, chart_id, series_label, series_sql_query) VALUES (newid(), '8F517A2F-664D-493F-8126-39B14DEEB9BE', 'No Charge',
    'SELECT CONVERT(varchar(2), MONTH(TE.slip_date)) + ''/'' + CONVERT(varchar(4), YEAR(TE.slip_date)) AS MyMonthName, ISNULL(SUM(TE.hours), 0) AS Hours, ISNULL(SUM(TE.hours), 0) AS FEES FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE TE.ol_client_id = 1 AND TE.slip_type_id = 1 AND TE.charge_status_id = 0 AND ISNULL(P.project_type_display, '''') <> ''Internal'' AND TE.slip_date IS NOT NULL GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date) ORDER BY YEAR(TE.slip_date), MONTH(TE.slip_date)')
INSERT INTO chart_series (chart_series_id, chart_id, series_label, series_sql_query) VALUES (newid(), '8F517A2F-664D-493F-8126-39B14DEEB9BE', 'Internal',
    'SELECT CONVERT(varchar(2), MONTH(TE.slip_date)) + ''/'' + CONVERT(varchar(4), YEAR(TE.slip_date)) AS MyMonthName, ISNULL(SUM(TE.hours), 0) AS Hours, ISNULL(SUM(TE.hours), 0) AS FEES FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE TE.ol_client_id = 1 AND TE.slip_type_id = 1 AND P.project_type_display = ''Internal'' AND TE.slip_date IS NOT NULL GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date) ORDER BY YEAR(TE.slip_date), MONTH(TE.slip_date)')
GO
INSERT INTO chart (chart_id, chart_name) VALUES ('969EA518-5D3C-4FC1-AAF7-629D435A1206', 'Profitability')
INSERT INTO chart_series (chart_series_id, chart_id, series_label, series_sql_query) VALUES (newid(), '969EA518-5D3C-4FC1-AAF7-629D435A1206', 'UnionQuery',
    'SELECT CONVERT(varchar(2), MONTH(I.invoice_date)) + ''/'' + CONVERT(varchar(4), YEAR(I.invoice_date)) AS MyMonthName, YEAR(I.invoice_date) AS MyYear, MONTH(I.invoice_date) AS MyMonth FROM invoice I INNER JOIN project P ON I.project_id = P.project_id WHERE  I.ol_client_id = 1 AND I.flag_finalized = 1 AND I.invoice_date IS NOT NULL UNION SELECT CONVERT(varchar(2), MONTH(TE.slip_date)) + ''/'' + CONVERT(varchar(4), YEAR(TE.slip_date)) AS MyMonthName, YEAR(TE.slip_date) AS MyYear, MONTH(TE.slip_date) AS MyMonth FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE TE.ol_client_id = 1 AND TE.slip_date IS NOT NULL ORDER BY MyYear, MyMonth')
INSERT INTO chart_series (chart_series_id, chart_id, series_label, series_sql_query) VALUES (newid(), '969EA518-5D3C-4FC1-AAF7-629D435A1206', 'Gross',
    'SELECT CONVERT(varchar(2), MONTH(I.invoice_date)) + ''/'' + CONVERT(varchar(4), YEAR(I.invoice_date)) AS MyMonthName, ISNULL(SUM(I.invoice_amount), 0) AS MyRevenue FROM invoice I INNER JOIN project P ON I.project_id = P.project_id WHERE I.ol_client_id = 1 AND I.flag_finalized = 1 AND I.invoice_date IS NOT NULL GROUP BY YEAR(I.invoice_date), MONTH(I.invoice_date) ORDER BY YEAR(I.invoice_date), MONTH(I.invoice_date)')
INSERT INTO chart_series (chart_series_id, chart_id, series_label, series_sql_query) VALUES (newid(), '969EA518-5D3C-4FC1-AAF7-629D435A1206', 'Cost',
    'SELECT CONVERT(varchar(2), MONTH(TE.slip_date)) + ''/'' + CONVERT(varchar(4), YEAR(TE.slip_date)) AS MyMonthName, ISNULL(SUM(ISNULL(TE.hours, 0) * ISNULL(TE.cost_rate, 0)), 0) AS TOTALCOST FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE TE.ol_client_id = 1 AND TE.slip_date IS NOT NULL GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date) ORDER BY YEAR(TE.slip_date), MONTH(TE.slip_date)')
GO
INSERT INTO chart (chart_id, chart_name) VALUES ('DE8315BC-5331-4B88-BAF3-D5A51A4C8D3D', 'Invoicing')
INSERT INTO chart_series (chart_series_id, chart_id, series_label, series_sql_query) VALUES (newid(), 'DE8315BC-5331-4B88-BAF3-D5A51A4C8D3D', 'Invoices',
    'SELECT CONVERT(varchar(2), MONTH(I.invoice_date)) + ''/'' + CONVERT(varchar(4), YEAR(I.invoice_date)) AS MyMonthName, ISNULL(SUM(I.invoice_amount), 0) AS Amount FROM invoice I INNER JOIN project P ON I.project_id = P.project_id WHERE I.ol_client_id = 1 AND I.flag_finalized = 1 AND I.invoice_date IS NOT NULL GROUP BY YEAR(I.invoice_date), MONTH(I.invoice_date) ORDER BY YEAR(I.invoice_date), MONTH(I.invoice_date)')
GO
INSERT INTO chart (chart_id, chart_name) VALUES ('3B3B98B5-875A-40C0-8699-CFB5E29BA0A7', 'Accounts Receivable')
INSERT INTO chart_series (chart_series_id, chart_id, series_label, series_sql_query) VALUES (newid(), '3B3B98B5-875A-40C0-8699-CFB5E29BA0A7', 'Current',
    'SELECT ROUND(ISNULL(SUM(I.invoice_remaining), 0), 2) AS TOTAL FROM invoice I LEFT OUTER JOIN project P ON I.project_id = P.project_id WHERE I.ol_client_id = 1 AND I.flag_finalized = 1 AND DATEDIFF(day, I.invoice_date, GETDATE()) <= 30')
INSERT INTO chart_series (chart_series_id, chart_id, series_label, series_sql_query) VALUES (newid(), '3B3B98B5-875A-40C0-8699-CFB5E29BA0A7', '31-60',
    'SELECT ROUND(ISNULL(SUM(I.invoice_remaining), 0), 2) AS TOTAL FROM invoice I LEFT OUTER JOIN project P ON I.project_id = P.project_id WHERE I.ol_client_id = 1 AND I.flag_finalized = 1 AND DATEDIFF(day, I.invoice_date, GETDATE()) BETWEEN 31 AND 60')
INSERT INTO chart_series (chart_series_id, chart_id, series_label, series_sql_query) VALUES (newid(), '3B3B98B5-875A-40C0-8699-CFB5E29BA0A7', '61-90',
    'SELECT ROUND(ISNULL(SUM(I.invoice_remaining), 0), 2) AS TOTAL FROM invoice I LEFT OUTER JOIN project P ON I.project_id = P.project_id WHERE I.ol_client_id = 1 AND I.flag_finalized = 1 AND DATEDIFF(day, I.invoice_date, GETDATE()) BETWEEN 61 AND 90')
INSERT INTO chart_series (chart_series_id, chart_id, series_label, series_sql_query) VALUES (newid(), '3B3B98B5-875A-40C0-8699-CFB5E29BA0A7', '>90',
    'SELECT ROUND(ISNULL(SUM(I.invoice_remaining), 0), 2) AS TOTAL FROM invoice I LEFT OUTER JOIN project P ON I.project_id = P.project_id WHERE I.ol_client_id = 1 AND I.flag_finalized = 1 AND DATEDIFF(day, I.invoice_date, GETDATE()) > 90')
GO
INSERT INTO chart (chart_id, chart_name) VALUES ('1987C174-A270-481B-851C-950A984BC779', 'Realization')
INSERT INTO chart_series (chart_series_id, chart_id, series_label, series_sql_query) VALUES (newid(), '1987C174-A270-481B-851C-950A984BC779', 'UnionQuery',
    'SELECT CONVERT(varchar(2), MONTH(TE.slip_date)) + ''/'' + CONVERT(varchar(4), YEAR(TE.slip_date)) AS MyMonthName FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE  TE.ol_client_id = 1 AND TE.slip_type_id = 1 AND TE.slip_date IS NOT NULL GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date) ORDER BY YEAR(TE.slip_date), MONTH(TE.slip_date)')
INSERT INTO chart_series (chart_series_id, chart_id, series_label, series_sql_query) VALUES (newid(), '1987C174-A270-481B-851C-950A984BC779', 'Charge',
    'SELECT CONVERT(varchar(2), MONTH(TE.slip_date)) + ''/'' + CONVERT(varchar(4), YEAR(TE.slip_date)) AS MyMonthName, CASE WHEN SUM(ISNULL(TE.hours, 0)) = 0 THEN 0 ELSE ROUND(SUM(CASE WHEN TE.charge_status_id = 1 THEN ISNULL(TE.hours, 0) ELSE 0 END) * 100.0 / SUM(ISNULL(TE.hours, 0)), 2) END AS EFFICIENCY FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE  TE.ol_client_id = 1 AND TE.slip_type_id = 1 AND TE.slip_date IS NOT NULL GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date) ORDER BY YEAR(TE.slip_date), MONTH(TE.slip_date)')
INSERT INTO chart_series (chart_series_id, chart_id, series_label, series_sql_query) VALUES (newid(), '1987C174-A270-481B-851C-950A984BC779', 'No Charge',
    'SELECT CONVERT(varchar(2), MONTH(TE.slip_date)) + ''/'' + CONVERT(varchar(4), YEAR(TE.slip_date)) AS MyMonthName, CASE WHEN SUM(ISNULL(TE.hours, 0)) = 0 THEN 0 ELSE ROUND(SUM(CASE WHEN ISNULL(TE.charge_status_id, 0) <> 1 THEN ISNULL(TE.hours, 0) ELSE 0 END) * 100.0 / SUM(ISNULL(TE.hours, 0)), 2) END AS EFFICIENCY FROM time_expense TE INNER JOIN project P ON TE.project_id = P.project_id WHERE  TE.ol_client_id = 1 AND TE.slip_type_id = 1 AND TE.slip_date IS NOT NULL GROUP BY YEAR(TE.slip_date), MONTH(TE.slip_date) ORDER BY YEAR(TE.slip_date), MONTH(TE.slip_date)')
GO
-- ============================================================================================
-- System reports (report.PrintReport: the row by name -> ../Reports/<name>.rpt -> sql_query). The callers
-- filter the rows with DataView.RowFilter on INVID / EVENTID / TEID, so those ids come back as text.
-- Each query has one upper-case WHERE: a caller's extra condition goes in right after it.
-- The same rows are in Script/MasterDB.cdb (reloaded by the converter and by the web start's patch 85).
-- ============================================================================================
INSERT INTO report (report_id, ol_client_id, name, description, sort_order, code, report_type, base_table_name, flag_system, output_format, title, sql_query, flag_public, flag_active, IsCustom)
VALUES ('00000121-0000-0000-0000-000000000000', 1, 'Invoice List', 'Invoices of the invoice list', 1, 'INVOICE_LIST', 'List', 'invoice', 1, 'VIEWER', 'Invoice List', 'SELECT CONVERT(varchar(36), I.invoice_id) AS INVID, I.invoice_number, I.invoice_date, I.invoice_method, I.invoice_title, ISNULL(I.invoice_amount, 0) AS AMT, ISNULL(I.invoice_paid, 0) AS invoice_paid, ISNULL(I.invoice_remaining, 0) AS invoice_remaining, I.flag_finalized, I.flag_fully_paid, P.project_number, P.project_name, P.clc_project_leader_name AS clc_leader_name, P.clc_contact_name AS contact_name FROM invoice I LEFT OUTER JOIN project P ON I.project_id = P.project_id WHERE I.ol_client_id = 1 ORDER BY I.invoice_date, I.invoice_number', 1, 1, 0)
INSERT INTO report (report_id, ol_client_id, name, description, sort_order, code, report_type, base_table_name, flag_system, output_format, title, sql_query, flag_public, flag_active, IsCustom)
VALUES ('00000122-0000-0000-0000-000000000000', 1, 'Event List', 'Events of the event list', 2, 'EVENT_LIST', 'List', 'event', 1, 'VIEWER', 'Event List', 'SELECT CONVERT(varchar(36), E.event_id) AS EVENTID, E.name, E.event_type, E.clc_eventstatus, E.start_datetime, E.end_datetime, E.event_date, E.duration, P.project_number AS clc_project_number, P.project_name AS clc_project_name, E.clc_assigned_user, E.clc_assigned_contact FROM event E LEFT OUTER JOIN project P ON E.project_id = P.project_id WHERE E.ol_client_id = 1 ORDER BY E.name', 1, 1, 0)
INSERT INTO report (report_id, ol_client_id, name, description, sort_order, code, report_type, base_table_name, flag_system, output_format, title, sql_query, flag_public, flag_active, IsCustom)
VALUES ('00000123-0000-0000-0000-000000000000', 1, 'Time Expense List', 'Slips of the time and expense list', 3, 'TIME_EXPENSE_LIST', 'List', 'time_expense', 1, 'VIEWER', 'Time Expense List', 'SELECT CONVERT(varchar(36), TE.time_expense_id) AS TEID, TE.slip_date, CASE WHEN TE.slip_type_id = 2 THEN ''Expense'' ELSE ''Time'' END AS slip_type, P.project_number AS clc_project_number, P.project_name AS clc_project_name, PP.phase_name AS clc_display_phasename, CASE WHEN TE.slip_type_id = 2 THEN AC.name ELSE PJC.job_code_name END AS job_code_name, TE.description, U.clc_user_name AS UserName, U.initials, TE.hours, TE.bill_rate, TE.total, TE.completion_image FROM time_expense TE LEFT OUTER JOIN user_table U ON TE.user_id = U.user_id LEFT OUTER JOIN project P ON TE.project_id = P.project_id LEFT OUTER JOIN project_phase PP ON TE.phase_id = PP.project_phase_id LEFT OUTER JOIN project_job_code PJC ON TE.job_code_id = PJC.project_job_code_id LEFT OUTER JOIN account_code AC ON TE.account_code_id = AC.account_code_id WHERE TE.ol_client_id = 1 ORDER BY TE.slip_date', 1, 1, 0)
INSERT INTO report (report_id, ol_client_id, name, description, sort_order, code, report_type, base_table_name, flag_system, output_format, title, sql_query, flag_public, flag_active, IsCustom)
VALUES ('00000124-0000-0000-0000-000000000000', 1, 'Employee Performance', 'Charged, no-charge and internal hours of the active employees', 4, 'EMPLOYEE_PERFORMANCE', 'List', 'time_expense', 1, 'VIEWER', 'Employee Performance', 'SELECT CONVERT(varchar(36), U.user_id) AS USERID, U.clc_user_name AS UserName, U.status, TE.slip_date, CASE WHEN TE.charge_status_id = 1 AND ISNULL(P.project_type_display, '''') <> ''Internal'' THEN ISNULL(TE.hours, 0) ELSE 0 END AS CHrs, CASE WHEN TE.charge_status_id = 0 AND ISNULL(P.project_type_display, '''') <> ''Internal'' THEN ISNULL(TE.hours, 0) ELSE 0 END AS NCHrs, CASE WHEN P.project_type_display = ''Internal'' THEN ISNULL(TE.hours, 0) ELSE 0 END AS IHrs, ISNULL(TE.hours, 0) AS THrs, UH.req_hours1, UH.req_hours2, UH.req_hours3, UH.req_hours4, UH.req_hours5, UH.req_hours6, UH.req_hours7 FROM time_expense TE INNER JOIN user_table U ON TE.user_id = U.user_id INNER JOIN project P ON TE.project_id = P.project_id LEFT OUTER JOIN user_hr UH ON U.user_id = UH.user_id WHERE TE.slip_type_id = 1 AND U.status = ''Active'' AND ISNULL(U.is_deleted, 0) <> 1 ORDER BY U.clc_user_name, TE.slip_date', 1, 1, 0)
GO
-- ############################################################################################
-- NEW DATABASE ONLY: from here to the end, rows of tables the converter copies from its source database.
-- ############################################################################################
-- The firm. minor_version 85 = the build part of the web assembly's file version (13.0.85.0), so the web start
-- finds the schema current; the converter sets major_version 2013 itself.
INSERT INTO ol_client (id, ol_client_id, major_version, minor_version, company_name) VALUES (newid(), 1, 2013, 85, 'My Firm')
GO
-- Event types the code names by id: 1 milestone, 2 to-do, 3 appointment.
INSERT INTO event_type (event_type_id, name, ol_client_id) VALUES ('00000001-0000-0000-0000-000000000000', 'Milestone', 1)
INSERT INTO event_type (event_type_id, name, ol_client_id) VALUES ('00000002-0000-0000-0000-000000000000', 'To Do', 1)
INSERT INTO event_type (event_type_id, name, ol_client_id) VALUES ('00000003-0000-0000-0000-000000000000', 'Appointment', 1)
GO
-- Locale: name display formats ({...} placeholders), date format and number settings.
INSERT INTO preferences_locale (preferences_locale_id, contact_name_display_format, user_name_display_format, date_format, currency_symbol, decimal_separator, group_separator, decimal_places, ol_client_id)
VALUES (newid(), '{first_name} {last_name}', '{first_name} {last_name}', 'MM/DD/YYYY', '$', '.', ',', 2, 1)
GO
-- ============================================================================================
-- Security privileges and the scheme of the security arrays.
--
-- Category per module (security_privilege_category.module_name = the Security.SecModules member name):
--   BillingPayments  00000001-0000-0000-0000-000000000000  (Billing & Payments, indexes 0-6)
--   Calendar         00000002-0000-0000-0000-000000000000  (Calendar, indexes 0-9)
--   Charts           00000003-0000-0000-0000-000000000000  (Charts, indexes 0-1)
--   Contacts         00000004-0000-0000-0000-000000000000  (Contacts, indexes 0-45)
--   Preferances      00000005-0000-0000-0000-000000000000  (Preferences, index 0)
--   Projects         00000006-0000-0000-0000-000000000000  (Projects, indexes 0-101)
--   Documents        00000007-0000-0000-0000-000000000000  (Documents, index 0)
--   TimeExpense      0000000A-0000-0000-0000-000000000000  (Time & Expense, indexes 0-11)
--
-- Security.gf_getSecurity(module) returns one "0"/"1" string per privilege of the module's category, in the
-- order of security_privilege_id:
--     SELECT SP.security_privilege_id, ISNULL(USP.is_allowed, 0) AS is_allowed
--     FROM security_privilege SP
--     INNER JOIN security_privilege_category SPC ON SP.security_privilege_category_id = SPC.security_privilege_category_id
--     LEFT JOIN user_security_privilege USP ON USP.security_privilege_id = SP.security_privilege_id AND USP.user_id = @user
--     WHERE SPC.module_name = @module ORDER BY SP.security_privilege_id
--   element i = "1" when is_allowed = 1, else "0".
-- Privilege ids are <category first group>-0000-0000-0000-<index, 12 decimal digits>, so that order is the index
-- order (both as uniqueidentifier and as text) and the index is also readable from the id's last group:
-- Session("ProjectSec")(101) is privilege 00000006-0000-0000-0000-000000000101. Every index from 0 to the highest
-- one the pages read exists; rows named "(reserved NN)" only hold a place.
-- Security.gf_GetOneSecurity(module, code) = the user's is_allowed of the privilege with that code in the
-- module's category (True when 1).
--
-- Indexes and codes the code reads:
--   BillingPayments (Session InvoiceSec): 6 Edit Invoices
--   Calendar (CalenderSec): 1 delete own event, 2 delete others' event, 7 see others' events,
--                           8 view own event details, 9 view others' event details
--   Charts (SecDashBoard): 1 Use Charts on Home Screen
--   Contacts (SecContact): 39 create invoices, 40 edit invoices, 41 create transactions,
--                          44 open invoice details, 45 edit transactions
--   Projects (ProjectSec): 101 slip amounts and completion status; code access_general_quickview (index 1)
--   Documents (DocSec): 0 delete documents
--   Preferances: 0 access_preferences (for Session AccessPreferences)
--   TimeExpense (by code only): view_all, view_hours_all, view_values, edit_time_cost, edit_expense_cost,
--                          delete_all (the converter adds its slip privileges to this category, 0000000A)
-- ============================================================================================
INSERT INTO security_privilege_category (security_privilege_category_id, name, module_name, sort_order) VALUES ('00000001-0000-0000-0000-000000000000', 'Billing & Payments', 'BillingPayments', 1)
INSERT INTO security_privilege_category (security_privilege_category_id, name, module_name, sort_order) VALUES ('00000002-0000-0000-0000-000000000000', 'Calendar', 'Calendar', 2)
INSERT INTO security_privilege_category (security_privilege_category_id, name, module_name, sort_order) VALUES ('00000003-0000-0000-0000-000000000000', 'Charts', 'Charts', 3)
INSERT INTO security_privilege_category (security_privilege_category_id, name, module_name, sort_order) VALUES ('00000004-0000-0000-0000-000000000000', 'Contacts', 'Contacts', 4)
INSERT INTO security_privilege_category (security_privilege_category_id, name, module_name, sort_order) VALUES ('00000005-0000-0000-0000-000000000000', 'Preferences', 'Preferances', 5)
INSERT INTO security_privilege_category (security_privilege_category_id, name, module_name, sort_order) VALUES ('00000006-0000-0000-0000-000000000000', 'Projects', 'Projects', 6)
INSERT INTO security_privilege_category (security_privilege_category_id, name, module_name, sort_order) VALUES ('00000007-0000-0000-0000-000000000000', 'Documents', 'Documents', 7)
INSERT INTO security_privilege_category (security_privilege_category_id, name, module_name, sort_order) VALUES ('0000000A-0000-0000-0000-000000000000', 'Time & Expense', 'TimeExpense', 8)
GO
-- Billing & Payments
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000001-0000-0000-0000-000000000000', '00000001-0000-0000-0000-000000000000', 'Access Billing & Payments', 'access_billing')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000001-0000-0000-0000-000000000001', '00000001-0000-0000-0000-000000000000', 'Billing & Payments (reserved 01)', 'billingpayments_reserved_01')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000001-0000-0000-0000-000000000002', '00000001-0000-0000-0000-000000000000', 'Billing & Payments (reserved 02)', 'billingpayments_reserved_02')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000001-0000-0000-0000-000000000003', '00000001-0000-0000-0000-000000000000', 'Billing & Payments (reserved 03)', 'billingpayments_reserved_03')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000001-0000-0000-0000-000000000004', '00000001-0000-0000-0000-000000000000', 'Billing & Payments (reserved 04)', 'billingpayments_reserved_04')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000001-0000-0000-0000-000000000005', '00000001-0000-0000-0000-000000000000', 'Billing & Payments (reserved 05)', 'billingpayments_reserved_05')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000001-0000-0000-0000-000000000006', '00000001-0000-0000-0000-000000000000', 'Edit Invoices', 'edit_invoices')
GO
-- Calendar
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000002-0000-0000-0000-000000000000', '00000002-0000-0000-0000-000000000000', 'Access Calendar', 'access_calendar')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000002-0000-0000-0000-000000000001', '00000002-0000-0000-0000-000000000000', 'Delete Calendar Event (personal)', 'delete_personal')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000002-0000-0000-0000-000000000002', '00000002-0000-0000-0000-000000000000', 'Delete Calendar Event (others)', 'delete_others')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000002-0000-0000-0000-000000000003', '00000002-0000-0000-0000-000000000000', 'Calendar (reserved 03)', 'calendar_reserved_03')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000002-0000-0000-0000-000000000004', '00000002-0000-0000-0000-000000000000', 'Calendar (reserved 04)', 'calendar_reserved_04')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000002-0000-0000-0000-000000000005', '00000002-0000-0000-0000-000000000000', 'Calendar (reserved 05)', 'calendar_reserved_05')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000002-0000-0000-0000-000000000006', '00000002-0000-0000-0000-000000000000', 'Calendar (reserved 06)', 'calendar_reserved_06')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000002-0000-0000-0000-000000000007', '00000002-0000-0000-0000-000000000000', 'View Calendar Events (others)', 'view_all')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000002-0000-0000-0000-000000000008', '00000002-0000-0000-0000-000000000000', 'View Event Details (personal)', 'view_details_personal')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000002-0000-0000-0000-000000000009', '00000002-0000-0000-0000-000000000000', 'View Event Details (others)', 'view_details_others')
GO
-- Charts
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000003-0000-0000-0000-000000000000', '00000003-0000-0000-0000-000000000000', 'Access Charts', 'access_charts')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000003-0000-0000-0000-000000000001', '00000003-0000-0000-0000-000000000000', 'Use Charts on Home Screen', 'use_charts_home')
GO
-- Contacts
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000000', '00000004-0000-0000-0000-000000000000', 'Access Contacts', 'access_contacts')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000001', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 01)', 'contacts_reserved_01')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000002', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 02)', 'contacts_reserved_02')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000003', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 03)', 'contacts_reserved_03')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000004', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 04)', 'contacts_reserved_04')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000005', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 05)', 'contacts_reserved_05')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000006', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 06)', 'contacts_reserved_06')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000007', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 07)', 'contacts_reserved_07')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000008', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 08)', 'contacts_reserved_08')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000009', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 09)', 'contacts_reserved_09')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000010', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 10)', 'contacts_reserved_10')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000011', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 11)', 'contacts_reserved_11')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000012', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 12)', 'contacts_reserved_12')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000013', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 13)', 'contacts_reserved_13')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000014', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 14)', 'contacts_reserved_14')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000015', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 15)', 'contacts_reserved_15')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000016', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 16)', 'contacts_reserved_16')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000017', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 17)', 'contacts_reserved_17')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000018', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 18)', 'contacts_reserved_18')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000019', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 19)', 'contacts_reserved_19')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000020', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 20)', 'contacts_reserved_20')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000021', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 21)', 'contacts_reserved_21')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000022', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 22)', 'contacts_reserved_22')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000023', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 23)', 'contacts_reserved_23')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000024', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 24)', 'contacts_reserved_24')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000025', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 25)', 'contacts_reserved_25')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000026', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 26)', 'contacts_reserved_26')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000027', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 27)', 'contacts_reserved_27')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000028', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 28)', 'contacts_reserved_28')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000029', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 29)', 'contacts_reserved_29')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000030', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 30)', 'contacts_reserved_30')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000031', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 31)', 'contacts_reserved_31')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000032', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 32)', 'contacts_reserved_32')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000033', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 33)', 'contacts_reserved_33')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000034', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 34)', 'contacts_reserved_34')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000035', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 35)', 'contacts_reserved_35')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000036', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 36)', 'contacts_reserved_36')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000037', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 37)', 'contacts_reserved_37')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000038', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 38)', 'contacts_reserved_38')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000039', '00000004-0000-0000-0000-000000000000', 'Create Invoices', 'create_invoices')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000040', '00000004-0000-0000-0000-000000000000', 'Edit Invoices', 'edit_invoices')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000041', '00000004-0000-0000-0000-000000000000', 'Create Transactions', 'create_transactions')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000042', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 42)', 'contacts_reserved_42')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000043', '00000004-0000-0000-0000-000000000000', 'Contacts (reserved 43)', 'contacts_reserved_43')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000044', '00000004-0000-0000-0000-000000000000', 'View Invoice Details', 'view_invoice_details')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000004-0000-0000-0000-000000000045', '00000004-0000-0000-0000-000000000000', 'Edit Transactions', 'edit_transactions')
GO
-- Preferences
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000005-0000-0000-0000-000000000000', '00000005-0000-0000-0000-000000000000', 'Access Preferences', 'access_preferences')
GO
-- Projects
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000000', '00000006-0000-0000-0000-000000000000', 'Access Projects', 'access_projects')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000001', '00000006-0000-0000-0000-000000000000', 'Access General Tab / Quick View', 'access_general_quickview')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000002', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 02)', 'projects_reserved_02')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000003', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 03)', 'projects_reserved_03')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000004', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 04)', 'projects_reserved_04')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000005', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 05)', 'projects_reserved_05')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000006', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 06)', 'projects_reserved_06')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000007', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 07)', 'projects_reserved_07')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000008', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 08)', 'projects_reserved_08')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000009', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 09)', 'projects_reserved_09')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000010', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 10)', 'projects_reserved_10')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000011', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 11)', 'projects_reserved_11')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000012', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 12)', 'projects_reserved_12')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000013', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 13)', 'projects_reserved_13')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000014', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 14)', 'projects_reserved_14')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000015', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 15)', 'projects_reserved_15')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000016', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 16)', 'projects_reserved_16')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000017', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 17)', 'projects_reserved_17')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000018', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 18)', 'projects_reserved_18')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000019', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 19)', 'projects_reserved_19')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000020', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 20)', 'projects_reserved_20')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000021', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 21)', 'projects_reserved_21')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000022', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 22)', 'projects_reserved_22')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000023', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 23)', 'projects_reserved_23')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000024', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 24)', 'projects_reserved_24')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000025', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 25)', 'projects_reserved_25')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000026', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 26)', 'projects_reserved_26')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000027', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 27)', 'projects_reserved_27')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000028', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 28)', 'projects_reserved_28')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000029', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 29)', 'projects_reserved_29')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000030', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 30)', 'projects_reserved_30')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000031', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 31)', 'projects_reserved_31')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000032', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 32)', 'projects_reserved_32')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000033', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 33)', 'projects_reserved_33')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000034', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 34)', 'projects_reserved_34')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000035', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 35)', 'projects_reserved_35')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000036', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 36)', 'projects_reserved_36')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000037', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 37)', 'projects_reserved_37')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000038', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 38)', 'projects_reserved_38')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000039', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 39)', 'projects_reserved_39')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000040', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 40)', 'projects_reserved_40')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000041', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 41)', 'projects_reserved_41')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000042', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 42)', 'projects_reserved_42')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000043', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 43)', 'projects_reserved_43')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000044', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 44)', 'projects_reserved_44')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000045', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 45)', 'projects_reserved_45')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000046', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 46)', 'projects_reserved_46')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000047', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 47)', 'projects_reserved_47')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000048', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 48)', 'projects_reserved_48')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000049', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 49)', 'projects_reserved_49')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000050', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 50)', 'projects_reserved_50')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000051', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 51)', 'projects_reserved_51')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000052', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 52)', 'projects_reserved_52')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000053', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 53)', 'projects_reserved_53')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000054', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 54)', 'projects_reserved_54')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000055', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 55)', 'projects_reserved_55')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000056', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 56)', 'projects_reserved_56')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000057', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 57)', 'projects_reserved_57')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000058', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 58)', 'projects_reserved_58')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000059', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 59)', 'projects_reserved_59')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000060', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 60)', 'projects_reserved_60')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000061', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 61)', 'projects_reserved_61')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000062', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 62)', 'projects_reserved_62')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000063', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 63)', 'projects_reserved_63')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000064', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 64)', 'projects_reserved_64')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000065', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 65)', 'projects_reserved_65')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000066', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 66)', 'projects_reserved_66')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000067', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 67)', 'projects_reserved_67')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000068', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 68)', 'projects_reserved_68')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000069', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 69)', 'projects_reserved_69')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000070', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 70)', 'projects_reserved_70')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000071', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 71)', 'projects_reserved_71')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000072', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 72)', 'projects_reserved_72')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000073', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 73)', 'projects_reserved_73')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000074', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 74)', 'projects_reserved_74')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000075', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 75)', 'projects_reserved_75')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000076', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 76)', 'projects_reserved_76')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000077', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 77)', 'projects_reserved_77')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000078', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 78)', 'projects_reserved_78')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000079', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 79)', 'projects_reserved_79')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000080', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 80)', 'projects_reserved_80')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000081', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 81)', 'projects_reserved_81')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000082', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 82)', 'projects_reserved_82')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000083', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 83)', 'projects_reserved_83')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000084', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 84)', 'projects_reserved_84')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000085', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 85)', 'projects_reserved_85')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000086', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 86)', 'projects_reserved_86')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000087', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 87)', 'projects_reserved_87')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000088', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 88)', 'projects_reserved_88')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000089', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 89)', 'projects_reserved_89')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000090', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 90)', 'projects_reserved_90')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000091', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 91)', 'projects_reserved_91')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000092', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 92)', 'projects_reserved_92')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000093', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 93)', 'projects_reserved_93')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000094', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 94)', 'projects_reserved_94')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000095', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 95)', 'projects_reserved_95')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000096', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 96)', 'projects_reserved_96')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000097', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 97)', 'projects_reserved_97')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000098', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 98)', 'projects_reserved_98')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000099', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 99)', 'projects_reserved_99')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000100', '00000006-0000-0000-0000-000000000000', 'Projects (reserved 100)', 'projects_reserved_100')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000006-0000-0000-0000-000000000101', '00000006-0000-0000-0000-000000000000', 'View Slip Amounts & Completion Status', 'view_slip_values')
GO
-- Documents
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('00000007-0000-0000-0000-000000000000', '00000007-0000-0000-0000-000000000000', 'Delete Documents', 'delete_documents')
GO
-- Time & Expense
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('0000000A-0000-0000-0000-000000000000', '0000000A-0000-0000-0000-000000000000', 'Access Time & Expense', 'access_time_expense')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('0000000A-0000-0000-0000-000000000001', '0000000A-0000-0000-0000-000000000000', 'View All Slips', 'view_all')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('0000000A-0000-0000-0000-000000000002', '0000000A-0000-0000-0000-000000000000', 'View Hours of All Slips', 'view_hours_all')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('0000000A-0000-0000-0000-000000000003', '0000000A-0000-0000-0000-000000000000', 'View Slip Rates & Amounts', 'view_values')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('0000000A-0000-0000-0000-000000000004', '0000000A-0000-0000-0000-000000000000', 'Edit Time Slip(s) Bill Rate', 'edit_time_rate')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('0000000A-0000-0000-0000-000000000005', '0000000A-0000-0000-0000-000000000000', 'Edit Time Slip(s) Cost Rate', 'edit_time_cost')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('0000000A-0000-0000-0000-000000000006', '0000000A-0000-0000-0000-000000000000', 'Edit Expense Slip(s) Bill Rate', 'edit_expense_rate')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('0000000A-0000-0000-0000-000000000007', '0000000A-0000-0000-0000-000000000000', 'Edit Expense Slip(s) Cost Rate', 'edit_expense_cost')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('0000000A-0000-0000-0000-000000000008', '0000000A-0000-0000-0000-000000000000', 'Edit Slip(s) Charge Status', 'edit_charge_status')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('0000000A-0000-0000-0000-000000000009', '0000000A-0000-0000-0000-000000000000', 'Delete Slips of All Users', 'delete_all')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('0000000A-0000-0000-0000-000000000010', '0000000A-0000-0000-0000-000000000000', 'Mark Slip(s) as Emp Reimb After Approval/Billed', 'mark_reimbursable_after_AB')
INSERT INTO security_privilege (security_privilege_id, security_privilege_category_id, name, code) VALUES ('0000000A-0000-0000-0000-000000000011', '0000000A-0000-0000-0000-000000000000', 'Mark Slip(s) as Emp Paid Out After Approval/Billed', 'mark_paid_out_after_AB')
GO
