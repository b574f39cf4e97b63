/*
 * Relative API paths grouped by import and export use. Each carries a version prefix, v1 or v2.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient
{
    public static class TopPaths
    {
        public const string IMPORT_ARTICLES = "v1/inventory";
        public const string IMPORT_CHART_OF_ACCOUNTS = "v1/account";
        public const string IMPORT_CUSTOMERS = "v1/customer";
        public const string IMPORT_CUSTOMER_INVOICES = "v1/customerinvoice";
        public const string IMPORT_CUSTOMER_CREDIT_NOTES = "v1/customerCreditNote";
        public const string IMPORT_CUSTOMER_INVOICE_PAYMENTS = "v1/customerPayment";
        public const string IMPORT_CURRENCIES = "v1/currency";
        /// <summary>
        /// IMPORT_PROFIT_CENTERS, IMPORT_PROJECTS, IMPORT_SUB_ACCOUNTS and EXPORT_PROJECT all hold
        /// v1/dimension/subaccount, so changing one does not move the others.
        /// </summary>
        public const string IMPORT_PROFIT_CENTERS = "v1/dimension/subaccount";
        public const string IMPORT_PRICES = "v1/customerSalesPrice";
        /// <summary>
        /// Price lists read from the same path as customers.
        /// </summary>
        public const string IMPORT_PRICE_LISTS = "v1/customer";
        public const string IMPORT_PROJECTS = "v1/dimension/subaccount";
        public const string IMPORT_SUPPLIERS = "v1/supplier";
        public const string IMPORT_SUPPLIER_INVOICES = "v1/supplierInvoice";
        public const string IMPORT_SUPPLIER_INVOICE_PAYMENTS = "v1/supplierPayment";
        public const string IMPORT_VERIFICATIONS = "v2/journaltransaction";
        public const string IMPORT_SUB_ACCOUNTS = "v1/dimension/subaccount";

        public const string EXPORT_CUSTOMER = "v1/customer";
        public const string EXPORT_PROJECT = "v1/dimension/subaccount";
        public const string EXPORT_SUPPLIER = "v1/supplier";
        /// <summary>
        /// This path uses all-lowercase supplierinvoice, while the import constant spells it
        /// supplierInvoice.
        /// </summary>
        public const string EXPORT_SUPPLIER_INVOICE = "v1/supplierinvoice";
        /// <summary>
        /// Customer invoice export has both a v2 path and a separate v1 constant for calls that
        /// need the older version.
        /// </summary>
        public const string EXPORT_CUSTOMER_INVOICE = "v2/customerinvoice";
        public const string EXPORT_CUSTOMER_INVOICE_V1 = "v1/customerinvoice";
    }
}
