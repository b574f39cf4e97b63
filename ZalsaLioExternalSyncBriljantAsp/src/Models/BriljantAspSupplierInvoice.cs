/*
 * One supplier invoice transaction row from GetSupplierInvoices: Sum is never negative,
 * InvoiceTotal keeps its sign, and Regunr feeds the import's sync key.
 */
using System;

namespace ZalsaLio.ExternalSync.BriljantAsp.Models
{
    public class BriljantAspSupplierInvoice
    {
        public string Project { get; set; }
        public int DocumentNo { get; set; }
        public DateTime InvoiceDate { get; set; }
        public string SupplierName { get; set; }
        public string SupplierInvoiceNo { get; set; }
        public decimal Sum { get; set; }
        public decimal InvoiceTotal { get; set; }
        public string InvoiceType { get; set; }
        public int Regunr { get; set; }
    }
}
