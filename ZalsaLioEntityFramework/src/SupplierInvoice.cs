/*
 * Maps supplier invoices, plus a flat set of invoice and line columns. SupplierInvoice is built
 * through three Create factories, taking a company id, a Workorder or a project. Each factory runs
 * a private constructor that copies the company and project fields, stamps the created and
 * modified times and calls SetStatus(Created). It then runs an optional callback that may override
 * those values. SetStatus writes the status code and the one timestamp column tied to that status.
 * supplierinvoiceviewall is plain data with no behaviour.
 */
using System;
using System.ComponentModel.DataAnnotations.Schema;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.EntityFramework
{
    /// <summary>
    /// Supplier invoice data. PK = id
    /// </summary>
    [Table("supplierinvoice")]
    public class SupplierInvoice
    {
        /// <summary>
        /// Primary key by convention; the public parameterless constructor leaves it 0 and
        /// int_status null, while the factories at least set the status.
        /// </summary>
        public int id { get; set; }
        public int? int_filesize { get; set; }
        public string str_filename { get; set; }
        public string str_ocrdata { get; set; }
        public int? int_company { get; set; }
        public int? int_status { get; set; }
        /// <summary>
        /// time_status0 and time_status1 have public setters, unlike time_status2 to time_status10
        /// below, so callers can overwrite these two without going through SetStatus.
        /// </summary>
        public DateTime? time_status0 { get; set; }
        public DateTime? time_status1 { get; set; }
        /// <summary>
        /// Private setter: inside the class only SetStatus assigns this and the later status
        /// timestamps. Each column records when its status was last set, not a history.
        /// </summary>
        public DateTime? time_status2 { get; private set; }
        public DateTime? time_status3 { get; private set; }
        public DateTime? time_status4 { get; private set; }
        public DateTime? time_status5 { get; private set; }
        public DateTime? time_status6 { get; private set; }
        public DateTime? time_status7 { get; private set; }
        public DateTime? time_status8 { get; private set; }
        public DateTime? time_status9 { get; private set; }
        public DateTime? time_status10 { get; private set; }
        public int? int_documentno { get; set; }
        public string str_type_of_invoice { get; set; }
        public string str_supplier_number { get; set; }
        public string str_supplier_name { get; set; }
        public string str_customer_number { get; set; }
        public string str_invoice_number { get; set; }
        public string str_organisation_number { get; set; }
        public string str_profit_centre { get; set; }
        public string str_project { get; set; }
        public int? int_constructionvat { get; set; }
        /// <summary>
        /// dec_total, dec_cargo_fee and dec_vat_amount are separate nullable amounts; nothing in
        /// this class checks that they agree with one another.
        /// </summary>
        public decimal? dec_total { get; set; }
        public decimal? dec_cargo_fee { get; set; }
        public decimal? dec_vat_amount { get; set; }
        public string str_currency_code { get; set; }
        public decimal? dec_currency_rate { get; set; }
        public string str_notes { get; set; }
        public string str_credit_number { get; set; }
        public int? int_ignore_check_invnr { get; set; }
        /// <summary>
        /// time_lock, int_lock_salesman and int_lock_sessionid are plain columns that this class
        /// neither sets nor clears, so managing them is up to callers.
        /// </summary>
        public DateTime? time_lock { get; set; }
        public int? int_project0 { get; set; }
        public int? int_project1 { get; set; }
        public int? int_project2 { get; set; }
        /// <summary>
        /// Invoice and due dates are strings, unlike the DateTime status columns, so sorting or
        /// comparing them needs parsing.
        /// </summary>
        public string str_invoice_date { get; set; }
        public string str_due_date { get; set; }
        public int? int_exported { get; set; }
        public DateTime? time_created { get; set; }
        public DateTime? time_modified { get; set; }
        public int? int_lock_salesman { get; set; }
        public int? int_lock_sessionid { get; set; }
        public string str_exporterror { get; set; }
        /// <summary>
        /// The str_auto_, int_auto_ and dec_auto_ columns mirror the manual fields above one for
        /// one; the class keeps both sets side by side and never copies one into the other.
        /// </summary>
        public string str_auto_type_of_invoice { get; set; }
        public string str_auto_supplier_number { get; set; }
        public string str_auto_supplier_name { get; set; }
        public string str_auto_customer_number { get; set; }
        public string str_auto_invoice_number { get; set; }
        public string str_auto_organisation_number { get; set; }
        public string str_auto_profit_centre { get; set; }
        public string str_auto_project { get; set; }
        public int? int_auto_constructionvat { get; set; }
        public decimal? dec_auto_total { get; set; }
        public decimal? dec_auto_cargo_fee { get; set; }
        public decimal? dec_auto_vat_amount { get; set; }
        public string str_auto_currency_code { get; set; }
        public decimal? dec_auto_currency_rate { get; set; }
        public string str_auto_invoice_date { get; set; }
        public string str_auto_due_date { get; set; }
        public string str_auto_credit_number { get; set; }
        public int? int_linetemplate { get; set; }
        public int? int_processed_for_training { get; set; }
        /// <summary>
        /// The _old variants cover only invoice number, total, VAT amount, the two dates and
        /// organisation number, and the class never fills them itself.
        /// </summary>
        public string str_auto_invoice_number_old { get; set; }
        public decimal? dec_auto_total_old { get; set; }
        public decimal? dec_auto_vat_amount_old { get; set; }
        public string str_auto_invoice_date_old { get; set; }
        public string str_auto_due_date_old { get; set; }
        public string str_auto_organisation_number_old { get; set; }
        public int? int_exclude_for_training { get; set; }
        public string str_proposed_accounts { get; set; }
        public string str_proposed_attesters { get; set; }
        public string str_hash { get; set; }
        public int? int_automatic_suggestions { get; set; }
        public int? int_email { get; set; }
        public int? int_fraud_score { get; set; }
        public string str_auto_bgiro { get; set; }
        public string str_auto_pgiro { get; set; }
        public string str_auto_orgnr { get; set; }
        public string str_qrdata { get; set; }
        public string str_qrfields { get; set; }
        public int? int_nextattester { get; set; }
        /// <summary>
        /// A nullable Guid alongside the int key; the constructors don't generate one, so it stays
        /// null unless a callback or caller sets it.
        /// </summary>
        public Guid? guid_id { get; set; }
        public string str_comments { get; set; }
        public string str_devoitdata { get; set; }
        public int? int_verifystatus { get; set; }
        public int? int_deleted { get; set; }
        public string str_delivery_date { get; set; }
        /// <summary>
        /// The Workorder constructor sets this from the workorder's Id; the company and project
        /// constructors leave it null.
        /// </summary>
        public int? int_workorder { get; set; }
        public int? int_einvoice { get; set; }
        public string str_ai_parsed_data { get; set; }

        #region Constructors

        /// <summary>
        /// parameterless constructor used during object materialization to make Entityramwork happy
        /// </summary>
        public SupplierInvoice() { }

        /// <summary>
        /// Sets only the company and timestamps, so every project field stays null; the invoice
        /// starts in the Created status.
        /// </summary>
        private SupplierInvoice(int? company)
        {
            int_company = company;

            // Two separate DateTime.Now calls, so the created and modified times can differ by a
            // few ticks.
            time_created = DateTime.Now;
            time_modified = DateTime.Now;

            // Runs last, so int_status becomes the Created code and time_status1 gets a third
            // DateTime.Now reading.
            SetStatus(SupplierInvoiceStatus.Created);
        }

        /// <summary>
        /// Copies the workorder's id, three project ids, project number and company id; its
        /// properties are read directly, so a null workorder throws NullReferenceException.
        /// </summary>
        private SupplierInvoice(Workorder workorder)
        {
            int_workorder = workorder.Id;

            int_project0 = workorder.Project0;
            int_project1 = workorder.Project1;
            int_project2 = workorder.Project2;
            str_project = workorder.ProjectNumber;

            int_company = workorder.CompanyId;

            time_created = DateTime.Now;
            time_modified = DateTime.Now;

            SetStatus(SupplierInvoiceStatus.Created);
        }

        /// <summary>
        /// Same shape as the Workorder constructor, but the company and project fields come from a
        /// project row and int_workorder stays null.
        /// </summary>
        private SupplierInvoice(project project)
        {
            int_company = project.int_company;
            str_project = project.str_project;
            int_project0 = project.int_project0;
            int_project1 = project.int_project1;
            int_project2 = project.int_project2;

            time_created = DateTime.Now;
            time_modified = DateTime.Now;

            SetStatus(SupplierInvoiceStatus.Created);
        }

        #endregion
        /// <summary>
        /// set status and time of status for the specified status code
        /// </summary>
        /// <param name="supplierInvoiceStatus"></param>
        public void SetStatus(SupplierInvoiceStatus supplierInvoiceStatus)
        {
            // Written before the switch, so a value matching no case still overwrites int_status
            // before the exception is thrown.
            int_status = (int)supplierInvoiceStatus;

            // Each case stamps only its own column. For example, Created followed by Approved
            // leaves time_status1 untouched, sets time_status5 and leaves int_status holding the
            // Approved code. Setting the same status twice replaces its earlier time.
            switch (supplierInvoiceStatus)
            {
                // Column numbers follow the order of the cases, and the pairing of each status
                // with its column exists only in this switch.
                case SupplierInvoiceStatus.ManareViewOcrSent:
                    time_status0 = DateTime.Now;
                    break;

                case SupplierInvoiceStatus.Created:
                    time_status1 = DateTime.Now;
                    break;

                case SupplierInvoiceStatus.Completed:
                    time_status2 = DateTime.Now;
                    break;

                case SupplierInvoiceStatus.WaitingForWO:
                    time_status3 = DateTime.Now;
                    break;

                case SupplierInvoiceStatus.InProgress:
                    time_status4 = DateTime.Now;
                    break;

                case SupplierInvoiceStatus.Approved:
                    time_status5 = DateTime.Now;
                    break;

                case SupplierInvoiceStatus.Stored:
                    time_status6 = DateTime.Now;
                    break;

                case SupplierInvoiceStatus.Exported:
                    time_status7 = DateTime.Now;
                    break;

                case SupplierInvoiceStatus.Deleted:
                    time_status8 = DateTime.Now;
                    break;

                case SupplierInvoiceStatus.Error:
                    time_status9 = DateTime.Now;
                    break;

                case SupplierInvoiceStatus.UnprocessedOCR:
                    time_status10 = DateTime.Now;
                    break;

                default:
                    // Any enum value outside these eleven cases lands here, after int_status has
                    // already been changed.
                    throw new ArgumentOutOfRangeException(nameof(supplierInvoiceStatus), supplierInvoiceStatus, "Undefined status code");
            }
        }

        #region Factory
        /// <summary>
        /// Create a new instance of SupplierInvoice from the specified Workorder
        /// </summary>
        /// <param name="workorder"></param>
        /// <param name="properties">set properties that match the primary constructor</param>
        /// <returns>a fresh copy of the object</returns>
        internal static SupplierInvoice Create(Workorder workorder, Action<SupplierInvoice> properties = null)
        {
            // The callback runs after the constructor, so anything it sets wins over the copied
            // workorder fields and the Created status; a null callback keeps the defaults.
            var item = new SupplierInvoice(workorder);

            properties?.Invoke(item);

            return item;
        }

        /// <summary>
        /// Create a new instance of SupplierInvoice from the specified Project
        /// </summary>
        /// <param name="project"></param>
        /// <param name="properties">set properties that match the primary constructor</param>
        /// <returns>a fresh copy of the object</returns>
        internal static SupplierInvoice Create(project project, Action<SupplierInvoice> properties = null)
        {
            // Internal like the Workorder overload, so only this assembly can build invoices from
            // a project.
            var item = new SupplierInvoice(project);

            properties?.Invoke(item);

            return item;
        }

        /// <summary>
        /// Create a new instance of SupplierInvoice from the specified company id instance
        /// </summary>
        /// <param name="company"></param>
        /// <param name="properties">set properties that match the primary constructor</param>
        /// <returns>a fresh copy of the object</returns>
        public static SupplierInvoice Create(int? company, Action<SupplierInvoice> properties = null)
        {
            // The public factory; a null company leaves int_company null but still stamps the
            // times and the Created status.
            var item = new SupplierInvoice(company);

            properties?.Invoke(item);

            return item;
        }
        #endregion

    }

    /// <summary>
    /// A flat row combining invoice header and line columns, keyed in the data by
    /// int_supplierinvoice and int_supplierinvoice_line. It has no property named id and no
    /// constructor or logic.
    /// </summary>
    public class supplierinvoiceviewall
    {
        public int? int_supplierinvoice { get; set; }
        public int? int_company { get; set; }
        public int? int_documentno { get; set; }
        public string str_suppliername { get; set; }
        public string str_supplier_number { get; set; }
        public string str_invoice_number { get; set; }
        public string str_supplierinvoiceno { get; set; }
        /// <summary>
        /// Dates here such as time_supplierinvoicedate, time_paid and time_invoiced are strings,
        /// while time_created and time_accrual_start_date are DateTime?.
        /// </summary>
        public string time_supplierinvoicedate { get; set; }
        public int? int_status { get; set; }
        public DateTime? time_created { get; set; }
        public string time_created_yearmonth { get; set; }
        public string time_created_year { get; set; }
        public string str_type_of_invoice { get; set; }
        public string str_supplierinvoicetype { get; set; }
        public decimal? dec_total { get; set; }
        public int? int_nextattester { get; set; }
        public int? int_supplierinvoice_line { get; set; }
        public string str_account_number { get; set; }
        public string str_account_text { get; set; }
        public string str_profit_centre { get; set; }
        /// <summary>
        /// The project ids are long? here but int? on SupplierInvoice, so assigning them back needs
        /// an explicit narrowing cast.
        /// </summary>
        public long? int_project0 { get; set; }
        public long? int_project1 { get; set; }
        public long? int_project2 { get; set; }
        public string str_project { get; set; }
        public int? int_workorder { get; set; }
        public decimal? dec_sum { get; set; }
        public int? int_category { get; set; }
        public string str_invoicetext { get; set; }
        public decimal? dec_invoicesum { get; set; }
        public decimal? dec_chargepercent { get; set; }
        /// <summary>
        /// Despite its int_ prefix this is decimal?, like dec_chargepercent beside it.
        /// </summary>
        public decimal? int_chargepercent { get; set; }
        public int? int_exclude { get; set; }
        public decimal? dec_maxcharge { get; set; }
        public decimal? dec_overheadpercent { get; set; }
        public string str_article_no { get; set; }
        public int? int_preinvoice { get; set; }
        public int? int_bookkeepingstatus { get; set; }
        public string str_bookkeepingstatus { get; set; }
        public string time_paid { get; set; }
        public decimal? dec_debt { get; set; }
        /// <summary>
        /// Non-nullable, unlike its neighbours, so a null in the source row fails materialisation.
        /// </summary>
        public int int_preinvoicestatus { get; set; }
        public string time_invoiced { get; set; }
        public string str_delivery_date { get; set; }
        public DateTime? time_accrual_start_date { get; set; }
        public int? int_accrual_months { get; set; }
        public string str_credit_number { get; set; }
        public string str_due_date { get; set; }
        public string str_organisation_number { get; set; }
    }
}
