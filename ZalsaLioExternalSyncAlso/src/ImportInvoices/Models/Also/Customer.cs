/*
 * Holds a customer's charges and, on each read of Charges, filters and dates them for the billing
 * month. GetCharges parses BillingInterval as month/year. It keeps one charge per AccountId, the
 * one with the highest UDRCValue. It sets each kept charge's start and end to the first and last
 * day of that month, changing the stored Charge objects themselves.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.Also.ImportInvoices.Models.Also
{
    public class Customer
    {
        Charge[] _charges;
        public string CompanyName { get; set; }
        public int CompanyAccountId { get; set; }
        public string BillingInterval { get; set; }
        public Charge[] Charges { get { return GetCharges(); } set { _charges = value; } }

        public Customer()
        {
            _charges = new Charge[0];
        }

        Charge[] GetCharges()
        {
            // BillingInterval must be "month/year" with numeric parts, or the conversion or the
            // date construction throws.
            var month = Convert.ToInt32(BillingInterval.Split('/')[0]);
            var year = Convert.ToInt32(BillingInterval.Split('/')[1]);
            var startDate = new DateTime(year, month, 1);
            var endDate = new DateTime(year, month, DateTime.DaysInMonth(year, month));
            var returnValue = new List<Charge>();
            // Because the sort is descending, the first charge seen for an account has its largest
            // UDRCValue, and stable ordering keeps the earlier charge when values tie.
            foreach (var charge in _charges.OrderByDescending(x => x.UDRCValue))
            {
                if (!returnValue.Any(x => x.AccountId == charge.AccountId))
                {
                    charge.ActualChargeStart = startDate;
                    charge.ActualChargeEnd = endDate;
                    returnValue.Add(charge);
                }
            }

            return returnValue.ToArray();
        }
    }
}
