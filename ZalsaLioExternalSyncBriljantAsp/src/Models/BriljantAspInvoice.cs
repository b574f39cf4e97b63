/*
 * One grouped invoice row from GetInvoices: Sum holds the negated transaction total, InvoiceType
 * is F or K, and Regunr is the group's regunr.
 */
using System;

namespace ZalsaLio.ExternalSync.BriljantAsp.Models
{
    public class BriljantAspInvoice
    {
        public string Project { get; set; }
        public int DocumentNo { get; set; }
        public DateTime InvoiceDate { get; set; }
        public string CustomerId { get; set; }
        public string CustomerName { get; set; }
        public decimal Sum { get; set; }
        public decimal InvoiceTotal { get; set; }
        public string InvoiceType { get; set; }
        public int Regunr { get; set; }
    }
}
