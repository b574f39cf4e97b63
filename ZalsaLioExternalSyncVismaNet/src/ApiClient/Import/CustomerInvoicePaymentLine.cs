/*
 * Describes how a payment applies to one document, named by documentType and refNbr. It records
 * the amount paid, cash discount taken, write-off with its reason code, and the remaining balance
 * and cash discount balance.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    using System;

    public class CustomerInvoicePaymentLine {
        public string documentType { get; set; }
        public string refNbr { get; set; }
        public decimal amountPaid { get; set; }
        public decimal cashDiscountTaken { get; set; }
        public decimal balanceWriteOff { get; set; }
        public Writeoffreasoncode writeOffReasonCode { get; set; }
        /// <summary>
        /// All three dates are non-nullable, so absent keys read as DateTime.MinValue.
        /// </summary>
        public DateTime date { get; set; }
        public DateTime dueDate { get; set; }
        public DateTime cashDiscountDate { get; set; }
        public decimal balance { get; set; }
        public decimal cashDiscountBalance { get; set; }
        public string description { get; set; }
        public string currency { get; set; }
        public string postPeriod { get; set; }
        public string customerOrder { get; set; }
        /// <summary>
        /// crossRate is a decimal and reads as 0 when the key is absent.
        /// </summary>
        public decimal crossRate { get; set; }
    }
}
