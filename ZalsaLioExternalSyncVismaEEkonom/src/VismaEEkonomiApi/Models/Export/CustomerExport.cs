/*
 * Shapes a customer record for export to the accounting API. It covers invoice and delivery
 * addresses, contact details, payment and delivery terms, electronic invoicing fields and labels.
 * Most members are nullable and stay null unless set; the plain bool members always carry a value
 * and are false unless assigned.
 */
using System;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export
{
    public class CustomerExport
    {
        public string? CustomerNumber { get; set; }
        public string? CorporateIdentityNumber { get; set; }
        public string? ContactPersonEmail { get; set; }
        public string? ContactPersonMobile { get; set; }
        public string? ContactPersonName { get; set; }
        public string? ContactPersonPhone { get; set; }
        public string? CurrencyCode { get; set; }
        public string? GLN { get; set; }
        public string? EmailAddress { get; set; }
        public string? InvoiceAddress1 { get; set; }
        public string? InvoiceAddress2 { get; set; }
        public string? InvoiceCity { get; set; }
        public string? InvoiceCountryCode { get; set; }
        public string? InvoicePostalCode { get; set; }
        public string? DeliveryCustomerName { get; set; }
        public string? DeliveryAddress1 { get; set; }
        public string? DeliveryAddress2 { get; set; }
        public string? DeliveryCity { get; set; }
        public string? DeliveryCountryCode { get; set; }
        public string? DeliveryPostalCode { get; set; }
        public string? DeliveryMethodId { get; set; }
        public string? DeliveryTermId { get; set; }
        public string? PayToAccountId { get; set; }
        public string? Name { get; set; }
        public string? Note { get; set; }
        public bool? ReverseChargeOnConstructionServices { get; set; }
        public int? WebshopCustomerNumber { get; set; }
        public string? MobilePhone { get; set; }
        public string? Telephone { get; set; }
        public string? TermsOfPaymentId { get; set; }
        /// <summary>
        /// The terms are carried both as an id and as the Termsofpayment object from the import
        /// models, and nothing here keeps the two in step.
        /// </summary>
        public Termsofpayment? TermsOfPayment { get; set; }
        public string? VatNumber { get; set; }
        public string? WwwAddress { get; set; }
        public DateTime? LastInvoiceDate { get; set; }
        /// <summary>
        /// IsPrivatePerson, IsActive and IsFutureInvoiceDateAllowed are non-nullable. A new
        /// instance is therefore not a private person, not active and does not allow future invoice
        /// dates until these are set.
        /// </summary>
        public bool IsPrivatePerson { get; set; }
        public DateTime? ChangedUtc { get; set; }
        public bool IsActive { get; set; }
        public string? EdiGlnNumber { get; set; }
        public string? SalesDocumentLanguage { get; set; }
        public string? ElectronicAddress { get; set; }
        public string? ElectronicReference { get; set; }
        public string? EdiServiceDelivererId { get; set; }
        public DateTime? AutoInvoiceActivationEmailSentDate { get; set; }
        public DateTime? AutoInvoiceRegistrationRequestSentDate { get; set; }
        /// <summary>
        /// Email addresses and labels are arrays that stay null, not empty, when not set.
        /// </summary>
        public string[]? EmailAddresses { get; set; }
        public Customerlabel[]? CustomerLabels { get; set; }
        public bool IsFutureInvoiceDateAllowed { get; set; }
        public int? PropertyType { get; set; }
        public string? PropertyReference { get; set; }
    }
}
