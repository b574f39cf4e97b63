/*
 * Collects the outcome of a customer import merge: one result object and a list of changes. Each
 * change holds the row, whether it was newly inserted, and optionally the columns it touched.
 */
using ZalsaLio.Core.Infrastructure.CustomerImport;
using ZalsaLio.EntityFramework;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.Infrastructure.CustomerImport
{
    using ImportedCustomer = ZalsaLio.EntityFramework.ImportedCustomer;

    /// <summary>
    /// Result of merging a customer import: result statistics, plus the per-row changes
    /// (row, whether it was inserted, and the affected columns).
    /// </summary>
    public sealed class CustomerImportMergeResult
    {
        public CustomerImportResult Result { get; } = new CustomerImportResult();
        public List<CustomerImportChange> Changes { get; } = new List<CustomerImportChange>();

        /// <summary>
        /// Filters Changes again on every enumeration, so rows added later show up.
        /// </summary>
        public IEnumerable<ImportedCustomer> Inserted => Changes.Where(c => c.IsNew).Select(c => c.Row);

        /// <summary>
        /// Allows var (inserted, result) = merge; inserted is a list built at that moment, not a
        /// live view.
        /// </summary>
        public void Deconstruct(out List<ImportedCustomer> inserted, out CustomerImportResult result)
        {
            inserted = Inserted.ToList();
            result = Result;
        }
    }

    public sealed class CustomerImportChange
    {
        public CustomerImportChange(ImportedCustomer row, bool isNew, IReadOnlyCollection<string> columns = null)
        {
            Row = row;
            IsNew = isNew;
            // Columns stays null when the caller passes none.
            Columns = columns;
        }

        public ImportedCustomer Row { get; }
        public bool IsNew { get; }

        public IReadOnlyCollection<string> Columns { get; }
    }
}
