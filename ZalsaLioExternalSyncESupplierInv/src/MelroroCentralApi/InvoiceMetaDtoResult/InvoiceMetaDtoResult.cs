/*
 * Mutable record that GetData fills from the unprocessed-invoices response, one instance per
 * invoice. SupplierInvoiceModel reads many of its fields, and the sync uses Id, Reference and
 * OrderReference.
 */
using System;

namespace ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceMetaDtoResult
{
    public class InvoiceMetaDtoResult : IInvoiceMetaDtoResult
    {
        /// <summary>
        /// Used in the pdf, xml and setprocessed request paths.
        /// </summary>
        public int Id { get; set; }
        public string To { get; set; }
        public string From { get; set; }
        public string SystemId { get; set; }
        /// <summary>
        /// SupplierInvoiceModel reads this with .Value, so a null here makes Created, Status0 and
        /// Status1 throw.
        /// </summary>
        public DateTime? Created { get; set; }
        public DateTime? Processed { get; set; }
        public int? Hidden { get; set; }
        public string OcrData { get; set; }
        public string TypeOfInvoice { get; set; }
        public string SupplierName { get; set; }
        public string CustomerNumber { get; set; }
        public string InvoiceNumber { get; set; }
        public string OrganisationNumber { get; set; }
        public string Project { get; set; }
        public decimal? Total { get; set; }
        public decimal? VatAmount { get; set; }
        public string CurrencyCode { get; set; }
        public string CreditNumber { get; set; }
        public string InvoiceDate { get; set; }
        public string DueDate { get; set; }
        public int? AutoConstructionVat { get; set; }
        public string AutoBgiro { get; set; }
        public string AutoPgiro { get; set; }
        public string AutoOrgNr { get; set; }
        public string DeliveryDate { get; set; }
        public int? WorkOrder { get; set; }

        /// <summary>
        /// Reference and OrderReference are both checked against existing work orders or projects,
        /// in an order that depends on the reference type.
        /// </summary>
        public string Reference { get; set; }
        public string OrderReference { get; set; }
    }
}
