/*
 * Describes one application of a payment to a customer document, with amounts, balance, release,
 * hold and void flags, reference numbers, and a date and period.
 */
using System;

namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    public class Application
    {
        public string docType { get; set; }
        public string customerCD { get; set; }
        public string refNbr { get; set; }
        public decimal amountPaid { get; set; }
        public decimal cashDiscountTaken { get; set; }
        public decimal balance { get; set; }
        public bool pendingPPD { get; set; }
        public bool released { get; set; }
        public bool hold { get; set; }
        public bool voided { get; set; }
        public string ppdCrMemoRefNbr { get; set; }
        public string paymentRef { get; set; }
        public string status { get; set; }
        /// <summary>
        /// A non-nullable DateTime, so it is DateTime.MinValue whenever no value was set;
        /// applicationPeriod, by contrast, is plain text.
        /// </summary>
        public DateTime applicationDate { get; set; }
        public string applicationPeriod { get; set; }
        public string invoiceText { get; set; }
    }
}
