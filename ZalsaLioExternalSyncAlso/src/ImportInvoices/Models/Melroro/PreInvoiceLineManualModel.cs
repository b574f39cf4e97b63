/*
 * Carries one manual pre-invoice line as built by PreInvoiceLineManualFactory, with no logic of
 * its own.
 */
using System;

namespace ZalsaLio.ExternalSync.Also.ImportInvoices.Models.Melroro
{
    public class PreInvoiceLineManualModel
    {
        public decimal Price { get; set; }
        public decimal PriceBuy { get; set; }
        public DateTime End { get; set; }
        public DateTime Start { get; set; }
        public DateTime Created { get; set; }
        public string Name { get; set; }
        public string ArticleNo { get; set; }
        /// <summary>
        /// Zero when the charge's ContractId is not an integer.
        /// </summary>
        public int WorkorderId { get; set; }
        public decimal Quantity { get; set; }
        public UnitModel UnitModel { get; set; }
        public bool NoCost { get; set; }
    }
}
