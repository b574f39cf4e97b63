/*
 * Static helpers for foreign currency payments. They find the supplier debt rows of a voucher, net
 * their amounts and convert a local amount into the invoice currency.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.SupplierInvoicePayments
{
    public static class ImportSupplierInvoicePaymentCurrency
    {
        /// <summary>
        /// A row counts as a debt row when the text of its account number starts with "24", so 2440
        /// does and 1930 does not. A null row never counts.
        /// </summary>
        public static bool IsSupplierDebtRow(VoucherRow row)
        {
            return row != null && row.AccountNumber.ToString().StartsWith("24");
        }

        /// <summary>
        /// Returns null when rows is null or has no debt row. Otherwise it returns debits minus
        /// credits over the debt rows, with each null amount read as 0. For example, debits of 500
        /// and 300 give 800, and on a credit invoice -800.
        /// </summary>
        public static decimal? SupplierDebtAmount(IEnumerable<VoucherRow> rows, bool isCreditInvoice)
        {
            var supplierDebtRows = (rows ?? Enumerable.Empty<VoucherRow>()).Where(IsSupplierDebtRow).ToList();
            if (supplierDebtRows.Count == 0)
                return null;

            var netClearing = supplierDebtRows.Sum(row => (row.DebitAmount ?? 0) - (row.CreditAmount ?? 0));
            return isCreditInvoice ? -netClearing : netClearing;
        }

        /// <summary>
        /// The local amount divided by the rate, rounded to a cent.
        /// </summary>
        public static decimal ToInvoiceCurrency(decimal localAmount, decimal rate)
        {
            // Checked before dividing, so a zero or negative rate throws instead of dividing by
            // zero or flipping the sign. For example, 100 at rate 3 gives 33.33.
            if (rate <= decimal.Zero)
                throw new ArgumentOutOfRangeException(nameof(rate), rate, "The rate must be more than 0.");

            return Math.Round(localAmount / rate, 2, MidpointRounding.AwayFromZero);
        }
    }
}
