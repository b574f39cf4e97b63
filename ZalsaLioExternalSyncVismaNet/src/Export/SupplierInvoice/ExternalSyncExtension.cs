/*
 * Builds the SupplierInvoiceRequest posted to Visma.net from the model's XML. Header fields are
 * read from the root. Lines come from rows flagged for sending, with amounts signed by invoice
 * type, accrual term dates and sub-account segments. The invoice note is put together from attest
 * and comment elements. It also reads the VAT amount from the model.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using System.Linq;
using System.Xml.Linq;
using ZalsaLio.Core.Types.Extensions;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Export;

namespace ZalsaLio.ExternalSync.VismaNet.Export.SupplierInvoice
{
    public static class ExternalSyncExtension
    {
        public static SupplierInvoiceRequest CreateSupplierInvoiceRequest(this IExternalSyncModelResult model, MelroroSubAccounts accounts)
        {
            // A model without a root element throws before anything is built.
            var root = model.Data.Root ?? throw new Exception("No data in IExternalSyncModelResult.");
            var invoiceLines = new List<SupplierInvoiceLine>();

            // str_type_of_invoice: "F" means a supplier invoice, everything else is sent as a
            // debit adjustment with negated amounts.
            var typeOfInvoice = root.Element("str_type_of_invoice")?.Value;

            // Throws only when there are no row elements at all; if rows exist but none has
            // int_insertspcs = 1, the request is sent with an empty line array.
            var dataRows = root.Elements("row").ToList();
            if (dataRows.None())
            {
                throw new ArgumentException($"No lines on supplier invoice sent to Visma.net (external sync data id: {model.Id})");
            }

            foreach (var row in dataRows)
            {
                // Only lines with int_insertspcs = 1 are sent.
                if (row.Element("int_insertspcs")?.Value == "1")
                {
                    // A missing or unparseable amount becomes 0, and the line is still sent.
                    // Parsing uses the invariant culture, so the decimal separator is a point.
                    var amount = decimal.TryParse(row.Element("dec_amount")?.Value, NumberStyles.Number, CultureInfo.InvariantCulture, out var dec)
                        ? dec
                        : decimal.Zero;

                    // A missing str_type_of_invoice also counts as not "F", so an amount of 100.50
                    // is sent as -100.50.
                    if (typeOfInvoice != "F")
                    {
                        amount = -amount;
                    }

                    // Quantity is fixed at 1 and unit cost equals cost, so each line's total is
                    // its amount.
                    var supplierInvoiceLine = new SupplierInvoiceLine
                    {
                        transactionDescription = new Value<string>(row.Element("str_account_text")?.Value),
                        quantity = new Value<int>(1),
                        accountNumber = new Value<string>(row.Element("str_account_number")?.Value),
                        operation = "Insert",
                        unitCostInCurrency = new Value<decimal>(amount),
                        costInCurrency = new Value<decimal>(amount),
                        // deferralCode = Periodiseringskonto (accrual counter account).
                        deferralCode = new Value<string>(row.Element("str_accrual_counter_account")?.Value),
                        inventoryNumber = new Value<string>(row.Element("vatarticle")?.Value)
                    };

                    // The accrual period is sent as term dates on the transaction.
                    supplierInvoiceLine.ParseAccrualDates(
                        row.Element("time_accrual_start_date")?.Value,
                        row.Element("int_accrual_months")?.Value);

                    // When MapSupplierInvoice returns no segments, subaccount is left unset on the
                    // line.
                    var segmentValues = accounts.MapSupplierInvoice(row);
                    if (segmentValues.Any())
                    {
                        supplierInvoiceLine.subaccount = segmentValues.Select(x =>
                            new Segment
                            {
                                SegmentId = x.SegmentId,
                                Value = x.Value,
                            }).ToArray();
                    }

                    invoiceLines.Add(supplierInvoiceLine);
                }
            }

            // Attest / comment history is placed in the invoice note.
            var attestElements = root.Elements("attest").ToList();
            var attestes = new List<string>();
            foreach (var attest in attestElements)
            {
                var salesman = attest.Element("str_salesman")?.Value;
                // Falls back to time_created when time_date is missing or not a date in the
                // current culture; the original string is kept, not the parsed value.
                var attestDate = DateTime.TryParse(attest.Element("time_date")?.Value, out _)
                    ? attest.Element("time_date")?.Value
                    : attest.Element("time_created")?.Value;
                attestes.Add($"{salesman} - {attestDate}");
            }

            var commentElements = root.Elements("comment").ToList();
            var comments = new List<string>();
            foreach (var comment in commentElements)
            {
                var salesman = comment.Element("str_salesman")?.Value;
                var commentDate = comment.Element("time_date")?.Value;
                var text = comment.Element("str_comment")?.Value;
                comments.Add($"{salesman} - {commentDate} - {text}");
            }

            // The note always has the "Attest" and "Comment" headings, even when there are no
            // entries under them.
            var note = $"Attest{Environment.NewLine}{string.Join(Environment.NewLine, attestes)}" +
                $"{Environment.NewLine}{Environment.NewLine}Comment{Environment.NewLine}{string.Join(Environment.NewLine, comments)}";

            // The three dates are parsed with the current culture, and a missing or unparseable
            // date is sent as default(DateTime).
            return new SupplierInvoiceRequest
            {
                documentType = new Value<string>(typeOfInvoice == "F" ? "Invoice" : "DebitAdj"),
                description = new Value<string>(root.Element("str_description")?.Value),
                date = new Value<DateTime>(DateTime.TryParse(root.Element("str_definitelybooked_date")?.Value, out var date) ? date : default(DateTime)),
                origInvoiceDate = new Value<DateTime>(DateTime.TryParse(root.Element("str_invoice_date")?.Value, out var origInvoiceDate) ? origInvoiceDate : default(DateTime)),
                supplierReference = new Value<string>(root.Element("str_invoice_number")?.Value),
                supplierNumber = new Value<string>(root.Element("str_supplier_number")?.Value),
                currencyId = new Value<string>(root.Element("str_currency_code")?.Value),
                dueDate = new Value<DateTime>(DateTime.TryParse(root.Element("str_due_date")?.Value, out var dueDate) ? dueDate : default(DateTime)),
                // In paymentRefNo the organisation number (str_organisation_number) is sent, if available.
                paymentRefNo = new Value<string>(root.Element("str_organisation_number")?.Value),
                note = new Value<string>(note),
                invoiceLines = invoiceLines.ToArray(),
            };
        }

        /// <summary>
        /// Both values must parse, or the line keeps no term dates.
        /// </summary>
        public static void ParseAccrualDates(this SupplierInvoiceLine supplierInvoiceLine, string startDate, string months)
        {
            if (!DateTime.TryParse(startDate, out var start) || !int.TryParse(months, out var monthCount))
            {
                return;
            }

            // The end date is the day before the same day-of-month after the given months; a start
            // on the 1st with 3 months ends on the last day of the third month.
            var end = start.AddMonths(monthCount).AddDays(-1);

            supplierInvoiceLine.termStartDate = new Value<DateTime>(start);
            supplierInvoiceLine.termEndDate = new Value<DateTime>(end);
        }

        /// <summary>
        /// Returns the absolute value, so -5 gives 5.
        /// </summary>
        private static decimal EnsurePositive(decimal value)
        {
            return value < decimal.Zero ? -value : value;
        }

        /// <summary>
        /// Get the VAT amount from the external sync model result.
        /// </summary>
        public static decimal? GetVatAmount(this IExternalSyncModelResult model)
        {
            // A missing or unparseable element leaves sum at 0, so the method returns 0 rather
            // than null.
            decimal.TryParse((model.Data.Root ?? throw new Exception("No data in IExternalSyncModelResult.")).Element("dec_vat_amount")?.Value, NumberStyles.Number, CultureInfo.InvariantCulture, out var sum);
            return sum;
        }
    }
}
