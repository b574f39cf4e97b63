/*
 * Shapes a supplier record for export to the accounting API: identity, address, contact, bank and
 * giro details, currency, payment terms and flags. The nullable strings stay null unless set.
 */
using System;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export
{
    public class SupplierExport
    {
        /// <summary>
        /// SupplierNumber, Name and VatNumber use null! only to silence the nullable warning, so
        /// they start out null until assigned.
        /// </summary>
        public string SupplierNumber { get; set; } = null!;
        public string? Address1 { get; set; }
        public string? Address2 { get; set; }
        public bool AutomaticPaymentService { get; set; }
        public string? BankAccountNumber { get; set; }
        public string? BankBban { get; set; }
        public string? BankBic { get; set; }
        public string? BankCode { get; set; }
        public string? BankCountryCode { get; set; }
        public string? BankgiroNumber { get; set; }
        public string? BankIban { get; set; }
        public string? BankName { get; set; }
        public string? City { get; set; }
        public string? ContactPersonEmail { get; set; }
        public string? ContactPersonMobile { get; set; }
        public string? ContactPersonName { get; set; }
        public string? ContactPersonPhone { get; set; }
        public string? CorporateIdentityNumber { get; set; }
        public string? CountryCode { get; set; }
        /// <summary>
        /// CreatedUtc and ModifiedUtc are plain DateTime, so an unset value is DateTime.MinValue
        /// rather than null.
        /// </summary>
        public DateTime CreatedUtc { get; set; }
        public string? CurrencyCode { get; set; }
        public string? EmailAddress { get; set; }
        public string? MobilePhone { get; set; }
        public DateTime ModifiedUtc { get; set; }
        public string Name { get; set; } = null!;
        public string? Note { get; set; }
        public string? PlusgiroNumber { get; set; }
        public string? PostalCode { get; set; }
        public string? Telephone { get; set; }
        public string? TermsOfPaymentId { get; set; }
        public string VatNumber { get; set; } = null!;
        public string? WwwAddress { get; set; }
        /// <summary>
        /// BankFeeCode is an int that defaults to 0 when not assigned, and the bool flags around it
        /// default to false.
        /// </summary>
        public int BankFeeCode { get; set; }
        public string? PayFromBankAccountId { get; set; }
        public string? ForeignPaymentCodeId { get; set; }
        public bool UsesPaymentReferenceNumbers { get; set; }
        public bool IsActive { get; set; }
        public bool SelfEmployedWithoutFixedAddress { get; set; }
    }
}
