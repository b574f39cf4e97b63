/*
 * Maps one row of the workorder table to an Entity Framework entity and holds the rules for
 * creating it and moving it through statuses. New instances come from Create or from the internal
 * constructor that takes a project. Both run the private constructor, which sets the company, the
 * Registered status with its timestamp, a zero order type and debit method, and the start date.
 * Status is read-only outside the class and changes only through SetStatus, which stamps the
 * matching time_status column. The separate invoice columns are filled from the workorder's own
 * invoice fields or from an imported customer, and the Create methods build related records tied
 * to this workorder.
 */
namespace ZalsaLio.EntityFramework
{
    using System;
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using ZalsaLio.Core.Types.Enums;
    using ZalsaLio.Core.Types.Extensions.DateTime.RemoveTimeStamp;

    /// <summary>
    /// The Table and Column attributes tie each property to a database column whose name differs
    /// from the property name. Renaming a property leaves the mapping intact, while editing a
    /// Column string points the property at a different column.
    /// </summary>
    [Table("workorder")]
    public class Workorder
    {
        /// <summary>
        /// Parameterless constructor that lets Entity Framework materialize loaded rows. Unlike the
        /// constructor that takes a company id, it sets no defaults, so every value comes from the
        /// row.
        /// </summary>
        private Workorder()
        {
        }

        /// <summary>
        /// Primary key. No constructor here assigns it, so a newly created workorder has Id 0.
        /// </summary>
        [Key]
        public int Id { get; set; }

        [Column("int_project0")]
        public int? Project0 { get; set; }

        [Column("int_project1")]
        public int? Project1 { get; set; }

        [Column("int_project2")]
        public int? Project2 { get; set; }

        [Column("int_company")]
        public int? CompanyId { get; set; }

        [Column("str_workingsite")]
        public string WorkingSite { get; set; }

        [Column("str_comment")]
        public string Comment { get; set; }

        /// <summary>
        /// The private setter means code outside the class can read the status but must call
        /// SetStatus to change it, and SetStatus also stamps the matching timestamp column.
        /// </summary>
        [Column("int_status")]
        public WorkorderStatus Status { get; private set; }

        [Column("time_start")]
        public DateTime? Start { get; set; }

        [Column("time_end")]
        public string End { get; set; }

        [Column("time_created")]
        public DateTime? Created { get; set; }

        [Column("time_modified")]
        public DateTime? Modified { get; set; }

        [Column("str_corporateno")]
        public string CorporateNumber { get; set; }

        [Column("str_assigner")]
        public string Assigner { get; set; }

        [Column("str_invoicemarking")]
        public string InvoiceMarking { get; set; }

        [Column("str_invoice_name")]
        public string InvoiceName { get; set; }

        [Column("str_invoice_address1")]
        public string InvoiceAddress1 { get; set; }

        [Column("str_invoice_address2")]
        public string InvoiceAddress2 { get; set; }

        [Column("str_invoice_postcode")]
        public string InvoicePostCode { get; set; }

        [Column("str_invoice_city")]
        public string InvoiceCity { get; set; }

        [Column("str_invoice_phone")]
        public string InvoicePhone { get; set; }

        [Column("str_invoice_mobile")]
        public string InvoiceMobile { get; set; }

        [Column("str_invoice_fax")]
        public string InvoiceFax { get; set; }

        [Column("str_invoice_email")]
        public string InvoiceEmail { get; set; }

        [Column("str_no")]
        public string No { get; set; }

        [Column("str_description")]
        public string Description { get; set; }

        [Column("str_contactperson")]
        public string ContactPerson { get; set; }

        [Column("str_contactphone")]
        public string ContactPhone { get; set; }

        [Column("int_debitmethod")]
        public int? DebitMethod { get; set; }

        [Column("int_price")]
        public int? Price { get; set; }

        [Column("int_subcontent")]
        public int? SubContent { get; set; }

        [Column("int_ordertype")]
        public int? OrderType { get; set; }

        [Column("int_office")]
        public int? OfficeId { get; set; }

        [Column("int_salesman")]
        public int? SalesmanId { get; set; }

        [Column("str_pricelist")]
        public string PriceList { get; set; }

        [Column("str_time")]
        public string Time { get; set; }

        [Column("str_buyername")]
        public string BuyerName { get; set; }

        [Column("str_buyerphone")]
        public string BuyerPhone { get; set; }

        [Column("str_city")]
        public string City { get; set; }

        [Column("int_flags")]
        public int? Flags { get; set; }

        [Column("str_ordermarking")]
        public string OrderMarking { get; set; }

        [Column("int_preinvoice")]
        public int? PreInvoiceId { get; set; }

        [Column("int_manager")]
        public int? ManagerId { get; set; }

        [Column("str_contactemail")]
        public string ContactEmail { get; set; }

        [Column("str_buyeremail")]
        public string BuyerEmail { get; set; }

        [Column("dec_latitude")]
        public decimal? Latitude { get; set; }

        [Column("dec_longitude")]
        public decimal? Longitude { get; set; }

        [Column("time_timestamp")]
        public DateTime? TimeStamp { get; set; }

        [Column("dec_heading")]
        public decimal? Heading { get; set; }

        [Column("dec_speed")]
        public decimal? Speed { get; set; }

        [Column("time_received")]
        public DateTime? Received { get; set; }

        [Column("dec_accuracy")]
        public int? Accuracy { get; set; }

        [Column("int_splitreference")]
        public int? SplitReference { get; set; }

        [Column("dec_temperature")]
        public decimal? Temperature { get; set; }

        [Column("int_scheme_exists")]
        public int? SchemeExists { get; set; }

        [Column("str_xmlcode")]
        public string XmlCode { get; set; }

        /// <summary>
        /// The columns ending in _separate form a second set of invoice details.
        /// CopyInvoiceToInvoiceSeparate and SetCustomerInvoiceToInvoiceSeparate fill them, and
        /// their public setters also allow direct writes.
        /// </summary>
        [Column("str_corporateno_separate")]
        public string CorporateNoSeparate { get; set; }

        [Column("str_assigner_separate")]
        public string AssignerSeparate { get; set; }

        [Column("str_invoicemarking_separate")]
        public string InvoiceMarkingSeparate { get; set; }

        [Column("str_invoice_name_separate")]
        public string InvoiceNameSeparate { get; set; }

        [Column("str_invoice_address1_separate")]
        public string InvoiceAddress1Separate { get; set; }

        [Column("str_invoice_address2_separate")]
        public string InvoiceAddress2Separate { get; set; }

        [Column("str_invoice_postcode_separate")]
        public string InvoicePostCodeSeparate { get; set; }

        [Column("str_invoice_city_separate")]
        public string InvoiceCitySeparate { get; set; }

        [Column("str_invoice_phone_separate")]
        public string InvoicePhoneSeparate { get; set; }

        [Column("str_invoice_mobile_separate")]
        public string InvoiceMobileSeparate { get; set; }

        [Column("str_invoice_fax_separate")]
        public string InvoiceFaxSeparate { get; set; }

        [Column("str_invoice_email_separate")]
        public string InvoiceEmailSeparate { get; set; }

        [Column("str_no_separate")]
        public string NoSeparate { get; set; }

        [Column("str_pricelist_separate")]
        public string PriceListSeparate { get; set; }

        [Column("str_buyername_separate")]
        public string BuyerNameSeparate { get; set; }

        [Column("str_buyerphone_separate")]
        public string BuyerPhoneSeparate { get; set; }

        [Column("str_buyeremail_separate")]
        public string BuyerEmailSeparate { get; set; }

        /// <summary>
        /// Each status has its own timestamp column: Status0 Planned, Status1 Started (Paused is the
        /// same value), Status2 Finished, Status3 Invoiced, Status4 Closed, Status6 Registered,
        /// Status99 Removed; nothing stamps Status5. The digits follow the column names, not the enum values. Only SetStatus and the
        /// constructor write these.
        /// </summary>
        [Column("time_status0")]
        public DateTime? Status0 { get; private set; }

        [Column("time_status1")]
        public DateTime? Status1 { get; private set; }

        [Column("time_status2")]
        public DateTime? Status2 { get; private set; }

        [Column("time_status3")]
        public DateTime? Status3 { get; private set; }

        [Column("time_status4")]
        public DateTime? Status4 { get; private set; }

        [Column("time_status5")]
        public DateTime? Status5 { get; private set; }

        [Column("time_status6")]
        public DateTime? Status6 { get; private set; }

        [Column("str_external_reference")]
        public string ExternalReference { get; set; }

        /// <summary>
        /// Thirty numeric custom columns follow, and thirty text custom columns after them; no
        /// logic in this class reads or writes any of them.
        /// </summary>
        [Column("int_custom1")]
        public int? Custom1 { get; set; }

        [Column("int_custom2")]
        public int? Custom2 { get; set; }

        [Column("int_custom3")]
        public int? Custom3 { get; set; }

        [Column("int_custom4")]
        public int? Custom4 { get; set; }

        [Column("int_custom5")]
        public int? Custom5 { get; set; }

        [Column("int_custom6")]
        public int? Custom6 { get; set; }

        [Column("int_custom7")]
        public int? Custom7 { get; set; }

        [Column("int_custom8")]
        public int? Custom8 { get; set; }

        [Column("int_custom9")]
        public int? Custom9 { get; set; }

        [Column("int_custom10")]
        public int? Custom10 { get; set; }

        [Column("int_custom11")]
        public int? Custom11 { get; set; }

        [Column("int_custom12")]
        public int? Custom12 { get; set; }

        [Column("int_custom13")]
        public int? Custom13 { get; set; }

        [Column("int_custom14")]
        public int? Custom14 { get; set; }

        [Column("int_custom15")]
        public int? Custom15 { get; set; }

        [Column("int_custom16")]
        public int? Custom16 { get; set; }

        [Column("int_custom17")]
        public int? Custom17 { get; set; }

        [Column("int_custom18")]
        public int? Custom18 { get; set; }

        [Column("int_custom19")]
        public int? Custom19 { get; set; }

        [Column("int_custom20")]
        public int? Custom20 { get; set; }

        [Column("int_custom21")]
        public int? Custom21 { get; set; }

        [Column("int_custom22")]
        public int? Custom22 { get; set; }

        [Column("int_custom23")]
        public int? Custom23 { get; set; }

        [Column("int_custom24")]
        public int? Custom24 { get; set; }

        [Column("int_custom25")]
        public int? Custom25 { get; set; }

        [Column("int_custom26")]
        public int? Custom26 { get; set; }

        [Column("int_custom27")]
        public int? Custom27 { get; set; }

        [Column("int_custom28")]
        public int? Custom28 { get; set; }

        [Column("int_custom29")]
        public int? Custom29 { get; set; }

        [Column("int_custom30")]
        public int? Custom30 { get; set; }

        [Column("str_customtext1")]
        public string CustomText1 { get; set; }

        [Column("str_customtext2")]
        public string CustomText2 { get; set; }

        [Column("str_customtext3")]
        public string CustomText3 { get; set; }

        [Column("str_customtext4")]
        public string CustomText4 { get; set; }

        [Column("str_customtext5")]
        public string CustomText5 { get; set; }

        [Column("str_customtext6")]
        public string CustomText6 { get; set; }

        [Column("str_customtext7")]
        public string CustomText7 { get; set; }

        [Column("str_customtext8")]
        public string CustomText8 { get; set; }

        [Column("str_customtext9")]
        public string CustomText9 { get; set; }

        [Column("str_customtext10")]
        public string CustomText10 { get; set; }

        [Column("str_customtext11")]
        public string CustomText11 { get; set; }

        [Column("str_customtext12")]
        public string CustomText12 { get; set; }

        [Column("str_customtext13")]
        public string CustomText13 { get; set; }

        [Column("str_customtext14")]
        public string CustomText14 { get; set; }

        [Column("str_customtext15")]
        public string CustomText15 { get; set; }

        [Column("str_customtext16")]
        public string CustomText16 { get; set; }

        [Column("str_customtext17")]
        public string CustomText17 { get; set; }

        [Column("str_customtext18")]
        public string CustomText18 { get; set; }

        [Column("str_customtext19")]
        public string CustomText19 { get; set; }

        [Column("str_customtext20")]
        public string CustomText20 { get; set; }

        [Column("str_customtext21")]
        public string CustomText21 { get; set; }

        [Column("str_customtext22")]
        public string CustomText22 { get; set; }

        [Column("str_customtext23")]
        public string CustomText23 { get; set; }

        [Column("str_customtext24")]
        public string CustomText24 { get; set; }

        [Column("str_customtext25")]
        public string CustomText25 { get; set; }

        [Column("str_customtext26")]
        public string CustomText26 { get; set; }

        [Column("str_customtext27")]
        public string CustomText27 { get; set; }

        [Column("str_customtext28")]
        public string CustomText28 { get; set; }

        [Column("str_customtext29")]
        public string CustomText29 { get; set; }

        [Column("str_customtext30")]
        public string CustomText30 { get; set; }

        [Column("str_project")]
        public string ProjectNumber { get; set; }

        [Column("time_status99")]
        public DateTime? Status99 { get; private set; }

        [Column("time_first_scheme")]
        public DateTime? FirstScheme { get; set; }

        [Column("str_external_system")]
        public string ExternalSystem { get; set; }

        [Column("str_postcode")]
        public string Postcode { get; set; }

        /// <summary>
        /// Shared base for every new workorder. The project constructor chains to it and Create
        /// calls it, so any default set here applies to both paths.
        /// </summary>
        private Workorder(int? companyId)
        {
            CompanyId = companyId;
            // Created, Modified and Status6 each read DateTime.Now separately, so they can differ
            // by a few ticks instead of holding one identical instant. All three are local time,
            // not UTC.
            Created = DateTime.Now;
            // A new workorder starts as Registered. Status is assigned directly here rather than
            // through SetStatus, so Status6 has to be stamped explicitly two lines below.
            Status = WorkorderStatus.Registered;
            Modified = DateTime.Now;
            Status6 = DateTime.Now;
            OrderType = 0;
            DebitMethod = 0;
            // Start receives the current time passed through RemoveTimeStamp, whereas Created and
            // Modified keep the full current time.
            Start = DateTimeRemoveTimeStamp.RemoveTimeStamp(DateTime.Now);
        }

        /// <summary>
        /// Chaining to the company-id constructor runs all the defaults first, and the project
        /// values are then copied on top. A null project fails with NullReferenceException when
        /// int_company is read. Because the constructor is internal, only code in this assembly can
        /// build a workorder from a project.
        /// </summary>
        internal Workorder(project project) : this(project.int_company)
        {
            Project0 = project.int_project0;
            Project1 = project.int_project1;
            Project2 = project.int_project2;
            ProjectNumber = project.str_project;
            No = project.str_no;
            CorporateNumber = project.str_corporateno;
            Assigner = project.str_assigner;
            InvoiceAddress1 = project.str_invoice_address1;
            InvoiceAddress2 = project.str_invoice_address2;
            InvoiceCity = project.str_invoice_city;
            InvoiceEmail = project.str_invoice_email;
            InvoiceFax = project.str_invoice_fax;
            InvoiceMobile = project.str_invoice_mobile;
            InvoiceName = project.str_invoice_name;
            InvoicePhone = project.str_invoice_phone;
            InvoicePostCode = project.str_invoice_postcode;
            InvoiceMarking = project.str_invoicemarking;
            ManagerId = project.int_manager;
            SalesmanId = project.int_manager;
            WorkingSite = project.str_workingsite;
            PriceList = project.str_pricelist;
            OfficeId = project.int_office;
        }

        /// <summary>
        /// Runs the private constructor and then the optional callback, so the callback sees the
        /// defaults and can overwrite any public setter. For example, Create(7, w =&gt; w.Start =
        /// null) yields CompanyId 7, Registered status and a null Start. The callback cannot assign
        /// Status or the time_status columns directly and has to call SetStatus instead. A null
        /// callback returns the workorder with defaults only.
        /// </summary>
        public static Workorder Create(int? companyId, Action<Workorder> properties = null)
        {
            var workorder = new Workorder(companyId);
            if (properties != null)
            {
                properties(workorder);
            }
            return workorder;
        }

        public void SetStatus(WorkorderStatus status)
        {
            // Setting the current status again returns before any write, so the existing timestamp
            // is kept. For example, a fresh workorder given SetStatus(Registered) keeps Status6 at
            // its creation time.
            if (status == Status)
            {
                return;
            }

            // SetStatus leaves Modified unchanged, so a status change alone does not move the
            // modification time.
            Status = status;

            // Each case overwrites its column with the current time, so returning to an earlier
            // status replaces its old stamp. Going Started, then Finished, then Started again
            // leaves Status1 at the second start and Status2 still set. Stamps of other statuses
            // are never cleared.
            switch (status)
            {
                case WorkorderStatus.Planned:
                    Status0 = DateTime.Now;
                    return;
                case WorkorderStatus.Started:
                    Status1 = DateTime.Now;
                    return;
                case WorkorderStatus.Finished:
                    Status2 = DateTime.Now;
                    return;
                case WorkorderStatus.Invoiced:
                    Status3 = DateTime.Now;
                    return;
                case WorkorderStatus.Closed:
                    Status4 = DateTime.Now;
                    return;
                case WorkorderStatus.Registered:
                    Status6 = DateTime.Now;
                    return;
                case WorkorderStatus.Removed:
                    Status99 = DateTime.Now;
                    return;
                default:
                    // Any value outside the seven handled cases throws
                    // ArgumentOutOfRangeException.
                    throw new ArgumentOutOfRangeException(nameof(status), status, "Undefined status code");
            }
        }

        /// <summary>
        /// Passes this workorder to the PreInvoiceLineManual constructor. The returned line is not
        /// added to any collection here.
        /// </summary>
        public PreInvoiceLineManual CreatePreInvoiceLineManual()
        {
            return new PreInvoiceLineManual(this);
        }

        /// <summary>
        /// Copies 14 fields from the main invoice set into the _separate set, overwriting each
        /// target even when the source value is null. The buyer name, phone and email separate
        /// columns are not copied.
        /// </summary>
        public void CopyInvoiceToInvoiceSeparate()
        {
            NoSeparate = No;
            CorporateNoSeparate = CorporateNumber;
            AssignerSeparate = Assigner;
            InvoiceAddress1Separate = InvoiceAddress1;
            InvoiceAddress2Separate = InvoiceAddress2;
            InvoiceCitySeparate = InvoiceCity;
            InvoiceEmailSeparate = InvoiceEmail;
            InvoiceFaxSeparate = InvoiceFax;
            InvoiceMobileSeparate = InvoiceMobile;
            InvoiceNameSeparate = InvoiceName;
            InvoicePhoneSeparate = InvoicePhone;
            InvoicePostCodeSeparate = InvoicePostCode;
            InvoiceMarkingSeparate = InvoiceMarking;
            PriceListSeparate = PriceList;
        }

        /// <summary>
        /// Fills the _separate invoice set from an imported customer, or with placeholders when
        /// customer is null. Both branches write the same 12 columns. InvoiceNameSeparate,
        /// InvoiceMarkingSeparate and the buyer separate columns keep whatever they held before.
        /// </summary>
        public void SetCustomerInvoiceToInvoiceSeparate(ImportedCustomer customer, string noCustomerNumber)
        {
            if (customer != null)
            {
                AssignerSeparate = customer.str_assigner;
                InvoiceAddress1Separate = customer.str_invoice_address1;
                InvoiceAddress2Separate = customer.str_invoice_address2;
                InvoicePostCodeSeparate = customer.str_invoice_postcode;
                InvoiceCitySeparate = customer.str_invoice_city;
                InvoicePhoneSeparate = customer.str_invoice_phone;
                InvoiceMobileSeparate = customer.str_invoice_mobile;
                InvoiceFaxSeparate = customer.str_invoice_fax;
                InvoiceEmailSeparate = customer.str_invoice_email;
                CorporateNoSeparate = customer.str_corporateno;
                NoSeparate = customer.str_no;
                PriceListSeparate = customer.str_pricelist;
                return;
            }

            // With no customer, AssignerSeparate carries a fixed message and CorporateNoSeparate
            // takes the caller's noCustomerNumber. Every other column written in this branch
            // becomes an empty string rather than null.
            AssignerSeparate = "Kund finns inte i ekonomisystem";
            InvoiceAddress1Separate = "";
            InvoiceAddress2Separate = "";
            InvoicePostCodeSeparate = "";
            InvoiceCitySeparate = "";
            InvoicePhoneSeparate = "";
            InvoiceMobileSeparate = "";
            InvoiceFaxSeparate = "";
            InvoiceEmailSeparate = "";
            CorporateNoSeparate = noCustomerNumber;
            NoSeparate = "";
            PriceListSeparate = "";
        }

        /// <summary>
        /// This and the Create methods below pass this workorder to the related type's factory,
        /// along with the optional callback where one is taken.
        /// </summary>
        public comment CreateComment(Action<comment> properties = null)
        {
            return comment.Create(this, properties);
        }

        public SupplierInvoice CreateSupplierInvoice()
        {
            // Calls SupplierInvoice.Create with null as its second argument, so no callback
            // reaches it.
            return SupplierInvoice.Create(this, null);
        }

        public scheme CreateScheme(Action<scheme> properties = null)
        {
            return scheme.Create(this, properties);
        }

        public TimeReport CreateTimeReport(Action<TimeReport> properties = null)
        {
            return TimeReport.Create(this, properties);
        }

        /// <summary>
        /// Unlike the other factories, this one also needs a project, which goes to edinote.Create
        /// ahead of this workorder.
        /// </summary>
        public edinote CreateEdiNote(project project, Action<edinote> properties = null)
        {
            return edinote.Create(project, this, properties);
        }
    }
}
