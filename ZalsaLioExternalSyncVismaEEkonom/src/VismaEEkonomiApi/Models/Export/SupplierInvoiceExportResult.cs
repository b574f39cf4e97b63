/*
 * Holds a supplier invoice as returned by the accounting API. On top of the shared base fields it
 * adds payment data, a VAT breakdown, remaining amounts, the voucher link, allocation periods and
 * result rows.
 */
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export
{
    /// <summary>
    /// This derives from the base, not from SupplierInvoiceExport, so its Rows are typed as result
    /// rows with their own nullable amounts.
    /// </summary>
    public class SupplierInvoiceExportResult : SupplierInvoiceExportBase
    {
        public string Id { get; set; }
        public string BankAccountId { get; set; }
        public string PaymentDate { get; set; }
        public decimal? VatHigh { get; set; }
        public decimal? VatMedium { get; set; }
        public decimal? VatLow { get; set; }
        public decimal? CurrencyRate { get; set; }
        public DateTime? CreatedUtc { get; set; }
        public DateTime? ModifiedUtc { get; set; }
        public string PlusGiroNumber { get; set; }
        public string BankGiroNumber { get; set; }
        public string SupplierName { get; set; }
        public string SupplierNumber { get; set; }
        public bool? IsQuickInvoice { get; set; }
        public bool? IsDomestic { get; set; }
        public decimal? RemainingAmount { get; set; }
        public decimal? RemainingAmountInvoiceCurrency { get; set; }
        public string VoucherNumber { get; set; }
        /// <summary>
        /// VoucherId is a plain Guid, so when no value is set it is Guid.Empty rather than null.
        /// </summary>
        public Guid VoucherId { get; set; }
        public string CreatedFromDraftId { get; set; }
        public bool? SelfEmployedWithoutFixedAddress { get; set; }
        public List<AllocationperiodExportResult> AllocationPeriods { get; set; }
        public bool? AutoCreditDebitPairing { get; set; }
        public decimal? SetOffAmountInvoiceCurrency { get; set; }
        public int? Status { get; set; }
        public bool? SkipSendToBank { get; set; }
        public IList<SupplierInvoiceRowExportResult> Rows { get; set; }

        /// <summary>
        /// The base constructor creates Attachments first, and this one adds empty
        /// AllocationPeriods and Rows, so all three lists are non-null after construction.
        /// </summary>
        public SupplierInvoiceExportResult()
        {
            AllocationPeriods = new List<AllocationperiodExportResult>();
            Rows = new List<SupplierInvoiceRowExportResult>();
        }
    }
}
