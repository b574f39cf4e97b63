/*
 * Financial section of a Soliditet record: a rating, a turnover interval, and five numbered report
 * periods with numbered turnover and result fields.
 */
using System;

namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class FinancialData {
        public string rating { get; set; }
        public int turnoverInterval { get; set; }
        public string annualReportPeriod1 { get; set; }
        public string annualReportPeriod2 { get; set; }
        public string annualReportPeriod3 { get; set; }
        public string annualReportPeriod4 { get; set; }
        public string annualReportPeriod5 { get; set; }
        public int turnover1 { get; set; }
        public int turnover2 { get; set; }
        public int turnover3 { get; set; }
        public int turnover4 { get; set; }
        public int turnover5 { get; set; }
        public int resultAfterFinancialItems1 { get; set; }
        public int resultAfterFinancialItems2 { get; set; }
        public int resultAfterFinancialItems3 { get; set; }
        public int resultAfterFinancialItems4 { get; set; }
        public int resultAfterFinancialItems5 { get; set; }
        /// <summary>
        /// Both dates are non-nullable DateTime, unlike Order.closeDate, so a property absent from
        /// the JSON leaves DateTime.MinValue.
        /// </summary>
        public DateTime ratingDateLatestChange { get; set; }
        public DateTime claimOnBankruptCompaniesDate { get; set; }
    }
}
