/*
 * Binds one journal transaction, its period and its lines; each line carries the account, optional
 * sub-account segments and separate debit and credit amounts.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    using System;
    using Newtonsoft.Json;

    /// <summary>
    /// Journal transaction (v2/journaltransaction): one verification and its lines.
    /// </summary>
    public class Verification : IHasMetadata
    {
        public string BatchNumber { get; set; }
        /// <summary>
        /// Non-nullable, so a missing date reads as DateTime.MinValue.
        /// </summary>
        public DateTime TransactionDate { get; set; }
        public string FinancialPeriod { get; set; }
        public JournalTransactionLine[] JournalTransactionLines { get; set; }
        [JsonProperty("metadata")]
        public Metadata Metadata { get; set; }
    }

    public class JournalTransactionLine
    {
        public int LineNumber { get; set; }
        public string AccountNumber { get; set; }
        /// <summary>
        /// Holds the segment list from the response objects and stays null when the line has no
        /// subAccount key.
        /// </summary>
        public SubAccount SubAccount { get; set; }
        public string description { get; set; }
        public string referenceNumber { get; set; }
        public string module { get; set; }
        public string transactionType { get; set; }
        /// <summary>
        /// Debit and credit are separate fields, and one missing from the JSON reads as 0.
        /// </summary>
        public decimal DebitAmount { get; set; }
        public decimal CreditAmount { get; set; }
        public decimal DebitAmountInCurrency { get; set; }
        public decimal CreditAmountInCurrency { get; set; }
    }
}
