/*
 * Models the body of a customer invoice sent to the Visma.net API, together with the nested types
 * it uses for the rotRutDetails block, the billing address and the invoice contact.
 * CustomerInvoiceRequest holds header fields, an array of CustomerInvoiceLine objects and an array
 * of Taxdetailline objects; Taxdetailline is declared next to SupplierInvoiceRequest in the same
 * namespace. Header scalars are wrapped in nullable Value<T>, so unset ones stay null. The two
 * arrays and rotRutDetails are not wrapped.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Export
{
    public class CustomerInvoiceRequest
    {
        public Value<string>? paymentMethodId { get; set; }
        public Value<string>? creditTermsId { get; set; }
        public Value<string>? currencyId { get; set; }
        public Value<string>? customerRefNumber { get; set; }
        public Value<System.DateTime>? cashDiscountDate { get; set; }
        public Value<System.DateTime>? documentDueDate { get; set; }
        public Value<string>? externalReference { get; set; }
        public Value<string>? customerProject { get; set; }
        public Value<decimal>? exchangeRate { get; set; }
        public Value<bool>? domesticServicesDeductibleDocument { get; set; }
        /// <summary>
        /// rotRutDetails is a plain Rotrutdetails reference, while billingAddress and
        /// invoiceContact below are wrapped in Value&lt;T&gt;, so nested objects appear in two
        /// different shapes in this request.
        /// </summary>
        public Rotrutdetails rotRutDetails { get; set; }
        public Value<string>? paymentReference { get; set; }
        public Value<int>? contact { get; set; }
        public Value<string>? project { get; set; }
        public Value<bool>? sendToAutoInvoice { get; set; }
        public Value<string>? customerVatZoneId { get; set; }
        public Value<Billingaddress>? billingAddress { get; set; }
        public Value<InvoiceContact>? invoiceContact { get; set; }
        public Value<System.DateTime>? startDate { get; set; }
        public Value<System.DateTime>? endDate { get; set; }
        public Value<string>? accountingCostRef { get; set; }
        public Value<string>? originatorDocRef { get; set; }
        public Value<string>? contractDocRef { get; set; }
        public Value<bool>? overrideNumberSeries { get; set; }
        public Value<string>? referenceNumber { get; set; }
        public Value<string>? customerNumber { get; set; }
        public Value<System.DateTime>? documentDate { get; set; }
        public Value<bool>? hold { get; set; }
        public Value<string>? postPeriod { get; set; }
        public Value<string>? financialPeriod { get; set; }
        public Value<string>? invoiceText { get; set; }
        public Value<string>? locationId { get; set; }
        /// <summary>
        /// Two salesperson fields sit side by side: salesPersonID is an int and salesperson is a
        /// string. The type sets neither from the other, so each must be filled on its own.
        /// </summary>
        public Value<int>? salesPersonID { get; set; }
        public Value<string>? salesperson { get; set; }
        public Value<string>? note { get; set; }
        public Value<string>? branchNumber { get; set; }
        public Value<string>? cashAccount { get; set; }
        public Value<bool>? dontPrint { get; set; }
        public Value<bool>? dontEmail { get; set; }
        /// <summary>
        /// Taxdetailline is the same type that SupplierInvoiceRequest uses, so any change to it
        /// alters both invoice bodies.
        /// </summary>
        public Taxdetailline[] taxDetailLines { get; set; }
        public CustomerInvoiceLine[] invoiceLines { get; set; }
    }

    /// <summary>
    /// Nested under CustomerInvoiceRequest.rotRutDetails. Its distribution array holds Distribution
    /// entries, each with its own line number, personalId and amount.
    /// </summary>
    public class Rotrutdetails
    {
        public Value<bool>? distributedAutomaticaly { get; set; }
        public Value<string>? type { get; set; }
        public Value<string>? appartment { get; set; }
        public Value<string>? estate { get; set; }
        public Value<string>? organizationNbr { get; set; }
        public Distribution[] distribution { get; set; }
    }

    public class Distribution
    {
        /// <summary>
        /// operation is a bare string, as on the invoice lines. amount is an int, so it holds only
        /// whole numbers, unlike the decimal amounts on the lines.
        /// </summary>
        public string operation { get; set; }
        public Value<int>? lineNbr { get; set; }
        public Value<string>? personalId { get; set; }
        public Value<int>? amount { get; set; }
        public Value<bool>? extra { get; set; }
    }

    public class Billingaddress
    {
        /// <summary>
        /// Reached through Value&lt;Billingaddress&gt; on the request. overrideAddress is a
        /// separate flag that travels alongside the address lines.
        /// </summary>
        public Value<bool>? overrideAddress { get; set; }
        public Value<string>? addressLine1 { get; set; }
        public Value<string>? addressLine2 { get; set; }
        public Value<string>? addressLine3 { get; set; }
        public Value<string>? postalCode { get; set; }
        public Value<string>? city { get; set; }
        public Value<string>? countryId { get; set; }
        public Value<string>? county { get; set; }
    }

    public class InvoiceContact
    {
        public Value<bool>? overrideContact { get; set; }
        public Value<string>? name { get; set; }
        public Value<string>? attention { get; set; }
        public Value<string>? email { get; set; }
        public Value<string>? phone1 { get; set; }
    }
}
