/*
 * Holds an invoice draft as returned by the accounting API. It extends the export shape with the
 * draft's id, reduction details, persons, addresses, delivery terms, attachments and totals.
 */
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export
{
    public class CustomerInvoiceDraftExportResult : CustomerInvoiceDraftExport
    {
        public string? Id { get; set; }
        public DateTime? CreatedUtc { get; set; }
        public bool? IsCreditInvoice { get; set; }
        public string? RotReducedInvoicingPropertyName { get; set; }
        public string? RotReducedInvoicingOrgNumber { get; set; }
        public decimal? RotReducedInvoicingAmount { get; set; }
        public bool? RotReducedInvoicingAutomaticDistribution { get; set; }
        public int? RotPropertyType { get; set; }
        public decimal? HouseWorkOtherCosts { get; set; }
        public List<CustomerInvoiceDraftSalesDocumentRotRutReductionPersonExport> Persons { get; set; }
        public string? InvoiceAddress1 { get; set; }
        public string? InvoiceAddress2 { get; set; }
        public string? InvoicePostalCode { get; set; }
        public string? InvoiceCity { get; set; }
        public string? InvoiceCountryCode { get; set; }
        public string? InvoiceCurrencyCode { get; set; }
        public string? DeliveryCustomerName { get; set; }
        public string? DeliveryAddress1 { get; set; }
        public string? DeliveryAddress2 { get; set; }
        public string? DeliveryPostalCode { get; set; }
        public string? DeliveryCity { get; set; }
        public string? DeliveryCountryCode { get; set; }
        public string? DeliveryMethodName { get; set; }
        public string? DeliveryTermName { get; set; }
        public string? DeliveryMethodCode { get; set; }
        public string? DeliveryTermCode { get; set; }
        public bool? CustomerIsPrivatePerson { get; set; }
        public List<string> SalesDocumentAttachments { get; set; }
        /// <summary>
        /// This hides the base string InvoiceDate with a DateTime?. Code holding the object as
        /// CustomerInvoiceDraftExport reads and writes the string property, not this one.
        /// </summary>
        public new DateTime? InvoiceDate { get; set; }
        public DateTime? DeliveryDate { get; set; }
        /// <summary>
        /// The totals are nullable and carry whatever is assigned; this class does not derive them
        /// from Rows.
        /// </summary>
        public decimal? TotalAmount { get; set; }
        public decimal? TotalVatAmount { get; set; }
        public decimal? TotalRoundings { get; set; }
        public decimal? TotalAmountBaseCurrency { get; set; }
        public decimal? TotalVatAmountBaseCurrency { get; set; }
        public string? CustomerNumber { get; set; }

        /// <summary>
        /// The base constructor runs first and creates Rows. After construction Rows, Persons and
        /// SalesDocumentAttachments are therefore all empty lists, not null.
        /// </summary>
        public CustomerInvoiceDraftExportResult()
        {
            Persons = new List<CustomerInvoiceDraftSalesDocumentRotRutReductionPersonExport>();
            SalesDocumentAttachments = new List<string>();
        }
    }
}
