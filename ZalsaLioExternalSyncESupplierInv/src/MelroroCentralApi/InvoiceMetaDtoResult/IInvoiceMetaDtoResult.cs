/*
 * Read-only metadata for one invoice returned by the metadata query. Amounts are nullable
 * decimals. InvoiceDate, DueDate and DeliveryDate are plain strings that callers must parse
 * themselves, while Created and Processed are nullable DateTime values.
 */
using System;

namespace ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceMetaDtoResult
{
    public interface IInvoiceMetaDtoResult
    {
        int Id { get; }
        string To { get; }
        string From { get; }
        string SystemId { get; }
        DateTime? Created { get; }
        DateTime? Processed { get; }
        /// <summary>
        /// Declared as int? rather than bool, so the contract allows null and any integer value.
        /// </summary>
        int? Hidden { get; }
        string OcrData { get; }
        string TypeOfInvoice { get; }
        string SupplierName { get; }
        string CustomerNumber { get; }
        string InvoiceNumber { get; }
        string OrganisationNumber { get; }
        string Project { get; }
        decimal? Total { get; }
        decimal? VatAmount { get; }
        string CurrencyCode { get; }
        string CreditNumber { get; }
        string InvoiceDate { get; }
        string DueDate { get; }
        int? AutoConstructionVat { get; }
        string AutoBgiro { get; }
        string AutoPgiro { get; }
        string AutoOrgNr { get; }
        string DeliveryDate { get; }
        int? WorkOrder { get; }
        string Reference { get; }
        string OrderReference { get; }
    }
}
