/*
 * Declares an abstract Entity Framework 6 context that a concrete subclass must supply, with one
 * DbSet per entity type so that LINQ queries and change tracking can reach each mapped class. The
 * parameterless constructor leaves all connection handling to DbContext's defaults. The string
 * overload also switches off database initialization, writes the string onto the live connection
 * and raises the command timeout. Every context derived from BaseEntities gets the same set
 * properties, so adding or removing a set here changes the model of each derived context.
 */
namespace ZalsaLio.EntityFramework
{
    using System.Data.Entity;
    using System.Data.Entity.Core.Objects;

    /// <summary>
    /// Abstract, so it is only used through a derived context. DbContext builds the model from the
    /// DbSet properties below when a derived instance is first used.
    /// </summary>
    public abstract class BaseEntities : DbContext
    {
        /// <summary>
        /// Uses DbContext's parameterless constructor, which picks the connection by convention
        /// from the derived context's name. None of the initializer, connection-string or timeout
        /// settings of the other overload apply on this path, so commands use the provider's
        /// default timeout.
        /// </summary>
        public BaseEntities()
        { }

        /// <summary>
        /// The argument goes to DbContext, which accepts either a full connection string or a
        /// name=... lookup, and the same value is applied again two lines below.
        /// </summary>
        public BaseEntities(string connectionString)
            : base(connectionString)
        {
            // Passing null as the initializer tells EF6 not to create, check or migrate the
            // database for the Entities context type. It targets Entities, not BaseEntities. The
            // registration is global for that type, so repeating it on each construction has the
            // same effect as doing it once. Without it, EF's default initializer would run on
            // first use.
            Database.SetInitializer<Entities>(null);
            // Writes the raw argument onto the underlying DbConnection, so the live connection
            // carries exactly the string the caller passed rather than one resolved by the base
            // constructor.
            Database.Connection.ConnectionString = connectionString;
            // The value is in seconds, so each query or command issued through this instance may
            // run up to 300 s (5 minutes) before the provider gives up. It applies to this
            // instance only.
            Database.CommandTimeout = 300;
        }

        /// <summary>
        /// DbContext finds each public DbSet with a public setter and assigns it on construction,
        /// so none of these is null on a live context; dropping a setter leaves that property null.
        /// They are virtual, so a subclass or test double can override them. EF6 refuses two sets
        /// over the same entity type, so a new set needs a type not already listed.
        /// </summary>
        public virtual DbSet<GeoShape> GeoShapes { get; set; }
        public virtual DbSet<TimeReportSplitting> TimeReportSplitting { get; set; }
        public virtual DbSet<TimeReportSplittingLink> TimeReportSplittingLink { get; set; }
        /// <summary>
        /// Most sets from here on use the fully qualified type with a property named exactly like
        /// it, so queries read ctx.access, ctx.project and so on. The unqualified ones, such as
        /// GeoShapes or ExternalSyncs, use a property name that differs from the class name.
        /// </summary>
        public virtual DbSet<ZalsaLio.EntityFramework.access> access { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.access_link> access_link { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.accessgroup> accessgroup { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.action> action { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.article> article { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.article_imported_link> article_imported_link { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.articleorder> articleorder { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.attest> attest { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.certificate> certificate { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.client> client { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.comment> comment { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.company> company { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.contract> contract { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.crm> crm { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.document> document { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.edinote> edinote { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.edinote_line> edinote_line { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.email> email { get; set; }
        /// <summary>
        /// The ExternalSync objects returned by projectview.CreateSyncPost are of the type held in
        /// this set.
        /// </summary>
        public virtual DbSet<ExternalSync> ExternalSyncs { get; set; }
        public virtual DbSet<ExternalSyncConfig> ExternalSyncConfigs { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.external_sync_token> external_sync_token { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.gps> gps { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.gps_fee_charge> gps_fee_charge { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.gps_fee_passage> gps_fee_passage { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.gps_fee_waypoint> gps_fee_waypoint { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.gps_summary> gps_summary { get; set; }
        public virtual DbSet<GpsUnit> GpsUnit { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.history> history { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.holiday> holiday { get; set; }
        /// <summary>
        /// Here the property and class names differ: imported_account holds ImportedAccount and
        /// imported_customer holds ImportedCustomer. A search by class name will not find the
        /// property. ImportedVoucher and ImportedVoucherAll further down keep their class names.
        /// </summary>
        public virtual DbSet<ImportedAccount> imported_account { get; set; }
        public virtual DbSet<ImportedArticle> imported_article { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.imported_article_alias> imported_article_alias { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.imported_contact> imported_contact { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.imported_currency> imported_currency { get; set; }
        public virtual DbSet<ImportedCustomer> imported_customer { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.imported_discount> imported_discount { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.imported_edinote> imported_edinote { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.imported_edinote_line> imported_edinote_line { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.imported_invoice> imported_invoice { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.imported_invoice_file> imported_invoice_file { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.imported_invoice_payment> imported_invoice_payment { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.imported_keys> imported_keys { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.imported_price> imported_price { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.imported_pricecondition> imported_pricecondition { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.imported_pricelist> imported_pricelist { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.imported_profitcentre> imported_profitcentre { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.imported_project> imported_project { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.imported_salarycode> imported_salarycode { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.imported_supplier> imported_supplier { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.imported_supplierinvoice> imported_supplierinvoice { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.imported_supplierinvoice_payment> imported_supplierinvoice_payment { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.imported_vehicle> imported_vehicle { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.imported_vehicle_history> imported_vehicle_history { get; set; }
        public virtual DbSet<ImportedVoucher> ImportedVoucher { get; set; }
        public virtual DbSet<ImportedVoucherAll> ImportedVoucherAll { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.info> info { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.keycard> keycard { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.keycardorder> keycardorder { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.log> log { get; set; }
        public virtual DbSet<Login> login { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.matter> matter { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.measure> measure { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.message> message { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.meta_setting> meta_setting { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.metadata> metadata { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.note> note { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.notification> notification { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.object_property> object_property { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.object_value> object_value { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.office> office { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.overhead> overhead { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.page> page { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.parameter> parameter { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.phonecall> phonecall { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.postcode> postcode { get; set; }
        /// <summary>
        /// PreInvoice is exposed under its class name, while its manual lines use the property
        /// preinvoice_line_manual over the PreInvoiceLineManual class.
        /// </summary>
        public virtual DbSet<PreInvoice> PreInvoice { get; set; }
        public virtual DbSet<PreInvoiceLineManual> preinvoice_line_manual { get; set; }
        /// <summary>
        /// The project class has factory methods that return Workorder, SupplierInvoice and edinote
        /// objects; those types have their own sets here (Workorder, SupplierInvoices, edinote).
        /// </summary>
        public virtual DbSet<ZalsaLio.EntityFramework.project> project { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.report> report { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.salaryreport> salaryreport { get; set; }
        public virtual DbSet<Salesman> salesman { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.schedule> schedule { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.scheme> scheme { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.service> service { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.signature> signature { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.sms> sms { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.supplier_fraud_list> supplier_fraud_list { get; set; }
        /// <summary>
        /// Supplier-invoice types use two naming styles. SupplierInvoices and
        /// SupplierInvoiceArticleLines are renamed from their classes, while supplierinvoice_line
        /// and the other supplierinvoice_* sets keep their type names, so both styles need checking
        /// when tracing invoice data.
        /// </summary>
        public virtual DbSet<SupplierInvoice> SupplierInvoices { get; set; }
        public virtual DbSet<SupplierInvoice_ArticleLine> SupplierInvoiceArticleLines { get; set; }
        public virtual DbSet<Attachment> Attachments { get; set; }
        public virtual DbSet<SupplierInvoiceBlob> SupplierInvoiceBlob { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.supplierinvoice_config> supplierinvoice_config { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.supplierinvoice_gram> supplierinvoice_gram { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.supplierinvoice_line> supplierinvoice_line { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.supplierinvoice_model> supplierinvoice_model { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.supplierinvoice_parameter> supplierinvoice_parameter { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.tab> tab { get; set; }
        public virtual DbSet<TimeReport> TimeReport { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.timereport_line> timereport_line { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.tracking> tracking { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.vehicle> vehicle { get; set; }
        public virtual DbSet<Workorder> Workorder { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.view_salesman_access> view_salesman_access { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.invoiceview> invoiceview { get; set; }
        /// <summary>
        /// projectview repeats most project columns as a separate entity type. Changes saved
        /// through the project set are therefore not reflected in projectview objects already
        /// tracked by the same context.
        /// </summary>
        public virtual DbSet<ZalsaLio.EntityFramework.projectview> projectview { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.supervisor> supervisor { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.supplierinvoiceviewall> supplierinvoiceviewall { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.workorderview> workorderview { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.email_log> email_log { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.email_log_attachment> email_log_attachment { get; set; }
        public virtual DbSet<ZalsaLio.EntityFramework.email_log_receiver> email_log_receiver { get; set; }
        /// <summary>
        /// project and projectview declare no navigation properties, only scalar columns such as
        /// int_manager. Reaching related rows in sets such as this one needs an explicit query or
        /// join.
        /// </summary>
        public virtual DbSet<Manager> Manager { get; set; }
    }
}
