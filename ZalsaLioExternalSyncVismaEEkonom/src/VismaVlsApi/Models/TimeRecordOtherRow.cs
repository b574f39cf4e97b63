/*
 * One row of a row-based request: pay code number and quantity, with optional unit price, amount
 * and VAT amount.
 */
namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi.Models
{
    public class TimeRecordOtherRow
    {
        public string PaycodeNumber { get; set; }
        public double Quantity { get; set; }
        public double? UnitPrice { get; set; }
        public double? Amount { get; set; }
        public double? VatAmount { get; set; }
    }
}
