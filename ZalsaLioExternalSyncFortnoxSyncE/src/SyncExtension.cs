/*
 * Holds extension helpers for the Fortnox export. They format comment elements into one text and
 * load a company's pre-invoice income accounts from SQL Server. They also convert supplier invoice
 * accrual rows and currency rates into local currency. The types share no state. ToLocal takes a
 * positive rate, which LocalCurrencyRate can derive from a supplier invoice reply.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.Fortnox.APILibrary.Connectors;
using ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities;
using Microsoft.Extensions.Logging;

namespace ZalsaLio.ExternalSync.Fortnox.SyncExtension.Export {

    public static class Extensions {

        /// <summary>
        /// Joins every comment child as "salesman - date", a blank line and the normalized text,
        /// with a blank line between comments. It returns null, not an empty string, when there are
        /// none. Each comment needs str_salesman, time_date and str_comment children, because their
        /// Value is read directly.
        /// </summary>
        public static string FormatComments(this XElement document) {
            var comments = document.Elements("comment").ToList();
            if (comments.Count == 0) {
                return null;
            }

            var builder = new StringBuilder();
            var first = true;

            foreach (var commentElement in comments) {
                if (first) {
                    first = false;
                }
                else {
                    builder.AppendLine();
                    builder.AppendLine();
                }

                builder.Append(commentElement.Element("str_salesman").Value);
                builder.Append(" - ");
                builder.Append(commentElement.Element("time_date").Value);
                builder.AppendLine();
                builder.AppendLine();
                builder.Append(NormalizeComment(commentElement.Element("str_comment").Value));
            }

            return builder.ToString();
        }

        /// <summary>
        /// Holds one replacement pair, which turns the ellipsis character into three dots in
        /// comment text.
        /// </summary>
        private readonly static Dictionary<string, string> InvalidSequences = new Dictionary<string, string> { { "…", "..." } };

        private static String NormalizeComment(string comment) {
            foreach (var key in InvalidSequences.Keys) {
                comment = comment.Replace(key, InvalidSequences[key]);
            }
            return comment;
        }

        // Loads the company's pre-invoice income accounts. If no accounts are specified or the company has
        // not been set in the configuration then an empty list is returned
        public static List<string> GetCompanyPreInvoiceIncomeAccounts(this ExternalSyncConfig config, SqlConnection connection) {
            if (!config.Company.HasValue) {
                return new List<string>();
            }
            // isnull turns a NULL column into an empty string, which yields an empty list.
            var query = "select isnull(str_preinvoice_incomeaccounts, '') from company where id = @companyId";
            var command = new SqlCommand(query, connection);
            command.Parameters.AddWithValue("@companyId", config.Company.Value);
            var accountString = command.ExecuteScalar() as string;

            // Splits on commas, trims each entry and drops blank ones, so " 3010, ,3011" gives
            // "3010" and "3011".
            var preInvoiceAccounts = accountString.Split(',');
            List<string> result = new List<string>();
            foreach (var account in preInvoiceAccounts) {
                var trimmed = account.Trim();
                if (!string.IsNullOrWhiteSpace(trimmed)) {
                    result.Add(trimmed);
                }
            }
            return result;
        }
        
    }
      
    /// <summary>
    /// Immutable pair of an amount before conversion and the number of months it is spread over,
    /// matching one debit row.
    /// </summary>
    public sealed class SupplierInvoiceAccrualAmount {
        public SupplierInvoiceAccrualAmount(decimal amount, int months) {
            Amount = amount;
            Months = months;
        }

        public decimal Amount { get; }
        public int Months { get; }
    }

    public static class SupplierInvoiceAccrualLocalCurrency {
        /// <summary>
        /// Rows must be one debit row per amount, in the same order, followed by a single credit
        /// row at the end.
        /// </summary>
        public static void ToLocal(this SupplierInvoiceAccrual accrual, IList<SupplierInvoiceAccrualAmount> amounts, decimal rate) {
            if (accrual is null) {
                throw new ArgumentNullException(nameof(accrual));
            }
            if (amounts is null) {
                throw new ArgumentNullException(nameof(amounts));
            }
            if (rate <= 0m) {
                throw new ArgumentException("The rate must be more than 0", nameof(rate));
            }

            var rows = accrual.SupplierInvoiceAccrualRows;
            if (rows == null || rows.Count != amounts.Count + 1) {
                throw new ArgumentException($"The accrual must have one debit row for each amount ({amounts.Count}) and one credit row", nameof(amounts));
            }


            decimal total = 0m, debitTotal = 0m;
            for (var index = 0; index < amounts.Count; index++) {
                var item = amounts[index];
                if (item == null || item.Months <= 0) {
                    throw new ArgumentException($"The amount of row {index} has no months", nameof(amounts));
                }
                // Each amount is converted and rounded to cents, away from zero. For example, 100
                // at rate 10.5 gives 1050.00.
                var amountLocal = Math.Round(item.Amount * rate, 2, MidpointRounding.AwayFromZero);
                total += amountLocal;
                // The monthly debit is divided in decimal, then passed through double and written
                // as invariant text. debitTotal adds the parsed text, so the credit matches the
                // written debits; 1050.00 over 4 months gives debit "262.5".
                var debit = ((double)(amountLocal / item.Months)).ToString(CultureInfo.InvariantCulture);
                rows[index].Debit = debit;
                debitTotal += decimal.Parse(debit, NumberStyles.Float, CultureInfo.InvariantCulture);
            }
            // The last row gets the sum of the monthly debits as its credit, while Total holds the
            // full local amounts. One row of 1050.00 over 4 months gives credit 262.5 and total
            // 1050.00.
            rows[rows.Count - 1].Credit = ((double)(debitTotal)).ToString(CultureInfo.InvariantCulture);
            accrual.Total = total.ToString(CultureInfo.InvariantCulture);
        }
    }

    public static class SupplierInvoiceLocalCurrency {
        /// <summary>
        /// Returns CurrencyRate divided by CurrencyUnit, rounded to 10 decimals, with a blank unit
        /// counting as 1. It returns null when the reply is null, or when either value cannot be
        /// parsed or is not positive. Example: rate "115,50" and unit "100" give 1.155.
        /// </summary>
        public static decimal? LocalCurrencyRate(this SupplierInvoice reply) {
            const int defaultCurrencyUnit = 1;

            if (reply is null) {
                return null;
            }

            var rateValue = ParseAmount(reply.CurrencyRate);
            if (rateValue is null || rateValue <= 0m) {
                return null;
            }

            var unitValue = string.IsNullOrWhiteSpace(reply.CurrencyUnit)
                ? defaultCurrencyUnit
                : ParseAmount(reply.CurrencyUnit);
            if (unitValue is null || unitValue <= 0m) {
                return null;
            }

            return Math.Round(rateValue.Value / unitValue.Value, 10);
        }

        /// <summary>
        /// Returns null for blank or unparsable text. Only a leading sign and a decimal point are
        /// allowed, so a thousands separator makes parsing fail.
        /// </summary>
        private static decimal? ParseAmount(string value) {
            if (string.IsNullOrWhiteSpace(value)) {
                return null;
            }

            // A comma becomes the decimal point only when no dot is present. So "1,5" parses as
            // 1.5, while "1.234,5" is left as it is and fails.
            var normalized = value.Trim();
            // Comma decimals may be used for currency rates.
            if (normalized.Contains(",") && !normalized.Contains(".")) {
                normalized = normalized.Replace(",", ".");
            }

            if (!decimal.TryParse(normalized, NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, out var result)) {
                return null;
            }

            return result;
        }
    }
}
