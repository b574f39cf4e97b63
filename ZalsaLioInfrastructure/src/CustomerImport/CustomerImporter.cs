/*
 * Imports a customer feed for one company: validates it, reads the company's rows untracked, lets
 * CustomerImportMerge compute the changes, then writes only those changes in batches, each through
 * its own short-lived context. Each batch is saved separately, so earlier batches stay saved if a
 * later one fails or is cancelled.
 */
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using System.Data.Entity;
using System.Linq;
using ZalsaLio.Core.Infrastructure.CustomerImport;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.CustomerImport
{
    using ImportedCustomer = ZalsaLio.EntityFramework.ImportedCustomer;

    public class CustomerImporter : ICustomerImporter
    {
        /// <summary>
        /// Only the changed rows go back to the database, in batches of this size.
        /// </summary>
        public const int SaveBatchSize = 500;

        private readonly ISystemOptions _systemOptions;

        public CustomerImporter(ISystemOptions systemOptions)
        {
            this._systemOptions = systemOptions;
        }

        public async Task<CustomerImportResult> Import(
            int companyId,
            IReadOnlyCollection<ExternalCustomer> customers,
            bool deactivateMissing,
            CancellationToken cancellationToken)
        {
            //validate before anything is read or written
            CustomerImportMerge.Validate(customers);

            List<ImportedCustomer> existing;
            using (var database = Entities.ConnectToSqlServer(this._systemOptions.DatabaseConnectionString))
            {
                // AsNoTracking leaves the rows detached, so Save can attach each changed one to a
                // fresh context.
                existing = await database.imported_customer.AsNoTracking()
                    .Where(row => row.int_company == companyId)
                    .ToListAsync(cancellationToken)
                    .ConfigureAwait(false);
            }

            // Local time, taken once for the whole run.
            var merge = CustomerImportMerge.Merge(companyId, existing, customers, deactivateMissing, System.DateTime.Now);

            //the change tracker holds every entity it is given, so the connection is renewed per batch
            for (var offset = 0; offset < merge.Changes.Count; offset += SaveBatchSize)
            {
                // Checked before each batch; 1,200 changes, for example, go out as batches of 500,
                // 500 and 200.
                cancellationToken.ThrowIfCancellationRequested();
                await this.Save(merge.Changes.Skip(offset).Take(SaveBatchSize), cancellationToken).ConfigureAwait(false);
            }

            return merge.Result;
        }

        private async Task Save(IEnumerable<CustomerImportChange> changes, CancellationToken cancellationToken)
        {
            using (var database = Entities.ConnectToSqlServer(this._systemOptions.DatabaseConnectionString))
            {
                // Attached rows start unchanged, so only the properties marked modified below go
                // into the update; with detection off, SaveChangesAsync does not scan the tracked
                // entities for other differences.
                database.Configuration.AutoDetectChangesEnabled = false;
                database.Configuration.ValidateOnSaveEnabled = false;

                foreach (var change in changes)
                {
                    // New rows are added whole and inserted with all their values.
                    if (change.IsNew)
                    {
                        database.imported_customer.Add(change.Row);
                        continue;
                    }

                    database.imported_customer.Attach(change.Row);
                    var entry = database.Entry(change.Row);
                    foreach (var column in change.Columns)
                    {
                        entry.Property(column).IsModified = true;
                    }
                }

                await database.SaveChangesAsync(cancellationToken).ConfigureAwait(false);
            }
        }
    }
}
