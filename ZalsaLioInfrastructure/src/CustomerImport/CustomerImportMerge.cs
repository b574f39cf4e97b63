/*
 * Merges an external customer feed into a company's existing customer rows in memory, without
 * saving anything, and reports what must be written. Merge validates the feed and indexes existing
 * rows by trimmed, case-insensitive number. Each feed customer then either becomes a new row or is
 * copied onto every matching row through Apply, which uses Set to record the columns that really
 * changed. Existing rows are changed in place, and those same instances go into Changes. When
 * asked, rows whose number is not in the feed are then marked inactive.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Infrastructure.CustomerImport;
using ZalsaLio.Core.Types.Extensions.String.Truncate;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.CustomerImport
{
    using ImportedCustomer = ZalsaLio.EntityFramework.ImportedCustomer;

    /// <summary>
    /// Pure merge. No database, no clock, no logging.
    /// </summary>
    public static class CustomerImportMerge
    {
        /// <summary>
        /// Lengths passed to Truncate for the corporate number and the name before they are
        /// compared with the stored values.
        /// </summary>
        public const int CorporateNoMaxLength = 15;
        public const int NameMaxLength = 50;

        /// <summary>
        /// Returns the rows to write plus counters; now goes into every touched row's timestamps,
        /// so one run shares one time. Throws when existing is null or when Validate rejects the
        /// feed.
        /// </summary>
        public static CustomerImportMergeResult Merge(
            int companyId,
            IReadOnlyCollection<ImportedCustomer> existing,
            IReadOnlyCollection<ExternalCustomer> customers,
            bool deactivateMissing,
            DateTime now)
        {
            if (existing == null)
            {
                throw new ArgumentNullException(nameof(existing));
            }

            // Runs here too so direct callers are covered; after it, every customer has a
            // non-blank number that is unique after trimming.
            Validate(customers);

            //one feed can hold rows with the same number, so a single number is not a unique match
            var index = existing
                .Where(row => !string.IsNullOrWhiteSpace(row.str_no))
                .ToLookup(row => row.str_no.Trim(), StringComparer.OrdinalIgnoreCase);

            // Case-insensitive like the lookup, so a row stored as "a12" is not deactivated when
            // the feed sends "A12".
            var imported = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            var result = new CustomerImportMergeResult();

            foreach (var customer in customers)
            {
                var number = customer.No.Trim();
                imported.Add(number);

                // An unknown key yields an empty sequence rather than an exception, so zero rows
                // means the number is new.
                var rows = index[number].ToList();
                if (rows.Count == 0)
                {
                    var created = new ImportedCustomer
                    {
                        int_company = companyId,
                        str_no = number,
                        int_inactive = 0,
                        time_created = now,
                        time_modified = now
                    };
                    Apply(created, customer);

                    // Apply's column list is not needed here because an insert writes the whole
                    // row.
                    result.Changes.Add(new CustomerImportChange(created, isNew: true));
                    result.Result.Inserted++;
                    continue;
                }

                // Every row sharing the number gets the same values and is counted on its own, so
                // two rows numbered "A12" add 2 to Updated or Unchanged.
                foreach (var row in rows)
                {
                    var changed = Apply(row, customer);
                    if (changed.Count == 0)
                    {
                        result.Result.Unchanged++;
                        continue;
                    }

                    // Set only when a column really changed, and listed so the save writes it too.
                    row.time_modified = now;
                    changed.Add(nameof(ImportedCustomer.time_modified));
                    result.Changes.Add(new CustomerImportChange(row, isNew: false, columns: changed));
                    result.Result.Updated++;
                }
            }

            // Runs after the loop so imported holds the whole feed. Rows already inactive or with
            // int_nodelete of 1 are skipped, and a blank-numbered row maps to "", which no
            // validated feed number equals, so it is deactivated.
            if (deactivateMissing)
            {
                var missing = existing.Where(row =>
                    !imported.Contains(row.str_no?.Trim() ?? "")
                    && row.int_inactive != 1
                    && row.int_nodelete != 1);

                foreach (var row in missing)
                {
                    row.int_inactive = 1;
                    row.time_modified = now;

                    // Only these two columns are listed, so the save leaves the row's other values
                    // as they were read.
                    result.Changes.Add(new CustomerImportChange(row, isNew: false,
                        columns: new[] { nameof(ImportedCustomer.int_inactive), nameof(ImportedCustomer.time_modified) }));
                    result.Result.Deactivated++;
                }
            }

            return result;
        }

        /// <summary>
        /// Rejects a null feed, a null customer, a blank number, and numbers that collide after
        /// trimming and ignoring case, such as " A12" and "a12".
        /// </summary>
        public static void Validate(IReadOnlyCollection<ExternalCustomer> customers)
        {
            if (customers == null)
            {
                throw new ArgumentNullException(nameof(customers));
            }

            if (customers.Any(c => c == null || string.IsNullOrWhiteSpace(c.No)))
            {
                throw new ArgumentException("Every customer must have a number.", nameof(customers));
            }

            var duplicates = customers
                .GroupBy(c => c.No.Trim(), StringComparer.OrdinalIgnoreCase)
                .Where(g => g.Count() > 1)
                .Select(g => g.Key)
                .ToList();

            if (duplicates.Count > 0)
            {
                // At most ten duplicate keys are named in the message.
                throw new ArgumentException(
                    $"Duplicate customer numbers: {string.Join(", ", duplicates.Take(10))}", nameof(customers));
            }
        }

        /// <summary>
        /// Copies every feed field onto row, cleaned, with the corporate number and name also
        /// truncated, and returns the changed column names; an empty list means the row already
        /// matched.
        /// </summary>
        private static List<string> Apply(ImportedCustomer row, ExternalCustomer customer)
        {
            var changed = new List<string>();

            row.str_corporateno = Set(row.str_corporateno,
                Clean(customer.CorporateNo).Truncate(CorporateNoMaxLength), nameof(ImportedCustomer.str_corporateno), changed);
            row.str_assigner = Set(row.str_assigner,
                Clean(customer.Name).Truncate(NameMaxLength), nameof(ImportedCustomer.str_assigner), changed);

            row.str_invoice_name = Set(row.str_invoice_name, Clean(customer.InvoiceName), nameof(ImportedCustomer.str_invoice_name), changed);
            row.str_invoice_address1 = Set(row.str_invoice_address1, Clean(customer.InvoiceAddress1), nameof(ImportedCustomer.str_invoice_address1), changed);
            row.str_invoice_address2 = Set(row.str_invoice_address2, Clean(customer.InvoiceAddress2), nameof(ImportedCustomer.str_invoice_address2), changed);
            row.str_invoice_postcode = Set(row.str_invoice_postcode, Clean(customer.InvoicePostcode), nameof(ImportedCustomer.str_invoice_postcode), changed);
            row.str_invoice_city = Set(row.str_invoice_city, Clean(customer.InvoiceCity), nameof(ImportedCustomer.str_invoice_city), changed);
            row.str_invoice_phone = Set(row.str_invoice_phone, Clean(customer.InvoicePhone), nameof(ImportedCustomer.str_invoice_phone), changed);
            row.str_invoice_mobile = Set(row.str_invoice_mobile, Clean(customer.InvoiceMobile), nameof(ImportedCustomer.str_invoice_mobile), changed);
            row.str_invoice_fax = Set(row.str_invoice_fax, Clean(customer.InvoiceFax), nameof(ImportedCustomer.str_invoice_fax), changed);
            row.str_invoice_email = Set(row.str_invoice_email, Clean(customer.InvoiceEmail), nameof(ImportedCustomer.str_invoice_email), changed);

            row.str_pricelist = Set(row.str_pricelist, Clean(customer.PriceList), nameof(ImportedCustomer.str_pricelist), changed);
            row.str_paycond = Set(row.str_paycond, Clean(customer.PaymentCondition), nameof(ImportedCustomer.str_paycond), changed);
            row.str_vatno = Set(row.str_vatno, Clean(customer.VatNo), nameof(ImportedCustomer.str_vatno), changed);
            row.str_customer_category = Set(row.str_customer_category, Clean(customer.CustomerCategory), nameof(ImportedCustomer.str_customer_category), changed);

            // A null int_inactive counts as 0, so a null row with an active customer is not
            // reported as changed.
            var inactive = customer.Inactive ? 1 : 0;
            if (row.int_inactive.GetValueOrDefault() != inactive)
            {
                row.int_inactive = inactive;
                changed.Add(nameof(ImportedCustomer.int_inactive));
            }

            return changed;
        }

        /// <summary>
        /// Blank or whitespace-only input becomes null and anything else is trimmed, so "  Main St
        /// " and "Main St" compare equal.
        /// </summary>
        private static string Clean(string value)
        {
            return string.IsNullOrWhiteSpace(value) ? null : value.Trim();
        }

        /// <summary>
        /// Returns the value to store and lists the column only on a real difference, compared
        /// ordinally and case-sensitively. Example: current "" with value null keeps "" unreported;
        /// current "X" with value null stores null and reports the column.
        /// </summary>
        private static string Set(string current, string value, string column, List<string> changed)
        {
            //absent and null stay one thing, or every run would report an update that changes nothing
            if (string.IsNullOrEmpty(current) && value == null)
            {
                return current;
            }

            if (current == value)
            {
                return current;
            }

            changed.Add(column);
            return value;
        }
    }
}
