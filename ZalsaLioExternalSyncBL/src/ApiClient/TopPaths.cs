/*
 * Relative resource paths for the external API, held as compile-time constants with no leading
 * slash.
 */
namespace ZalsaLio.ExternalSync.BL.ApiClient
{
    public static class TopPaths
    {
        public const string ImportArticles = "article";
        public const string ImportCompany = "details";
        public const string ImportCustomers = "customer";
        /// <summary>
        /// Batch and date variants add a suffix to a base path, such as customerinvoice plus /batch
        /// or /date.
        /// </summary>
        public const string ImportInvoicesBatch = "customerinvoice/batch";
        public const string ImportSuppliers = "supplier";
        /// <summary>
        /// Journal paths differ in shape: a single verification lives under journal/verification,
        /// and batches under journal/entry/batch.
        /// </summary>
        public const string ImportJournalEntry = "journal/verification";
        public const string ImportJournalEntries = "journal/entry/batch";
        public const string ImportSupplierInvoicesBatch = "supplierinvoice/batch";
        public const string ImportSupplierInvoicesDate = "supplierinvoice/date";

        public const string ImportAccounts = "account";
        public const string ImportCostBearers = "costbearer";
        public const string ImportProfitCenters = "costcenter";
        public const string ImportProjects = "project";
        public const string ImportInvoices = "customerinvoice";
        public const string ImportInvoicesDate = "customerinvoice/date";
        public const string ImportCurrencies = "currency";
    }
}
