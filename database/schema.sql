-- Schema of the product's SQL Server database (T-SQL, schema dbo). Tables: the EF6 model of
-- ZalsaLioEntityFramework (entity class name or [Table] name, mapped columns, EF's column types and
-- keys), widened by the columns the raw SQL of the C# and VB parts reads and writes; then the tables only
-- the raw SQL uses; then the views. Seed rows a run needs are not here: see stubs/SqlServer/seed.sql.
-- external_sync maps [int_writebackid ] with a trailing space, as ExternalSync.cs does; SQL Server ignores
-- trailing spaces in identifiers, so the raw SQL's int_writebackid names the same column.

CREATE TABLE [dbo].[access] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_name] NVARCHAR(MAX) NULL,
  [str_displayname] NVARCHAR(MAX) NULL, [int_hidefromaccessgroup] INT NULL, [int_sort] INT NULL, [int_hidden] INT NULL,
  [int_system] INT NULL, [str_category] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[access_link] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_salesman] INT NULL,
  [int_accessgroup] INT NULL, [int_property] INT NULL, [int_resource] INT NULL, [time_start] DATETIME NULL,
  [time_end] DATETIME NULL, [int_sessionid] INT NULL, [int_deleted] INT NULL, [int_security_low] INT NULL,
  [int_security_high] INT NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL);
CREATE TABLE [dbo].[accessgroup] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_name] NVARCHAR(MAX) NULL,
  [time_created] DATETIME NULL, [time_modified] DATETIME NULL, [int_category] INT NULL, [str_external_system] NVARCHAR(255) NULL,
  [str_external_reference] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[action] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_listname] NVARCHAR(MAX) NULL,
  [str_name] NVARCHAR(MAX) NULL, [str_icon] NVARCHAR(MAX) NULL, [str_displayname] NVARCHAR(MAX) NULL,
  [str_description] NVARCHAR(MAX) NULL, [str_access] NVARCHAR(MAX) NULL, [int_sort] INT NULL, [int_web] INT NULL,
  [int_mobile] INT NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL, [str_onclick] NVARCHAR(MAX) NULL,
  [int_deleted] INT NULL, [int_appbrowser] INT NULL, [str_appbrowserhref] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[article] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_no] NVARCHAR(MAX) NULL, [int_no] INT NULL,
  [int_category] INT NULL, [str_name] NVARCHAR(MAX) NULL, [str_description] NVARCHAR(MAX) NULL, [str_comment] NVARCHAR(MAX) NULL,
  [int_unit] INT NULL, [dec_pricebuy] DECIMAL(18,2) NULL, [dec_price] DECIMAL(18,2) NULL, [str_badge] NVARCHAR(MAX) NULL,
  [int_producttype] INT NULL, [str_storageplace] NVARCHAR(MAX) NULL, [str_acquired] NVARCHAR(MAX) NULL,
  [str_acquirereference] NVARCHAR(MAX) NULL, [int_office] INT NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL,
  [int_deleted] INT NULL, [str_deletereason] NVARCHAR(MAX) NULL, [str_serialno] NVARCHAR(MAX) NULL, [int_type] INT NULL,
  [int_flags] INT NULL, [dec_consumption] DECIMAL(18,2) NULL, [dec_latitude] DECIMAL(18,2) NULL,
  [dec_longitude] DECIMAL(18,2) NULL, [time_timestamp] DATETIME NULL, [dec_heading] DECIMAL(18,2) NULL,
  [dec_speed] DECIMAL(18,2) NULL, [time_received] DATETIME NULL, [dec_accuracy] INT NULL, [int_stocklabel] INT NULL,
  [dec_temperature] DECIMAL(18,2) NULL, [int_supplier] INT NULL, [str_image_contenttype] NVARCHAR(MAX) NULL,
  [str_voucher_account] NVARCHAR(MAX) NULL, [str_voucher_counteraccount] NVARCHAR(MAX) NULL, [dec_vatpercent] DECIMAL(14,2) NULL,
  [str_salesaccount] NVARCHAR(MAX) NULL, [str_constructionaccount] NVARCHAR(MAX) NULL, [str_euaccount] NVARCHAR(MAX) NULL,
  [str_euvataccount] NVARCHAR(MAX) NULL, [str_exportaccount] NVARCHAR(MAX) NULL, [str_purchaseaccount] NVARCHAR(MAX) NULL,
  [str_stockaccount] NVARCHAR(MAX) NULL, [int_housework] INT NULL, [int_houseworktype] INT NULL,
  [dec_erp_stock_quantity] DECIMAL(18,2) NULL);
CREATE TABLE [dbo].[article_imported_link] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_company] INT NULL,
  [str_imported_articleno] NVARCHAR(MAX) NULL, [int_article] INT NULL, [str_imported_salaryarticleno] NVARCHAR(MAX) NULL,
  [int_salarytype] INT NULL);
CREATE TABLE [dbo].[articleorder] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_office] INT NULL, [int_ordertype] INT NULL,
  [int_salesman] INT NULL, [int_customer] INT NULL, [str_reference] NVARCHAR(MAX) NULL, [str_comment] NVARCHAR(MAX) NULL,
  [int_project0] INT NULL, [int_project1] INT NULL, [int_project2] INT NULL, [str_receiver] NVARCHAR(MAX) NULL,
  [str_receiverphone] NVARCHAR(MAX) NULL, [str_invoicemarking] NVARCHAR(MAX) NULL, [str_workingsite] NVARCHAR(MAX) NULL,
  [str_invoiceno] NVARCHAR(MAX) NULL, [str_errordescription] NVARCHAR(MAX) NULL, [str_measuredescription] NVARCHAR(MAX) NULL,
  [str_other] NVARCHAR(MAX) NULL, [str_assigner] NVARCHAR(MAX) NULL, [str_jobtype] NVARCHAR(MAX) NULL,
  [str_corporateno] NVARCHAR(MAX) NULL, [str_company] NVARCHAR(MAX) NULL, [str_address1] NVARCHAR(MAX) NULL,
  [str_address2] NVARCHAR(MAX) NULL, [str_postcode] NVARCHAR(MAX) NULL, [str_city] NVARCHAR(MAX) NULL, [int_status] INT NULL,
  [time_created] DATETIME NULL, [time_modified] DATETIME NULL, [time_date] DATETIME NULL, [int_company] INT NULL,
  [int_customer_no] INT NULL, [int_salesman_rent] INT NULL, [int_workorder] INT NULL);
CREATE TABLE [dbo].[attachment] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_filename] NVARCHAR(MAX) NULL,
  [str_contenttype] NVARCHAR(MAX) NULL, [bin_attachment] VARBINARY(MAX) NULL);
CREATE TABLE [dbo].[attest] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_salesman] INT NULL, [int_delegate] INT NULL,
  [int_reference] INT NULL, [int_status] INT NULL, [int_type] INT NULL, [time_date] DATETIME NULL, [int_sessionid] INT NULL,
  [time_created] DATETIME NULL, [time_modified] DATETIME NULL, [str_auto] NVARCHAR(MAX) NULL, [str_email] NVARCHAR(MAX) NULL,
  [str_hash] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[certificate] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_firstname] NVARCHAR(MAX) NULL,
  [str_lastname] NVARCHAR(MAX) NULL, [str_company] NVARCHAR(MAX) NULL, [str_corporateno] NVARCHAR(MAX) NULL,
  [int_issuer] INT NULL, [str_issuer_firstname] NVARCHAR(MAX) NULL, [str_issuer_lastname] NVARCHAR(MAX) NULL,
  [str_issuer_company] NVARCHAR(MAX) NULL, [time_issued] DATETIME NULL, [str_comment] NVARCHAR(MAX) NULL, [int_salesman] INT NULL,
  [int_deleted] INT NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL);
CREATE TABLE [dbo].[client] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_name] NVARCHAR(MAX) NULL,
  [str_corporateno] NVARCHAR(MAX) NULL, [str_mobile] NVARCHAR(MAX) NULL, [str_notes] NVARCHAR(MAX) NULL,
  [time_start] NVARCHAR(MAX) NULL, [time_end] NVARCHAR(MAX) NULL, [int_company] INT NULL, [int_office] INT NULL,
  [int_status] INT NULL, [int_deleted] INT NULL, [str_deletereason] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL,
  [time_modified] DATETIME NULL, [bin_image] VARBINARY(MAX) NULL, [str_image_contenttype] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[comment] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_salesman] INT NULL, [int_reference] INT NULL,
  [int_type] INT NULL, [time_date] DATETIME NULL, [str_comment] NVARCHAR(MAX) NULL, [int_system] INT NULL,
  [int_notified_email] INT NULL, [int_category] INT NOT NULL DEFAULT 0, [bit_deleted] BIT NOT NULL DEFAULT 0);
CREATE TABLE [dbo].[company] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_name] NVARCHAR(MAX) NULL,
  [str_trashcustomerno] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL,
  [str_companyname] NVARCHAR(MAX) NULL, [str_address1] NVARCHAR(MAX) NULL, [str_address2] NVARCHAR(MAX) NULL,
  [str_phone] NVARCHAR(MAX) NULL, [str_fax] NVARCHAR(MAX) NULL, [str_web] NVARCHAR(MAX) NULL, [str_email] NVARCHAR(MAX) NULL,
  [str_plusgiro] NVARCHAR(MAX) NULL, [str_bankgiro] NVARCHAR(MAX) NULL, [str_corporateidno] NVARCHAR(MAX) NULL,
  [str_vatno] NVARCHAR(MAX) NULL, [str_logo] NVARCHAR(MAX) NULL, [str_export_articleno_aconto] NVARCHAR(MAX) NULL,
  [str_export_articleno_fastpris] NVARCHAR(MAX) NULL, [str_export_articleno_contractor] NVARCHAR(MAX) NULL,
  [str_export_articleno_supplierinvoice] NVARCHAR(MAX) NULL, [int_parent] INT NULL,
  [str_export_articleno_consumption] NVARCHAR(MAX) NULL, [str_block_login_message] NVARCHAR(MAX) NULL,
  [str_export_articleno_withoutarticleno] NVARCHAR(MAX) NULL, [str_workorder_footer] NVARCHAR(MAX) NULL,
  [str_export_articleno_servicecar] NVARCHAR(MAX) NULL, [str_accrualaccounts] NVARCHAR(MAX) NULL,
  [str_accrual_verification_series] NVARCHAR(MAX) NULL, [time_terminationdate] NVARCHAR(MAX) NULL, [int_vehiclesyncflag] INT NULL,
  [int_portaladmin_subdivision] INT NULL, [str_preinvoice_incomeaccounts] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[contract] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_company] INT NULL,
  [str_header] NVARCHAR(MAX) NULL, [str_text] NVARCHAR(MAX) NULL, [str_customer] NVARCHAR(MAX) NULL,
  [str_mailsubject] NVARCHAR(MAX) NULL, [str_mailbody] NVARCHAR(MAX) NULL, [int_status] INT NULL, [time_date] NVARCHAR(MAX) NULL,
  [time_created] DATETIME NULL, [time_modified] DATETIME NULL, [int_deleted] INT NULL, [time_start] NVARCHAR(MAX) NULL,
  [time_end] NVARCHAR(MAX) NULL, [int_contracttype] INT NULL, [str_number] NVARCHAR(MAX) NULL, [int_contract_months] INT NULL,
  [int_notice] INT NULL, [int_extension] INT NULL, [str_contactname] NVARCHAR(MAX) NULL, [str_contactphone] NVARCHAR(MAX) NULL,
  [str_contactemail] NVARCHAR(MAX) NULL, [int_project] INT NULL, [str_no] NVARCHAR(MAX) NULL, [str_notes] NVARCHAR(MAX) NULL,
  [str_ocrdata] NVARCHAR(MAX) NULL, [bin_contract] VARBINARY(MAX) NULL, [int_filesize] INT NULL,
  [str_filename] NVARCHAR(MAX) NULL, [str_supplier_number] NVARCHAR(MAX) NULL, [int_email] INT NULL,
  [str_name] NVARCHAR(MAX) NULL, [str_metaxml] NVARCHAR(MAX) NULL, [int_salesman] INT NULL, [str_comments] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[crm] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_corporateno] NVARCHAR(MAX) NULL,
  [str_assigner] NVARCHAR(MAX) NULL, [str_invoice_name] NVARCHAR(MAX) NULL, [str_invoice_address1] NVARCHAR(MAX) NULL,
  [str_invoice_address2] NVARCHAR(MAX) NULL, [str_invoice_postcode] NVARCHAR(MAX) NULL, [str_invoice_city] NVARCHAR(MAX) NULL,
  [str_invoice_phone] NVARCHAR(MAX) NULL, [str_invoice_mobile] NVARCHAR(MAX) NULL, [str_invoice_fax] NVARCHAR(MAX) NULL,
  [str_invoice_email] NVARCHAR(MAX) NULL, [str_comment] NVARCHAR(MAX) NULL, [int_status] INT NULL, [int_deleted] INT NULL,
  [time_created] DATETIME NULL, [time_modified] DATETIME NULL, [int_custom1] INT NULL, [int_company] INT NULL,
  [str_no] NVARCHAR(MAX) NULL, [str_web] NVARCHAR(MAX) NULL, [str_email] NVARCHAR(MAX) NULL,
  [str_importantnotes] NVARCHAR(MAX) NULL, [int_custom2] INT NULL, [int_custom3] INT NULL, [int_custom4] INT NULL,
  [int_custom5] INT NULL, [int_custom6] INT NULL, [int_custom7] INT NULL, [int_custom8] INT NULL, [int_custom9] INT NULL,
  [str_customtext1] NVARCHAR(MAX) NULL, [str_customtext2] NVARCHAR(MAX) NULL, [str_customtext3] NVARCHAR(MAX) NULL,
  [str_customtext4] NVARCHAR(MAX) NULL, [str_customtext5] NVARCHAR(MAX) NULL, [str_customtext6] NVARCHAR(MAX) NULL,
  [str_customtext7] NVARCHAR(MAX) NULL, [str_customtext8] NVARCHAR(MAX) NULL, [str_customtext9] NVARCHAR(MAX) NULL,
  [str_salesmanlist] NVARCHAR(MAX) NULL, [str_categorylist] NVARCHAR(MAX) NULL, [str_invoiceinfo] NVARCHAR(MAX) NULL,
  [int_preinvoicelayout] INT NULL, [int_salesman] INT NULL, [bit_inactive_external_system] BIT NULL);
CREATE TABLE [dbo].[document] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_name] NVARCHAR(MAX) NULL,
  [str_template] NVARCHAR(MAX) NULL, [str_access_newpage] NVARCHAR(MAX) NULL, [str_access_fileupload] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[edinote] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_company] INT NULL,
  [str_suppliername] NVARCHAR(MAX) NULL, [time_date] DATETIME NULL, [str_reference] NVARCHAR(MAX) NULL,
  [str_ordermarking] NVARCHAR(MAX) NULL, [str_ordernumber] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL,
  [int_status] INT NULL, [int_supplier] INT NULL, [int_workorder] INT NULL, [int_project0] INT NULL, [int_project1] INT NULL,
  [int_project2] INT NULL, [int_preinvoice] INT NULL, [time_modified] DATETIME NULL, [str_project] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[edinote_line] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_edinote] INT NULL,
  [str_article_no] NVARCHAR(MAX) NULL, [str_name] NVARCHAR(MAX) NULL, [dec_quantity] DECIMAL(18,2) NULL,
  [dec_pricebuy] DECIMAL(18,2) NULL, [str_unit] NVARCHAR(MAX) NULL, [int_exclude] INT NULL, [int_nocost] INT NULL,
  [dec_discount] DECIMAL(18,2) NULL, [int_summaryextra] INT NULL, [dec_price] DECIMAL(18,2) NULL,
  [dec_invoicequantity] DECIMAL(18,2) NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL);
CREATE TABLE [dbo].[email] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_email] NVARCHAR(MAX) NULL, [int_salesman] INT NULL,
  [int_count] INT NULL);
CREATE TABLE [dbo].[email_log] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_subject] NVARCHAR(MAX) NULL,
  [str_html] NVARCHAR(MAX) NULL, [str_text] NVARCHAR(MAX) NULL, [str_from] NVARCHAR(MAX) NULL,
  [str_external_id] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL, [time_sent] DATETIME NULL,
  [int_draft_state] BIT NULL, [int_error_code] INT NULL, [str_error] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[email_log_attachment] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_email_log_id] INT NOT NULL,
  [bin_data] VARBINARY(MAX) NULL, [str_filename] NVARCHAR(MAX) NULL, [str_contenttype] NVARCHAR(MAX) NULL,
  [str_cid] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[email_log_receiver] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_email_log_id] INT NOT NULL,
  [str_receiver] NVARCHAR(MAX) NULL, [int_status] INT NOT NULL, [time_modified] DATETIME NULL, [str_error] NVARCHAR(MAX) NULL,
  [int_receiver_type] INT NULL, [int_error_code] INT NULL);
CREATE TABLE [dbo].[external_sync_token] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_company] INT NULL,
  [str_name] NVARCHAR(MAX) NULL, [str_data] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL);
CREATE TABLE [dbo].[external_sync] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_company] INT NULL,
  [str_data] NVARCHAR(MAX) NULL, [int_objecttype] INT NULL, [int_task] INT NULL, [time_created] DATETIME NULL,
  [str_updateid] NVARCHAR(MAX) NULL, [int_salesman] INT NULL, [int_writebackid ] NVARCHAR(MAX) NULL, [int_noretry] INT NULL,
  [int_external_sync_config] INT NULL, [int_attempts] INT NULL, [str_error] NVARCHAR(MAX) NULL, [time_executed] DATETIME NULL,
  [time_completed] DATETIME NULL, [str_debugdata] NVARCHAR(MAX) NULL, [int_readback] INT NULL, [guid_id] UNIQUEIDENTIFIER NULL);
CREATE TABLE [dbo].[external_sync_config] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_company] INT NULL,
  [int_resourcetype] INT NULL, [int_api] INT NULL, [int_status] INT NULL, [int_activity] INT NULL, [time_sync] DATETIME NULL,
  [str_synckey] NVARCHAR(MAX) NULL, [str_parameter1] NVARCHAR(MAX) NULL, [int_group] INT NULL, [str_name] NVARCHAR(MAX) NULL,
  [str_parameter2] NVARCHAR(MAX) NULL, [str_parameter3] NVARCHAR(MAX) NULL, [str_parameter4] NVARCHAR(MAX) NULL,
  [str_parameter5] NVARCHAR(MAX) NULL, [str_parameter6] NVARCHAR(MAX) NULL, [str_parameter7] NVARCHAR(MAX) NULL,
  [str_parameter8] NVARCHAR(MAX) NULL, [int_priority] INT NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL,
  [time_lastrun] DATETIME NULL, [int_interval] INT NULL, [time_startafter] NVARCHAR(MAX) NULL,
  [time_startbefore] NVARCHAR(MAX) NULL, [time_resyncafter] NVARCHAR(MAX) NULL, [time_resyncbefore] NVARCHAR(MAX) NULL,
  [int_resyncinterval] INT NULL, [time_lastresync] DATETIME NULL, [str_parameter9] NVARCHAR(MAX) NULL,
  [str_parameter10] NVARCHAR(MAX) NULL, [time_lastruncompleted] DATETIME NULL, [int_total_units] INT NULL,
  [int_processed_units] INT NULL, [str_parameter11] NVARCHAR(MAX) NULL, [int_weekdays] INT NULL,
  [str_metadata] NVARCHAR(MAX) NULL, [str_parameter12] NVARCHAR(MAX) NULL, [str_parameter13] NVARCHAR(MAX) NULL,
  [str_parameter14] NVARCHAR(MAX) NULL, [str_parameter15] NVARCHAR(MAX) NULL, [str_parameter16] NVARCHAR(MAX) NULL,
  [str_parameter17] NVARCHAR(MAX) NULL, [str_parameter18] NVARCHAR(MAX) NULL, [str_parameter19] NVARCHAR(MAX) NULL,
  [str_parameter20] NVARCHAR(MAX) NULL, [str_syncerror] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[geoshape] ([Id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_identifier] NVARCHAR(MAX) NULL,
  [geo_shape] GEOGRAPHY NULL, [int_resource] INT NULL, [int_resourcetype] INT NULL, [time_created] DATETIME NOT NULL,
  [time_modified] DATETIME NOT NULL, [str_sourceurl] NVARCHAR(MAX) NULL, [bit_deleted] BIT NULL);
CREATE TABLE [dbo].[gps] ([id] BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_resource] INT NULL,
  [dec_latitude] DECIMAL(8,5) NULL, [dec_longitude] DECIMAL(8,5) NULL, [time_timestamp] DATETIME NULL,
  [dec_heading] DECIMAL(8,5) NULL, [dec_speed] DECIMAL(8,5) NULL, [int_resourcetype] INT NULL, [int_salesman] INT NULL,
  [int_flags] INT NULL, [int_workorder] INT NULL, [int_processed] INT NULL, [time_received] DATETIME NULL,
  [int_satellites] INT NULL, [int_gsmsignal] INT NULL, [int_voltage] INT NULL, [dec_temperature] DECIMAL(8,5) NULL,
  [str_badge] NVARCHAR(MAX) NULL, [int_speedlimit] INT NULL);
CREATE TABLE [dbo].[gps_fee_charge] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_gps_fee] INT NULL, [int_weekdays] INT NULL,
  [str_starttime] NVARCHAR(MAX) NULL, [dec_charge] DECIMAL(18,2) NULL, [int_gps_waypoint] INT NULL, [int_pricelist] INT NULL);
CREATE TABLE [dbo].[gps_fee_passage] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_gps_fee] INT NULL,
  [int_resourcetype] INT NULL, [int_resource] INT NULL, [int_gps_fee_waypoint] INT NULL, [str_name] NVARCHAR(MAX) NULL,
  [int_category] INT NULL, [dec_latitude] DECIMAL(18,2) NULL, [dec_longitude] DECIMAL(18,2) NULL,
  [dec_heading] DECIMAL(18,2) NULL, [dec_speed] DECIMAL(18,2) NULL, [time_timestamp] DATETIME NULL,
  [time_local_timestamp] DATETIME NULL, [dec_charge] DECIMAL(18,2) NULL, [int_gps] BIGINT NULL, [int_gps_summary] INT NULL,
  [dec_daily_maxcharge] DECIMAL(18,2) NULL, [dec_daily_charge_accumulated] DECIMAL(18,2) NULL,
  [dec_charge_limited] DECIMAL(18,2) NULL, [int_tresholdwindow_minutes] INT NULL, [int_checkpoint_group] INT NULL,
  [int_checkpoint_tresholdwindow_minutes] INT NULL, [dec_charge_checkpoint] DECIMAL(18,2) NULL,
  [str_checkpoint_group] NVARCHAR(255) NULL, [dec_monthly_maxcharge] DECIMAL(18,2) NULL, [int_monthly_maxpassagecount] INT NULL,
  [dec_monthly_charge_accumulated] DECIMAL(18,2) NULL, [int_monthly_passagecount_accumulated] INT NULL);
CREATE TABLE [dbo].[gps_fee_waypoint] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_gps_fee] INT NULL, [int_number] INT NULL,
  [str_name] NVARCHAR(MAX) NULL, [str_direction] NVARCHAR(MAX) NULL, [str_heading] NVARCHAR(MAX) NULL,
  [str_cpid] NVARCHAR(MAX) NULL, [int_lane] INT NULL, [dec_latitude] DECIMAL(11,8) NULL, [dec_longitude] DECIMAL(11,8) NULL,
  [int_heading] INT NULL, [int_checkpoint_group] INT NULL, [int_checkpoint_tresholdwindow_minutes] INT NULL,
  [str_external_system] NVARCHAR(MAX) NULL, [str_external_reference] NVARCHAR(MAX) NULL,
  [str_checkpoint_group] NVARCHAR(255) NULL, [dec_imported_latitude] DECIMAL(11,8) NULL,
  [dec_imported_longitude] DECIMAL(11,8) NULL);
CREATE TABLE [dbo].[gps_summary] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_resourcetype] INT NULL,
  [int_resource] INT NULL, [int_gps_start] BIGINT NULL, [int_gps_stop] BIGINT NULL, [time_start] DATETIME NULL,
  [time_stop] DATETIME NULL, [str_address_start] NVARCHAR(MAX) NULL, [str_address_stop] NVARCHAR(MAX) NULL,
  [dec_distance] DECIMAL(18,2) NULL, [int_odometer] INT NULL, [int_category] INT NULL, [str_comment] NVARCHAR(MAX) NULL,
  [dec_latitude_start] DECIMAL(18,2) NULL, [dec_longitude_start] DECIMAL(18,2) NULL, [dec_latitude_stop] DECIMAL(18,2) NULL,
  [dec_longitude_stop] DECIMAL(18,2) NULL, [int_salesman] INT NULL, [str_duration] NVARCHAR(MAX) NULL,
  [dec_rounddistance] DECIMAL(18,2) NULL, [time_local_start] DATETIME NULL, [time_local_stop] DATETIME NULL,
  [int_odometer_after] INT NULL, [time_date] NVARCHAR(MAX) NULL, [int_avgspeed] INT NULL, [time_starttime] NVARCHAR(MAX) NULL,
  [time_stoptime] NVARCHAR(MAX) NULL, [str_weekday] NVARCHAR(MAX) NULL, [int_joinreference] INT NULL,
  [str_address_start_custom] NVARCHAR(MAX) NULL, [str_address_stop_custom] NVARCHAR(MAX) NULL, [int_joined] INT NULL,
  [int_workorder] INT NULL, [int_processed_fee] INT NULL, [dec_charge] DECIMAL(18,2) NULL,
  [time_created] DATETIME NOT NULL DEFAULT GETDATE(), [time_modified] DATETIME NOT NULL DEFAULT GETDATE(),
  [str_external_id] NVARCHAR(MAX) NULL, [str_external_system] NVARCHAR(MAX) NULL, [dec_latitude_start_actual] DECIMAL(8,5) NULL,
  [dec_longitude_start_actual] DECIMAL(8,5) NULL, [dec_latitude_stop_actual] DECIMAL(8,5) NULL,
  [dec_longitude_stop_actual] DECIMAL(8,5) NULL, [int_co2] INT NULL);
CREATE TABLE [dbo].[gpsunit] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_imei] NVARCHAR(MAX) NULL,
  [str_mobile] NVARCHAR(MAX) NULL, [str_sim] NVARCHAR(MAX) NULL, [str_firmware] NVARCHAR(MAX) NULL, [int_company] INT NULL,
  [str_comment] NVARCHAR(MAX) NULL, [int_status] INT NULL, [int_deleted] INT NULL, [time_created] DATETIME NULL,
  [time_modified] DATETIME NULL, [dec_latitude] DECIMAL(18,2) NULL, [dec_longitude] DECIMAL(18,2) NULL,
  [time_timestamp] DATETIME NULL, [dec_heading] DECIMAL(18,2) NULL, [dec_speed] DECIMAL(18,2) NULL, [int_flags] INT NULL,
  [time_received] DATETIME NULL, [int_satellites] INT NULL, [int_gsmsignal] INT NULL, [int_voltage] INT NULL,
  [int_minsatellites] INT NULL, [int_avgsatellites] INT NULL, [int_maxsatellites] INT NULL, [int_mingsmsignal] INT NULL,
  [int_avggsmsignal] INT NULL, [int_maxgsmsignal] INT NULL, [int_minvoltage] INT NULL, [int_avgvoltage] INT NULL,
  [int_maxvoltage] INT NULL, [time_lastflankignitionoff] DATETIME NULL, [int_lastignitionoffvoltage] INT NULL,
  [time_lastzerovoltage] DATETIME NULL, [int_operator] INT NULL, [time_sent] NVARCHAR(MAX) NULL, [int_installer] INT NULL,
  [int_model] INT NULL, [time_contract_start] NVARCHAR(MAX) NULL, [time_contract_end] NVARCHAR(MAX) NULL,
  [int_monthly_fee] INT NULL, [int_invoice_interval_months] INT NULL, [time_invoiced_until] NVARCHAR(MAX) NULL,
  [int_workorder_invoice] INT NULL, [int_invoice_offset] INT NULL, [int_contract_months] INT NULL, [int_server] INT NULL,
  [str_login] NVARCHAR(MAX) NULL, [str_password] NVARCHAR(MAX) NULL, [time_firmware] DATETIME NULL, [int_start_fee] INT NULL,
  [time_start_fee_invoiced] NVARCHAR(MAX) NULL, [int_start_fee_preinvoice] INT NULL, [int_workorder_installation] INT NULL,
  [dec_temperature] DECIMAL(18,2) NULL, [int_received_server] INT NULL, [int_reseller] INT NULL, [str_name] NVARCHAR(MAX) NULL,
  [str_icon] NVARCHAR(MAX) NULL, [int_indexation] INT NULL, [time_indexation_start] NVARCHAR(10) NULL);
CREATE TABLE [dbo].[history] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_salesman] INT NULL, [str_name] NVARCHAR(MAX) NULL,
  [str_script] NVARCHAR(MAX) NULL, [str_querystring] NVARCHAR(MAX) NULL, [int_returnpoint] TINYINT NULL,
  [str_description] NVARCHAR(MAX) NULL, [int_hidden] INT NULL, [int_resourceid] INT NULL, [int_tab] INT NULL,
  [int_sessionid] INT NULL);
CREATE TABLE [dbo].[holiday] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_holidayname] NVARCHAR(MAX) NULL,
  [time_holidaydate] DATETIME NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL);
CREATE TABLE [dbo].[imported_article_alias] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_company] INT NULL,
  [str_customer_no] NVARCHAR(MAX) NULL, [str_article_no] NVARCHAR(MAX) NULL, [str_alias] NVARCHAR(MAX) NULL,
  [int_nodelete] INT NULL);
CREATE TABLE [dbo].[imported_contact] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_company] INT NULL,
  [int_contactid] INT NULL, [str_customer_number] NVARCHAR(MAX) NULL, [str_name] NVARCHAR(MAX) NULL,
  [str_telephone] NVARCHAR(MAX) NULL, [str_telephone2] NVARCHAR(MAX) NULL, [str_mobilephone] NVARCHAR(MAX) NULL,
  [str_email] NVARCHAR(MAX) NULL, [str_notes] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL,
  [int_nodelete] INT NULL, [guid_id] UNIQUEIDENTIFIER NULL);
CREATE TABLE [dbo].[imported_currency] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_company] INT NULL,
  [str_code] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL, [int_nodelete] INT NULL,
  [guid_id] UNIQUEIDENTIFIER NULL);
CREATE TABLE [dbo].[imported_discount] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_article_no] NVARCHAR(MAX) NULL,
  [str_customer_no] NVARCHAR(MAX) NULL, [dec_price] DECIMAL(18,2) NULL, [dec_discount] DECIMAL(18,2) NULL,
  [dec_coverage] DECIMAL(18,2) NULL, [int_company] INT NULL, [int_nodelete] INT NULL, [guid_id] UNIQUEIDENTIFIER NULL,
  [str_pricelist] NVARCHAR(MAX) NULL, [date_start] DATETIME NULL, [date_end] DATETIME NULL, [date_modified] DATETIME NULL);
CREATE TABLE [dbo].[imported_edinote] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_company] INT NULL,
  [str_suppliername] NVARCHAR(MAX) NULL, [time_date] DATETIME NULL, [str_reference] NVARCHAR(MAX) NULL,
  [str_ordermarking] NVARCHAR(MAX) NULL, [str_ordernumber] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL,
  [int_resourcetype] INT NULL, [int_resource] INT NULL, [int_salesman] INT NULL, [time_imported] DATETIME NULL,
  [int_status] INT NULL, [int_supplier] INT NULL, [int_workorder] INT NULL, [int_project0] INT NULL, [int_project1] INT NULL,
  [int_project2] INT NULL);
CREATE TABLE [dbo].[imported_edinote_line] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_edinote] INT NULL,
  [str_article_no] NVARCHAR(MAX) NULL, [str_name] NVARCHAR(MAX) NULL, [dec_quantity] DECIMAL(18,2) NULL,
  [dec_pricebuy] DECIMAL(18,2) NULL, [str_unit] NVARCHAR(MAX) NULL, [int_exclude] INT NULL, [int_nocost] INT NULL,
  [dec_discount] DECIMAL(18,2) NULL, [int_summaryextra] INT NULL, [dec_price] DECIMAL(18,2) NULL,
  [dec_invoicequantity] DECIMAL(18,2) NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL);
CREATE TABLE [dbo].[imported_invoice] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_documentno] INT NULL,
  [int_company] INT NULL, [time_invoicedate] NVARCHAR(MAX) NULL, [str_customername] NVARCHAR(MAX) NULL,
  [str_invoicetype] NVARCHAR(MAX) NULL, [dec_sum] DECIMAL(18,2) NULL, [time_paid] NVARCHAR(MAX) NULL, [int_project0] INT NULL,
  [int_project1] INT NULL, [int_project2] INT NULL, [int_nodelete] INT NULL, [str_due_date] NVARCHAR(MAX) NULL,
  [int_canceled] INT NULL, [guid_id] UNIQUEIDENTIFIER NULL, [dec_total] DECIMAL(14,0) NULL,
  [dec_invoice_total] DECIMAL(14,2) NULL, [str_project] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[imported_invoice_file] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_company] INT NULL,
  [int_documentno] INT NULL, [bin_invoice] VARBINARY(MAX) NULL);
CREATE TABLE [dbo].[imported_invoice_payment] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_company] INT NULL,
  [dec_sum] DECIMAL(18,2) NULL, [int_documentno] INT NULL, [time_payment_date] NVARCHAR(MAX) NULL, [int_nodelete] INT NULL,
  [int_rownum] INT NULL, [int_reference] INT NULL, [guid_payment] UNIQUEIDENTIFIER NULL);
CREATE TABLE [dbo].[imported_keys] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [key_id] NVARCHAR(MAX) NULL,
  [rfid] NVARCHAR(MAX) NULL, [guid_id] UNIQUEIDENTIFIER NULL);
CREATE TABLE [dbo].[imported_price] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_pricelist] NVARCHAR(MAX) NULL,
  [str_no] NVARCHAR(MAX) NULL, [dec_price] DECIMAL(18,2) NULL, [int_company] INT NULL, [int_nodelete] INT NULL,
  [guid_id] UNIQUEIDENTIFIER NULL, [date_start] DATETIME NULL, [date_end] DATETIME NULL, [date_modified] DATETIME NULL);
CREATE TABLE [dbo].[imported_pricecondition] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_company] INT NULL,
  [str_pricelist] NVARCHAR(MAX) NULL, [str_pricelist_base] NVARCHAR(MAX) NULL, [str_no] NVARCHAR(MAX) NULL,
  [dec_discount] DECIMAL(18,2) NULL, [dec_price] DECIMAL(18,2) NULL, [str_customer_no] NVARCHAR(MAX) NULL,
  [int_category] INT NULL, [int_discount_in_price] INT NULL);
CREATE TABLE [dbo].[imported_pricelist] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_no] NVARCHAR(MAX) NULL,
  [str_name] NVARCHAR(MAX) NULL, [int_company] INT NULL, [int_nodelete] INT NULL, [guid_id] UNIQUEIDENTIFIER NULL,
  [str_note] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[imported_profitcentre] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_company] INT NULL,
  [str_code] NVARCHAR(MAX) NULL, [str_name] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL,
  [int_nodelete] INT NULL, [guid_id] UNIQUEIDENTIFIER NULL, [int_inactive] INT NULL);
CREATE TABLE [dbo].[imported_project] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_company] INT NULL,
  [str_code_of_project] NVARCHAR(MAX) NULL, [str_name] NVARCHAR(MAX) NULL, [str_date_of_beginning] NVARCHAR(MAX) NULL,
  [str_date_of_end] NVARCHAR(MAX) NULL, [str_date_of_closure] NVARCHAR(MAX) NULL, [str_responsible_of_project] NVARCHAR(MAX) NULL,
  [str_customer_number] NVARCHAR(MAX) NULL, [str_customer_name] NVARCHAR(MAX) NULL, [str_our_order_number] NVARCHAR(MAX) NULL,
  [str_customer_order_number] NVARCHAR(MAX) NULL, [str_customer_reference_name] NVARCHAR(MAX) NULL,
  [str_telephone] NVARCHAR(MAX) NULL, [str_fax] NVARCHAR(MAX) NULL, [str_note_about_workplace] NVARCHAR(MAX) NULL,
  [str_note_about_workplace2] NVARCHAR(MAX) NULL, [str_note1] NVARCHAR(MAX) NULL, [str_note2] NVARCHAR(MAX) NULL,
  [str_note3] NVARCHAR(MAX) NULL, [str_note4] NVARCHAR(MAX) NULL, [str_chart_of_accounts_type] NVARCHAR(MAX) NULL,
  [int_closed] INT NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL, [int_nodelete] INT NULL,
  [guid_id] UNIQUEIDENTIFIER NULL);
CREATE TABLE [dbo].[imported_salarycode] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_code] NVARCHAR(MAX) NULL,
  [str_description] NVARCHAR(MAX) NULL, [int_nodelete] INT NULL, [int_regulartime] INT NULL, [guid_id] UNIQUEIDENTIFIER NULL,
  [str_unit] NVARCHAR(MAX) NULL, [int_company] INT NULL);
CREATE TABLE [dbo].[imported_supplier] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_company] INT NULL,
  [str_organisation_number] NVARCHAR(MAX) NULL, [str_bgiro] NVARCHAR(MAX) NULL, [str_pgiro] NVARCHAR(MAX) NULL,
  [str_telephone] NVARCHAR(MAX) NULL, [str_telephone2] NVARCHAR(MAX) NULL, [str_number] NVARCHAR(MAX) NULL,
  [str_name] NVARCHAR(MAX) NULL, [str_our_customer_number] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL,
  [time_modified] DATETIME NULL, [str_mailing_address] NVARCHAR(MAX) NULL, [str_zipcode] NVARCHAR(MAX) NULL,
  [str_city] NVARCHAR(MAX) NULL, [str_code_of_terms_of_payment] NVARCHAR(MAX) NULL, [int_ocr_supplier] INT NULL,
  [str_document] NVARCHAR(MAX) NULL, [str_mailing_address2] NVARCHAR(MAX) NULL, [str_www] NVARCHAR(MAX) NULL,
  [str_email] NVARCHAR(MAX) NULL, [str_preacct] NVARCHAR(MAX) NULL, [int_nodelete] INT NULL,
  [str_termsofpayment] NVARCHAR(MAX) NULL, [int_inactive] INT NULL, [guid_id] UNIQUEIDENTIFIER NULL);
CREATE TABLE [dbo].[imported_supplierinvoice] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_project0] INT NULL,
  [int_project1] INT NULL, [int_project2] INT NULL, [int_documentno] INT NULL, [int_company] INT NULL,
  [time_supplierinvoicedate] NVARCHAR(MAX) NULL, [str_suppliername] NVARCHAR(MAX) NULL,
  [str_supplierinvoicetype] NVARCHAR(MAX) NULL, [dec_sum] DECIMAL(18,2) NULL, [str_supplierinvoiceno] NVARCHAR(MAX) NULL,
  [int_nodelete] INT NULL, [time_paid] NVARCHAR(MAX) NULL, [guid_id] UNIQUEIDENTIFIER NULL, [dec_total] DECIMAL(18,2) NULL,
  [dec_invoice_total] DECIMAL(18,2) NULL, [str_project] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[imported_supplierinvoice_payment] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_company] INT NULL,
  [dec_sum] DECIMAL(18,2) NULL, [int_documentno] INT NULL, [time_payment_date] NVARCHAR(MAX) NULL, [int_nodelete] INT NULL,
  [int_rownum] INT NULL, [str_subtype] NVARCHAR(MAX) NULL, [int_reference] INT NULL, [guid_payment] UNIQUEIDENTIFIER NULL);
CREATE TABLE [dbo].[imported_vehicle] ([Id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_company] INT NULL,
  [str_owner] NVARCHAR(MAX) NULL, [str_licenseplate] NVARCHAR(MAX) NULL, [str_vin] NVARCHAR(MAX) NULL,
  [str_inspectionstatus] NVARCHAR(MAX) NULL, [time_lastinspectiondate] DATETIME2 NOT NULL,
  [time_inspectionValidUntil] DATETIME2 NOT NULL, [str_odometer] NVARCHAR(MAX) NULL, [str_manufacturer] NVARCHAR(MAX) NULL,
  [str_model] NVARCHAR(MAX) NULL, [str_type] NVARCHAR(MAX) NULL, [str_typeclass] NVARCHAR(MAX) NULL, [int_vehicleyear] INT NULL,
  [int_modelyear] INT NULL, [int_reusedlicenseplate] INT NULL, [str_vehiclestatus] NVARCHAR(MAX) NULL,
  [str_origin] NVARCHAR(MAX) NULL, [str_manufacturingdate] NVARCHAR(MAX) NULL, [str_manufacturingcountry] NVARCHAR(MAX) NULL,
  [time_firstregistrationdate] DATETIME2 NOT NULL, [time_firstdateintraffic] DATETIME2 NOT NULL, [int_leasing] INT NULL,
  [int_boughtoncredit] INT NULL, [int_numberofowners] INT NULL, [time_lastchangeofownership] DATETIME NULL, [int_tax] INT NULL,
  [int_malustax] INT NULL, [str_taxmonth] NVARCHAR(MAX) NULL, [str_powerhp1] NVARCHAR(MAX) NULL,
  [str_powerhp2] NVARCHAR(MAX) NULL, [str_powerhp3] NVARCHAR(MAX) NULL, [str_powerkw1] NVARCHAR(MAX) NULL,
  [str_powerkw2] NVARCHAR(MAX) NULL, [str_powerkw3] NVARCHAR(MAX) NULL, [str_cylindervolume] NVARCHAR(MAX) NULL,
  [str_topspeed] NVARCHAR(MAX) NULL, [str_fuel1] NVARCHAR(MAX) NULL, [str_fuel2] NVARCHAR(MAX) NULL,
  [str_fuel3] NVARCHAR(MAX) NULL, [str_fuelcombination] NVARCHAR(MAX) NULL, [str_consumption1] NVARCHAR(MAX) NULL,
  [str_consumption2] NVARCHAR(MAX) NULL, [str_consumption3] NVARCHAR(MAX) NULL, [str_co21] NVARCHAR(MAX) NULL,
  [str_co22] NVARCHAR(MAX) NULL, [str_co23] NVARCHAR(MAX) NULL, [str_transmission] NVARCHAR(MAX) NULL,
  [int_fourwheeldrive] INT NULL, [str_soundlevel1] NVARCHAR(MAX) NULL, [str_soundlevel2] NVARCHAR(MAX) NULL,
  [str_soundlevel3] NVARCHAR(MAX) NULL, [int_numberofpassengers] INT NULL, [int_passengerairbag] INT NULL,
  [str_pulley1] NVARCHAR(MAX) NULL, [str_pulley2] NVARCHAR(MAX) NULL, [str_chassicode1] NVARCHAR(MAX) NULL,
  [str_chassicode2] NVARCHAR(MAX) NULL, [str_chassi] NVARCHAR(MAX) NULL, [str_color] NVARCHAR(MAX) NULL, [int_length] INT NULL,
  [int_width] INT NULL, [int_height] INT NULL, [int_kerbweight] INT NULL, [int_grossweight] INT NULL, [int_ladenmass] INT NULL,
  [int_unbrakedtrailermaxgrossweight] INT NULL, [int_brakedtrailermaxgrossweight] INT NULL,
  [int_brakedtrailermaxtotalweightb] INT NULL, [int_brakedtrailermaxtotalweightbextended] INT NULL,
  [int_brakedtrailermaxcombinedgrossweigth] INT NULL, [str_tirefront] NVARCHAR(MAX) NULL, [str_tireback] NVARCHAR(MAX) NULL,
  [str_rimfront] NVARCHAR(MAX) NULL, [str_rimback] NVARCHAR(MAX) NULL, [int_axlewidth1] INT NULL, [int_axlewidth2] INT NULL,
  [int_axlewidth3] INT NULL, [int_axlewidthmin1] INT NULL, [int_axlewidthmin2] INT NULL, [int_axlewidthmin3] INT NULL,
  [str_category] NVARCHAR(MAX) NULL, [str_eeg] NVARCHAR(MAX) NULL, [str_nox1] NVARCHAR(MAX) NULL, [str_nox2] NVARCHAR(MAX) NULL,
  [str_nox3] NVARCHAR(MAX) NULL, [str_thcnox1] NVARCHAR(MAX) NULL, [str_thcnox2] NVARCHAR(MAX) NULL,
  [str_thcnox3] NVARCHAR(MAX) NULL, [str_ecoclass] NVARCHAR(MAX) NULL, [str_emissionclass] NVARCHAR(MAX) NULL,
  [str_euroncap] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[imported_vehicle_history] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_imported_vehicle] INT NOT NULL,
  [int_eventtype] INT NOT NULL, [time_date] DATETIME NOT NULL, [str_event] NVARCHAR(MAX) NULL, [ImportedVehicle_Id] INT NULL);
CREATE TABLE [dbo].[imported_account] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_noexport] INT NULL,
  [int_company] INT NULL, [str_number] NVARCHAR(MAX) NULL, [str_text] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL,
  [time_modified] DATETIME NULL, [int_projectallowed] INT NULL, [int_profitcentreallowed] INT NULL, [int_nodelete] INT NULL,
  [guid_id] UNIQUEIDENTIFIER NULL, [int_inactive] INT NULL);
CREATE TABLE [dbo].[imported_article] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_no] NVARCHAR(MAX) NULL,
  [dec_pricebuy] DECIMAL(18,2) NULL, [str_name] NVARCHAR(MAX) NULL, [int_company] INT NULL, [int_nodelete] INT NULL,
  [guid_id] UNIQUEIDENTIFIER NULL, [dec_vatpercent] DECIMAL(14,2) NULL, [str_salesaccount] NVARCHAR(MAX) NULL,
  [str_constructionaccount] NVARCHAR(MAX) NULL, [str_euaccount] NVARCHAR(MAX) NULL, [str_euvataccount] NVARCHAR(MAX) NULL,
  [str_exportaccount] NVARCHAR(MAX) NULL, [str_purchaseaccount] NVARCHAR(MAX) NULL, [str_stockaccount] NVARCHAR(MAX) NULL,
  [int_housework] INT NULL, [int_houseworktype] INT NULL);
CREATE TABLE [dbo].[imported_customer] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_company] INT NULL,
  [str_no] NVARCHAR(MAX) NULL, [str_corporateno] NVARCHAR(MAX) NULL, [str_assigner] NVARCHAR(MAX) NULL,
  [str_invoice_name] NVARCHAR(MAX) NULL, [str_invoice_address1] NVARCHAR(MAX) NULL, [str_invoice_address2] NVARCHAR(MAX) NULL,
  [str_invoice_postcode] NVARCHAR(MAX) NULL, [str_invoice_city] NVARCHAR(MAX) NULL, [str_invoice_phone] NVARCHAR(MAX) NULL,
  [str_pricelist] NVARCHAR(MAX) NULL, [str_invoice_mobile] NVARCHAR(MAX) NULL, [str_invoice_fax] NVARCHAR(MAX) NULL,
  [str_invoice_email] NVARCHAR(MAX) NULL, [str_comment] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL,
  [time_modified] DATETIME NULL, [int_buildservice] INT NULL, [str_discount_agreement] NVARCHAR(MAX) NULL,
  [int_nodelete] INT NULL, [str_paycond] NVARCHAR(MAX) NULL, [str_vatno] NVARCHAR(MAX) NULL, [int_einvoice_enabled] INT NULL,
  [int_inactive] INT NULL, [guid_id] UNIQUEIDENTIFIER NULL, [str_electronic_reference] NVARCHAR(MAX) NULL,
  [int_project0] INT NULL, [int_project1] INT NULL, [int_project2] INT NULL, [str_customer_category] NVARCHAR(MAX) NULL,
  [int_printoption_invoice] INT NULL, [str_customer_notes] NVARCHAR(MAX) NULL, [str_bookkeeping_template] NVARCHAR(MAX) NULL,
  [int_private_customer] INT NULL, [str_einvoice_id] NVARCHAR(MAX) NULL, [dec_administration_fee] DECIMAL(18,2) NULL,
  [str_tax_reduction_description_or_property] NVARCHAR(MAX) NULL,
  [str_tax_reduction_housing_cooperative_identity_number] NVARCHAR(MAX) NULL, [int_manualexport] INT NULL);
CREATE TABLE [dbo].[imported_voucher] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_documentno] INT NULL,
  [str_type] NVARCHAR(MAX) NULL, [int_company] INT NULL, [time_date] NVARCHAR(MAX) NULL, [str_info] NVARCHAR(MAX) NULL,
  [dec_sum] DECIMAL(18,2) NULL, [int_project0] INT NULL, [int_project1] INT NULL, [int_project2] INT NULL,
  [str_yearid] NVARCHAR(MAX) NULL, [int_verification] INT NULL, [int_row] INT NULL, [int_nodelete] INT NULL,
  [str_account_number] NVARCHAR(MAX) NULL, [int_deleted] INT NULL, [guid_id] UNIQUEIDENTIFIER NULL,
  [str_project] NVARCHAR(MAX) NULL, [str_dim3] NVARCHAR(MAX) NULL, [str_dim4] NVARCHAR(MAX) NULL, [str_dim5] NVARCHAR(MAX) NULL,
  [str_dim6] NVARCHAR(MAX) NULL, [str_dim7] NVARCHAR(MAX) NULL, [str_verification] NVARCHAR(MAX) NULL,
  [dec_debit] DECIMAL(18,2) NULL, [dec_credit] DECIMAL(18,2) NULL, [str_referencetype] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[info] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_sort] INT NULL, [str_name] NVARCHAR(MAX) NULL,
  [str_access] NVARCHAR(MAX) NULL, [str_icon] NVARCHAR(MAX) NULL, [int_hidden] INT NULL, [time_created] DATETIME NULL,
  [time_modified] DATETIME NULL);
CREATE TABLE [dbo].[keycard] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_no] NVARCHAR(MAX) NULL,
  [str_tagno] NVARCHAR(MAX) NULL, [int_keytype] INT NULL, [str_name] NVARCHAR(MAX) NULL, [int_creator] INT NULL,
  [str_description] NVARCHAR(MAX) NULL, [int_office] INT NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL,
  [int_deleted] INT NULL, [str_location] NVARCHAR(MAX) NULL, [int_project0] INT NULL, [int_project1] INT NULL,
  [int_project2] INT NULL, [int_discontinued] INT NULL, [int_company] INT NULL, [int_vehicle] INT NULL, [int_orderdue] INT NULL,
  [int_category] INT NULL, [int_cabinet] INT NULL, [int_position] INT NULL, [str_outmessage] NVARCHAR(MAX) NULL,
  [str_inmessage] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[keycardorder] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_keycard] INT NULL, [int_returnedto] INT NULL,
  [int_issuer] INT NULL, [str_receiver] NVARCHAR(MAX) NULL, [str_receiverphone] NVARCHAR(MAX) NULL, [time_out] DATETIME NULL,
  [time_in] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL, [int_salesman] INT NULL,
  [int_workorder] INT NULL, [time_due] DATETIME NULL, [bin_signature] NVARCHAR(MAX) NULL, [bin_signdata] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[log] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_sessionid] INT NULL, [int_salesman] INT NULL,
  [str_scriptname] NVARCHAR(MAX) NULL, [str_details] NVARCHAR(MAX) NULL, [str_subjecttable] NVARCHAR(MAX) NULL,
  [int_subjectid] INT NULL, [time_timestamp] DATETIME NULL);
CREATE TABLE [dbo].[login] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_salesman] INT NULL, [str_ip] NVARCHAR(MAX) NULL,
  [time_login] DATETIME NULL, [int_status] INT NULL, [time_lastactivity] DATETIME NULL, [int_sessionid] INT NULL,
  [int_activeseconds] INT NULL, [str_useragent] NVARCHAR(MAX) NULL, [str_purpose] NVARCHAR(MAX) NULL, [int_mobile] INT NULL,
  [int_setup_salesman] INT NULL, [int_security] INT NULL, [str_verified_user] NVARCHAR(MAX) NULL, [time_expire] DATETIME NULL,
  [str_secret] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[matter] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_sender] NVARCHAR(MAX) NULL,
  [str_reference] NVARCHAR(MAX) NULL, [str_object] NVARCHAR(MAX) NULL, [str_apartment] NVARCHAR(MAX) NULL,
  [str_description] NVARCHAR(MAX) NULL, [time_matter] DATETIME NULL, [str_contactperson] NVARCHAR(MAX) NULL,
  [str_contactphone] NVARCHAR(MAX) NULL, [str_contactemail] NVARCHAR(MAX) NULL, [str_workingsite] NVARCHAR(MAX) NULL,
  [str_city] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL, [time_closed] DATETIME NULL,
  [time_deadline] DATETIME NULL, [int_office] INT NULL, [int_company] INT NULL, [int_category] INT NULL,
  [str_comment] NVARCHAR(MAX) NULL, [int_type] INT NULL, [int_manager] INT NULL, [int_workorder] INT NULL, [int_status] INT NULL,
  [str_invoice_name] NVARCHAR(MAX) NULL, [str_no] NVARCHAR(MAX) NULL, [int_deleted] INT NULL, [str_hash] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[measure] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_resourcetype] INT NULL, [int_resource] INT NULL,
  [int_salesman] INT NULL, [time_timestamp] DATETIME NULL, [dec_latitude] DECIMAL(18,2) NULL, [dec_longitude] DECIMAL(18,2) NULL,
  [int_accuracy] INT NULL, [int_measuretype] INT NULL, [dec_value] DECIMAL(18,2) NULL, [str_value] NVARCHAR(MAX) NULL,
  [str_comment] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL, [int_deleted] INT NULL);
CREATE TABLE [dbo].[message] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_author] INT NULL, [int_flags] INT NULL,
  [str_subject] NVARCHAR(MAX) NULL, [str_message] NVARCHAR(MAX) NULL, [time_sent] DATETIME NULL, [time_due] DATETIME NULL,
  [int_deleted] INT NULL);
CREATE TABLE [dbo].[meta_setting] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_property] NVARCHAR(MAX) NULL,
  [str_value] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL, [int_fieldtype] INT NULL,
  [str_description] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[metadata] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_metadata_config] INT NULL,
  [int_resourcetype] INT NULL, [int_resource] INT NULL, [str_value] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[note] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_tab] INT NULL, [int_client] INT NULL,
  [time_date] NVARCHAR(MAX) NULL, [int_status] INT NULL, [int_deleted] INT NULL, [str_content] NVARCHAR(MAX) NULL,
  [int_index] INT NULL, [str_monthdate] NVARCHAR(MAX) NULL, [int_nextattester] INT NULL);
CREATE TABLE [dbo].[notification] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_type] INT NULL, [int_salesman] INT NULL,
  [int_resource] INT NULL, [time_date] DATETIME NULL, [time_acknowledged] DATETIME NULL, [str_text] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[object_property] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_name] NVARCHAR(MAX) NULL,
  [str_displayname] NVARCHAR(MAX) NULL, [str_table] NVARCHAR(MAX) NULL, [str_field] NVARCHAR(MAX) NULL,
  [str_fieldtype] NVARCHAR(MAX) NULL, [str_parameterdefinition] NVARCHAR(MAX) NULL, [str_propertyparameter] NVARCHAR(MAX) NULL,
  [int_propertysort] INT NULL);
CREATE TABLE [dbo].[object_value] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_property] INT NULL, [int_no] INT NULL,
  [str_name] NVARCHAR(MAX) NULL, [str_cssclass] NVARCHAR(MAX) NULL, [int_sort] INT NULL, [int_parent] INT NULL,
  [str_parameter] NVARCHAR(MAX) NULL, [str_access] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL,
  [time_modified] DATETIME NULL, [str_icon] NVARCHAR(MAX) NULL, [str_xmldata] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[office] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_name] NVARCHAR(MAX) NULL,
  [str_address1] NVARCHAR(MAX) NULL, [str_address2] NVARCHAR(MAX) NULL, [str_postcode] NVARCHAR(MAX) NULL,
  [str_city] NVARCHAR(MAX) NULL, [str_telephone] NVARCHAR(MAX) NULL, [str_telefax] NVARCHAR(MAX) NULL,
  [time_created] DATETIME NULL, [time_modified] DATETIME NULL, [dec_lat_min] DECIMAL(18,2) NULL, [dec_lng_min] DECIMAL(18,2) NULL,
  [dec_lat_max] DECIMAL(18,2) NULL, [dec_lng_max] DECIMAL(18,2) NULL, [str_otpmobile] NVARCHAR(MAX) NULL, [int_sortindex] INT NULL);
CREATE TABLE [dbo].[overhead] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_name] NVARCHAR(MAX) NULL, [int_parent] INT NULL,
  [int_sort] INT NULL, [dec_price] DECIMAL(18,2) NULL, [int_company] INT NULL, [int_deleted] INT NULL,
  [time_created] DATETIME NULL, [time_modified] DATETIME NULL);
CREATE TABLE [dbo].[page] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_document] INT NULL, [str_name] NVARCHAR(MAX) NULL,
  [str_htmlcontent] NVARCHAR(MAX) NULL, [str_plaincontent] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL,
  [time_modified] DATETIME NULL, [int_salesman] INT NULL, [int_parent] INT NULL, [str_access_read] NVARCHAR(MAX) NULL,
  [str_access_write] NVARCHAR(MAX) NULL, [int_deleted] INT NULL);
CREATE TABLE [dbo].[parameter] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_resourcetype] INT NULL, [int_resource] INT NULL,
  [str_table] NVARCHAR(MAX) NULL, [str_field] NVARCHAR(MAX) NULL, [str_value] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[phonecall] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_number] NVARCHAR(MAX) NULL,
  [str_responsedata] NVARCHAR(MAX) NULL, [str_callbackurl] NVARCHAR(MAX) NULL, [int_parent] INT NULL, [int_salesman] INT NULL,
  [time_created] DATETIME NULL, [time_modified] DATETIME NULL, [time_executeafter] DATETIME NULL, [time_executed] DATETIME NULL);
CREATE TABLE [dbo].[postcode] ([int_id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_street] NVARCHAR(MAX) NULL,
  [str_street_from] NVARCHAR(MAX) NULL, [str_street_to] NVARCHAR(MAX) NULL, [int_postcode] INT NOT NULL,
  [str_city] NVARCHAR(MAX) NULL, [str_lkf_code] NVARCHAR(MAX) NULL, [str_lan] NVARCHAR(MAX) NULL, [str_kommun] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[preinvoice] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_project0] INT NULL, [int_project1] INT NULL,
  [int_project2] INT NULL, [int_salesman] INT NULL, [str_assigner] NVARCHAR(MAX) NULL, [str_invoice_name] NVARCHAR(MAX) NULL,
  [str_invoicemarking] NVARCHAR(MAX) NULL, [str_invoice_address1] NVARCHAR(MAX) NULL, [str_invoice_address2] NVARCHAR(MAX) NULL,
  [str_invoice_postcode] NVARCHAR(MAX) NULL, [str_invoice_city] NVARCHAR(MAX) NULL, [str_invoicetext] NVARCHAR(MAX) NULL,
  [int_status] INT NULL, [int_type] INT NULL, [time_start] NVARCHAR(MAX) NULL, [time_end] NVARCHAR(MAX) NULL,
  [int_debitmethod] INT NULL, [int_price] INT NULL, [int_preinvoice_parent] INT NULL, [str_no] NVARCHAR(MAX) NULL,
  [time_created] DATETIME NULL, [time_modified] DATETIME NULL, [str_pricelist] NVARCHAR(MAX) NULL, [int_documentno] INT NULL,
  [int_buildservice] INT NULL, [int_layout] INT NULL, [str_exporterror] NVARCHAR(MAX) NULL, [dec_totalsum] DECIMAL(18,2) NULL,
  [str_corporateno] NVARCHAR(MAX) NULL, [int_nextattester] INT NULL, [guid_id] UNIQUEIDENTIFIER NULL, [int_layoutflags] INT NULL,
  [str_project] NVARCHAR(MAX) NULL, [str_invoice_phone] NVARCHAR(MAX) NULL, [str_invoice_mobile] NVARCHAR(MAX) NULL,
  [str_invoice_fax] NVARCHAR(MAX) NULL, [str_invoice_email] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[preinvoice_line_manual] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_workorder] INT NULL,
  [time_date] NVARCHAR(MAX) NULL, [str_article_no] NVARCHAR(MAX) NULL, [str_name] NVARCHAR(MAX) NULL,
  [dec_quantity] DECIMAL(18,2) NULL, [int_unit] INT NULL, [str_unit] NVARCHAR(MAX) NULL, [dec_price] DECIMAL(18,2) NULL,
  [dec_pricebuy] DECIMAL(18,2) NULL, [int_producttype] INT NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL,
  [str_imported_articleno] NVARCHAR(MAX) NULL, [str_imported_name] NVARCHAR(MAX) NULL, [int_nocost] INT NULL,
  [int_summaryextra] INT NULL, [dec_discount] DECIMAL(18,2) NULL, [int_calculus] INT NULL, [int_project0] INT NULL,
  [int_project1] INT NULL, [int_project2] INT NULL, [int_supplier] INT NULL, [int_imported_edinote] INT NULL,
  [int_flags] INT NULL, [int_exclude] INT NULL, [int_salesman] INT NULL, [time_start] DATETIME NULL, [time_end] DATETIME NULL,
  [int_nodate] INT NULL);
CREATE TABLE [dbo].[project] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_project0] INT NULL, [int_project1] INT NULL,
  [int_project2] INT NULL, [int_company] INT NULL, [str_jobtype] NVARCHAR(MAX) NULL, [str_workingsite] NVARCHAR(MAX) NULL,
  [str_assigner] NVARCHAR(MAX) NULL, [str_comment] NVARCHAR(MAX) NULL, [str_invoiceno] NVARCHAR(MAX) NULL, [int_status] INT NULL,
  [time_start] DATETIME NULL, [time_end] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL,
  [str_corporateno] NVARCHAR(MAX) NULL, [str_invoicemarking] NVARCHAR(MAX) NULL, [str_invoice_name] NVARCHAR(MAX) NULL,
  [str_invoice_address1] NVARCHAR(MAX) NULL, [str_invoice_address2] NVARCHAR(MAX) NULL, [str_invoice_postcode] NVARCHAR(MAX) NULL,
  [str_invoice_city] NVARCHAR(MAX) NULL, [str_invoice_phone] NVARCHAR(MAX) NULL, [str_invoice_mobile] NVARCHAR(MAX) NULL,
  [str_invoice_fax] NVARCHAR(MAX) NULL, [str_invoice_email] NVARCHAR(MAX) NULL, [str_no] NVARCHAR(MAX) NULL,
  [str_notes] NVARCHAR(MAX) NULL, [int_debitmethod] INT NULL, [int_price] INT NULL, [str_pricelist] NVARCHAR(MAX) NULL,
  [str_invoicetext] NVARCHAR(MAX) NULL, [str_buyername] NVARCHAR(MAX) NULL, [str_buyerphone] NVARCHAR(MAX) NULL,
  [int_office] INT NULL, [str_city] NVARCHAR(MAX) NULL, [int_manager] INT NULL, [str_buyeremail] NVARCHAR(MAX) NULL,
  [str_freetextsearch] NVARCHAR(MAX) NULL, [dec_latitude] DECIMAL(18,2) NULL, [dec_longitude] DECIMAL(18,2) NULL,
  [time_timestamp] DATETIME NULL, [dec_heading] DECIMAL(18,2) NULL, [dec_speed] DECIMAL(18,2) NULL, [time_received] DATETIME NULL,
  [dec_accuracy] INT NULL, [int_supplierinvoicechargepercent] DECIMAL(18,2) NULL, [int_maxsupplierinvoicecharge] INT NULL,
  [str_xmlcode] NVARCHAR(MAX) NULL, [dec_temperature] DECIMAL(18,2) NULL, [time_status1] DATETIME NULL,
  [time_status2] DATETIME NULL, [time_status4] DATETIME NULL, [time_status5] DATETIME NULL, [time_status6] DATETIME NULL,
  [int_custom1] INT NULL, [int_custom2] INT NULL, [int_custom3] INT NULL, [int_custom4] INT NULL, [int_custom5] INT NULL,
  [int_custom6] INT NULL, [int_custom7] INT NULL, [int_custom8] INT NULL, [int_custom9] INT NULL, [int_custom10] INT NULL,
  [int_custom11] INT NULL, [int_custom12] INT NULL, [int_custom13] INT NULL, [int_custom14] INT NULL, [int_custom15] INT NULL,
  [int_custom16] INT NULL, [int_custom17] INT NULL, [int_custom18] INT NULL, [int_custom19] INT NULL, [int_custom20] INT NULL,
  [int_custom21] INT NULL, [int_custom22] INT NULL, [int_custom23] INT NULL, [int_custom24] INT NULL, [int_custom25] INT NULL,
  [int_custom26] INT NULL, [int_custom27] INT NULL, [int_custom28] INT NULL, [int_custom29] INT NULL, [int_custom30] INT NULL,
  [str_customtext1] NVARCHAR(MAX) NULL, [str_customtext2] NVARCHAR(MAX) NULL, [str_customtext3] NVARCHAR(MAX) NULL,
  [str_customtext4] NVARCHAR(MAX) NULL, [str_customtext5] NVARCHAR(MAX) NULL, [str_customtext6] NVARCHAR(MAX) NULL,
  [str_customtext7] NVARCHAR(MAX) NULL, [str_customtext8] NVARCHAR(MAX) NULL, [str_customtext9] NVARCHAR(MAX) NULL,
  [str_customtext10] NVARCHAR(MAX) NULL, [str_customtext11] NVARCHAR(MAX) NULL, [str_customtext12] NVARCHAR(MAX) NULL,
  [str_customtext13] NVARCHAR(MAX) NULL, [str_customtext14] NVARCHAR(MAX) NULL, [str_customtext15] NVARCHAR(MAX) NULL,
  [str_customtext16] NVARCHAR(MAX) NULL, [str_customtext17] NVARCHAR(MAX) NULL, [str_customtext18] NVARCHAR(MAX) NULL,
  [str_customtext19] NVARCHAR(MAX) NULL, [str_customtext20] NVARCHAR(MAX) NULL, [str_customtext21] NVARCHAR(MAX) NULL,
  [str_customtext22] NVARCHAR(MAX) NULL, [str_customtext23] NVARCHAR(MAX) NULL, [str_customtext24] NVARCHAR(MAX) NULL,
  [str_customtext25] NVARCHAR(MAX) NULL, [str_customtext26] NVARCHAR(MAX) NULL, [str_customtext27] NVARCHAR(MAX) NULL,
  [str_customtext28] NVARCHAR(MAX) NULL, [str_customtext29] NVARCHAR(MAX) NULL, [str_customtext30] NVARCHAR(MAX) NULL,
  [str_project] NVARCHAR(MAX) NULL, [int_terminatedwithoutfinalinvoice] INT NULL, [int_reopenedbysupplierinvoice] INT NULL,
  [int_edinote_exclude] INT NULL);
CREATE TABLE [dbo].[report] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_name] NVARCHAR(MAX) NULL,
  [str_script] NVARCHAR(MAX) NULL, [str_query] NVARCHAR(MAX) NULL, [int_salesman] INT NULL, [time_requested] DATETIME NULL,
  [time_executed] DATETIME NULL, [time_completed] DATETIME NULL, [int_notified] INT NULL, [int_status] INT NULL,
  [int_rows] INT NULL, [int_size] INT NULL, [str_folder] NVARCHAR(MAX) NULL, [int_deleted] INT NULL, [int_cols] INT NULL,
  [int_schedule_history] INT NULL, [int_postprocess] INT NULL, [int_parent] INT NULL, [str_name_origin] NVARCHAR(MAX) NULL,
  [int_source] INT NULL, [int_failure] INT NULL, [int_rerun_interval] INT NULL);
CREATE TABLE [dbo].[salaryreport] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_salesman] INT NULL, [int_status] INT NULL,
  [time_period] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL, [int_reporttype] INT NULL,
  [int_nextattester] INT NULL);
CREATE TABLE [dbo].[salesman] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_corporateno] NVARCHAR(MAX) NULL,
  [str_name] NVARCHAR(MAX) NULL, [str_address1] NVARCHAR(MAX) NULL, [str_address2] NVARCHAR(MAX) NULL,
  [str_postcode] NVARCHAR(MAX) NULL, [str_city] NVARCHAR(MAX) NULL, [str_phone] NVARCHAR(MAX) NULL,
  [str_mobile] NVARCHAR(MAX) NULL, [str_fax] NVARCHAR(MAX) NULL, [str_email] NVARCHAR(MAX) NULL, [str_comment] NVARCHAR(MAX) NULL,
  [str_username] NVARCHAR(MAX) NULL, [str_defaultpage] NVARCHAR(MAX) NULL, [pwd_password] NVARCHAR(MAX) NULL,
  [int_group] INT NULL, [str_badge] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL,
  [int_deleted] INT NULL, [str_deletereason] NVARCHAR(MAX) NULL, [str_policebadge] NVARCHAR(MAX) NULL, [int_company] INT NULL,
  [int_supervisor] INT NULL, [str_employeenumber] NVARCHAR(MAX) NULL, [int_office] INT NULL, [int_hoursperday] INT NULL,
  [int_status] INT NULL, [str_status] NVARCHAR(MAX) NULL, [int_statussort] INT NULL, [time_statusreturn] NVARCHAR(MAX) NULL,
  [str_position] NVARCHAR(MAX) NULL, [int_delegate] INT NULL, [str_cookiehash] NVARCHAR(MAX) NULL,
  [str_parameters] NVARCHAR(MAX) NULL, [str_image_contenttype] NVARCHAR(MAX) NULL, [time_validuntil] NVARCHAR(MAX) NULL,
  [int_nopassword] INT NULL, [str_preset_manager] NVARCHAR(MAX) NULL, [str_preset_company] NVARCHAR(MAX) NULL,
  [str_preset_office] NVARCHAR(MAX) NULL, [str_preset_project1] NVARCHAR(MAX) NULL, [str_quicklogin_hash] NVARCHAR(MAX) NULL,
  [time_quicklogin_validuntil] NVARCHAR(MAX) NULL, [str_login_iprange] NVARCHAR(MAX) NULL, [int_lastworkordernotified] INT NULL,
  [int_supplierinvoicereminderdays] INT NULL, [int_attestlimit] INT NULL, [int_attestsupervisor] INT NULL,
  [int_supplierinvoicewaitingreminderdays] INT NULL, [int_supplierinvoicereminder] INT NULL, [int_alcotestrate] INT NULL,
  [str_gpssummary_default_comment] NVARCHAR(MAX) NULL, [dec_hoursperweek] DECIMAL(18,2) NULL, [int_category] INT NULL,
  [dec_hoursperday1] DECIMAL(18,2) NULL, [dec_hoursperday2] DECIMAL(18,2) NULL, [dec_hoursperday3] DECIMAL(18,2) NULL,
  [dec_hoursperday4] DECIMAL(18,2) NULL, [dec_hoursperday5] DECIMAL(18,2) NULL, [dec_hoursperday6] DECIMAL(18,2) NULL,
  [dec_hoursperday7] DECIMAL(18,2) NULL, [int_salarytype] INT NULL, [int_supplierinvoice_ocrnameattestexclude] INT NULL,
  [int_custom1] INT NULL, [int_custom2] INT NULL, [int_custom3] INT NULL, [int_custom4] INT NULL, [int_custom5] INT NULL,
  [int_custom6] INT NULL, [int_custom7] INT NULL, [int_custom8] INT NULL, [int_custom9] INT NULL, [int_custom10] INT NULL,
  [int_custom11] INT NULL, [int_custom12] INT NULL, [int_custom13] INT NULL, [int_custom14] INT NULL, [int_custom15] INT NULL,
  [int_custom16] INT NULL, [int_custom17] INT NULL, [int_custom18] INT NULL, [int_custom19] INT NULL, [int_custom20] INT NULL,
  [int_custom21] INT NULL, [int_custom22] INT NULL, [int_custom23] INT NULL, [int_custom24] INT NULL, [int_custom25] INT NULL,
  [int_custom26] INT NULL, [int_custom27] INT NULL, [int_custom28] INT NULL, [int_custom29] INT NULL, [int_custom30] INT NULL,
  [str_customtext1] NVARCHAR(MAX) NULL, [str_customtext2] NVARCHAR(MAX) NULL, [str_customtext3] NVARCHAR(MAX) NULL,
  [str_customtext4] NVARCHAR(MAX) NULL, [str_customtext5] NVARCHAR(MAX) NULL, [str_customtext6] NVARCHAR(MAX) NULL,
  [str_customtext7] NVARCHAR(MAX) NULL, [str_customtext8] NVARCHAR(MAX) NULL, [str_customtext9] NVARCHAR(MAX) NULL,
  [str_customtext10] NVARCHAR(MAX) NULL, [str_customtext11] NVARCHAR(MAX) NULL, [str_customtext12] NVARCHAR(MAX) NULL,
  [str_customtext13] NVARCHAR(MAX) NULL, [str_customtext14] NVARCHAR(MAX) NULL, [str_customtext15] NVARCHAR(MAX) NULL,
  [str_customtext16] NVARCHAR(MAX) NULL, [str_customtext17] NVARCHAR(MAX) NULL, [str_customtext18] NVARCHAR(MAX) NULL,
  [str_customtext19] NVARCHAR(MAX) NULL, [str_customtext20] NVARCHAR(MAX) NULL, [str_customtext21] NVARCHAR(MAX) NULL,
  [str_customtext22] NVARCHAR(MAX) NULL, [str_customtext23] NVARCHAR(MAX) NULL, [str_customtext24] NVARCHAR(MAX) NULL,
  [str_customtext25] NVARCHAR(MAX) NULL, [str_customtext26] NVARCHAR(MAX) NULL, [str_customtext27] NVARCHAR(MAX) NULL,
  [str_customtext28] NVARCHAR(MAX) NULL, [str_customtext29] NVARCHAR(MAX) NULL, [str_customtext30] NVARCHAR(MAX) NULL,
  [str_oauth_identity] NVARCHAR(MAX) NULL, [int_subscriptionflags] INT NULL, [str_iso_language] NVARCHAR(MAX) NULL,
  [str_portaladmin_userid] NVARCHAR(MAX) NULL, [str_external_id] NVARCHAR(MAX) NULL, [str_external_system] NVARCHAR(MAX) NULL,
  [str_vismaonline_id] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[schedule] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_name] NVARCHAR(MAX) NULL,
  [str_comment] NVARCHAR(MAX) NULL, [int_type] INT NULL, [int_category] INT NULL, [int_salesman] INT NULL, [int_run] INT NULL,
  [int_flags] INT NULL, [int_deleted] INT NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL,
  [str_freetextsearch] NVARCHAR(MAX) NULL, [int_group] INT NULL);
CREATE TABLE [dbo].[scheme] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_resourcetype] INT NULL, [int_resource] INT NULL,
  [int_parent] INT NULL, [time_start] NVARCHAR(MAX) NULL, [time_end] NVARCHAR(MAX) NULL, [str_comment] NVARCHAR(MAX) NULL,
  [int_schedule_interval] INT NULL, [int_deleted] INT NULL, [int_category] INT NULL, [time_created] DATETIME NULL,
  [time_modified] DATETIME NULL, [int_serial] INT NULL, [str_exchangeid] NVARCHAR(MAX) NULL, [int_sessionid] INT NULL,
  [str_start] NVARCHAR(MAX) NULL, [str_end] NVARCHAR(MAX) NULL, [int_tab] INT NULL, [int_notified] INT NULL);
CREATE TABLE [dbo].[service] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_name] NVARCHAR(MAX) NULL,
  [str_version] NVARCHAR(MAX) NULL, [str_type] NVARCHAR(MAX) NULL, [int_group] INT NULL, [int_update] INT NULL,
  [time_update] DATETIME NULL);
CREATE TABLE [dbo].[signature] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_resourcetype] INT NULL, [int_resource] INT NULL,
  [int_salesman] INT NULL, [bin_signature] VARBINARY(MAX) NULL, [str_name] NVARCHAR(MAX) NULL, [str_email] NVARCHAR(MAX) NULL,
  [time_created] DATETIME NULL, [str_signature_contenttype] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[sms] ([int_sms_id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_sms_status] NVARCHAR(MAX) NULL,
  [str_sms_message] NVARCHAR(MAX) NULL, [str_sms_number] NVARCHAR(MAX) NULL, [str_sms_notes] NVARCHAR(MAX) NULL,
  [tim_sms_created] DATETIME NULL, [tim_sms_executed] DATETIME NULL, [int_sms_type] INT NOT NULL,
  [str_sms_from] NVARCHAR(MAX) NULL, [str_callbackurl] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[supervisor] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_corporateno] NVARCHAR(MAX) NULL,
  [str_name] NVARCHAR(MAX) NULL, [str_address1] NVARCHAR(MAX) NULL, [str_address2] NVARCHAR(MAX) NULL,
  [str_postcode] NVARCHAR(MAX) NULL, [str_city] NVARCHAR(MAX) NULL, [str_phone] NVARCHAR(MAX) NULL,
  [str_mobile] NVARCHAR(MAX) NULL, [str_fax] NVARCHAR(MAX) NULL, [str_email] NVARCHAR(MAX) NULL, [str_comment] NVARCHAR(MAX) NULL,
  [str_username] NVARCHAR(MAX) NULL, [str_defaultpage] NVARCHAR(MAX) NULL, [pwd_password] NVARCHAR(MAX) NULL,
  [int_group] INT NULL, [str_badge] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL,
  [int_deleted] INT NULL, [str_deletereason] NVARCHAR(MAX) NULL, [str_policebadge] NVARCHAR(MAX) NULL, [int_company] INT NULL,
  [int_supervisor] INT NULL, [str_employeenumber] NVARCHAR(MAX) NULL, [int_office] INT NULL, [int_hoursperday] INT NULL,
  [int_status] INT NULL, [str_status] NVARCHAR(MAX) NULL, [int_statussort] INT NULL, [time_statusreturn] NVARCHAR(MAX) NULL,
  [str_position] NVARCHAR(MAX) NULL, [int_delegate] INT NULL, [str_cookiehash] NVARCHAR(MAX) NULL,
  [str_parameters] NVARCHAR(MAX) NULL, [bin_image] VARBINARY(MAX) NULL, [str_image_contenttype] NVARCHAR(MAX) NULL,
  [time_validuntil] NVARCHAR(MAX) NULL, [int_nopassword] INT NULL, [str_preset_manager] NVARCHAR(MAX) NULL,
  [str_preset_company] NVARCHAR(MAX) NULL, [str_preset_office] NVARCHAR(MAX) NULL, [str_preset_project1] NVARCHAR(MAX) NULL,
  [str_quicklogin_hash] NVARCHAR(MAX) NULL, [time_quicklogin_validuntil] NVARCHAR(MAX) NULL,
  [str_login_iprange] NVARCHAR(MAX) NULL, [int_lastworkordernotified] INT NULL, [int_supplierinvoicereminderdays] INT NULL,
  [int_attestlimit] INT NULL, [int_attestsupervisor] INT NULL, [int_supplierinvoicewaitingreminderdays] INT NULL,
  [int_supplierinvoicereminder] INT NULL, [int_alcotestrate] INT NULL, [str_gpssummary_default_comment] NVARCHAR(MAX) NULL,
  [dec_hoursperweek] DECIMAL(18,2) NULL);
CREATE TABLE [dbo].[supplier_fraud_list] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_supplier_name] NVARCHAR(MAX) NULL,
  [str_supplier_company_name] NVARCHAR(MAX) NULL, [str_organisation_number] NVARCHAR(MAX) NULL, [str_bgiro] NVARCHAR(MAX) NULL,
  [str_pgiro] NVARCHAR(MAX) NULL, [str_zip_city] NVARCHAR(MAX) NULL, [str_mailing_address] NVARCHAR(MAX) NULL,
  [str_telephone] NVARCHAR(MAX) NULL, [str_fax] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[supplierinvoice] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_filesize] INT NULL,
  [str_filename] NVARCHAR(MAX) NULL, [str_ocrdata] NVARCHAR(MAX) NULL, [int_company] INT NULL, [int_status] INT NULL,
  [time_status0] DATETIME NULL, [time_status1] DATETIME NULL, [time_status2] DATETIME NULL, [time_status3] DATETIME NULL,
  [time_status4] DATETIME NULL, [time_status5] DATETIME NULL, [time_status6] DATETIME NULL, [time_status7] DATETIME NULL,
  [time_status8] DATETIME NULL, [time_status9] DATETIME NULL, [time_status10] DATETIME NULL, [int_documentno] INT NULL,
  [str_type_of_invoice] NVARCHAR(MAX) NULL, [str_supplier_number] NVARCHAR(MAX) NULL, [str_supplier_name] NVARCHAR(MAX) NULL,
  [str_customer_number] NVARCHAR(MAX) NULL, [str_invoice_number] NVARCHAR(MAX) NULL, [str_organisation_number] NVARCHAR(MAX) NULL,
  [str_profit_centre] NVARCHAR(MAX) NULL, [str_project] NVARCHAR(MAX) NULL, [int_constructionvat] INT NULL,
  [dec_total] DECIMAL(18,2) NULL, [dec_cargo_fee] DECIMAL(18,2) NULL, [dec_vat_amount] DECIMAL(18,2) NULL,
  [str_currency_code] NVARCHAR(MAX) NULL, [dec_currency_rate] DECIMAL(18,2) NULL, [str_notes] NVARCHAR(MAX) NULL,
  [dec_local_sum] DECIMAL(18,2) NULL,
  [str_credit_number] NVARCHAR(MAX) NULL, [int_ignore_check_invnr] INT NULL, [time_lock] DATETIME NULL, [int_project0] INT NULL,
  [int_project1] INT NULL, [int_project2] INT NULL, [str_invoice_date] NVARCHAR(MAX) NULL, [str_due_date] NVARCHAR(MAX) NULL,
  [int_exported] INT NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL, [int_lock_salesman] INT NULL,
  [int_lock_sessionid] INT NULL, [str_exporterror] NVARCHAR(MAX) NULL, [str_auto_type_of_invoice] NVARCHAR(MAX) NULL,
  [str_auto_supplier_number] NVARCHAR(MAX) NULL, [str_auto_supplier_name] NVARCHAR(MAX) NULL,
  [str_auto_customer_number] NVARCHAR(MAX) NULL, [str_auto_invoice_number] NVARCHAR(MAX) NULL,
  [str_auto_organisation_number] NVARCHAR(MAX) NULL, [str_auto_profit_centre] NVARCHAR(MAX) NULL,
  [str_auto_project] NVARCHAR(MAX) NULL, [int_auto_constructionvat] INT NULL, [dec_auto_total] DECIMAL(18,2) NULL,
  [dec_auto_cargo_fee] DECIMAL(18,2) NULL, [dec_auto_vat_amount] DECIMAL(18,2) NULL, [str_auto_currency_code] NVARCHAR(MAX) NULL,
  [dec_auto_currency_rate] DECIMAL(18,2) NULL, [str_auto_invoice_date] NVARCHAR(MAX) NULL, [str_auto_due_date] NVARCHAR(MAX) NULL,
  [str_auto_credit_number] NVARCHAR(MAX) NULL, [int_linetemplate] INT NULL, [int_processed_for_training] INT NULL,
  [str_auto_invoice_number_old] NVARCHAR(MAX) NULL, [dec_auto_total_old] DECIMAL(18,2) NULL,
  [dec_auto_vat_amount_old] DECIMAL(18,2) NULL, [str_auto_invoice_date_old] NVARCHAR(MAX) NULL,
  [str_auto_due_date_old] NVARCHAR(MAX) NULL, [str_auto_organisation_number_old] NVARCHAR(MAX) NULL,
  [int_exclude_for_training] INT NULL, [str_proposed_accounts] NVARCHAR(MAX) NULL, [str_proposed_attesters] NVARCHAR(MAX) NULL,
  [str_hash] NVARCHAR(MAX) NULL, [int_automatic_suggestions] INT NULL, [int_email] INT NULL, [int_fraud_score] INT NULL,
  [str_auto_bgiro] NVARCHAR(MAX) NULL, [str_auto_pgiro] NVARCHAR(MAX) NULL, [str_auto_orgnr] NVARCHAR(MAX) NULL,
  [str_qrdata] NVARCHAR(MAX) NULL, [str_qrfields] NVARCHAR(MAX) NULL, [int_nextattester] INT NULL,
  [guid_id] UNIQUEIDENTIFIER NULL, [str_comments] NVARCHAR(MAX) NULL, [str_devoitdata] NVARCHAR(MAX) NULL,
  [int_verifystatus] INT NULL, [int_deleted] INT NULL, [str_delivery_date] NVARCHAR(MAX) NULL, [int_workorder] INT NULL,
  [int_einvoice] INT NULL, [str_ai_parsed_data] NVARCHAR(MAX) NULL, [time_status] DATETIME NULL, [bin_invoice] VARBINARY(MAX) NULL);
CREATE TABLE [dbo].[supplierinvoice_articleline] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_supplierinvoice] INT NOT NULL,
  [int_lineno] INT NULL, [str_identifier] NVARCHAR(MAX) NULL, [str_note] NVARCHAR(MAX) NULL,
  [str_accounting_cost] NVARCHAR(MAX) NULL, [str_order_line_reference] NVARCHAR(MAX) NULL, [str_item_name] NVARCHAR(MAX) NULL,
  [str_item_description] NVARCHAR(MAX) NULL, [str_standard_item_identification] NVARCHAR(MAX) NULL,
  [str_buyers_item_identification] NVARCHAR(MAX) NULL, [str_sellers_item_identification] NVARCHAR(MAX) NULL,
  [dec_item_price] DECIMAL(18,2) NULL, [dec_item_base_quantity] DECIMAL(18,2) NULL, [dec_quantity] DECIMAL(18,2) NULL,
  [dec_amount_without_vat] DECIMAL(18,2) NULL, [dec_vat_percentage] DECIMAL(18,2) NULL, [str_unit_code] NVARCHAR(MAX) NULL,
  [time_created] DATETIME NULL, [time_modified] DATETIME NULL);
CREATE TABLE [dbo].[supplierinvoice_config] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_company] INT NULL,
  [str_no] NVARCHAR(MAX) NULL, [int_project] INT NULL, [str_account_number] NVARCHAR(MAX) NULL,
  [dec_chargepercent] DECIMAL(18,2) NULL, [dec_maxcharge] DECIMAL(18,2) NULL, [dec_overheadpercent] DECIMAL(18,2) NULL,
  [str_article_no] NVARCHAR(MAX) NULL, [int_exclude] INT NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL);
CREATE TABLE [dbo].[supplierinvoice_gram] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_supplierinvoice] INT NULL,
  [str_supplier_number] NVARCHAR(MAX) NULL, [str_field] NVARCHAR(MAX) NULL, [str_ngram] NVARCHAR(MAX) NULL,
  [int_processed] INT NULL, [int_n] INT NULL, [int_step] INT NULL);
CREATE TABLE [dbo].[supplierinvoice_line] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_supplierinvoice] INT NULL,
  [str_account_number] NVARCHAR(MAX) NULL, [str_profit_centre] NVARCHAR(MAX) NULL, [str_project] NVARCHAR(MAX) NULL,
  [dec_amount] DECIMAL(18,2) NULL, [int_lineno] INT NULL, [str_auto] NVARCHAR(MAX) NULL, [int_insertspcs] INT NULL,
  [int_locked] INT NULL, [str_account_text] NVARCHAR(MAX) NULL, [int_project0] BIGINT NULL, [int_project1] BIGINT NULL,
  [int_project2] BIGINT NULL, [int_sessionid] INT NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL,
  [int_workorder] INT NULL, [dec_quantity] DECIMAL(18,2) NULL, [time_accrual_start_date] DATETIME NULL,
  [int_accrual_months] INT NULL, [int_preinvoice] INT NULL, [str_accrual_counter_account] NVARCHAR(MAX) NULL,
  [str_accrual_counter_project] NVARCHAR(MAX) NULL, [str_accrual_counter_profitcentre_code] NVARCHAR(MAX) NULL,
  [int_exclude] INT NULL, [dec_chargepercent] DECIMAL(18,2) NULL, [int_category] INT NULL, [dec_invoicesum] DECIMAL(18,2) NULL,
  [str_invoicetext] NVARCHAR(MAX) NULL, [dec_maxcharge] DECIMAL(18,2) NULL, [dec_overheadpercent] DECIMAL(18,2) NULL,
  [str_article_no] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[supplierinvoice_model] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_supplier_id] NVARCHAR(MAX) NULL,
  [str_index] NVARCHAR(MAX) NULL, [int_n] INT NULL, [int_step] INT NULL);
CREATE TABLE [dbo].[supplierinvoice_parameter] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_company] INT NULL,
  [int_exclude] INT NULL, [int_documentno] INT NULL, [int_chargepercent] DECIMAL(18,2) NULL, [int_invoiced] INT NULL,
  [int_preinvoice] INT NULL, [int_category] INT NULL, [int_project0] INT NULL, [int_project1] INT NULL, [int_project2] INT NULL,
  [dec_invoicesum] DECIMAL(18,2) NULL, [int_workorder] INT NULL, [str_invoicetext] NVARCHAR(MAX) NULL,
  [str_account_number] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[supplierinvoice_blob] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [bin_invoice] VARBINARY(MAX) NULL,
  [bin_xml] VARBINARY(MAX) NULL, [int_supplierinvoice] INT NOT NULL, [int_ai_parsed] INT NOT NULL DEFAULT 0);
CREATE TABLE [dbo].[tab] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_name] NVARCHAR(MAX) NULL,
  [str_listname] NVARCHAR(MAX) NULL, [int_sort] INT NULL, [str_access] NVARCHAR(MAX) NULL, [str_parameters] NVARCHAR(MAX) NULL,
  [int_default] INT NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL, [str_badgeurl] NVARCHAR(MAX) NULL,
  [int_mobile] INT NULL, [int_web] INT NULL, [str_access_write] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[timereport] ([Id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_workorder] INT NULL, [int_salesman] INT NULL,
  [str_description] NVARCHAR(MAX) NULL, [time_date] DATETIME NULL, [int_category] INT NULL, [int_status] INT NULL,
  [time_created] DATETIME NULL, [time_modified] DATETIME NULL, [str_comment] NVARCHAR(MAX) NULL, [str_other] NVARCHAR(MAX) NULL,
  [str_diary] NVARCHAR(MAX) NULL, [str_starttime] NVARCHAR(MAX) NULL, [str_endtime] NVARCHAR(MAX) NULL, [int_mobile] INT NULL,
  [int_nextattester] INT NULL, [str_invoicetext] NVARCHAR(MAX) NULL, [int_vehicle] INT NULL, [time_status0] DATETIME NULL,
  [time_status1] DATETIME NULL, [time_status2] DATETIME NULL, [time_status3] DATETIME NULL, [time_status4] DATETIME NULL,
  [time_status5] DATETIME NULL, [int_breakminutes] INT NULL, [time_signed] DATETIME NULL, [int_split] INT NULL,
  [int_split_reference] INT NULL);
CREATE TABLE [dbo].[timereport_line] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_timereport] INT NULL,
  [int_line_no] INT NULL, [str_article_no] NVARCHAR(MAX) NULL, [str_name] NVARCHAR(MAX) NULL, [dec_quantity] DECIMAL(18,2) NULL,
  [dec_trackingquantity] DECIMAL(18,2) NULL, [int_unit] INT NULL, [str_unit] NVARCHAR(MAX) NULL, [dec_price] DECIMAL(18,2) NULL,
  [dec_pricebuy] DECIMAL(18,2) NULL, [int_producttype] INT NULL, [int_exclude] INT NULL, [time_created] DATETIME NULL,
  [time_modified] DATETIME NULL, [str_imported_articleno] NVARCHAR(MAX) NULL, [str_imported_name] NVARCHAR(MAX) NULL,
  [int_nocost] INT NULL, [dec_discount] DECIMAL(18,2) NULL, [dec_adjustedquantity] DECIMAL(18,2) NULL, [int_adjusted] INT NULL,
  [str_imported_salaryarticleno] NVARCHAR(MAX) NULL, [int_supplier] INT NULL, [int_imported_edinote] INT NULL,
  [int_flags] INT NULL, [int_vehicle] INT NULL, [int_sessionid] INT NULL, [int_copyid] INT NULL,
  [str_matrixdata] NVARCHAR(MAX) NULL, [dec_invoicequantity] DECIMAL(18,2) NULL);
CREATE TABLE [dbo].[timereport_splitting] ([Id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_name] NVARCHAR(MAX) NULL,
  [int_active] INT NULL, [int_overhead_splitsetting] INT NULL, [str_overhead_articleno] NVARCHAR(MAX) NULL,
  [int_overhead_margin] INT NULL, [int_skipgeofencing] INT NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL);
CREATE TABLE [dbo].[timereport_splitting_link] ([Id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_timereport_splitting] INT NULL,
  [int_type] INT NULL, [int_workorder] INT NULL, [dec_percentageshare] DECIMAL(14,2) NULL,
  [int_minutes_required_in_zone] INT NOT NULL, [bit_apply_minimum_after] BIT NOT NULL, [time_created] DATETIME NULL,
  [time_modified] DATETIME NULL);
CREATE TABLE [dbo].[tracking] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_resourcetype] INT NULL, [int_resource] INT NULL,
  [int_button] INT NULL, [int_salesman] INT NULL, [int_status] INT NULL, [int_sessionid] INT NULL, [str_ip] NVARCHAR(MAX) NULL,
  [str_comment] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL, [time_finished] DATETIME NULL,
  [dec_latitude] DECIMAL(8,5) NULL, [dec_longitude] DECIMAL(8,5) NULL, [time_timestamp] DATETIME NULL,
  [dec_heading] DECIMAL(8,5) NULL, [dec_speed] DECIMAL(8,5) NULL, [int_flags] INT NULL, [time_received] DATETIME NULL);
CREATE TABLE [dbo].[vehicle] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_name] NVARCHAR(MAX) NULL,
  [str_licenseplate] NVARCHAR(MAX) NULL, [str_brand] NVARCHAR(MAX) NULL, [str_model] NVARCHAR(MAX) NULL,
  [str_modelyear] NVARCHAR(MAX) NULL, [int_seats] INT NULL, [str_color] NVARCHAR(MAX) NULL, [int_fueltype] INT NULL,
  [int_hook] INT NULL, [int_type] INT NULL, [int_status] INT NULL, [int_category] INT NULL, [int_salesman] INT NULL,
  [int_company] INT NULL, [int_office] INT NULL, [int_deleted] INT NULL, [str_icon] NVARCHAR(MAX) NULL,
  [str_description] NVARCHAR(MAX) NULL, [str_comment] NVARCHAR(MAX) NULL, [int_odometer] INT NULL,
  [time_odometer] NVARCHAR(MAX) NULL, [time_acquired] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL,
  [time_modified] DATETIME NULL, [str_gpsinstaller] NVARCHAR(MAX) NULL, [time_gpsinstalled] NVARCHAR(MAX) NULL,
  [str_gpsplacing] NVARCHAR(MAX) NULL, [int_gpsunit] INT NULL, [dec_latitude] DECIMAL(18,2) NULL,
  [dec_longitude] DECIMAL(18,2) NULL, [time_timestamp] DATETIME NULL, [dec_heading] DECIMAL(18,2) NULL,
  [dec_speed] DECIMAL(18,2) NULL, [int_flags] INT NULL, [time_received] DATETIME NULL, [int_satellites] INT NULL,
  [int_gsmsignal] INT NULL, [int_voltage] INT NULL, [int_gpscategorybutton] INT NULL, [str_extension] NVARCHAR(MAX) NULL,
  [str_image_contenttype] NVARCHAR(MAX) NULL, [int_serviceinterval_km] INT NULL, [int_serviceinterval_months] INT NULL,
  [dec_temperature] DECIMAL(18,2) NULL, [int_vehicleflags] INT NULL, [int_project0] INT NULL, [int_project1] INT NULL,
  [int_project2] INT NULL, [int_custom1] INT NULL, [int_custom2] INT NULL, [int_custom3] INT NULL, [int_custom4] INT NULL,
  [int_custom5] INT NULL, [int_custom6] INT NULL, [int_custom7] INT NULL, [int_custom8] INT NULL, [int_custom9] INT NULL,
  [int_custom10] INT NULL, [int_custom11] INT NULL, [int_custom12] INT NULL, [int_custom13] INT NULL, [int_custom14] INT NULL,
  [int_custom15] INT NULL, [int_custom16] INT NULL, [int_custom17] INT NULL, [int_custom18] INT NULL, [int_custom19] INT NULL,
  [int_custom20] INT NULL, [int_custom21] INT NULL, [int_custom22] INT NULL, [int_custom23] INT NULL, [int_custom24] INT NULL,
  [int_custom25] INT NULL, [int_custom26] INT NULL, [int_custom27] INT NULL, [int_custom28] INT NULL, [int_custom29] INT NULL,
  [int_custom30] INT NULL, [str_customtext1] NVARCHAR(MAX) NULL, [str_customtext2] NVARCHAR(MAX) NULL,
  [str_customtext3] NVARCHAR(MAX) NULL, [str_customtext4] NVARCHAR(MAX) NULL, [str_customtext5] NVARCHAR(MAX) NULL,
  [str_customtext6] NVARCHAR(MAX) NULL, [str_customtext7] NVARCHAR(MAX) NULL, [str_customtext8] NVARCHAR(MAX) NULL,
  [str_customtext9] NVARCHAR(MAX) NULL, [str_customtext10] NVARCHAR(MAX) NULL, [str_customtext11] NVARCHAR(MAX) NULL,
  [str_customtext12] NVARCHAR(MAX) NULL, [str_customtext13] NVARCHAR(MAX) NULL, [str_customtext14] NVARCHAR(MAX) NULL,
  [str_customtext15] NVARCHAR(MAX) NULL, [str_customtext16] NVARCHAR(MAX) NULL, [str_customtext17] NVARCHAR(MAX) NULL,
  [str_customtext18] NVARCHAR(MAX) NULL, [str_customtext19] NVARCHAR(MAX) NULL, [str_customtext20] NVARCHAR(MAX) NULL,
  [str_customtext21] NVARCHAR(MAX) NULL, [str_customtext22] NVARCHAR(MAX) NULL, [str_customtext23] NVARCHAR(MAX) NULL,
  [str_customtext24] NVARCHAR(MAX) NULL, [str_customtext25] NVARCHAR(MAX) NULL, [str_customtext26] NVARCHAR(MAX) NULL,
  [str_customtext27] NVARCHAR(MAX) NULL, [str_customtext28] NVARCHAR(MAX) NULL, [str_customtext29] NVARCHAR(MAX) NULL,
  [str_customtext30] NVARCHAR(MAX) NULL, [str_external_id] NVARCHAR(MAX) NULL, [str_external_system] NVARCHAR(MAX) NULL,
  [dec_autopass_discount] DECIMAL(18,2) NULL, [int_gps_fee_pricelist_norway] INT NULL, [int_co2perkm] INT NULL);
CREATE TABLE [dbo].[workorder] ([Id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_project0] INT NULL, [int_project1] INT NULL,
  [int_project2] INT NULL, [int_company] INT NULL, [str_workingsite] NVARCHAR(MAX) NULL, [str_comment] NVARCHAR(MAX) NULL,
  [int_status] INT NOT NULL, [time_start] DATETIME NULL, [time_end] NVARCHAR(MAX) NULL, [time_created] DATETIME NULL,
  [time_modified] DATETIME NULL, [str_corporateno] NVARCHAR(MAX) NULL, [str_assigner] NVARCHAR(MAX) NULL,
  [str_invoicemarking] NVARCHAR(MAX) NULL, [str_invoice_name] NVARCHAR(MAX) NULL, [str_invoice_address1] NVARCHAR(MAX) NULL,
  [str_invoice_address2] NVARCHAR(MAX) NULL, [str_invoice_postcode] NVARCHAR(MAX) NULL, [str_invoice_city] NVARCHAR(MAX) NULL,
  [str_invoice_phone] NVARCHAR(MAX) NULL, [str_invoice_mobile] NVARCHAR(MAX) NULL, [str_invoice_fax] NVARCHAR(MAX) NULL,
  [str_invoice_email] NVARCHAR(MAX) NULL, [str_no] NVARCHAR(MAX) NULL, [str_description] NVARCHAR(MAX) NULL,
  [str_contactperson] NVARCHAR(MAX) NULL, [str_contactphone] NVARCHAR(MAX) NULL, [int_debitmethod] INT NULL, [int_price] INT NULL,
  [int_subcontent] INT NULL, [int_ordertype] INT NULL, [int_office] INT NULL, [int_salesman] INT NULL,
  [str_pricelist] NVARCHAR(MAX) NULL, [str_time] NVARCHAR(MAX) NULL, [str_buyername] NVARCHAR(MAX) NULL,
  [str_buyerphone] NVARCHAR(MAX) NULL, [str_city] NVARCHAR(MAX) NULL, [int_flags] INT NULL, [str_ordermarking] NVARCHAR(MAX) NULL,
  [int_preinvoice] INT NULL, [int_manager] INT NULL, [str_contactemail] NVARCHAR(MAX) NULL, [str_buyeremail] NVARCHAR(MAX) NULL,
  [dec_latitude] DECIMAL(18,2) NULL, [dec_longitude] DECIMAL(18,2) NULL, [time_timestamp] DATETIME NULL,
  [dec_heading] DECIMAL(18,2) NULL, [dec_speed] DECIMAL(18,2) NULL, [time_received] DATETIME NULL, [dec_accuracy] INT NULL,
  [int_splitreference] INT NULL, [dec_temperature] DECIMAL(18,2) NULL, [int_scheme_exists] INT NULL,
  [str_xmlcode] NVARCHAR(MAX) NULL, [str_corporateno_separate] NVARCHAR(MAX) NULL, [str_assigner_separate] NVARCHAR(MAX) NULL,
  [str_invoicemarking_separate] NVARCHAR(MAX) NULL, [str_invoice_name_separate] NVARCHAR(MAX) NULL,
  [str_invoice_address1_separate] NVARCHAR(MAX) NULL, [str_invoice_address2_separate] NVARCHAR(MAX) NULL,
  [str_invoice_postcode_separate] NVARCHAR(MAX) NULL, [str_invoice_city_separate] NVARCHAR(MAX) NULL,
  [str_invoice_phone_separate] NVARCHAR(MAX) NULL, [str_invoice_mobile_separate] NVARCHAR(MAX) NULL,
  [str_invoice_fax_separate] NVARCHAR(MAX) NULL, [str_invoice_email_separate] NVARCHAR(MAX) NULL,
  [str_no_separate] NVARCHAR(MAX) NULL, [str_pricelist_separate] NVARCHAR(MAX) NULL, [str_buyername_separate] NVARCHAR(MAX) NULL,
  [str_buyerphone_separate] NVARCHAR(MAX) NULL, [str_buyeremail_separate] NVARCHAR(MAX) NULL, [time_status0] DATETIME NULL,
  [time_status1] DATETIME NULL, [time_status2] DATETIME NULL, [time_status3] DATETIME NULL, [time_status4] DATETIME NULL,
  [time_status5] DATETIME NULL, [time_status6] DATETIME NULL, [str_external_reference] NVARCHAR(MAX) NULL, [int_custom1] INT NULL,
  [int_custom2] INT NULL, [int_custom3] INT NULL, [int_custom4] INT NULL, [int_custom5] INT NULL, [int_custom6] INT NULL,
  [int_custom7] INT NULL, [int_custom8] INT NULL, [int_custom9] INT NULL, [int_custom10] INT NULL, [int_custom11] INT NULL,
  [int_custom12] INT NULL, [int_custom13] INT NULL, [int_custom14] INT NULL, [int_custom15] INT NULL, [int_custom16] INT NULL,
  [int_custom17] INT NULL, [int_custom18] INT NULL, [int_custom19] INT NULL, [int_custom20] INT NULL, [int_custom21] INT NULL,
  [int_custom22] INT NULL, [int_custom23] INT NULL, [int_custom24] INT NULL, [int_custom25] INT NULL, [int_custom26] INT NULL,
  [int_custom27] INT NULL, [int_custom28] INT NULL, [int_custom29] INT NULL, [int_custom30] INT NULL,
  [str_customtext1] NVARCHAR(MAX) NULL, [str_customtext2] NVARCHAR(MAX) NULL, [str_customtext3] NVARCHAR(MAX) NULL,
  [str_customtext4] NVARCHAR(MAX) NULL, [str_customtext5] NVARCHAR(MAX) NULL, [str_customtext6] NVARCHAR(MAX) NULL,
  [str_customtext7] NVARCHAR(MAX) NULL, [str_customtext8] NVARCHAR(MAX) NULL, [str_customtext9] NVARCHAR(MAX) NULL,
  [str_customtext10] NVARCHAR(MAX) NULL, [str_customtext11] NVARCHAR(MAX) NULL, [str_customtext12] NVARCHAR(MAX) NULL,
  [str_customtext13] NVARCHAR(MAX) NULL, [str_customtext14] NVARCHAR(MAX) NULL, [str_customtext15] NVARCHAR(MAX) NULL,
  [str_customtext16] NVARCHAR(MAX) NULL, [str_customtext17] NVARCHAR(MAX) NULL, [str_customtext18] NVARCHAR(MAX) NULL,
  [str_customtext19] NVARCHAR(MAX) NULL, [str_customtext20] NVARCHAR(MAX) NULL, [str_customtext21] NVARCHAR(MAX) NULL,
  [str_customtext22] NVARCHAR(MAX) NULL, [str_customtext23] NVARCHAR(MAX) NULL, [str_customtext24] NVARCHAR(MAX) NULL,
  [str_customtext25] NVARCHAR(MAX) NULL, [str_customtext26] NVARCHAR(MAX) NULL, [str_customtext27] NVARCHAR(MAX) NULL,
  [str_customtext28] NVARCHAR(MAX) NULL, [str_customtext29] NVARCHAR(MAX) NULL, [str_customtext30] NVARCHAR(MAX) NULL,
  [str_project] NVARCHAR(MAX) NULL, [time_status99] DATETIME NULL, [time_first_scheme] DATETIME NULL,
  [str_external_system] NVARCHAR(MAX) NULL, [str_postcode] NVARCHAR(MAX) NULL, [time_first_ongoing] DATETIME NULL);
-- Tables only the raw SQL uses (no entity holds them); columns as far as the queries name them.
CREATE TABLE [dbo].[articleorder_line] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_articleorder] INT NULL, [str_article_no] NVARCHAR(255) NULL,
  [str_name] NVARCHAR(MAX) NULL, [dec_price] DECIMAL(18,2) NULL, [str_unit] NVARCHAR(50) NULL, [dec_quantity] DECIMAL(18,2) NULL,
  [time_out] NVARCHAR(50) NULL, [time_in] NVARCHAR(50) NULL);
CREATE TABLE [dbo].[chatbot_discussion] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_salesman] INT NULL, [time_created] DATETIME NULL,
  [time_modified] DATETIME NULL, [time_deleted] DATETIME NULL);
CREATE TABLE [dbo].[chatbot_message] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_discussion] INT NULL);
CREATE TABLE [dbo].[chatbot_message_feedback] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_message] INT NULL);
CREATE TABLE [dbo].[chatbot_action] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_discussion] INT NULL, [int_status] INT NULL,
  [time_confirmed] DATETIME NULL, [time_progress] DATETIME NULL);
CREATE TABLE [dbo].[chatbot_action_workorder] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_action] INT NULL, [int_workorder] INT NULL);
CREATE TABLE [dbo].[chatbot_action_scheme] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_action] INT NULL, [int_scheme] INT NULL);
CREATE TABLE [dbo].[chatbot_action_manager] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_action] INT NULL, [int_manager] INT NULL);
CREATE TABLE [dbo].[mcp_external_call] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_salesman] INT NULL, [time_called] DATETIME NULL);
CREATE TABLE [dbo].[contract_blob] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_contract] INT NULL, [bin_contract] VARBINARY(MAX) NULL,
  [bin_contract_signed] VARBINARY(MAX) NULL);
CREATE TABLE [dbo].[document_blob] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_document] INT NULL, [bin_document_with_appendix] VARBINARY(MAX) NULL);
CREATE TABLE [dbo].[external_sync_result] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_external_sync] INT NULL);
CREATE TABLE [dbo].[filemanager_history] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_filepath] NVARCHAR(MAX) NULL, [str_project] NVARCHAR(255) NULL,
  [int_deleted] INT NULL);
CREATE TABLE [dbo].[gps_reference] ([id] BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_gps] BIGINT NULL, [str_reference] NVARCHAR(255) NULL);
CREATE TABLE [dbo].[gps_schedule] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_salesman] INT NULL, [int_weekday] INT NULL,
  [time_start] NVARCHAR(8) NULL, [time_end] NVARCHAR(8) NULL, [int_category] INT NULL);
CREATE TABLE [dbo].[gps_summary_salesman] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_gps_summary] INT NULL, [int_salesman] INT NULL);
CREATE TABLE [dbo].[gps_trigger] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_gpsunit] INT NULL, [int_vehicle] INT NULL,
  [str_xmlcondition] NVARCHAR(MAX) NULL, [str_xmlaction] NVARCHAR(MAX) NULL, [int_status] INT NULL);
CREATE TABLE [dbo].[gpsunit_resource] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_gpsunit] INT NULL, [int_resource] INT NULL,
  [time_start] DATETIME NULL, [time_end] DATETIME NULL);
CREATE TABLE [dbo].[objectitem] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_objectitemtype] INT NULL, [int_intervaltype] INT NULL,
  [int_interval] INT NULL, [int_weekdays] INT NULL, [int_dayofmonth] INT NULL, [time_from] DATETIME NULL, [time_to] DATETIME NULL,
  [int_period_start_day] INT NULL, [int_period_start_month] INT NULL, [int_period_end_day] INT NULL, [int_period_end_month] INT NULL,
  [int_nth_week_of_month] INT NULL, [int_due_in_days] INT NULL, [int_earliest_completion_in_days] INT NULL, [str_recurrence] NVARCHAR(MAX) NULL);
CREATE TABLE [dbo].[object_item_log] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_objectitem] INT NULL, [int_status] INT NULL,
  [time_due] DATETIME NULL, [time_interval] DATETIME NULL, [time_created] DATETIME NULL, [time_modified] DATETIME NULL);
CREATE TABLE [dbo].[project_objectitem] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_project] INT NULL, [int_objectitem] INT NULL);
CREATE TABLE [dbo].[purge_case_line] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [str_entity] NVARCHAR(100) NULL, [int_entityid] INT NULL);
CREATE TABLE [dbo].[purge_rule] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [bit_active] BIT NULL, [int_intervalmonths] INT NULL);
CREATE TABLE [dbo].[resourceloan] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_salesman] INT NULL, [int_resourcetype] INT NULL,
  [int_resource] INT NULL, [time_start_utc] DATETIME NULL, [time_end_utc] DATETIME NULL, [time_created] DATETIME NULL);
CREATE TABLE [dbo].[timereportvoucher_condition] ([id] INT IDENTITY(1,1) NOT NULL PRIMARY KEY, [int_workorder_office] INT NULL,
  [int_workorder_project1] INT NULL, [int_workorder_ordertype] INT NULL, [int_salesman_office] INT NULL, [int_salesman_category] INT NULL,
  [str_profitcentre_debit] NVARCHAR(255) NULL, [str_profitcentre_credit] NVARCHAR(255) NULL);
GO
-- Views. Their definitions are not in the code: each is built from its obvious base table with the columns
-- the entity classes and the queries read; where a column's derivation is unknown it is a guess, marked so.
CREATE VIEW [dbo].[projectview] AS
-- project plus the date of its latest imported invoice (guess).
SELECT p.*, li.time_latestinvoice AS time_lastinvoice, li.time_latestinvoice
FROM [dbo].[project] p
LEFT JOIN (SELECT ii.int_company, ii.int_project0, ii.int_project1, ii.int_project2, MAX(ii.time_invoicedate) AS time_latestinvoice
  FROM [dbo].[imported_invoice] ii GROUP BY ii.int_company, ii.int_project0, ii.int_project1, ii.int_project2) li
  ON li.int_company = p.int_company AND li.int_project0 = p.int_project0 AND li.int_project1 = p.int_project1 AND li.int_project2 = p.int_project2;
GO
CREATE VIEW [dbo].[workorderview] AS
-- workorder plus derived columns. Guesses: *_actual take the separate invoice party when set; year/month
-- texts come from time_start and time_created; time_lasttimereport is the latest time report; the
-- int_days_* lead times (new/ongoing/finished/invoiced) and time_invoiced are unknown and left NULL.
SELECT w.*,
  COALESCE(NULLIF(w.str_assigner_separate, ''), w.str_assigner) AS str_assigner_actual,
  COALESCE(NULLIF(w.str_buyername_separate, ''), w.str_buyername) AS str_buyername_actual,
  COALESCE(NULLIF(w.str_buyerphone_separate, ''), w.str_buyerphone) AS str_buyerphone_actual,
  CONVERT(NVARCHAR(7), w.time_start, 120) AS time_yearmonth, CONVERT(NVARCHAR(4), w.time_start, 120) AS str_year,
  CONVERT(NVARCHAR(7), w.time_created, 120) AS time_created_yearmonth, CONVERT(NVARCHAR(4), w.time_created, 120) AS time_created_year,
  CONVERT(NVARCHAR(10), w.time_first_scheme, 120) AS time_first_scheme_date,
  (SELECT CONVERT(NVARCHAR(10), MAX(t.time_date), 120) FROM [dbo].[timereport] t WHERE t.int_workorder = w.id) AS time_lasttimereport,
  CAST(NULL AS NVARCHAR(MAX)) AS time_invoiced,
  CAST(NULL AS INT) AS int_days_nyinkommen_pagaende, CAST(NULL AS INT) AS int_days_nyinkommen_avslutad,
  CAST(NULL AS INT) AS int_days_avslutad_fakturerad, CAST(NULL AS INT) AS int_days_nyinkommen_fakturerad,
  CAST(NULL AS INT) AS int_days_lasttimereport_fakturerad,
  CASE WHEN ISNULL(w.int_splitreference, 0) <> 0 THEN 1 ELSE 0 END AS int_hassplitreference
FROM [dbo].[workorder] w;
GO
CREATE VIEW [dbo].[timereportview] AS
SELECT t.* FROM [dbo].[timereport] t;
GO
CREATE VIEW [dbo].[articleorderview] AS
SELECT a.* FROM [dbo].[articleorder] a;
GO
CREATE VIEW [dbo].[supplierinvoiceview] AS
-- Supplier invoices not deleted (guess).
SELECT s.* FROM [dbo].[supplierinvoice] s WHERE ISNULL(s.int_deleted, 0) = 0;
GO
CREATE VIEW [dbo].[supplierinvoiceviewall] AS
-- One row per supplier invoice line. Guesses: the bookkeeping/payment columns are unknown (NULL);
-- int_preinvoicestatus is the status of the line's preinvoice, 0 without one.
SELECT s.id AS int_supplierinvoice, l.id AS int_supplierinvoice_line, s.int_company, s.int_documentno,
  s.str_supplier_name AS str_suppliername, s.str_supplier_number, s.str_invoice_number, s.str_invoice_number AS str_supplierinvoiceno,
  s.str_invoice_date AS time_supplierinvoicedate, s.int_status, s.time_created,
  CONVERT(NVARCHAR(7), s.time_created, 120) AS time_created_yearmonth, CONVERT(NVARCHAR(4), s.time_created, 120) AS time_created_year,
  s.str_type_of_invoice, s.str_type_of_invoice AS str_supplierinvoicetype, s.dec_total, s.int_nextattester,
  l.str_account_number, l.str_account_text, l.str_profit_centre, l.int_project0, l.int_project1, l.int_project2, l.str_project,
  l.int_workorder, l.dec_amount AS dec_sum, l.int_category, l.str_invoicetext, l.dec_invoicesum, l.dec_chargepercent,
  l.dec_chargepercent AS int_chargepercent, l.int_exclude, l.dec_maxcharge, l.dec_overheadpercent, l.str_article_no, l.int_preinvoice,
  CAST(NULL AS INT) AS int_bookkeepingstatus, CAST(NULL AS NVARCHAR(MAX)) AS str_bookkeepingstatus,
  CAST(NULL AS NVARCHAR(MAX)) AS time_paid, CAST(NULL AS DECIMAL(18,2)) AS dec_debt,
  ISNULL((SELECT p.int_status FROM [dbo].[preinvoice] p WHERE p.id = l.int_preinvoice), 0) AS int_preinvoicestatus,
  CAST(NULL AS NVARCHAR(MAX)) AS time_invoiced, s.str_delivery_date, l.time_accrual_start_date, l.int_accrual_months,
  s.str_credit_number, s.str_due_date, s.str_organisation_number
FROM [dbo].[supplierinvoice] s JOIN [dbo].[supplierinvoice_line] l ON l.int_supplierinvoice = s.id;
GO
CREATE VIEW [dbo].[invoiceview] AS
-- Imported customer invoices. Guesses: bookkeeping status 1 = paid (time_paid set), else 0; the debt is the
-- sum less the payments booked on the same company and document number.
SELECT i.int_documentno, i.int_company, i.int_project0, i.int_project1, i.int_project2, i.time_invoicedate, i.str_invoicetype,
  i.dec_sum, i.str_customername,
  CASE WHEN ISNULL(i.time_paid, '') <> '' THEN N'paid' ELSE N'unpaid' END AS str_bookkeepingstatus,
  CASE WHEN ISNULL(i.time_paid, '') <> '' THEN 1 ELSE 0 END AS int_bookkeepingstatus,
  i.str_project, LEFT(i.time_invoicedate, 7) AS time_invoicemonth, i.str_due_date, i.time_paid,
  i.dec_sum - ISNULL((SELECT SUM(p.dec_sum) FROM [dbo].[imported_invoice_payment] p
    WHERE p.int_company = i.int_company AND p.int_documentno = i.int_documentno), 0) AS dec_debt
FROM [dbo].[imported_invoice] i WHERE ISNULL(i.int_canceled, 0) = 0;
GO
CREATE VIEW [dbo].[view_salesman_access] AS
-- Accesses of a salesman itself and of the access groups it is in (050 UsersRepository). Guessed links:
-- access_link ties a salesman or an access group to an access (int_resource = access.id); a salesman's
-- group membership is an access_link whose property is accessgroup_name (int_resource = accessgroup.id).
SELECT l.int_salesman, a.str_name AS str_access_name
FROM [dbo].[access_link] l JOIN [dbo].[access] a ON a.id = l.int_resource
WHERE l.int_salesman IS NOT NULL AND ISNULL(l.int_deleted, 0) = 0
  AND NOT EXISTS (SELECT 1 FROM [dbo].[object_property] p WHERE p.id = l.int_property AND p.str_name = 'accessgroup_name')
UNION
SELECT m.int_salesman, a.str_name
FROM [dbo].[access_link] m
JOIN [dbo].[object_property] p ON p.id = m.int_property AND p.str_name = 'accessgroup_name'
JOIN [dbo].[access_link] g ON g.int_accessgroup = m.int_resource AND g.int_salesman IS NULL AND ISNULL(g.int_deleted, 0) = 0
JOIN [dbo].[access] a ON a.id = g.int_resource
WHERE ISNULL(m.int_deleted, 0) = 0;
GO
CREATE VIEW [dbo].[managerview] AS
-- Salesmen that can be named manager: not deleted and with a company (guess).
SELECT s.id, s.int_company, s.str_name, s.str_email, s.str_phone
FROM [dbo].[salesman] s WHERE s.int_company IS NOT NULL AND ISNULL(s.int_deleted, 0) = 0;
GO
CREATE VIEW [dbo].[imported_voucher_all] AS
-- The columns of imported_voucher that ImportedVoucherAll maps (what else "all" joins is unknown).
SELECT v.id, v.int_documentno, v.str_type, v.int_company, v.time_date, v.str_info, v.dec_sum, v.int_project0, v.int_project1,
  v.int_project2, v.str_yearid, v.int_verification, v.int_row, v.int_nodelete, v.str_account_number, v.int_deleted, v.guid_id,
  v.str_project, v.str_dim3, v.str_dim4, v.str_dim5, v.str_dim6, v.str_dim7, v.str_verification
FROM [dbo].[imported_voucher] v;
GO

-- Procedures and functions the code calls.
-- RebuildIndexes (074's RebuildIndexesStep): rebuilds each index over 30 % fragmentation and reorganizes each over 5 %,
-- one row per index: tableName, indexName, fragmentation, command, durationMs.
CREATE PROCEDURE [dbo].[RebuildIndexes]
AS
BEGIN
    SET NOCOUNT ON;
    DECLARE @log TABLE ([id] INT IDENTITY(1,1) PRIMARY KEY, [tableName] NVARCHAR(128), [indexName] NVARCHAR(128), [fragmentation] FLOAT,
        [command] NVARCHAR(MAX), [durationMs] INT);
    DECLARE @id INT, @cmd NVARCHAR(MAX), @start DATETIME2;

    INSERT INTO @log ([tableName], [indexName], [fragmentation], [command])
    SELECT t.name, i.name, s.avg_fragmentation_in_percent, 'ALTER INDEX ' + QUOTENAME(i.name) + ' ON [dbo].' + QUOTENAME(t.name)
        + CASE WHEN s.avg_fragmentation_in_percent > 30 THEN ' REBUILD' ELSE ' REORGANIZE' END
    FROM sys.dm_db_index_physical_stats(DB_ID(), NULL, NULL, NULL, 'LIMITED') s
    JOIN sys.indexes i ON i.object_id = s.object_id AND i.index_id = s.index_id
    JOIN sys.tables t ON t.object_id = i.object_id
    WHERE s.avg_fragmentation_in_percent > 5 AND i.name IS NOT NULL
    ORDER BY t.name, i.name;

    WHILE EXISTS (SELECT 1 FROM @log WHERE [durationMs] IS NULL)
    BEGIN
        SELECT TOP 1 @id = [id], @cmd = [command] FROM @log WHERE [durationMs] IS NULL ORDER BY [id];
        SET @start = SYSDATETIME();
        EXEC (@cmd);
        UPDATE @log SET [durationMs] = DATEDIFF(MILLISECOND, @start, SYSDATETIME()) WHERE [id] = @id;
    END

    SELECT [tableName], [indexName], [fragmentation], [command], [durationMs] FROM @log ORDER BY [id];
END
GO
-- setSupplierinvoiceLocalSum (028's SetLocalSum, 022's setSupplierinvoiceLocalSum): the invoice's total in local currency.
CREATE PROCEDURE [dbo].[setSupplierinvoiceLocalSum] @int_supplierinvoice INT, @dec_rate DECIMAL(19,10)
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE [dbo].[supplierinvoice] SET [dec_local_sum] = ROUND([dec_total] * @dec_rate, 2) WHERE [id] = @int_supplierinvoice;
END
GO
-- distance_meters (020's GPS trips): the great-circle distance in meters between two latitude/longitude points.
CREATE FUNCTION [dbo].[distance_meters] (@lat1 FLOAT, @lon1 FLOAT, @lat2 FLOAT, @lon2 FLOAT)
RETURNS FLOAT
AS
BEGIN
    RETURN 6371000 * 2 * ASIN(SQRT(POWER(SIN(RADIANS(@lat2 - @lat1) / 2), 2)
        + COS(RADIANS(@lat1)) * COS(RADIANS(@lat2)) * POWER(SIN(RADIANS(@lon2 - @lon1) / 2), 2)))
END
GO
