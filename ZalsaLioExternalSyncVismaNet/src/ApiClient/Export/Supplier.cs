/*
 * Supplier create or update body, with slim ledger accounts and payment method details. Its
 * properties use lowercase names with no JsonProperty attributes, so the JSON names match them as
 * written. Most scalar fields are nullable Value wrappers, while nested address, contact and
 * ledger data are Value-wrapped structs.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Export
{
    public class SupplierRequest
    {
        public Value<string>? number { get; set; }
        public Value<string>? name { get; set; }
        public Value<string>? status { get; set; }

        public Value<string>? accountReference { get; set; }

        public Value<string>? parentRecordNumber { get; set; }

        public Value<string>? supplierClassId { get; set; }

        /// <summary>
        /// This is a plain bool, so it is always written and is false unless set.
        /// </summary>
        public bool overrideWithClassValues { get; set; }

        public Value<string>? creditTermsId { get; set; }

        public Value<string>? documentLanguage { get; set; }

        public Value<string>? currencyId { get; set; }

        public Value<bool>? currencyOverride { get; set; }

        public Value<bool>? currencyRateOverride { get; set; }

        public Value<string>? paymentMethodId { get; set; }

        public Value<string>? cashAccount { get; set; }

        /// <summary>
        /// The lead time is a whole number wrapped in Value&lt;int&gt;.
        /// </summary>
        public Value<int>? paymentLeadTime { get; set; }

        public Value<string>? paymentRefDisplayMask { get; set; }

        public Value<bool>? paySeparately { get; set; }

        public Value<string>? vatRegistrationId { get; set; }

        public Value<string>? corporateId { get; set; }

        public Value<string>? vatZoneId { get; set; }

        public Value<string>? chargeBearer { get; set; }

        public Value<string>? accountUsedForPayment { get; set; }

        public Value<string>? paymentBy { get; set; }

        /// <summary>
        /// Address and contact blocks are wrapped whole in Value, so each one appears as an object
        /// whose value member holds the full nested structure.
        /// </summary>
        public Value<Address>? mainAddress { get; set; }

        public Value<Contact>? mainContact { get; set; }

        public Value<Address>? remitAddress { get; set; }

        public Value<Contact>? remitContact { get; set; }

        public Value<Address>? supplierAddress { get; set; }

        public Value<Contact>? supplierContact { get; set; }

        /// <summary>
        /// This uses the reduced GlAccountsSlim shape, not the customer-side GlAccounts.
        /// </summary>
        public Value<GlAccountsSlim>? glAccounts { get; set; }

        /// <summary>
        /// Both arrays are bare and stay null unless a caller assigns them.
        /// </summary>
        public Supplierpaymentmethoddetail[] supplierPaymentMethodDetails { get; set; }

        public AttributeLine[] attributeLines { get; set; }

        public Value<string>? retainageCashAccountID { get; set; }

        public Value<bool>? retainageApply { get; set; }

        /// <summary>
        /// The retainage percentage is an int, so fractional percentages cannot be expressed.
        /// </summary>
        public Value<int>? retainagePct { get; set; }

        public Value<string>? note { get; set; }

        public Value<bool>? overrideNumberSeries { get; set; }

    }

    /// <summary>
    /// Supplier ledger accounts, held as nullable Value&lt;string&gt; with a single string for the
    /// expense subaccount and no segment list.
    /// </summary>
    public struct GlAccountsSlim
    {
        public Value<string>? supplierAccount { get; set; }

        public Value<string>? expenseAccount { get; set; }

        public Value<string>? expenseAccountNonTax { get; set; }

        public Value<string>? expenseEUAccount { get; set; }

        public Value<string>? expenseAccountImport { get; set; }

        public Value<string>? expenseSubaccount { get; set; }
    }

    /// <summary>
    /// The description is a bare string, while the detail value is wrapped in Value.
    /// </summary>
    public struct Supplierpaymentmethoddetail
    {
        public string paymentMethodDetailDescription { get; set; }
        public Value<string>? paymentMethodDetailValue { get; set; }
    }
}
