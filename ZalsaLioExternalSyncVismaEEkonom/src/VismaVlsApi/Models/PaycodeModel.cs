/*
 * Pay code entry from the paycodes list. It holds number, name, type and formula, plus flags
 * saying which employee and salary kinds may use it.
 */
using System;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi.Models
{
    public class PaycodeModel
    {
        public string Id { get; set; }
        public string PaycodeNumber { get; set; }
        public string PaycodeName { get; set; }
        public string PaycodeTypeName { get; set; }
        public string PaycodeTypeId { get; set; }
        public string Formula { get; set; }
        public bool CanBeUsedByBlueCollars { get; set; }
        public bool CanBeUsedByWhiteCollars { get; set; }
        public bool CanBeUsedForMonthlySalary { get; set; }
        public bool CanBeUsedForHourlySalary { get; set; }
        public bool CanBeUsedByLimitedEmployees { get; set; }
        public bool VisibleOnPayslipPrint { get; set; }
        /// <summary>
        /// GetPaycodes filters on this field when fetchFrom is given.
        /// </summary>
        public DateTime? ModifiedUtc { get; set; }
    }
}
