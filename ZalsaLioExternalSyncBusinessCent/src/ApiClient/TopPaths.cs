/*
 * Path segment strings for the API, grouped into import and export names. Because these are const
 * fields, their values are copied into callers at compile time, so editing one needs the callers
 * rebuilt.
 */
namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient
{
    public static class TopPaths
    {
        #region Import

        public const string ImportChartOfAccounts = "chartOfAccounts";
        public const string ImportCostCenters = "dimensions";
        public const string ImportInvoices = "salesInvoices";
        public const string ImportCurrencies = "currencies";
        public const string ImportCustomers = "customers";
        public const string ImportPrices = "prices";

        #endregion

        #region Export

        /// <summary>
        /// Export names point at paths ending in Import, the counterpart of the plain path used on
        /// the import side, e.g. projectsImport here and projects below.
        /// </summary>
        public const string ExportSupplierInvoices = "purchaseInvoicesImport";
        public const string ExportManagers = "salespersonPurchasersImport";
        public const string ExportProjects = "projectsImport";
        public const string ExportInvoices = "salesInvoicesImport";
        public const string ExportCustomers = "customersImport";

        #endregion

        public const string ImportVerifications = "glEntries";
        public const string ImportSuppliers = "vendors";
        /// <summary>
        /// ImportRekylArticles and ImportItems share the value items, so both address the same
        /// path.
        /// </summary>
        public const string ImportRekylArticles = "items";
        public const string ImportSupplierInvoices = "purchaseInvoices";
        public const string ImportProjects = "projects";
        public const string ImportPriceLists = "priceLists";
        public const string ImportItems = "items";
        public const string ImportItemReferences = "itemReferences";
        public const string ImportSupplierInvoicePayments = "vendorPayments";
        public const string ImportInvoicePayments = "customerPayments";

        public const string Attachments = "attachments";

        public const string CreditMemo = "salesCreditMemos";
    }
}
