/*
 * Holds one imported charge line and derives two values from its BillableParameter text: a display
 * name with quantity or license type, and a unit of "GB" or "st". Both derived properties are
 * recomputed on every read, with no caching. BillableParameter must be non-null before either of
 * them is read.
 */
using System;
using System.Text.RegularExpressions;

namespace ZalsaLio.ExternalSync.Also.ImportInvoices.Models.Also
{
    public class Charge
    {
        public string ServiceName { get; set; }
        /// <summary>
        /// Read-only and computed on each access from ServiceName, BillableParameter and UDRCValue.
        /// </summary>
        public string ServiceNameAndUnits => GetServiceNameAndUnits();
        public string ServiceId { get; set; }
        public int AccountId { get; set; }
        public string PriceableItemDescription { get; set; }
        public string MaterialNumber { get; set; }
        public string BillableParameter { get; set; }
        public string ContractId { get; set; }
        public DateTime BillingStartDate { get; set; }
        public string ActualChargeInterval { get; set; }
        public DateTime ActualChargeStart { get; set; }
        public DateTime ActualChargeEnd { get; set; }
        public decimal Costs { get; set; }
        public decimal CostsOfUnit { get; set; }
        public decimal SalesPrice { get; set; }
        public decimal SalesPriceOfUnit { get; set; }
        public string Currency { get; set; }
        public decimal UDRCValue { get; set; }
        public string Unit => ParseUnit();

        /// <summary>
        /// Substrings are checked case-insensitively in a fixed order, and the first match wins.
        /// For example, "Storage quota (GB)" with UDRCValue 2.50000 yields "Name (2.5 GB)", because
        /// the format keeps at most five decimals and drops trailing zeros.
        /// </summary>
        string GetServiceNameAndUnits()
        {
            var numberFormat = "0.#####";
            if (BillableParameter.IndexOf("Storage quota (GB)", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                return ServiceName + " (" + UDRCValue.ToString(numberFormat) + " GB)";
            }

            if (BillableParameter.IndexOf("CSP licenses", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                return ServiceName + " (" + UDRCValue.ToString(numberFormat) + " st)";
            }

            if (BillableParameter.IndexOf("SPLA License Count", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                return ServiceName + " (" + UDRCValue.ToString(numberFormat) + " st)";
            }

            if (BillableParameter.IndexOf("license type=", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                // Appends everything after "license type=" as it stands, so "license type=50 GB"
                // gives "Name (50 GB)".
                return ServiceName + " (" + BillableParameter.Substring(BillableParameter.IndexOf("license type=", StringComparison.OrdinalIgnoreCase) + "license type=".Length) + ")";
            }

            if (BillableParameter.IndexOf("Exchange Online", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                return ServiceName + " (" + UDRCValue.ToString(numberFormat) + " st)";
            }

            return ServiceName ?? "";
        }
        string ParseUnit()
        {
            if (BillableParameter.IndexOf("Storage quota (GB)", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                return "GB";
            }

            // Matches "license type=" followed by an optional run of digits, a space and GB, as in
            // "license type=50 GB".
            if (
                Regex.IsMatch(BillableParameter, @"license type=[0-9]* GB", RegexOptions.IgnoreCase)
                )
            {
                return "GB";

            }
            // Any parameter not matched above, including plain license counts, gets the piece
            // unit.
            return "st";
        }
    }
}
