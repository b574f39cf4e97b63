/*
 * Fixed string values that the sync code uses for operation names, statuses, document types and
 * price list keys.
 */
namespace ZalsaLio.ExternalSync.VismaNet
{
    public static class Constants
    {
        public const string INSERT = "Insert";
        public const string UPDATE = "Update";
        public const string DELETE = "Delete";
        public const string ACTIVE = "Active";
        public const string BALANCED = "Balanced";
        public const string HOLD = "Hold";
        public const string VISMA_DEFAULT_PRICE_LIST = "VISMADEFAULTPRICELIST";
        public const string CUSTOMER_PRICE_CLASS = "CustomerPriceClass";
        public const string BASE = "Base";
        public const string INVOICE = "Invoice";
        /// <summary>
        /// The value DebitAdj differs from the constant's name, so callers see the value that is
        /// actually sent or compared.
        /// </summary>
        public const string DEBIT_INVOICE = "DebitAdj";
        /// <summary>
        /// These two single-letter codes are kept apart from the Invoice and DebitAdj document type
        /// strings above.
        /// </summary>
        public const string MELRORO_DOCUMENT_TYPE_INVOICE = "F";
        public const string MELRORO_DOCUMENT_TYPE_DEBIT = "K";
        public const string PAYMENT = "Payment";
        public const string INACTIVE = "Inactive";
    }
}
